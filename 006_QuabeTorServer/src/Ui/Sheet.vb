' Builds a tabbed sheet control: a header holding a symbol, a title and action buttons, a centered
' bar of page buttons, and a set of pages. Adding a SheetPage to Pages creates a matching button
' at the same position, and the page and button point at each other through their Tag properties.
' Clicking that button finds it by key and sets SelectedPage, which hides every page and then
' shows the chosen one. Header button clicks are relayed as HeaderButtonClicked and reach the
' overridable Sheet_HeaderButtonClicked hook. Derived sheets supply a type name for the CSS class
' names, plus title and header button styling.
Imports QuabeTor.Server.Services
Imports QuabeTor.Server.Web

Namespace Ui
Friend MustInherit Class Sheet
  Inherits Control

#Region "Special Sheet Components"
  ''' <summary>
  ''' The header's child tree is a title bar container holding a title container (Symbol first,
  ''' Label last) and a button container last. The accessors below find each part by First or Last
  ''' position, so the constructor's add order is what makes them work.
  ''' </summary>
  Private Class SheetHeader
    Inherits Control

#Region "Components"
    Private _Buttons As ComponentCollection(Of Button) = Nothing
#End Region
#Region "Component Accessors"
    ''' <summary>
    ''' This resolves through the parent chain, so it yields the sheet only after the header has
    ''' been attached to it. That is why the constructor uses its pSheet argument instead.
    ''' </summary>
    Private ReadOnly Property Sheet As Sheet
      Get
        Return GetParent(Of Sheet)()
      End Get
    End Property
    Private ReadOnly Property TitleBarContainer As Container
      Get
        Return ChildComponents.First.CastAs(Of Container)
      End Get
    End Property
    Private ReadOnly Property TitleContainer As Container
      Get
        Return TitleBarContainer.ChildComponents.First.CastAs(Of Container)
      End Get
    End Property
    Friend ReadOnly Property Symbol As Symbol
      Get
        Return TitleContainer.ChildComponents.First.CastAs(Of Symbol)
      End Get
    End Property
    Private ReadOnly Property TextLabel As Label
      Get
        Return TitleContainer.ChildComponents.Last.CastAs(Of Label)
      End Get
    End Property
    Private ReadOnly Property ButtonContainer As Container
      Get
        Return TitleBarContainer.ChildComponents.Last.CastAs(Of Container)
      End Get
    End Property
#End Region
#Region "Public Properties"
    Friend Property Text As String
      Get
        Return TextLabel.Text
      End Get
      Set(value As String)
        TextLabel.Text = value
      End Set
    End Property
    Friend ReadOnly Property Buttons As ComponentCollection(Of Button)
      Get
        Return _Buttons
      End Get
    End Property
#End Region
#Region "Constructors"
    Friend Sub New(pSheet As Sheet, pSymbol As Symbol)
      '
      'Components
      '
      With ChildComponents
        .AddItems(New Container(ComponentLength.FromPercentage(100),
                                ComponentLength.FromAutomatic,
                                ControlStackDirection.Horizontal,
                                0,
                                ControlHorizontalAlignment.Left,
                                ControlVerticalAlignment.Center))
      End With
      With TitleBarContainer
        .Components.Add(New Container(ComponentLength.FromPercentage(100),
                                      ComponentLength.FromAutomatic,
                                      ControlStackDirection.Horizontal,
                                      0,
                                      ControlHorizontalAlignment.Left,
                                      ControlVerticalAlignment.Center))
        .Components.Add(New Container(ComponentLength.FromAutomatic,
                                      ComponentLength.FromAutomatic,
                                      ControlStackDirection.Horizontal,
                                      0,
                                      ControlHorizontalAlignment.Right,
                                      ControlVerticalAlignment.Center))
        ' These are overrides on the sheet under construction. This runs inside Sheet's
        ' constructor, so they execute before the derived class's constructor body.
        .CustomCssStyleProperties.AddRange(pSheet.GetTitleContainerStyleProperties)
      End With
      With TitleContainer
        .Components.AddItems(pSymbol, New Label)
        .StackSpacing = pSheet.GetTitleContainerStackSpacing
      End With
      With TextLabel
        .Width = ComponentLength.FromPercentage(100)
      End With
      '
      'Controls
      '
      _Buttons = New ComponentCollection(Of Button)(ButtonContainer.Components)
      ' Buttons wraps the right-hand container, so every header button added through it gets the
      ' sheet's header button styling from Buttons_ItemAdded.
      AddHandler Buttons.ItemAdded, AddressOf Buttons_ItemAdded
    End Sub
#End Region
#Region "Workers"
    Protected Overrides Function GetBoxCssClassName() As String
      ' For a type name of "X" this gives "Base_Sheet_X_Header". It reads Sheet, so the header
      ' must already be attached.
      Return "Base_Sheet_" & Sheet.GetBaseSheetTypeName & "_Header"
    End Function
    Friend Overrides Function GetBoxWidth() As ComponentLength
      Return ComponentLength.FromPercentage(100)
    End Function
    Friend Overrides Function GetBoxHeight() As ComponentLength
      Return ComponentLength.FromAutomatic
    End Function
    Friend Overrides Function GetBoxStackDirection() As ControlStackDirection
      Return ControlStackDirection.Vertical
    End Function
#End Region
#Region "Event Handlers"
    ''' <summary>
    ''' The sheet is looked up through the parent chain, so buttons must be added after the header
    ''' is attached. Sheet's constructor attaches it right after creating it.
    ''' </summary>
    Private Sub Buttons_ItemAdded(pItem As Button)
      pItem.CustomCssStyleProperties.AddRange(Sheet.GetHeaderButtonStyleProperties)
    End Sub
#End Region
  End Class
#End Region
#Region "Special Sheet Components"
  ''' <summary>
  ''' Each page keeps its stack direction and vertical scrolling in ComponentScalarProperty fields,
  ''' which default to vertical and automatic. GetBoxStackDirection and GetBoxVerticalScrollingType
  ''' feed those values back into layout.
  ''' </summary>
  Friend Class SheetPage
    Inherits Control

