' Wraps the Excel Workbooks collection and opens workbook files through it. Each opened workbook
' is handed the application that owns this collection, so calls on the workbook can reach that
' application.
Namespace Interop.MsExcel.Model

    Friend Class MsExcelWorkbookCollection : Inherits ComObject

#Region "fields and properties"

        Private _Application As MsExcelApplication = Nothing
        Private ReadOnly Property Application As MsExcelApplication
            Get
                Return Me._Application
            End Get
        End Property

#End Region

#Region "constructors"


        Friend Sub New(pProxyObject As Object, pApplication As MsExcelApplication)

            MyBase.New(pProxyObject, Nothing)

            _Application = pApplication
        End Sub

#End Region

#Region "internal functions"

        Friend Function Open(pFilePath As String) As MsExcelWorkbook

            ' A new workbook wrapper is built and registered as a child of the collection on every
            ' call, even when the same path is opened again.
            Dim workbook = New MsExcelWorkbook(InvokeComMethod("Open", pFilePath), Application)
            RegisterChildObject(workbook)

            Return workbook
        End Function

#End Region

    End Class

End Namespace
