' Lets the user pick a user or a user group, and chooses which browser window to open from
' AllowUser and AllowUserGroup. When both are allowed, a type chooser opens first, and its close
' handler then opens the matching user or user group browser; every pick ends in
' BrowserWindow_Closed. The caption shows the entity's localized type name followed by its name.
Namespace Ui
  Friend Class UserContainerField
    Inherits BrowserField

#Region "Properties"
    Friend Property AllowUser As Boolean = True
    Friend Property AllowUserGroup As Boolean = True
#End Region

#Region "Constructors"
    Friend Sub New(pTitle As String)
      MyBase.New(pTitle, "[@Core.Ui.UserContainerField.BrowseButton.Tooltip@]")
    End Sub
#End Region

#Region "Protected methods"
    Protected Overrides Function CreateBrowserWindow() As Window
      ' If both flags are False, no window can be offered, so opening the browser throws.
      If Me.AllowUser AndAlso Me.AllowUserGroup Then
        Return BrowserSheet.CreateUserContainerTypeBrowserWindow(AddressOf Me.TypeBrowserWindow_Closed)
      ElseIf Me.AllowUser Then
        Return BrowserSheet.CreateUserBrowserWindow(AddressOf Me.BrowserWindow_Closed)
      ElseIf Me.AllowUserGroup Then
        Return BrowserSheet.CreateUserGroupBrowserWindow(AddressOf Me.BrowserWindow_Closed)
      Else
        Throw New Exception("A user container field has to allow at least one user container type.")
      End If
    End Function

    Protected Overrides Function GetCaption() As String
      ' An empty value shows "-"; otherwise the caption is the localized singular type name, a
      ' colon and the entity name.
      If Me.Value Is Nothing Then Return "-"
      Dim lUserContainer As Persistency.Entities.UserContainer = Me.Value
      Return Localization.LocalizationSupporter.GetEntityTypeSingularName(lUserContainer.GetType()).GetLocalizedText & ": " + lUserContainer.GetName()
    End Function
#End Region

#Region "Private methods"
    ''' <summary>
    ''' The chooser's result Tag holds the chosen entity type. A cancelled chooser, or any other
    ''' Tag, opens no browser.
    ''' </summary>
    Private Sub TypeBrowserWindow_Closed(pResult As Window.WindowResult)
      If pResult.HasBeenCancelled Then Exit Sub
      Select Case pResult.Tag
        Case GetType(Persistency.Entities.User)
          Me.Page.DisplayWindow(BrowserSheet.CreateUserBrowserWindow(AddressOf Me.BrowserWindow_Closed))
        Case GetType(Persistency.Entities.UserGroup)
          Me.Page.DisplayWindow(BrowserSheet.CreateUserGroupBrowserWindow(AddressOf Me.BrowserWindow_Closed))
      End Select
    End Sub
#End Region

  End Class
End Namespace
