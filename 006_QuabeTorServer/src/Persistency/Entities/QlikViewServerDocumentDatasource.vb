Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
''' <summary>
''' Does not override GetFeatures, so it offers only the base feature set, unlike the local variant.
''' </summary>
Friend Class QlikViewServerDocumentDatasource
   Inherits QlikViewDocumentDatasource

#Region "Properties"
   ''' <summary>
   ''' Gets or set the QlikView Server-specific URL of the document that should be digested by this datasource.
   ''' </summary>
   <EntityProperty()> _
   Friend Property QvpUrl As String = String.Empty
#End Region

#Region "Methods"
#Region "Inherited methods"
   Protected Overrides Sub CollectValidationMessages(pResult As Validation.EntityValidationResult)
      MyBase.CollectValidationMessages(pResult)

      If (Not Me.QvpUrl.ToLower().StartsWith("qvp://")) Then pResult.AddValidationMessage(Me.CreatePropertyMustHaveCorrectFormatValidationMessage("QvpUrl"))
   End Sub

   Friend Overrides Function GetQvwConnectionString() As String
      Return Me.QvpUrl
   End Function
#End Region
#End Region
End Class
End Namespace
