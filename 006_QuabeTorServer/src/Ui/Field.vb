Imports QuabeTor.Server.Web

Namespace Ui
''' <summary>Base class for screen fields.</summary>
''' <remarks>
''' <list>
''' <listheader>Control:</listheader>
''' <item>Box                                  </item>
''' <item>Container                            </item>
''' <item>Label - title                        </item>
''' <item>Container - buttons (max 3)          </item>
''' </list>
''' <list>
''' <listheader>Properties:</listheader>
''' <item>Title              (inherited)       </item>
''' <item>Enabled            (inherited)       </item>
''' <item>Buttons                              </item>
''' </list>
''' <list>
''' <listheader>Events:</listheader>
''' <item>-                  (inherited)       </item>
''' </list>
''' <list>
''' <listheader>Methods:</listheader>
''' <item>RemoveCustomButtons</item>
''' </list>
''' </remarks>
Friend MustInherit Class Field
  Inherits SizableControl

  ''' <summary>Overridable method. Determines the padding-top of the title label.</summary>
  ''' <returns>The padding-top (in pixels). Default is 7.</returns>
  Protected Overridable Function GetTitleLabelTopPadding() As Integer
    Return 7
  End Function

#Region "Public Events"
  Friend Event ButtonClicked(pSender As String)
  Protected Event EnabledChanged()
#End Region

#Region "Private Components"
  ''' <summary>
  ''' A field starts out enabled.
  ''' </summary>
  Private ReadOnly m_Enabled As New ComponentScalarProperty(Of Boolean)(Me, True)
#End Region

#Region "Private Properties"
  Private ReadOnly Property TitleLabel As New Label
  ''' <summary>
  ''' Set once in the constructor. Subclasses read their components from this array by position.
  ''' </summary>
  Protected ReadOnly Property FieldComponents As Component() = Nothing
  Protected ReadOnly Property ButtonContainer As New Container(ComponentLength.FromAutomatic,
                                                               ComponentLength.FromPercentage(100),
                                                               ControlStackDirection.Horizontal,
                                                               8,
                                                               ControlHorizontalAlignment.Left,
                                                               ControlVerticalAlignment.Top)
  ''' <summary>
  ''' Wraps the button container's component list. Adding or removing a button goes through the
  ''' handlers below, which keep the container's visibility up to date.
  ''' </summary>
  Friend ReadOnly Property Buttons As New ComponentCollection(Of Button)(ButtonContainer.Components)
#End Region

#Region "Friend Properties"
  Friend Property DisplayTitle As Boolean
    Get
      Return TitleLabel.Visible
    End Get
    Set(value As Boolean)
      TitleLabel.Visible = value
    End Set
  End Property
#End Region

