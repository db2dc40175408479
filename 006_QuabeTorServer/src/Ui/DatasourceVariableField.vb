Namespace Ui
''' <summary> 
''' Field with a popup pick list showing all variables in the datasources with the required feature.
''' </summary>
''' <remarks>
''' <list>
''' <listheader>Control:</listheader>
''' <item>All controls in <see cref="BrowserField"/></item>
''' </list>
''' <list>
''' <listheader>Properties:</listheader>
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
Friend Class DatasourceVariableField
  Inherits BrowserField

#Region "Constructors"
  ''' <summary>Creates a new instance.</summary>
  ''' <param name="pTitle">Sets field title.</param>
  ''' <remarks>The list will contain all variables of all datasources supplying variables. Datasources not supplying variables, will not be a part of the list.</remarks>
  Friend Sub New(pTitle As String)
    ' No filter is passed. Which datasources appear is decided by the browser window.
    MyBase.New(pTitle, "[@Core.Ui.DatasourceVariableField.BrowseButton.Tooltip@]")
  End Sub
#End Region

#Region "Public Overrides"
  Protected Overrides Function CreateBrowserWindow() As Window
    Return BrowserSheet.CreateDatasourceVariableBrowserWindow(AddressOf BrowserWindow_Closed)
  End Function

  Protected Overrides Function GetCaption() As String
    ' A dash is shown while no value has been picked.
    If Value Is Nothing Then
      Return "-"
    Else
      ' Value must be a DatasourceVariableReference, otherwise CType throws. The caption reads as
      ' the datasource name, a colon, then the variable name.
      With CType(Value, Persistency.Entities.DatasourceVariableReference)
        Return .Datasource.Name & ": " & .VariableName
      End With
    End If
  End Function
#End Region

End Class
End Namespace
