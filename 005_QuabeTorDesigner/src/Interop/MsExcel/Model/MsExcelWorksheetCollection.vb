' Wraps an Excel worksheet collection: it reads the collection's size and builds a worksheet
' wrapper for a given position.
Namespace Interop.MsExcel.Model

    Friend Class MsExcelWorksheetCollection : Inherits ComObject

#Region "constructors"

        Friend Sub New(pProxyObject As Object)

            MyBase.New(pProxyObject, Nothing)
        End Sub

#End Region

#Region "internal properties"

        Friend ReadOnly Property Count As Integer
            Get
                Return GetComProperty(Of Integer)("Count")
            End Get
        End Property

#End Region

#Region "internal functions"

        Friend Function Item(pIndex As Integer) As MsExcelWorksheet

            ' Takes a zero-based index and passes pIndex + 1 to the COM Item property, which
            ' counts from 1. Index 0 gives the first worksheet, and valid indexes run from 0 to
            ' Count - 1.
            Dim worksheet = New MsExcelWorksheet(GetComProperty(Of Object)("Item", pIndex + 1))
            RegisterChildObject(worksheet)

            Return worksheet
        End Function

#End Region

    End Class

End Namespace
