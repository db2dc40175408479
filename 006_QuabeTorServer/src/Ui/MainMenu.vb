' Builds a server-rendered side menu: a MainMenu control holding a header with the signed-in
' user's name and current workspace, any number of categories of clickable items, and a footer
' with a localized version caption. Items reach their owning MainMenu through GetParent to raise
' its ItemClicked and ItemSelected events and to walk every item across all categories, so
' selecting one item first clears all the others. Each nested control finds its labels, bar and
' button by their position in ChildComponents, so constructors must add children in the order the
' accessors expect.
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Services
Imports QuabeTor.Server.Web

Namespace Ui
  Friend Class MainMenu
    Inherits Control
#Region "Events"
    ''' <summary>
    ''' pSender carries the item's Key, not a control; it is raised on every button click, before
    ''' any selection happens.
    ''' </summary>
    Friend Event ItemClicked(ByVal pSender As String)
    ''' <summary>
    ''' Raised each time an item's IsSelected is set to True, even when that item was already
    ''' selected; deselecting raises nothing.
    ''' </summary>
    Friend Event ItemSelected(ByVal pSender As String)
#End Region
#Region "Component References"
    Private ReadOnly Property Header As MainMenuHeader
      Get
        ' First throws if no header exists; the constructor adds one, so the lookup succeeds from
        ' construction on.
        Return Enumerable.OfType(Of MainMenuHeader)(Me.ChildComponents).First
      End Get
    End Property
    ''' <summary>
    ''' Built on the same ChildComponents that hold the header and footer, so categories added here
    ''' become their siblings.
    ''' </summary>
    Friend ReadOnly Property Categories As ComponentCollection(Of MainMenuCategory) = New ComponentCollection(Of MainMenuCategory)(Me.ChildComponents)
    Private ReadOnly Property Footer As MainMenuFooter
      Get
        Return Enumerable.OfType(Of MainMenuFooter)(Me.ChildComponents).First
      End Get
    End Property
#End Region
    Friend Sub New()
      ' Header and footer are created up front so the Header and Footer lookups never run on an
      ' empty list.
      Me.ChildComponents.AddItems(New MainMenuHeader(), New MainMenuFooter())
    End Sub
#Region "Layout"
    Protected Overrides Function GetBoxCssClassName() As String
      Return "Base_MainMenu"
    End Function
    Friend Overrides Function GetBoxWidth() As ComponentLength
      ' The width comes from the hosting page's MenuWidth each time the box is measured.
      Return ComponentLength.FromAbsolute(Me.Page.MenuWidth)
    End Function
    Friend Overrides Function GetBoxHeight() As ComponentLength
      Return ComponentLength.FromPercentage(100.0)
    End Function
    Friend Overrides Function GetBoxStackDirection() As ControlStackDirection
      Return ControlStackDirection.Vertical
    End Function
    Protected Overrides Function GetBoxHorizontalAlignment() As ControlHorizontalAlignment
      Return ControlHorizontalAlignment.Center
    End Function
    Protected Overrides Function GetBoxVerticalAlignment() As ControlVerticalAlignment
      Return ControlVerticalAlignment.Top
    End Function
#End Region
#Region "Child Component Access"
    Protected Overrides Function GetChildComponents() As IEnumerable(Of Component)
      ' Rendering order is fixed here: header first, categories in collection order, footer last,
      ' whatever order they were added to ChildComponents.
      Dim lComponents As New List(Of Component) From {Me.Header}
      lComponents.AddRange(Me.Categories)
      lComponents.Add(Me.Footer)
      Return lComponents
    End Function
