Namespace Ui
''' <summary> Field with a popup pick list showing all object in the provided datasource.</summary>
''' <remarks>
''' <list>
''' <listheader>Control:</listheader>
''' <item>All controls in <see cref="BrowserField"/></item>
''' </list>
''' <list>
''' <listheader>Properties:</listheader>
''' <item>Selector</item>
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
Friend Class DatasourceObjectField
  Inherits BrowserField

#Region "Private Properties"
  ''' <summary>
  ''' Passed unchanged to the browser window, which decides what the list shows.
  ''' </summary>
  Private ReadOnly Property Selector As Data.DatasourceObjectSelector = Nothing
#End Region

#Region "Constructors"
  ''' <param name="pTitle">Sets field title.</param>
  ''' <param name="pSelector">Provides object list source. See <see cref="Data.DatasourceObjectSelector"/> for more information.</param>
  Friend Sub New(pTitle As String,
                 pSelector As Data.DatasourceObjectSelector)
    MyBase.New(pTitle, "[@Core.Ui.DatasourceObjectField.BrowseButton.Tooltip@]")
    _Selector = pSelector
  End Sub
#End Region

#Region "Public Overrides"
  Protected Overrides Function CreateBrowserWindow() As Window
    Return BrowserSheet.CreateDatasourceObjectBrowserWindow(Selector, AddressOf BrowserWindow_Closed)
  End Function

  Protected Overrides Function GetCaption() As String
    ' A dash is shown while no value has been picked.
    If Value Is Nothing Then
      Return "-"
    Else
      ' Value must be a DatasourceObjectReference, otherwise CType throws. The caption reads as
      ' the datasource name, a colon, then the object id.
      With CType(Value, Persistency.Entities.DatasourceObjectReference)
        Return .Datasource.Name & ": " & .ObjectId
      End With
    End If
  End Function
#End Region

End Class
End Namespace