#Region "SheetPage Components"
    Private ReadOnly m_StackDirection As New ComponentScalarProperty(Of ControlStackDirection)(Me, ControlStackDirection.Vertical)
    Private ReadOnly m_VerticalScrollingType As New ComponentScalarProperty(Of ControlScrollingType)(Me, ControlScrollingType.Automatic)
#End Region
#Region "Component Accessors"
    Private ReadOnly Property Sheet As Sheet
      Get
        Return GetParent(Of Sheet)()
      End Get
    End Property
#End Region
#Region "Properties"
    Friend Property StackDirection As ControlStackDirection
      Get
        Return m_StackDirection.Value
      End Get
      Set(value As ControlStackDirection)
        m_StackDirection.Value = value
      End Set
    End Property
    Friend Property VerticalScrollingType As ControlScrollingType
      Get
        Return m_VerticalScrollingType.Value
      End Get
      Set(value As ControlScrollingType)
        m_VerticalScrollingType.Value = value
      End Set
    End Property
#End Region
#Region "Public Properties"
    Private _Title As String = String.Empty
    ''' <summary>
    ''' Components exposes the page's own children, so content added here is placed inside the page.
    ''' </summary>
    Private _Components As New ComponentCollection(Of Component)(ChildComponents)
    Friend ReadOnly Property Title As String
      Get
        Return _Title
      End Get
    End Property
    Friend ReadOnly Property Components As ComponentCollection(Of Component)
      Get
        Return _Components
      End Get
    End Property
#End Region
#Region "Constructors"
    Friend Sub New(pTitle As String)
      ' The title is localized once here through the current request's language dictionary, so
      ' creating a page needs a request context. The stored localized text is what the page button
      ' shows and measures.
      _Title = ServiceRequestContext.LanguageDictionary.Localize(pTitle)
      ' Pages start hidden; only SelectedPage makes one visible.
      Visible = False
    End Sub
#End Region
#Region "Workers"
    Protected Overrides Function GetBoxCssClassName() As String
      Return "Base_Sheet_" & Sheet.GetBaseSheetTypeName & "_SheetPage"
    End Function
    Friend Overrides Function GetBoxWidth() As ComponentLength
      Return ComponentLength.FromPercentage(100)
    End Function
    Friend Overrides Function GetBoxHeight() As ComponentLength
      Return ComponentLength.FromPercentage(100)
    End Function
    Friend Overrides Function GetBoxStackDirection() As ControlStackDirection
      Return Me.StackDirection
    End Function
    Protected Overrides Function GetBoxStackSpacing() As Double
      Return 10
    End Function
    Protected Overrides Function GetBoxHorizontalAlignment() As ControlHorizontalAlignment
      Return ControlHorizontalAlignment.Center
    End Function
    Protected Overrides Function GetBoxVerticalAlignment() As ControlVerticalAlignment
      Return ControlVerticalAlignment.Top
    End Function
    Protected Overrides Function GetBoxVerticalScrollingType() As ControlScrollingType
      Return Me.VerticalScrollingType
    End Function
#End Region
  End Class
#End Region

#Region "Components"
  ''' <summary>
  ''' This starts as Nothing, so no page is visible until SelectedPage is set.
  ''' </summary>
  Private m_SelectedPage As New ComponentScalarProperty(Of SheetPage)(Me, Nothing)
  Private _Pages As New ComponentCollection(Of SheetPage)(ChildComponents)
  Private _PageButtonContainer As New Container(ComponentLength.FromPercentage(100),
                                                ComponentLength.FromAutomatic,
                                                ControlStackDirection.Horizontal,
                                                15,
                                                ControlHorizontalAlignment.Center,
                                                ControlVerticalAlignment.Center)
  ''' <summary>
  ''' Field initializers run in declaration order, so _PageButtonContainer must stay above this line
  ''' for PageButtonContainer to be non-null here.
  ''' </summary>
  Private _PageButtons As New ComponentCollection(Of Button)(PageButtonContainer.Components)
