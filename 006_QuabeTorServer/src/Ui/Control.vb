' Renders a UI component as an HTML element whose inline CSS is built from overridable "box" hooks
' (position, stacking, alignment, size, scrolling), then renders its children inside it with
' spacer divs between the visible ones. Children live in ChildComponents, and that list's events
' set each added or removed child's parent and record this control as updated in the current
' request context. Rendering checks that every child reported by GetChildComponents is in
' ChildComponents and has this control as its parent, so children must be added through that list
' before HTML is generated. The tree helpers walk GetChildComponents recursively, depth first.
Option Strict On
Option Explicit On
Option Infer Off

Imports QuabeTor.Server.Collections
Imports QuabeTor.Server.Services
Imports QuabeTor.Server.Web

Namespace Ui
    Friend MustInherit Class Control
        Inherits Component

        ''' <summary>
        ''' Holds extra attributes a caller attaches to the element. It is created with Me as owner,
        ''' exposed as an ObservableList through CustomHtmlAttributes, and copied ahead of the
        ''' built-in scroll attributes in GetBoxCustomHtmlAttributes.
        ''' </summary>
        Private ReadOnly m_CustomHtmlAttributes As New ComponentListProperty(Of HtmlAttribute)(Me)

        ''' <summary>
        ''' Each subclass must supply its width; GetBoxCssStyleProperties hands it to UiSupporter to
        ''' produce the size CSS, and does the same with GetBoxHeight.
        ''' </summary>
        Friend MustOverride Function GetBoxWidth() As ComponentLength

        Friend MustOverride Function GetBoxHeight() As ComponentLength

        ''' <summary>
        ''' Sealed at OuterHtml, so no subclass can report a narrower update scope than the whole
        ''' element.
        ''' </summary>
        Friend NotOverridable Overrides ReadOnly Property UpdateScope As ComponentUpdateScope = ComponentUpdateScope.OuterHtml

        Friend Property Tag As Object = Nothing

        Friend ReadOnly Property CustomHtmlAttributes As ObservableList(Of HtmlAttribute)
            Get
                Return m_CustomHtmlAttributes
            End Get
        End Property

        ''' <summary>
        ''' The owned child list. The handlers wired in the constructor keep each item's Parent in
        ''' step with membership, which the ownership check in AppendInnerHtmlCode relies on.
        ''' </summary>
        Friend ReadOnly Property ChildComponents As New ObservableList(Of Component)

#Region "Constructors"

        ''' <summary>
        ''' Subscribes to the child list before any child can be added, so every added or removed
        ''' item gets its parent set or cleared.
        ''' </summary>
        Protected Sub New()
            AddHandler ChildComponents.ItemAdded, AddressOf ChildComponents_ItemAdded
            AddHandler ChildComponents.ItemRemoved, AddressOf ChildComponents_ItemRemoved
            AddHandler ChildComponents.ContentChanged, AddressOf ChildComponents_ContentChanged
        End Sub

#End Region

#Region "HTML"

        ''' <summary>
        ''' Sealed so every control has the same outer shape: opening tag with Id and runtime type
        ''' name, an optional class, the computed style, then the custom attributes, the inner
        ''' markup and the closing tag. GetBoxTagName is called twice, so an override must return
        ''' the same name both times. Example output for a subclass named Panel: &lt;control id='…'
        ''' data-controltype='Panel' style='…'&gt;…&lt;/control&gt;.
        ''' </summary>
        Friend NotOverridable Overrides Sub AppendOuterHtmlCode(pCodeBuilder As System.Text.StringBuilder)
            With pCodeBuilder
                .Append($"<{GetBoxTagName()} id='{Id.ToString()}'")
                .Append($"   data-controltype='{Me.GetType().Name}'")

                ' An empty class name omits the class attribute entirely rather than writing
                ' class=''.
                If GetBoxCssClassName() <> String.Empty Then
                    .Append($" class='{GetBoxCssClassName()}'")
                End If

                .Append($"   style='{GetBoxCssStyleProperties().ToCssDeclaration()}'")

                For Each HtmlAttribute As HtmlAttribute In GetBoxCustomHtmlAttributes()
                    .Append(HtmlAttribute.ToHtmlCode())
                Next

                .Append(">")

                .Append(ToInnerHtmlCode())

                .Append($"</{GetBoxTagName()}>")
            End With
        End Sub

        ''' <summary>
        ''' Renders the children in the order GetChildComponents yields them. A spacer div goes
        ''' after a visible child only when a later child is also visible. Example with spacing 8
        ''' and children A visible, B hidden, C visible, D hidden: the last visible index is 2, so
        ''' one spacer follows A. None follows B (hidden) or C (no later visible child), and the
        ''' hidden B still renders between them.
        ''' </summary>
        Friend Overrides Sub AppendInnerHtmlCode(pCodeBuilder As System.Text.StringBuilder)
            ' This local list shadows the ChildComponents property, which is why the ownership
            ' check below has to reach the property through Me.
            Dim ChildComponents As New List(Of Component)()
            Dim LastVisibleChildControlIndex As Integer = Integer.MinValue

            ' CInt rounds to the nearest integer with ties to even, so 2.5 becomes 2, 3.5 becomes
            ' 4, and 0.4 becomes 0, which disables spacers altogether.
            Dim ChildComponentStackSpacing As Integer = CInt(GetBoxStackSpacing())

            ChildComponents.AddRange(GetChildComponents())

            ' Check that all the child components belongs to this control
            For Each ChildComponent As Component In ChildComponents
                ' An overridden GetChildComponents may filter or reorder the list, but any
                ' component it returns must be both in ChildComponents and parented to this
                ' control; otherwise rendering fails here before any child HTML is written.
                If Not Me.ChildComponents.Contains(ChildComponent) Then
                    Throw New Exception($"The component of type '{ChildComponent.GetType().Name}' with ID '{ChildComponent.Id.ToString()}' is not a child of this parent.")
                End If

                If ChildComponent.Parent IsNot Me Then
                    Throw New Exception($"The component of type '{ChildComponent.GetType().Name}' with ID '{ChildComponent.Id.ToString()}' belongs to another parent control.")
                End If
            Next

            ' With no visible children this stays -1, so the "later visible child" test below
            ' never passes and no spacer is emitted.
            LastVisibleChildControlIndex = -1

            For I As Integer = 0 To ChildComponents.Count - 1
                If ChildComponents(I).Visible Then LastVisibleChildControlIndex = I
            Next

            With pCodeBuilder
                For I As Integer = 0 To ChildComponents.Count - 1
                    Dim ChildComponent As Component = ChildComponents(I)

                    ChildComponent.AppendOuterHtmlCode(pCodeBuilder)

                    ' The test is only that spacing is not zero, so a negative value also produces
                    ' spacers.
                    If ChildComponent.Visible AndAlso ChildComponentStackSpacing <> 0 AndAlso LastVisibleChildControlIndex > I Then
                        Select Case GetBoxStackDirection()
                            Case ControlStackDirection.Horizontal
                                ' Horizontal spacers fix the width and min-width, vertical ones
                                ' fix the height and min-height, and both are inline-block divs.
                                .Append($"<div style='{New CssStylePropertyCollection(CssStyleDisplayProperty.FromInlineBlock(), CssStyleWidthProperty.FromPixels(ChildComponentStackSpacing), CssStyleMinWidthProperty.FromPixels(ChildComponentStackSpacing)).ToCssDeclaration()}'></div>")
                            Case ControlStackDirection.Vertical
                                .Append($"<div style='{New CssStylePropertyCollection(CssStyleDisplayProperty.FromInlineBlock(), CssStyleHeightProperty.FromPixels(ChildComponentStackSpacing), CssStyleMinHeightProperty.FromPixels(ChildComponentStackSpacing)).ToCssDeclaration()}'></div>")
                            Case ControlStackDirection.None
                                ' A non-zero spacing with no stack direction calls Debugger.Break
                                ' and emits no spacer.
                                Debugger.Break()
                            Case Else
                        End Select
                    End If
                Next
            End With
        End Sub

        ''' <summary>
        ''' The default element name; overrides change the tag used for both the opening and the
        ''' closing tag.
        ''' </summary>
        Protected Overridable Function GetBoxTagName() As String
            Return "control"
        End Function

        Protected Overridable Function GetBoxCssClassName() As String
            Return String.Empty
        End Function

        ''' <summary>
        ''' Scroll-position attributes are added only when vertical scrolling is not Never, keyed by
        ''' this control's Id; horizontal scrolling alone adds nothing. An override that does not
        ''' call the base loses both the custom and the scroll attributes.
        ''' </summary>
        Protected Overridable Function GetBoxCustomHtmlAttributes() As IEnumerable(Of HtmlAttribute)
            Dim Returner As New List(Of HtmlAttribute)
            Returner.AddRange(CustomHtmlAttributes)
            If GetBoxVerticalScrollingType() <> ControlScrollingType.Never Then
                Returner.Add(New HtmlAttribute("data-preservescrollposition", "true"))
                Returner.Add(New HtmlAttribute("data-scrollpositionkey", Id.ToString()))
            End If
            Return Returner
        End Function

        Protected Overridable Function GetBoxPosition() As ControlPosition
            Return ControlPosition.Normal
        End Function

        Protected Overridable Function GetBoxX() As ComponentLength
            Return ComponentLength.FromAutomatic()
        End Function

        Protected Overridable Function GetBoxY() As ComponentLength
            Return ComponentLength.FromAutomatic()
        End Function

        ''' <summary>
        ''' The default of None makes the box inline-block rather than inline-flex, emits no flex
        ''' properties, and requires zero stack spacing.
        ''' </summary>
        Friend Overridable Function GetBoxStackDirection() As ControlStackDirection
            Return ControlStackDirection.None
        End Function

        ''' <summary>
        ''' Pixels between visible children, rounded by CInt when rendering; it must be 0 whenever
        ''' GetBoxStackWrapping returns True.
        ''' </summary>
        Protected Overridable Function GetBoxStackSpacing() As Double
            Return 0
        End Function

        Protected Overridable Function GetBoxStackWrapping() As Boolean
            Return False
        End Function

        Protected Overridable Function GetBoxHorizontalAlignment() As ControlHorizontalAlignment
            Return ControlHorizontalAlignment.Left
        End Function

        Protected Overridable Function GetBoxVerticalAlignment() As ControlVerticalAlignment
            Return ControlVerticalAlignment.Top
        End Function

        Protected Overridable Function GetBoxHorizontalScrollingType() As ControlScrollingType
            Return ControlScrollingType.Never
        End Function

        Protected Overridable Function GetBoxVerticalScrollingType() As ControlScrollingType
            Return ControlScrollingType.Never
        End Function

        Protected Overridable Function GetBoxCustomCssStyleProperties() As CssStylePropertyCollection
            Return New CssStylePropertyCollection()
        End Function

        ''' <summary>
        ''' Reads every hook once, validates the combination, then adds properties in a fixed order:
        ''' display, position, flex layout, wrap, size, overflow, and finally the subclass's custom
        ''' properties.
        ''' </summary>
        Protected Function GetBoxCssStyleProperties() As CssStylePropertyCollection
            Dim Returner As New CssStylePropertyCollection()
            Dim ParentControl As Control = Nothing

            ' These initial values are overwritten by the hook calls below.
            Dim BoxPosition As ControlPosition = ControlPosition.Normal ' Assignation to avoid compiler warning
            Dim BoxX As ComponentLength
            Dim BoxY As ComponentLength
            Dim StackDirection As ControlStackDirection = ControlStackDirection.None ' Assignation to avoid compiler warning
            Dim StackWrapping As Boolean
            Dim HorizontalAlignment As ControlHorizontalAlignment = ControlHorizontalAlignment.Left ' Assignation to avoid compiler warning
            Dim VerticalAlignment As ControlVerticalAlignment = ControlVerticalAlignment.Top ' Assignation to avoid compiler warning

            BoxPosition = GetBoxPosition()
            BoxX = GetBoxX()
            BoxY = GetBoxY()
            StackDirection = GetBoxStackDirection()
            StackWrapping = GetBoxStackWrapping()
            HorizontalAlignment = GetBoxHorizontalAlignment()
            VerticalAlignment = GetBoxVerticalAlignment()

            ' Nothing at the root, in which case an Absolute control skips the parent-position
            ' rule below.
            ParentControl = GetParent(Of Control)()

            If BoxPosition = ControlPosition.Absolute AndAlso ParentControl IsNot Nothing AndAlso ParentControl.GetBoxPosition() <> ControlPosition.Absolute AndAlso ParentControl.GetBoxPosition() <> ControlPosition.Relative Then Throw New Exception("A control with position 'Absolute' needs to have a parent control with a position of either 'Absolute' or 'Relative'.")

            ' Wrapping is rejected with direction None, or with any non-zero spacing, because
            ' spacer divs are not emitted in a wrapping layout.
            If StackWrapping Then
                If StackDirection <> ControlStackDirection.Horizontal AndAlso StackDirection <> ControlStackDirection.Vertical Then Throw New Exception("A control with stack wrapping requires a stack direction of either 'Horizontal' or 'Vertical'.")
                If GetBoxStackSpacing() <> 0 Then Throw New Exception("A control with stack wrapping cannot have any stack spacing.")
            End If

            ' Display
            If Visible Then
                Select Case StackDirection
                    Case ControlStackDirection.None
                        Returner.Add(CssStyleDisplayProperty.FromInlineBlock())
                    Case ControlStackDirection.Horizontal, ControlStackDirection.Vertical
                        Returner.Add(CssStyleDisplayProperty.FromInlineFlex())
                End Select
            Else
                Returner.Add(CssStyleDisplayProperty.FromNone())
            End If

            ' Position
            If BoxPosition <> ControlPosition.Normal Then
                Returner.Add(UiSupporter.GetPositionCssStyleProperty(BoxPosition))

                With GetBoxX()
                    Select Case .Type
                        Case ComponentLengthType.Automatic
                            Returner.Add(CssStyleLeftProperty.FromAuto())
                        Case ComponentLengthType.Absolute
                            Returner.Add(CssStyleLeftProperty.FromPixels(.Value))
                        Case ComponentLengthType.Relative
                            Returner.Add(CssStyleLeftProperty.FromPercentage(.Value))
                    End Select
                End With

                With GetBoxY()
                    Select Case .Type
                        Case ComponentLengthType.Automatic
                            Returner.Add(CssStyleTopProperty.FromAuto())
                        Case ComponentLengthType.Absolute
                            Returner.Add(CssStyleTopProperty.FromPixels(.Value))
                        Case ComponentLengthType.Relative
                            Returner.Add(CssStyleTopProperty.FromPercentage(.Value))
                    End Select
                End With
            End If

            ' Stacking
            Select Case StackDirection
                ' In a row the horizontal alignment drives justify-content along the main axis and
                ' the vertical alignment drives align-items; the Vertical case swaps these two
                ' mappings.
                Case ControlStackDirection.Horizontal
                    Returner.Add(CssStyleFlexDirectionProperty.FromRow())
                    Select Case HorizontalAlignment
                        Case ControlHorizontalAlignment.Left
                            Returner.Add(CssStyleJustifyContentProperty.FromFlexStart())
                        Case ControlHorizontalAlignment.Center
                            Returner.Add(CssStyleJustifyContentProperty.FromCenter())
                        Case ControlHorizontalAlignment.Right
                            Returner.Add(CssStyleJustifyContentProperty.FromFlexEnd())
                    End Select
                    Select Case VerticalAlignment
                        Case ControlVerticalAlignment.Top
                            Returner.Add(CssStyleAlignItemsProperty.FromFlexStart())
                        Case ControlVerticalAlignment.Center
                            Returner.Add(CssStyleAlignItemsProperty.FromCenter())
                        Case ControlVerticalAlignment.Bottom
                            Returner.Add(CssStyleAlignItemsProperty.FromFlexEnd())
                    End Select
                Case ControlStackDirection.Vertical
                    ' Column layout, so for example a Center horizontal alignment becomes
                    ' align-items center.
                    Returner.Add(CssStyleFlexDirectionProperty.FromColumn())
                    Select Case HorizontalAlignment
                        Case ControlHorizontalAlignment.Left
                            Returner.Add(CssStyleAlignItemsProperty.FromFlexStart())
                        Case ControlHorizontalAlignment.Center
                            Returner.Add(CssStyleAlignItemsProperty.FromCenter())
                        Case ControlHorizontalAlignment.Right
                            Returner.Add(CssStyleAlignItemsProperty.FromFlexEnd())
                    End Select
                    Select Case VerticalAlignment
                        Case ControlVerticalAlignment.Top
                            Returner.Add(CssStyleJustifyContentProperty.FromFlexStart())
                        Case ControlVerticalAlignment.Center
                            Returner.Add(CssStyleJustifyContentProperty.FromCenter())
                        Case ControlVerticalAlignment.Bottom
                            Returner.Add(CssStyleJustifyContentProperty.FromFlexEnd())
                    End Select
            End Select

            ' Validated above to occur only with a Horizontal or Vertical direction and zero
            ' spacing.
            If GetBoxStackWrapping() Then
                Returner.Add(CssStyleFlexWrapProperty.FromWrap())
            End If

            ' Size
            Returner.AddRange(UiSupporter.GetComponentWidthCssStyleProperties(Me, GetBoxWidth()))
            ' Width above and height here come from the abstract size hooks, converted by
            ' UiSupporter with this control passed along.
            Returner.AddRange(UiSupporter.GetComponentHeightCssStyleProperties(Me, GetBoxHeight()))

            ' Scroll bars
            Select Case GetBoxHorizontalScrollingType()
                ' The default Never clips overflowing content on this axis instead of showing
                ' scroll bars.
                Case ControlScrollingType.Never
                    Returner.Add(CssStyleOverflowXProperty.FromHidden())
                Case ControlScrollingType.Always
                    Returner.Add(CssStyleOverflowXProperty.FromScroll())
                Case ControlScrollingType.Automatic
                    Returner.Add(CssStyleOverflowXProperty.FromAuto())
            End Select

            ' Any vertical setting other than Never pairs with the scroll-position attributes that
            ' GetBoxCustomHtmlAttributes adds.
            Select Case GetBoxVerticalScrollingType()
                Case ControlScrollingType.Never
                    Returner.Add(CssStyleOverflowYProperty.FromHidden())
                Case ControlScrollingType.Always
                    Returner.Add(CssStyleOverflowYProperty.FromScroll())
                Case ControlScrollingType.Automatic
                    Returner.Add(CssStyleOverflowYProperty.FromAuto())
            End Select

            ' Add any custom style properties
            Returner.AddRange(GetBoxCustomCssStyleProperties())

            Return Returner
        End Function

#End Region

#Region "Children components"

        ''' <summary>
        ''' Determines both what is rendered and what the tree walks visit; an override may return
        ''' only members of ChildComponents.
        ''' </summary>
        Protected Overridable Function GetChildComponents() As IEnumerable(Of Component)
            Return ChildComponents
        End Function

        ''' <summary>
        ''' Gets all child components of this component.
        ''' </summary>
        Friend Function GetAllChildComponents() As IEnumerable(Of Component)
            ' Pre-order: each child is followed immediately by all of its descendants. Non-Control
            ' components contribute only themselves, since only Controls are recursed into.
            Dim Returner As New List(Of Component)

            For Each ChildComponent As Component In GetChildComponents()
                Returner.Add(ChildComponent)
                If TypeOf ChildComponent Is Control Then
                    Returner.AddRange(ChildComponent.CastAs(Of Control).GetAllChildComponents())
                End If
            Next

            Return Returner
        End Function

        ''' <summary>
        ''' Gets all child control of this component.
        ''' </summary>
        Friend Overridable Function GetAllChildControls() As IEnumerable(Of Control)
            ' Skips non-Control children entirely and calls each child's own, possibly overridden,
            ' GetAllChildControls for its subtree.
            Dim Returner As New List(Of Control)

            For Each ChildComponent As Component In GetChildComponents()
                If TypeOf ChildComponent Is Control Then
                    Returner.Add(DirectCast(ChildComponent, Control))
                    Returner.AddRange(DirectCast(ChildComponent, Control).GetAllChildControls())
                End If
            Next

            Return Returner
        End Function

        ''' <summary>
        '''  Gets all child controls with the specified type that this control contain, in any way.
        ''' </summary>
        Protected Overridable Function GetAllChildControlsAs(Of T As Control)() As IEnumerable(Of T)
            ' Keeps the pre-order of GetAllChildControls and includes subclasses of T, since
            ' TypeOf matches derived types.
            Dim Returner As New List(Of T)

            For Each ChildControl As Control In GetAllChildControls()
                If TypeOf ChildControl Is T Then Returner.Add(DirectCast(ChildControl, T))
            Next

            Return Returner
        End Function

#End Region

#Region "Overrides"

        ''' <summary>
        ''' Outside a request context the change is not recorded anywhere; inside one, this control
        ''' is queued so its outer HTML can be re-rendered.
        ''' </summary>
        Private Sub ChildComponents_ContentChanged()
            If UiServiceRequestContext.DoesExist Then
                UiServiceRequestContext.UpdatedComponents.Add(Me)
            End If
        End Sub

        ''' <summary>
        ''' Adding claims the child for this control and removing clears its parent, keeping Parent
        ''' consistent with list membership.
        ''' </summary>
        Private Sub ChildComponents_ItemAdded(pItem As Component)
            SetParent(pItem, Me)
        End Sub

        Private Sub ChildComponents_ItemRemoved(pItem As Component)
            SetParent(pItem, Nothing)
        End Sub

#End Region

    End Class

End Namespace
