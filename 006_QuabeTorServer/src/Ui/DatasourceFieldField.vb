Namespace Ui
''' <summary> 
''' Field with a popup pick list showing all fields in the datasources with the required features.
''' </summary>
''' <remarks>
''' <list>
''' <listheader>Control:</listheader>
''' <item>All controls in <see cref="BrowserField"/></item>
''' </list>
''' <list>
''' <listheader>Properties:</listheader>
''' <item>RequiredDatasourceFeatures</item>
''' <item>All properties in <see cref="BrowserField"/></item>
''' </list>
''' <list>
''' <listheader>Events:</listheader>
''' <item>All events in <see cref="BrowserField"/></item>
''' </list>
''' <list>
''' <listheader>Methods:</listheader>
''' <item>All methods in <see cref="BrowserField"/></item>
''' </list>
''' </remarks>
Friend Class DatasourceFieldField
  Inherits BrowserField

#Region "Private Properties"
  ''' <summary>
  ''' Replaced in the constructor. A caller that passes no features gets an empty ParamArray, not
  ''' Nothing.
  ''' </summary>
  Private ReadOnly Property RequiredDatasourceFeatures As Persistency.Entities.DatasourceFeature() = New Persistency.Entities.DatasourceFeature() {}
#End Region

#Region "Constructors"
  ''' <summary>Creates a new instance.</summary>
  ''' <param name="pTitle">Sets field title.</param>
  ''' <param name="pRequiredDatasourceFeatures">Provides object list source. See <see cref="Persistency.Entities.DatasourceFeature"/> for more information.</param>
  ''' <remarks>The list will contain all fields of all datasources supporting the requested features. Datasources not supporting the requested features, will not be a part of the list.</remarks>
  Friend Sub New(pTitle As String,
                 ByVal ParamArray pRequiredDatasourceFeatures As Persistency.Entities.DatasourceFeature())
    MyBase.New(pTitle, "[@Core.Ui.DatasourceFieldField.BrowseButton.Tooltip@]")
    _RequiredDatasourceFeatures = pRequiredDatasourceFeatures
  End Sub
#End Region

#Region "Public Overrides"
  ''' <summary>Overrides method of <see cref="BrowserField"/>. Creates the popup pick list.</summary>
  Protected Overrides Function CreateBrowserWindow() As Window
    ' The feature filter goes to the browser window as given. This field does not filter the list
    ' itself.
    Return BrowserSheet.CreateDatasourceFieldBrowserWindow(RequiredDatasourceFeatures, AddressOf BrowserWindow_Closed)
  End Function

  Protected Overrides Function GetCaption() As String
    ' A dash is shown while no value has been picked.
    If Value Is Nothing Then
      Return "-"
    Else
      ' Value must be a DatasourceFieldReference, otherwise CType throws. The caption reads as the
      ' datasource name, a colon, then the field name.
      With CType(Value, Persistency.Entities.DatasourceFieldReference)
        Return .Datasource.Name & ": " & .FieldName
      End With
    End If
  End Function
#End Region

End Class
End Namespace