#End Region
#Region "Component Accessors"
  Private ReadOnly Property Header As SheetHeader
    Get
      ' The header is the first child because the constructor adds it before the page button bar
      ' and before any page.
      Return ChildComponents.First.CastAs(Of SheetHeader)()
    End Get
  End Property
  Protected ReadOnly Property Pages As ComponentCollection(Of SheetPage)
    Get
      Return _Pages
    End Get
  End Property
  Protected ReadOnly Property PageButtonContainer As Container
    Get
      Return _PageButtonContainer
    End Get
  End Property
  Private ReadOnly Property PageButtons As ComponentCollection(Of Button)
    Get
      Return _PageButtons
    End Get
  End Property
#End Region
#Region "Public Properties"
  Friend ReadOnly Property Symbol As Symbol
    Get
      Return Header.Symbol
    End Get
  End Property
  Friend Property Title As String
    Get
      Return Header.Text
    End Get
    Set(value As String)
      Header.Text = value
    End Set
  End Property
  Friend ReadOnly Property HeaderButtons As ComponentCollection(Of Button)
    Get
      Return Header.Buttons
    End Get
  End Property
  Friend Property SelectedPage As SheetPage
    Get
      Return m_SelectedPage.Value
    End Get
    Set(value As SheetPage)
      '
      'Make all pages invisible
      '
      For Each lPage In Pages
        lPage.Visible = False
      Next
      '
      'Reset button style
      '
      For Each lPageButton In PageButtons
        With lPageButton
          .Enabled = True
          .CustomCssClassName = "Base_Sheet_SheetPageButton_Normal"
        End With
      Next
      '
      'Set the new selected page
      '
      m_SelectedPage.Value = value
      ' Setting Nothing leaves every page hidden and every page button enabled. A non-null value
      ' must be a page that was added to Pages, because its Tag must hold the button
      ' Pages_ItemAdded created for it. That button is disabled so the current tab can't be
      ' clicked again.
      If Not value Is Nothing Then
        SelectedPage.Visible = True
        With CType(SelectedPage.Tag, Button)
          .Enabled = False
          .CustomCssClassName = "Base_Sheet_SheetPageButton_Selected"
        End With
      End If

    End Set
  End Property
#End Region
#Region "Events"
  Friend Event HeaderButtonClicked(pSender As String)
#End Region
#Region "Constructors"
  Friend Sub New(pSymbol As Symbol, pTitle As String)
    ' The header goes first and the page button bar second; Header's First lookup depends on this
    ' order.
    ChildComponents.AddItems(New SheetHeader(Me, pSymbol), PageButtonContainer)
    Header.Text = pTitle
    ' The handlers are attached here, so pages and header buttons that derived constructors or
    ' later callers add get their buttons and click wiring.
    AddHandler Pages.ItemAdded, AddressOf Pages_ItemAdded
    AddHandler Pages.ItemRemoved, AddressOf Pages_ItemRemoved
    AddHandler HeaderButtons.ItemAdded, AddressOf HeaderButtons_ItemAdded
    AddHandler HeaderButtons.ItemRemoved, AddressOf HeaderButtons_ItemRemoved
    ' The sheet subscribes to its own event, so overriding Sheet_HeaderButtonClicked is enough for
    ' a derived sheet to react to header buttons.
    AddHandler Me.HeaderButtonClicked, AddressOf Sheet_HeaderButtonClicked
  End Sub
