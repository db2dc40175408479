' Wraps Word's Documents collection and opens files into document wrappers that it registers as
' its children.
Namespace Interop.MsWord.Model

    Friend Class MsWordDocumentCollection : Inherits ComObject

#Region "constructors"

        Friend Sub New(pProxyObject As Object)

            MyBase.New(pProxyObject, Nothing)

        End Sub

#End Region

#Region "internal functions"

        Friend Overloads Sub [Release]()

            MyBase.Release()
        End Sub

        Friend Function Open(pFilePath As String) As MsWordDocument

            ' A new document wrapper is created and registered on every call.
            Dim document = New MsWordDocument(InvokeComMethod("Open", pFilePath))
            RegisterChildObject(document)

            Return document
        End Function

#End Region

    End Class

End Namespace