#Region "Constructors"
  ''' <summary>Basic constructor.</summary>
  ''' <param name="pTitle">Title label.</param>
  ''' <param name="pFieldComponents">Main screen components.</param>
  Protected Sub New(pTitle As String,
                    ByVal ParamArray pFieldComponents() As Component)
    'Set child components
    With ChildComponents
      ' The children are the title, then the field components in the order given, then the button
      ' container. GetChildComponents must return the same order.
      .Add(TitleLabel)
      .AddRange(pFieldComponents)
      .Add(ButtonContainer)
    End With

    'Set properties
    Title = pTitle
    _FieldComponents = pFieldComponents

    'Set custom styling
    Width = ComponentLength.FromPercentage(100)
    Height = ComponentLength.FromAutomatic

    'Set default title
    With TitleLabel
      .Width = ComponentLength.FromAbsolute(150)
      .CustomCssClassName = "Base_Field_NormalTitle"
      ' This overridable call runs from the base constructor, before any derived constructor body.
      ' An override must not rely on the derived instance's own state.
      .CustomCssStyleProperties.Add(CssStylePaddingTopProperty.FromPixels(GetTitleLabelTopPadding))
    End With

    'Set button container
    With ButtonContainer
      ' Stays hidden until the first button is added.
      .Visible = False
      .CustomCssClassName = "Base_Field_ButtonContainer"
    End With

    'Set custom events
    AddHandler Buttons.ItemAdded, AddressOf Buttons_ItemAdded
    AddHandler Buttons.ItemRemoved, AddressOf Buttons_ItemRemoved
  End Sub
#End Region

#Region "Protected Overrides"
  ''' <summary>
  ''' Overrides method of <see cref="SizableControl"/>. 
  ''' Determines the child stack direction of this control.
  ''' </summary>
  ''' <returns>The child stack direction</returns>
  Friend Overrides Function GetBoxStackDirection() As ControlStackDirection
    Return ControlStackDirection.Horizontal
  End Function

  ''' <summary>
  ''' Overrides method of <see cref="SizableControl"/>. 
  ''' Determines the spacing between child components of this control.
  ''' </summary>
  ''' <returns>The spacing between the child components</returns>
  Protected Overrides Function GetBoxStackSpacing() As Double
    Return 8
  End Function

  ''' <summary>
  ''' Overrides method of <see cref="SizableControl"/>. 
  ''' Determines the horizontal child alignment of this control.
  ''' </summary>
  ''' <returns>The horizontal child alignment</returns>
  Protected Overrides Function GetBoxHorizontalAlignment() As ControlHorizontalAlignment
    Return ControlHorizontalAlignment.Left
  End Function

  ''' <summary>
  ''' Overrides method of <see cref="SizableControl"/>. 
  ''' Determines the vertical child alignment of this control.
  ''' </summary>
  ''' <returns>The vertical child alignment</returns>
  Protected Overrides Function GetBoxVerticalAlignment() As ControlVerticalAlignment
    Return ControlVerticalAlignment.Top
  End Function

  ''' <summary>
  ''' Must keep the same order as the children added in the constructor.
  ''' </summary>
  Protected Overrides Function GetChildComponents() As IEnumerable(Of Component)
    Dim vList As New List(Of Component) From {TitleLabel}
    vList.AddRange(FieldComponents)
    vList.Add(ButtonContainer)
    Return vList
  End Function

#End Region

#Region "Friend Methods"
  Friend Overridable Sub RemoveCustomButtons()
    Buttons.Clear()
  End Sub
#End Region

#Region "Friend Properties"
#Region "Title"
  Friend Property Title As String
    Get
      Return TitleLabel.Text
    End Get
    Set(value As String)
      TitleLabel.Text = value
      TitleLabel.Tooltip = value
    End Set
  End Property
#End Region
#Region "Enabled"
  Friend Overridable Property Enabled As Boolean
    Get
      Return m_Enabled.Value
    End Get
    Set(value As Boolean)
      m_Enabled.Value = value
      ' Only the title's CSS class changes here. The inputs and buttons are handled by the loop
      ' below.
      Select Case value
        Case True
          TitleLabel.CustomCssClassName = "Base_Field_NormalTitle"
        Case False
          TitleLabel.CustomCssClassName = "Base_Field_DisabledTitle"
      End Select
      ' Walks all descendant components, but only Input and Button children take the new state.
      ' EnabledChanged is raised after they are updated, even when the value did not change.
      For Each vComponent In GetAllChildComponents()
        If TypeOf vComponent Is Input Then vComponent.CastAs(Of Input).Enabled = value
        If TypeOf vComponent Is Button Then vComponent.CastAs(Of Button).Enabled = value
      Next
      RaiseEvent EnabledChanged()
    End Set
  End Property
#End Region
#End Region

#Region "Button Events"
  ''' <summary>
  ''' Every added button gets a 2 pixel top margin, and its Clicked event is forwarded as
  ''' ButtonClicked.
  ''' </summary>
  Private Sub Buttons_ItemAdded(pItem As Button)
    'Add custom style
    pItem.CustomCssStyleProperties.Add(CssStyleMarginTopProperty.FromPixels(2))

    'Add button event
    AddHandler pItem.Clicked, AddressOf Button_Clicked

    'Check if buttons available
    ButtonContainer.Visible = Buttons.Count > 0
  End Sub

  Private Sub Buttons_ItemRemoved(pItem As Button)
    'Remove button event
    RemoveHandler pItem.Clicked, AddressOf Button_Clicked

    'Check if buttons available
    ButtonContainer.Visible = Buttons.Count > 0
  End Sub

  ''' <summary>
  ''' Passes the sender string on unchanged, so a listener can tell which button was clicked.
  ''' </summary>
  Protected Sub Button_Clicked(pSender As String)
    RaiseEvent ButtonClicked(pSender)
  End Sub
#End Region

End Class
End Namespace