#End Region
#Region "Abstract Members"
  ''' <summary>
  ''' GetBaseSheetTypeName goes into the CSS class names of the header and pages. The other three
  ''' are read only when the header is built or a header button is added.
  ''' </summary>
  Protected MustOverride Function GetBaseSheetTypeName() As String
  Protected MustOverride Function GetTitleContainerStyleProperties() As CssStylePropertyCollection
  Protected MustOverride Function GetTitleContainerStackSpacing() As Double
  Protected MustOverride Function GetHeaderButtonStyleProperties() As CssStylePropertyCollection
#End Region
#Region "Workers"
  Protected Overrides Function GetBoxCustomHtmlAttributes() As IEnumerable(Of HtmlAttribute)
    Dim lAttributes As New List(Of HtmlAttribute)
    lAttributes.AddRange(MyBase.GetBoxCustomHtmlAttributes)
    ' This appends the sheet's Id as data-viewstatecontextid to whatever attributes the base class
    ' emits.
    lAttributes.Add(New HtmlAttribute("data-viewstatecontextid", Id.ToString))
    Return lAttributes
  End Function
  Friend Overrides Function GetBoxWidth() As ComponentLength
    Return ComponentLength.FromPercentage(100)
  End Function
  Friend Overrides Function GetBoxHeight() As ComponentLength
    Return ComponentLength.FromPercentage(100)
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
  Protected Overrides Function GetChildComponents() As IEnumerable(Of Component)
    ' Children are reported in display order: header, page button bar, then the pages in
    ' collection order.
    Dim lList As New List(Of Component)
    lList.Add(Header)
    lList.Add(PageButtonContainer)
    lList.AddRange(Pages)
    Return lList
  End Function
  ''' <summary>
  ''' This is an empty hook for derived sheets. pSender is the string the clicked header button
  ''' passed to its Clicked event.
  ''' </summary>
  Protected Overridable Sub Sheet_HeaderButtonClicked(pSender As String)

  End Sub
  Private Sub HeaderButton_Clicked(pSender As String)
    RaiseEvent HeaderButtonClicked(pSender)
  End Sub
  Private Sub PageButton_Clicked(pSender As String)
    ' Each page button carries its page's Id as its Key, so the matching button's Tag is the page
    ' to show. A key that matches no button selects nothing.
    For Each lPageButton In PageButtons
      If lPageButton.Key = pSender Then
        SelectedPage = CType(lPageButton.Tag, SheetPage)
        Exit For
      End If
    Next
  End Sub
#End Region
#Region "Collection Event Handlers"
  Private Sub HeaderButtons_ItemAdded(pItem As Button)
    AddHandler pItem.Clicked, AddressOf HeaderButton_Clicked
  End Sub
  Private Sub HeaderButtons_ItemRemoved(pItem As Button)
    RemoveHandler pItem.Clicked, AddressOf HeaderButton_Clicked
  End Sub
  Private Sub Pages_ItemAdded(pItem As SheetPage)
    Dim lButton As Button = Nothing
    lButton = New Button(pItem.Title, String.Empty)
    With lButton
      .CustomCssClassName = "Base_Sheet_SheetPageButton_Normal"
      .HorizontalAlignment = ControlHorizontalAlignment.Center
      .Height = ComponentLength.FromAbsolute(22)
      ' The button width is the pixel width of the upper-cased title, measured with GDI+ in 10
      ' point bold Tahoma. The Using block disposes the font after measuring.
      Using lFont As New Drawing.Font("Tahoma", 10, Drawing.FontStyle.Bold)
        .Width = ComponentLength.FromAbsolute(Rendering.GdiPlus.GdiPlusRenderer.MeasureText(pItem.Title.ToUpper, lFont).Width)
      End Using
      ' Tag and Key link the button to its page, and the page's Tag is set to the button below.
      ' This two-way link is what SelectedPage and PageButton_Clicked rely on.
      .Tag = pItem
      .Key = pItem.Id.ToString
      AddHandler .Clicked, AddressOf PageButton_Clicked
    End With
    ' Inserting at the page's index keeps button order equal to page order. For example, with
    ' pages A and B, a page C inserted at index 1 gets its button between A's and B's.
    PageButtons.Insert(Pages.IndexOf(pItem), lButton)
    pItem.Tag = lButton
  End Sub
  Private Sub Pages_ItemRemoved(pItem As SheetPage)
    ' The loop runs over a copy because the collection is changed inside it. Only the first button
    ' tagged with the removed page is taken out, and its click handler is detached.
    For Each lButton In PageButtons.ToList
      If lButton.Tag Is pItem Then
        PageButtons.Remove(lButton)
        RemoveHandler lButton.Clicked, AddressOf PageButton_Clicked
        Exit For
      End If
    Next
  End Sub
#End Region

End Class
End Namespace
