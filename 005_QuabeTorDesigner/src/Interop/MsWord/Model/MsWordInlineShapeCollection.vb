' Wraps Word's InlineShapes collection and gives its count and shape wrappers by zero-based
' position.
Namespace Interop.MsWord.Model

    Friend Class MsWordInlineShapeCollection : Inherits ComObject

#Region "properties and functions"

#Region "internal properties"

        Friend ReadOnly Property Count As Integer
            Get
                Return GetComProperty(Of Integer)("Count")
            End Get
        End Property

#End Region

#Region "constructors"

        Friend Sub New(pProxyObject As Object)

            MyBase.New(pProxyObject, Nothing)
        End Sub

#End Region

#Region "internal functions"

        Friend Overloads Sub [Release]()

            MyBase.Release()
        End Sub

#End Region

#Region "internal functions"

        Friend Function Item(pIndex As Integer) As MsWordInlineShape

            ' Item is invoked as a COM method with pIndex + 1 because Word counts from 1. Index 0
            ' returns the first shape, and the last is Count - 1.
            Dim inlineShape = New MsWordInlineShape(InvokeComMethod("Item", pIndex + 1))
            RegisterChildObject(inlineShape)

            Return inlineShape
        End Function

#End Region

#End Region

    End Class

End Namespace
