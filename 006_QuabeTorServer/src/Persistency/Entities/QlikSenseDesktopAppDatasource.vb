' Describes a datasource bound to one Qlik Sense app through a stored app id, which it hands to
' the base class and reaches through a desktop connector.
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Validation

Namespace Persistency.Entities
Friend Class QlikSenseDesktopAppDatasource
  Inherits QlikSenseAppDatasource

  Public Sub New()
    ' Starts empty, so validation reports the id as missing until one is assigned.
    AppId = String.Empty
  End Sub

  Protected Overloads Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)
    MyBase.CollectValidationMessages(pResult)
    ' Runs after the base checks, so an empty AppId is reported alongside any base messages.
    If (AppId = String.Empty) Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(AppId)))
  End Sub

#Region "Properties"
  ''' <summary>
  ''' Gets or sets the Id of the Qlik Sense app to connect to.
  ''' </summary>
  <EntityProperty()>
  Friend Property AppId As String
#End Region

#Region "Methods"
  Friend Overrides Function GetAppId() As String
    Return AppId
  End Function

  Friend Overrides Function CreateQsConnection(pIdentity As UserIdentity) As Connectors.QlikSense.QsConnector
    Return New Connectors.QlikSense.QsDesktopConnector
  End Function
#End Region

End Class
End Namespace