#End Region
#Region "Functions"
    ''' <summary>
    ''' The header reads the request context only in its constructor and here, so call this after
    ''' the user or workspace changes.
    ''' </summary>
    Friend Sub UpdateHeaderData()
      Me.Header.UpdateData()
    End Sub
    ''' <summary>
    ''' Flattens items category by category; nested MainMenuItem calls this private method to clear
    ''' selection across all categories.
    ''' </summary>
    Private Function GetAllItems() As IEnumerable(Of MainMenuItem)
      Dim lComponents As New List(Of MainMenuItem)
      For Each lCategory In Me.Categories
        lComponents.AddRange(lCategory.Items)
      Next
      Return lComponents
    End Function
    ''' <summary>
    ''' Returns the first match in category order, so a duplicated key yields the earlier item;
    ''' returns Nothing when no key matches.
    ''' </summary>
    Friend Function GetItemByKey(ByVal pKey As String) As MainMenuItem
      For Each lItem In Me.GetAllItems()
        If lItem.Key = pKey Then
          Return lItem
        End If
      Next
      Return Nothing
    End Function
#End Region
#Region "Events"
    ''' <summary>
    ''' Events can only be raised inside the declaring class, so nested items call these wrappers
    ''' through GetParent.
    ''' </summary>
    Private Sub RaiseItemClickedEvent(ByVal pSender As String)
      RaiseEvent ItemClicked(pSender)
    End Sub
    Private Sub RaiseItemSelectedEvent(ByVal pSender As String)
      RaiseEvent ItemSelected(pSender)
    End Sub
#End Region
#Region "Controls"
    Friend Class MainMenuHeader
      Inherits Control
#Region "Component References"
      Private ReadOnly Property UsernameLabel As Label
        Get
          ' Index 1 relies on the constructor's order: symbol at 0, username label at 1, workspace
          ' label last at 2.
          Return Me.ChildComponents(1).CastAs(Of Label)
        End Get
      End Property
      Private ReadOnly Property WorkspaceNameLabel As Label
        Get
          Return Me.ChildComponents.Last.CastAs(Of Label)
        End Get
      End Property
#End Region
      Friend Sub New()
        ' The order here is what UsernameLabel (index 1) and WorkspaceNameLabel (last) depend on.
        Me.ChildComponents.AddItems(Symbol.UserProfile, New Label, New Label)
        Me.UsernameLabel.CustomCssClassName = "Base_MainMenu_Header_UsernameLabel"
        Me.WorkspaceNameLabel.CustomCssClassName = "Base_MainMenu_Header_WorkspaceNameLabel"
        Me.UpdateData()
      End Sub
#Region "Layout"
      Protected Overrides Function GetBoxCssClassName() As String
        Return "Base_MainMenu_Header"
      End Function
      Friend Overrides Function GetBoxWidth() As ComponentLength
        Return ComponentLength.FromPercentage(100.0)
      End Function
      Friend Overrides Function GetBoxHeight() As ComponentLength
        Return ComponentLength.FromAutomatic()
      End Function
      Friend Overrides Function GetBoxStackDirection() As ControlStackDirection
        Return ControlStackDirection.Vertical
      End Function
      Protected Overrides Function GetBoxHorizontalAlignment() As ControlHorizontalAlignment
        Return ControlHorizontalAlignment.Center
      End Function
      Protected Overrides Function GetBoxVerticalAlignment() As ControlVerticalAlignment
        Return ControlVerticalAlignment.Top
      End Function
#End Region
#Region "Functions"
      Friend Sub UpdateData()
        ' With no signed-in user both labels keep whatever text they already had.
        If ServiceRequestContext.User IsNot Nothing Then
          Me.UsernameLabel.Text = ServiceRequestContext.User.Name
          ' Shows "-" when the session has no current workspace.
          Me.WorkspaceNameLabel.Text = If(UiServiceRequestContext.Session.CurrentWorkspace Is Nothing, "-", UiServiceRequestContext.Session.CurrentWorkspace.Name)
        End If
      End Sub
#End Region
    End Class
    Friend Class MainMenuCategory
      Inherits Control
#Region "Locals"
      ''' <summary>
      ''' Held in a field so the same label can be added as child 0 in the constructor and reached
      ''' afterwards; items follow it.
      ''' </summary>
      Private ReadOnly _CaptionLabel As New Label
