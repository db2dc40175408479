' Abstract report whose content comes from a datasource. ReportId is an expression that subclasses
' evaluate when they create the document.
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities

    Friend MustInherit Class DatasourceEmbeddedReport
        Inherits Report


#Region "Constructors"
        Protected Sub New()
            Me.Datasource = Nothing
            Me.ReportId = Nothing
        End Sub
#End Region

#Region "Properties"
        <EntityProperty()>
        Friend Property Datasource As Datasource

        ''' <summary>
        ''' Evaluated as a string when the document is created, as QlikViewEmbeddedReport does.
        ''' </summary>
        <EntityProperty()>
        Friend Property ReportId As Expression
#End Region

    End Class
End Namespace
