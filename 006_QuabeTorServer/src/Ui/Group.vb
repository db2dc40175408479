' Builds a titled panel that can optionally collapse, made of two child containers: a horizontal
' header holding a title label with expand and collapse buttons, and a vertical content container
' for the caller's components. The private accessors find these parts by their position in the
' child lists, so the constructor's order of adding them must be kept. Title decides whether the
' header shows and which CSS class the content uses. IsCollapsable and IsExpanded together set the
' visibility of the buttons and the content, and a collapsed group reports an automatic box
' height.
Namespace Ui

  Friend Class Group
    Inherits SizableControl

    'Components
    Private ReadOnly Property HeaderContainer As Container
      Get
        ' The constructor adds exactly two children, so First is the header and Last is the
        ' content container.
        Return Me.ChildComponents.First.CastAs(Of Container)()
      End Get
    End Property
    Private ReadOnly Property TitleLabel As Label
      Get
        Return Me.HeaderContainer.ChildComponents.First.CastAs(Of Label)
      End Get
    End Property
    Private ReadOnly Property ExpandButton As Button
      Get
        ' Header children are added as label, expand button, collapse button, so index 1 is the
        ' expand button and Last is the collapse button.
        Return Me.HeaderContainer.ChildComponents(1).CastAs(Of Button)
      End Get
    End Property
    Private ReadOnly Property CollapseButton As Button
      Get
        Return Me.HeaderContainer.ChildComponents.Last.CastAs(Of Button)
      End Get
    End Property

    Private ReadOnly Property ContentContainer As Container
      Get
        Return Me.ChildComponents.Last.CastAs(Of Container)()
      End Get
    End Property

    Friend Property StackSpacing As Double
      Get
        Return Me.ContentContainer.StackSpacing
      End Get
      Set(pValue As Double)
        Me.ContentContainer.StackSpacing = pValue
      End Set
    End Property

    ''' <summary>
    ''' Starts True, so a new group counts as expanded before any setter runs.
    ''' </summary>
    Private ReadOnly m_IsExpanded As New ComponentScalarProperty(Of Boolean)(Me,
                                                                             True)
    Friend Property IsExpanded As Boolean
      Get
        Return Me.m_IsExpanded.Value
      End Get
      Set(pValue As Boolean)
        ' On a group that is not collapsable the whole assignment is ignored: setting False leaves
        ' the content visible and the stored value True.
        If Me.IsCollapsable Then
          If pValue Then
            Me.ExpandButton.Visible = False
            Me.CollapseButton.Visible = True
            Me.ContentContainer.Visible = True
          Else
            Me.ExpandButton.Visible = True
            Me.CollapseButton.Visible = False
            Me.ContentContainer.Visible = False
          End If
          Me.m_IsExpanded.Value = pValue
        End If
      End Set
    End Property


    Friend Property Title As String
      Get
        Return Me.TitleLabel.Text
      End Get
      Set(pValue As String)
        Me.TitleLabel.Text = pValue
        Me.TitleLabel.Tooltip = pValue

        ' An empty title hides the header, and the content then drops the indent class. For
        ' example, the parameterless constructor passes String.Empty, so its header starts hidden.
        Me.HeaderContainer.Visible = pValue <> String.Empty
        If Me.HeaderContainer.Visible Then
          Me.ContentContainer.CustomCssClassName = "Base_Group_ContentContainer_Indent"
        Else
          Me.ContentContainer.CustomCssClassName = "Base_Group_ContentContainer_Normal"
        End If
      End Set
    End Property
    ''' <summary>
    ''' Callers add items to the content container, not to ChildComponents, so the positional
    ''' accessors above keep finding the header and content.
    ''' </summary>
    Friend ReadOnly Property Components As ComponentCollection(Of Component)
      Get
        Return Me.ContentContainer.Components
      End Get
    End Property

    Private ReadOnly m_IsCollapsable As New ComponentScalarProperty(Of Boolean)(Me,
                                                                                False)
    Friend Property IsCollapsable As Boolean
      Get
        Return Me.m_IsCollapsable.Value
      End Get
      Set(pValue As Boolean)
        ' Stored before calling IsExpanded so that setter sees the new flag. When turning on, the
        ' call shows the collapse button and the content. When turning off, the setter does
        ' nothing, so the block below sets visibility and the value directly.
        Me.m_IsCollapsable.Value = pValue
        Me.IsExpanded = True
        If Not pValue Then
          Me.ExpandButton.Visible = False
          Me.CollapseButton.Visible = False
          Me.ContentContainer.Visible = True
          Me.m_IsExpanded.Value = True
        End If
      End Set
    End Property

    Friend Sub New(ByVal pTitle As String)
      MyBase.New()

      ' The header is added first and the content last; the First and Last accessors depend on
      ' this order.
      Me.ChildComponents.AddItems(New Component() {New Container(ComponentLength.FromPercentage(100),
                                                                  ComponentLength.FromAutomatic(),
                                                                  ControlStackDirection.Horizontal,
                                                                  0,
                                                                  ControlHorizontalAlignment.Left,
                                                                  ControlVerticalAlignment.Center),
                                                   New Container(ComponentLength.FromPercentage(100),
                                                                  ComponentLength.FromPercentage(100),
                                                                  ControlStackDirection.Vertical,
                                                                  0,
                                                                  ControlHorizontalAlignment.Left,
                                                                  ControlVerticalAlignment.Top)})

      With Me.HeaderContainer
        .CustomCssClassName = "Base_Group_HeaderContainer"
        .Components.AddItems(New Component() {New Label(),
                                              New Button(Symbol.ExpandDouble,
                                                         "[@Core.Ui.Group.ExpandButton.Tooltip@]"),
                                              New Button(Symbol.CollapseDouble,
                                                         "[@Core.Ui.Group.CollapseButton.Tooltip@]")})
      End With

      ' TitleLabel is only reachable after the header's children were added just above.
      With Me.TitleLabel
        .Width = ComponentLength.FromPercentage(100)
        .Height = ComponentLength.FromAutomatic()
        .CustomCssClassName = "Base_Group_TitleLabel"
      End With

      Me.ContentContainer.StackSpacing = 10
      ' Runs after the children exist because the Title setter reads TitleLabel, HeaderContainer
      ' and ContentContainer.
      Me.Title = pTitle
      Me.Width = ComponentLength.FromPercentage(100)
      Me.Height = ComponentLength.FromPercentage(100)
      ' Leaves the group expanded with both buttons hidden until a caller sets IsCollapsable to
      ' True.
      Me.IsCollapsable = False

      AddHandler Me.ExpandButton.Clicked,
                 AddressOf Me.ExpandButton_Clicked
      AddHandler Me.CollapseButton.Clicked,
                 AddressOf Me.CollapseButton_Clicked
    End Sub

    Friend Sub New()      'For the UI Designer
      Me.New(String.Empty)
    End Sub

    Protected Overrides Function GetBoxCssClassName() As String
      Return "Base_Group"
    End Function


    'Rendering methods
    Friend Overrides Function GetBoxHeight() As ComponentLength
      ' A collapsed group shrinks to its header by reporting an automatic height; otherwise the
      ' set Height is used, 100% by default.
      If Me.IsCollapsable AndAlso Not Me.IsExpanded Then
        Return ComponentLength.FromAutomatic()
      End If
      Return Me.Height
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

    'Button events
    Private Sub ExpandButton_Clicked(pSender As String)
      ' Goes through the setter so the button and content visibility stay in step with the stored
      ' value.
      Me.IsExpanded = True
    End Sub
    Private Sub CollapseButton_Clicked(pSender As String)
      Me.IsExpanded = False
    End Sub
  End Class

End Namespace