#End Region
#Region "Component References"
      Private ReadOnly Property CaptionLabel As Label
        Get
          Return _CaptionLabel
        End Get
      End Property
      ''' <summary>
      ''' Built on the category's ChildComponents, which also contain the caption label.
      ''' </summary>
      Friend ReadOnly Property Items As ComponentCollection(Of MainMenuItem) = New ComponentCollection(Of MainMenuItem)(Me.ChildComponents)
#End Region
#Region "Properties"
      Friend Property Caption As String
        Get
          Return Me.CaptionLabel.Text
        End Get
        Set(ByVal pValue As String)
          Me.CaptionLabel.Text = pValue
        End Set
      End Property
#End Region
      Friend Sub New(ByVal pCaption As String)
        ' The caption is added before any items so it renders above them.
        Me.ChildComponents.Add(Me.CaptionLabel)
        Me.CaptionLabel.CustomCssClassName = "Base_MainMenu_Category_CaptionLabel"
        Me.Caption = pCaption
      End Sub
#Region "Layout"
      Friend Overrides Function GetBoxWidth() As ComponentLength
        Return ComponentLength.FromPercentage(100.0)
      End Function
      Friend Overrides Function GetBoxHeight() As ComponentLength
        Return ComponentLength.FromAutomatic()
      End Function
      Friend Overrides Function GetBoxStackDirection() As ControlStackDirection
        Return ControlStackDirection.Vertical
      End Function
      Protected Overrides Function GetBoxHorizontalAlignment() As ControlHorizontalAlignment
        Return ControlHorizontalAlignment.Left
      End Function
      Protected Overrides Function GetBoxVerticalAlignment() As ControlVerticalAlignment
        Return ControlVerticalAlignment.Top
      End Function
#End Region
    End Class
    Friend Class MainMenuItem
      Inherits Control
#Region "Locals"
      ''' <summary>
      ''' Backing state for IsSelected; the setter keeps it in step with the bar's visibility and
      ''' the button's CSS class.
      ''' </summary>
      Private m_IsSelected As Boolean = False
#End Region
#Region "Component References"
      Private ReadOnly Property SelectionBar As Block
        Get
          ' The selection bar is the first child and the button the last, as added in the
          ' constructor.
          Return Me.ChildComponents.First
        End Get
      End Property
      Friend Property Button As Button
        Get
          Return Me.ChildComponents.Last
        End Get
        Set(ByVal pValue As Button)
          ' Index 1 is the button slot; with two children it is the same element the getter reads
          ' as Last.
          Me.ChildComponents(1) = pValue
        End Set
      End Property
      Friend ReadOnly Property Symbol As Symbol
        Get
          Return Me.Button.Symbol
        End Get
      End Property
      Friend Property Caption As String
        Get
          Return Me.Button.Caption
        End Get
        Set(ByVal pValue As String)
          Me.Button.Caption = pValue
        End Set
      End Property
#End Region
#Region "Properties"
      Friend ReadOnly Property Key As String = String.Empty
      Friend Property SelectOnClick As Boolean = True
      ''' <summary>
      ''' Example: with item A selected, setting B.IsSelected = True walks every item, sets A to
      ''' False (bar hidden, normal class), then marks B, shows its bar and raises
      ''' ItemSelected("B"). The item must already sit under a MainMenu for GetParent to find the
      ''' owner.
      ''' </summary>
      Friend Property IsSelected As Boolean
        Get
          Return Me.m_IsSelected
        End Get
        Set(ByVal pValue As Boolean)
          If pValue Then
            ' Unselect previously selected items
            For Each lItem In Me.GetParent(Of MainMenu)().GetAllItems()
              If lItem.IsSelected Then
                lItem.IsSelected = False
              End If
            Next
            ' Select current item
            Me.m_IsSelected = True
            Me.SelectionBar.Visible = True
            Me.Button.CustomCssClassName = "Base_MainMenu_Item_Selected_Button"
            ' Raise ItemSelected event
            Me.GetParent(Of MainMenu).RaiseItemSelectedEvent(Me.Key)
          Else
            Me.m_IsSelected = False
            Me.SelectionBar.Visible = False
            Me.Button.CustomCssClassName = "Base_MainMenu_Item_Normal_Button"
          End If
        End Set
      End Property
#End Region
      Friend Sub New(ByVal pKey As String, ByVal pSymbol As Symbol, ByVal pCaption As String)
        ' The bar is 3 units wide and full height; with horizontal stacking it sits left of the
        ' full-width button.
        Me.ChildComponents.AddItems(New Block(ComponentLength.FromAbsolute(3.0), ComponentLength.FromPercentage(100.0)), New Button(pSymbol, pCaption, String.Empty))
        Me.SelectionBar.Visible = False
        Me.SelectionBar.CustomCssClassName = "Base_MainMenu_Item_Selected_SelectionBar"
        Me.Button.Width = ComponentLength.FromPercentage(100.0)
        Me.Button.Height = ComponentLength.FromAutomatic()
        Me.Button.SymbolWidth = CssStyleWidthProperty.FromPixels(19.0)
        Me.Button.CustomCssClassName = "Base_MainMenu_Item_Normal_Button"
        ' Key is read-only, so it is set through its backing field.
        Me._Key = pKey
        ' Clicks on the button built above reach Button_Clicked.
        AddHandler Me.Button.Clicked, AddressOf Button_Clicked
      End Sub
#Region "Layout"
      Friend Overrides Function GetBoxWidth() As ComponentLength
        Return ComponentLength.FromPercentage(100.0)
      End Function
      Friend Overrides Function GetBoxHeight() As ComponentLength
        Return ComponentLength.FromAutomatic()
      End Function
      Friend Overrides Function GetBoxStackDirection() As ControlStackDirection
        Return ControlStackDirection.Horizontal
      End Function
      Protected Overrides Function GetBoxHorizontalAlignment() As ControlHorizontalAlignment
        Return ControlHorizontalAlignment.Left
      End Function
      Protected Overrides Function GetBoxVerticalAlignment() As ControlVerticalAlignment
        Return ControlVerticalAlignment.Center
      End Function
#End Region
#Region "Event Handlers"
      Private Sub Button_Clicked()
        ' ItemClicked is raised before selection, so its handlers run before ItemSelected; with
        ' SelectOnClick False only ItemClicked fires.
        Me.GetParent(Of MainMenu).RaiseItemClickedEvent(Me.Key)
        If Me.SelectOnClick Then
          Me.IsSelected = True
        End If
      End Sub
#End Region
    End Class
    Friend Class MainMenuFooter
      Inherits Control
#Region "Component References"
      Private ReadOnly Property VersionLabel As Label
        Get
          Return Me.ChildComponents.First.CastAs(Of Label)
        End Get
      End Property
#End Region
      Friend Sub New()
        Me.ChildComponents.Add(New Label)
        ' Localizes the footer caption key, passing the runtime version caption as its argument.
        Me.VersionLabel.Text = ServiceRequestContext.LanguageDictionary.Localize("[@Core.Ui.MainMenu.Footer.Caption@]", RuntimeContext.VersionCaption)
      End Sub
#Region "Layout"
      Protected Overrides Function GetBoxCssClassName() As String
        Return "Base_MainMenu_Footer"
      End Function
      Friend Overrides Function GetBoxWidth() As ComponentLength
        Return ComponentLength.FromPercentage(100.0)
      End Function
      Friend Overrides Function GetBoxHeight() As ComponentLength
        ' Full height with bottom alignment puts the version label at the bottom of the footer's
        ' box.
        Return ComponentLength.FromPercentage(100.0)
      End Function
      Friend Overrides Function GetBoxStackDirection() As ControlStackDirection
        Return ControlStackDirection.Vertical
      End Function
      Protected Overrides Function GetBoxHorizontalAlignment() As ControlHorizontalAlignment
        Return ControlHorizontalAlignment.Center
      End Function
      Protected Overrides Function GetBoxVerticalAlignment() As ControlVerticalAlignment
        Return ControlVerticalAlignment.Bottom
      End Function
#End Region
    End Class
#End Region
  End Class
End Namespace
