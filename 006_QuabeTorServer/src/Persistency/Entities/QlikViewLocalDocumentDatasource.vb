' Describes a datasource whose QVW document is reached through a local or UNC path. Validation
' requires the path to have that form, and the path is handed on unchanged as the connection
' string. The feature list extends the base class's features with reloading and with saving,
' including saving to the file system.
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
Friend Class QlikViewLocalDocumentDatasource
   Inherits QlikViewDocumentDatasource

#Region "Properties"
   ''' <summary>
   ''' Gets or sets the path of the QVW document that should be digested by this datasource.
   ''' </summary>
   <EntityProperty()> _
   Friend Property QvwPath As String = String.Empty
#End Region

#Region "Methods"
#Region "Inherited methods"
   Protected Overrides Sub CollectValidationMessages(pResult As Validation.EntityValidationResult)
      MyBase.CollectValidationMessages(pResult)

      If (Not Io.IoSupporter.IsValidLocalOrUncPath(Me.QvwPath)) Then pResult.AddValidationMessage(Me.CreatePropertyMustHaveCorrectFormatValidationMessage("QvwPath"))
   End Sub

   Friend Overrides Function GetFeatures() As DatasourceFeature()
      Dim lResults As Generic.List(Of DatasourceFeature) = New Generic.List(Of DatasourceFeature)

      ' The base features are copied first and the four features below are appended after them.
      ' Nothing removes duplicates, so a feature the base already reports would appear twice.
      lResults.AddRange(MyBase.GetFeatures())
      lResults.Add(DatasourceFeature.Reloading)
      lResults.Add(DatasourceFeature.Saving)
      lResults.Add(DatasourceFeature.SavingToFileSystem)
      lResults.Add(DatasourceFeature.SavingReducedToFileSystem)

      Return lResults.ToArray()
   End Function

   ''' <summary>
   ''' The path is returned exactly as stored, so callers get the same value that passed the format
   ''' check in CollectValidationMessages.
   ''' </summary>
   Friend Overrides Function GetQvwConnectionString() As String
      Return Me.QvwPath
   End Function
#End Region
#End Region
End Class
End Namespace
