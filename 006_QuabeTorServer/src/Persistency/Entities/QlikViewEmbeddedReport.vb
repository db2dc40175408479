' Report produced by a datasource connector and offered only as a PDF.
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Io

Namespace Persistency.Entities

    Friend Class QlikViewEmbeddedReport
        Inherits DatasourceEmbeddedReport

#Region "Constructors"
        Public Sub New()
            MyBase.New()
        End Sub
#End Region

        Friend Overrides Function GetDefaultFileType() As FileType
            Return FileType.AdobePdfDocument
        End Function

        Friend Overrides Function GetSupportedFileTypes() As IEnumerable(Of FileType)
            Return {FileType.AdobePdfDocument}
        End Function

        ''' <summary>
        ''' Evaluates ReportId to a string and asks the connector of this report's datasource to
        ''' produce the content in the requested type. The result is wrapped with the context's
        ''' report parameter values and the effective expiration time.
        ''' </summary>
        Protected Overrides Function CreateReportDocument(pFileType As FileType, pTitle As String) As ReportDocument
            Return New ReportDocument(Me, pTitle, pFileType, TaskExecutionContext.Current.GetDatasourceConnector(Me.Datasource).CreateReport(Me.ReportId.EvaluateScalar(Of String)(), pFileType), TaskExecutionContext.Current.GetReportParameterValues(), Me.GetEffectiveReportDocumentExpirationDateTimeUtc())
        End Function

    End Class

End Namespace
