Namespace Ui
''' <summary>Field with a popup pick list.</summary>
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
Friend Class ValueField
  Inherits BrowserField

#Region "Private Properties"
  ''' <summary>
  ''' Kept as given and enumerated again each time the pick list opens.
  ''' </summary>
  Private ReadOnly Property Values As IEnumerable(Of Object) = Nothing
#End Region

#Region "Constructors"
  Friend Sub New(pTitle As String,
                 pValues As IEnumerable(Of Object))
    MyBase.New(pTitle, "[@Core.Ui.ValueField.BrowseButton.Tooltip@]")
    _Values = pValues
  End Sub
#End Region

#Region "Public Overrides"
  Protected Overrides Function CreateBrowserWindow() As Window
    Dim vItemList As New List(Of BrowserSheet.SingleColumnItem)
    For Each vValue In Values
      ' Each item gets a new Guid key every time the list is built, so keys differ between
      ' openings. The text is ToString of the value, so entries must not be Nothing.
      vItemList.Add(New BrowserSheet.TextItem(Guid.NewGuid.ToString, vValue, vValue.ToString))
    Next
    Return BrowserSheet.CreateBrowserWindow(vItemList, AddressOf BrowserWindow_Closed)
  End Function

  Protected Overrides Function GetCaption() As String
    ' A dash is shown while no value has been picked.
    If Value Is Nothing Then
      Return "-"
    Else
      Return Value.ToString
    End If
  End Function
#End Region

End Class
End Namespace
