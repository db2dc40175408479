' Renders one calendar day as a scrollable time grid: a title with the localized weekday and short
' date sits above a row that holds an hour ruler on the left and a content area where background
' lines and absolutely positioned item boxes overlay each other. SetData stores the items and lets
' LayoutCalculator turn each item's start and end into pixel rows and percentage columns. It
' copies those extents onto the items and gives all four inner containers the same height, which
' Resolution chooses. The ruler and background read their parent's GetResolutionTimes while
' rendering, so they emit one entry per time slot of that height. A click on an item arrives as
' its Clicked event and is raised again as ItemClicked, carrying the item's key.
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Services
Imports QuabeTor.Server.Web

Imports System.Text

Namespace Ui
    Friend Class DayView : Inherits SizableControl
        'contains everything that is rendered
        '+Day
        '--Title
        '--ViewContainer
        '----RulerContainer
        '----ContentContainer
        '------BackgroundContainer
        '------ItemContainer

#Region "EventHandlers"
        ''' <summary>
        ''' Raised with the Key of the clicked DayViewItem, not with the sender passed to that
        ''' item's Clicked event.
        ''' </summary>
        Friend Event ItemClicked(pSender As String)
#End Region

#Region "Properties"
        Friend Enum DayViewResolution As Byte
            SixtyMinutes
            ThirtyMinutes
            FifteenMinutes
        End Enum

        ''' <summary>
        ''' Defaults to 15-minute slots, which gives a day height of 1920 px.
        ''' </summary>
        Private m_Resolution As DayViewResolution = DayViewResolution.FifteenMinutes
        Friend Property Resolution As DayViewResolution
            Get
                Return m_Resolution
            End Get
            Set(value As DayViewResolution)
                Me.m_Resolution = value
                ' Changing the resolution rebuilds the whole layout at once. Items is copied with
                ' ToArray because SetData clears Items before adding pItems back, and passing the
                ' list itself would leave it empty.
                SetData(Me.Day, Me.Items.ToArray())
            End Set
        End Property
        ''' <summary>
        ''' These accessors find parts by position, not by reference. The constructor adds the label
        ''' first and the view container last, and the ruler before the content, so reordering those
        ''' adds changes what every accessor returns.
        ''' </summary>
        Private ReadOnly Property TitleLabel As Label
            Get
                Return Me.ChildComponents.First.CastAs(Of Label)
            End Get
        End Property
        Private ReadOnly Property ViewContainer As Container
            Get
                Return Me.ChildComponents.Last.CastAs(Of Container)
            End Get
        End Property
        Private ReadOnly Property ViewContainer_RulerContainer As Container
            Get
                Return Me.ViewContainer.ChildComponents.First.CastAs(Of Container)
            End Get
        End Property
        Private ReadOnly Property ViewContainer_ContentContainer As Container
            Get
                Return Me.ViewContainer.ChildComponents.Last.CastAs(Of Container)
            End Get
        End Property
        ''' <summary>
        ''' Background and item layers are the first and last components of the content container.
        ''' Both sit at 0,0, so item boxes are drawn over the grid lines.
        ''' </summary>
        Private ReadOnly Property ViewContainer_ContentContainer_BackgroundContainer As Container
            Get
                Return Me.ViewContainer_ContentContainer.Components.First.CastAs(Of Container)
            End Get
        End Property
        Private ReadOnly Property ViewContainer_ContentContainer_ItemContainer As Container
            Get
                Return Me.ViewContainer_ContentContainer.Components.Last.CastAs(Of Container)
            End Get
        End Property

        ''' <summary>
        ''' Stays Date.MaxValue until SetData runs; the title, ruler and background all depend on
        ''' the value set there.
        ''' </summary>
        Private Property Day As Date = Date.MaxValue
        ''' <summary>
        ''' Keeps the current day's items so that a change of Resolution can lay them out again.
        ''' </summary>
        Private ReadOnly Property Items As List(Of DayViewItem) = New List(Of DayViewItem)
#End Region

#Region "Methods"
        Friend Sub New()
            MyBase.New()

            ' The label must be added before the container, since TitleLabel reads the first child
            ' and ViewContainer the last.
            Me.ChildComponents.AddItems(New Label, New Container(ComponentLength.FromPercentage(100.0R),
                                                                 ComponentLength.FromPercentage(100.0R),
                                                                 ControlStackDirection.Horizontal,
                                                                 Nothing,
                                                                 ControlHorizontalAlignment.Left,
                                                                 ControlVerticalAlignment.Top))

            With Me.ViewContainer
                ' A fixed 100 px column for the ruler and a full-width column for the content;
                ' SetData sets both of their heights to the day height.
                .Components.AddItems(New Container(ComponentLength.FromAbsolute(100.0R),
                                                   ComponentLength.FromAutomatic(),
                                                   ControlStackDirection.Vertical,
                                                   Nothing,
                                                   ControlHorizontalAlignment.Right,
                                                   ControlVerticalAlignment.Top),
                                     New Container(ComponentLength.FromPercentage(100.0R),
                                                   ComponentLength.FromAutomatic(),
                                                   ControlStackDirection.None,
                                                   Nothing,
                                                   ControlHorizontalAlignment.Left,
                                                   ControlVerticalAlignment.Top))

                ' Scrolling is set on the view container, so the ruler and the content scroll
                ' together while the title stays above them.
                .VerticalScrollingType = ControlScrollingType.Always
            End With

            Me.ViewContainer_RulerContainer.Components.Add(New DayViewRuler)

            With Me.ViewContainer_ContentContainer
                ' Relative positioning makes this container the reference box for the two
                ' absolutely positioned layers placed at 0,0 inside it, as in CSS.
                .Position = ControlPosition.Relative
                .X = ComponentLength.FromAbsolute(0.0R)
                .Y = ComponentLength.FromAbsolute(0.0R)
                .Components.AddItems(New Container(ComponentLength.FromPercentage(100.0R),
                                                   ComponentLength.FromPercentage(100.0R),
                                                   ControlStackDirection.None,
                                                   Nothing,
                                                   ControlHorizontalAlignment.Left,
                                                   ControlVerticalAlignment.Top),
                                     New Container(ComponentLength.FromPercentage(100.0R),
                                                   ComponentLength.FromPercentage(100.0R),
                                                   ControlStackDirection.None,
                                                   Nothing,
                                                   ControlHorizontalAlignment.Left,
                                                   ControlVerticalAlignment.Top))
            End With

            With Me.ViewContainer_ContentContainer_BackgroundContainer
                .Position = ControlPosition.Absolute
                .X = ComponentLength.FromAbsolute(0.0R)
                .Y = ComponentLength.FromAbsolute(0.0R)
                .Components.Add(New DayViewBackground)
            End With
            ' SetData adds the item boxes here; each box is absolutely positioned by its own X and
            ' Y.
            With Me.ViewContainer_ContentContainer_ItemContainer
                .Position = ControlPosition.Absolute
                .X = ComponentLength.FromAbsolute(0.0R)
                .Y = ComponentLength.FromAbsolute(0.0R)
            End With

            With Me.TitleLabel
                .CustomCssClassName = "Base_DayView_Styles_Header_Title"
                .HorizontalAlignment = HorizontalTextAlignment.Center
            End With
        End Sub

        ''' <summary>
        ''' The title sits above the view container with 10 px between them, centered horizontally.
        ''' </summary>
        Friend Overrides Function GetBoxStackDirection() As ControlStackDirection
            Return ControlStackDirection.Vertical
        End Function
        Protected Overrides Function GetBoxStackSpacing() As Double
            Return 10
        End Function
        Protected Overrides Function GetBoxHorizontalAlignment() As ControlHorizontalAlignment
            Return ControlHorizontalAlignment.Center
        End Function

        ''' <summary>
        ''' Items must already carry their Caption, SubCaption, Title and Subtitle, because
        ''' LayoutCalculator computes minimum heights from them here and not again later. pItems is
        ''' enumerated several times, so it should yield the same items each time; an item that
        ''' appears twice makes the dictionary add in LayoutCalculator throw.
        ''' </summary>
        Friend Sub SetData(pDay As Date, pItems As IEnumerable(Of DayViewItem))
            Dim mExtentsByItem As Dictionary(Of DayViewItem, Extent) = Nothing

            Me.Items.Clear()
            Me.Items.AddRange(pItems)
            ' Old item boxes are removed first, so repeated calls do not pile up children.
            Me.ViewContainer_ContentContainer_ItemContainer.ChildComponents.Clear()

            Me.Day = pDay

            Me.TitleLabel.Text = String.Concat(Localization.LocalizationSupporter.GetLocalizedDayOfWeekName(Me.Day.DayOfWeek),
                                               ", ",
                                               ServiceRequestContext.User.FormatShortDate(Me.Day))
            ' Layout runs from pixel 0 to the day height; LayoutCalculator clamps items that reach
            ' outside the day into this range.
            mExtentsByItem = LayoutCalculator.BuildLayout(pDay, pItems, CalculateStartOfDayY(), CalculateEndOfDayY)
            ' All four heights must match, because the ruler rows, the background rows and the
            ' item Y values share one pixels-per-minute scale.
            Me.ViewContainer_RulerContainer.Height = ComponentLength.FromAbsolute(Me.CalculateDayHeight)
            Me.ViewContainer_ContentContainer.Height = ComponentLength.FromAbsolute(Me.CalculateDayHeight)
            Me.ViewContainer_ContentContainer_BackgroundContainer.Height = ComponentLength.FromAbsolute(Me.CalculateDayHeight)
            Me.ViewContainer_ContentContainer_ItemContainer.Height = ComponentLength.FromAbsolute(Me.CalculateDayHeight)
            ' X and Width are percentages of the item container, while Y and Height are pixels;
            ' for example, the second of two side-by-side items gets X 50 and Width 50.
            For Each mItem As DayViewItem In pItems
                With mExtentsByItem(mItem)
                    mItem.X = .X
                    mItem.Y = .Y
                    mItem.Width = ComponentLength.FromPercentage(.Width)
                    mItem.Height = ComponentLength.FromAbsolute(.Height)
                End With
            Next
            Me.ViewContainer_ContentContainer_ItemContainer.ChildComponents.AddRange(pItems)
        End Sub

        ''' <summary>
        ''' Each slot gets 20 px: 24 hourly slots make 480, 48 half-hour slots make 960 and 96
        ''' quarter-hour slots make 1920. Any other value returns Nothing, which is 0 for an
        ''' Integer.
        ''' </summary>
        Private Function CalculateDayHeight() As Integer
            Select Case Me.Resolution
                Case DayViewResolution.SixtyMinutes
                    Return 480
                Case DayViewResolution.ThirtyMinutes
                    Return 960
                Case DayViewResolution.FifteenMinutes
                    Return 1920
                Case Else
                    Return Nothing
            End Select
        End Function
        Private Function CalculateStartOfDayY() As Integer
            Return 0
        End Function
        Private Function CalculateEndOfDayY() As Integer
            Return Me.CalculateDayHeight
        End Function

        ''' <summary>
        ''' Starts at midnight of Day and adds one slot until the day number changes, so the list
        ''' holds 24, 48 or 96 times; at fifteen minutes it runs from 00:00 to 23:45. The Do loop
        ''' adds midnight before its first test.
        ''' </summary>
        Friend Function GetResolutionTimes() As IEnumerable(Of Date)
            Dim mTimes As New List(Of Date)
            Dim mTime As Date = New Date(Me.Day.Year, Me.Day.Month, Me.Day.Day)

            Do
                mTimes.Add(mTime)
                mTime = mTime.Add(Me.GetResolutionTimeSpan)
            Loop While mTime.Day = Me.Day.Day
            Return mTimes
        End Function
        ''' <summary>
        ''' Unknown resolutions throw here, whereas CalculateDayHeight returns 0 for them.
        ''' </summary>
        Friend Function GetResolutionTimeSpan() As TimeSpan
            Select Case Me.Resolution
                Case DayViewResolution.SixtyMinutes
                    Return TimeSpan.FromHours(1)
                Case DayViewResolution.ThirtyMinutes
                    Return TimeSpan.FromMinutes(30)
                Case DayViewResolution.FifteenMinutes
                    Return TimeSpan.FromMinutes(15)
                Case Else
                    Throw New Exception("The resolution '" & Me.Resolution.ToString & "' is not supported.")
            End Select
        End Function

        ''' <summary>
        ''' Private, but the nested DayViewItem class can call it, and this is how item clicks reach
        ''' the outer ItemClicked event.
        ''' </summary>
        Private Sub RaiseItemClickedEvent(pSender As String)
            RaiseEvent ItemClicked(pSender)
        End Sub
#End Region

#Region "Classes"
        ''' <summary>
        ''' Renders the time labels of the left column as a vertical flex box with one label div per
        ''' slot of the parent DayView, so it has to be inside a DayView when rendered.
        ''' </summary>
        Private Class DayViewRuler : Inherits Component
            Public Sub New()
                MyBase.New()
            End Sub

            Friend Overrides Sub AppendOuterHtmlCode(pCodeBuilder As StringBuilder)
                Dim mStyleCollection As New CssStylePropertyCollection

#Region "Outer"
                ' A hidden component still renders its div, but with display none.
                mStyleCollection.Add(If(Me.Visible, CssStyleDisplayProperty.FromInlineFlex, CssStyleDisplayProperty.FromNone))
                mStyleCollection.Add(CssStyleFlexDirectionProperty.FromColumn)
                mStyleCollection.AddRange(UiSupporter.GetComponentWidthCssStyleProperties(Me, ComponentLength.FromPercentage(100.0R)))
                mStyleCollection.AddRange(UiSupporter.GetComponentHeightCssStyleProperties(Me, ComponentLength.FromAutomatic))
                With pCodeBuilder
                    .Append("<div id='" & Me.Id.ToString & "' " &
                            "    style='" & mStyleCollection.ToCssDeclaration & "'>")
                    Me.AppendInnerHtmlCode(pCodeBuilder)
                    .Append("</div>")
                End With
#End Region
            End Sub
            Friend Overrides Sub AppendInnerHtmlCode(pCodeBuilder As StringBuilder)
                With pCodeBuilder
                    For Each mTime As Date In Me.GetParent(Of DayView).GetResolutionTimes
                        ' Whole hours show as HH:00; other slots show only their minutes, such as
                        ' 15, 30 or 45.
                        If mTime.Minute = 0 Then
                            'full hour
                            .Append("<div class='Base_DayView_Styles_Ruler_FullLabel'>")
                            .Append(mTime.Hour.ToString("00") & ":00")
                            .Append("</div>")
                        Else
                            'quarter of an hour
                            .Append("<div class='Base_DayView_Styles_Ruler_HalfLabel'>")
                            .Append(mTime.Minute.ToString("00"))
                            .Append("</div>")
                        End If
                    Next
                End With
            End Sub
        End Class
        ''' <summary>
        ''' Draws the grid behind the items: one line div per slot of the parent DayView, in the
        ''' same order as the ruler's labels, with a separate class for whole hours.
        ''' </summary>
        Private Class DayViewBackground : Inherits Component
            Public Sub New()
                MyBase.New()
            End Sub

            Friend Overrides Sub AppendOuterHtmlCode(pCodeBuilder As StringBuilder)
                Dim mStyleCollection As New CssStylePropertyCollection

#Region "Outer"
                mStyleCollection.Add(If(Me.Visible, CssStyleDisplayProperty.FromInlineFlex, CssStyleDisplayProperty.FromNone))
                mStyleCollection.Add(CssStyleFlexDirectionProperty.FromColumn)
                mStyleCollection.AddRange(UiSupporter.GetComponentWidthCssStyleProperties(Me, ComponentLength.FromPercentage(100.0R)))
                mStyleCollection.AddRange(UiSupporter.GetComponentHeightCssStyleProperties(Me, ComponentLength.FromAutomatic))
                With pCodeBuilder
                    .Append("<div id='" & Me.Id.ToString & "' " &
                            "    style='" & mStyleCollection.ToCssDeclaration & "'>")
                    Me.AppendInnerHtmlCode(pCodeBuilder)
                    .Append("</div>")
                End With
#End Region
            End Sub
            Friend Overrides Sub AppendInnerHtmlCode(pCodeBuilder As StringBuilder)
                With pCodeBuilder
                    For Each mTime As Date In Me.GetParent(Of DayView).GetResolutionTimes
                        If mTime.Minute = 0 Then
                            'full hour
                            .Append("<div class='Base_DayView_Styles_Background_FullLine'></div>")
                        Else
                            'quarter of an hour
                            .Append("<div class='Base_DayView_Styles_Background_HalfLine'></div>")
                        End If
                    Next
                End With
            End Sub
        End Class

        ''' <summary>
        ''' One appointment box, absolutely positioned at X percent and Y pixels inside the item
        ''' container, with up to four text lines that stay hidden while empty. SetData assigns its
        ''' position and size, and its click is forwarded to the parent DayView.
        ''' </summary>
        Friend Class DayViewItem : Inherits SizableControl
            'contains
            '+Item
            '-+Content

#Region "EventHandlers"
            Friend Event Clicked(pSender As String)
#End Region

#Region "Properties"
            ''' <summary>
            ''' Backing stores for X and Y, which start at 0 until SetData assigns the layout.
            ''' </summary>
            Private ReadOnly m_X As ComponentScalarProperty(Of Double) = New ComponentScalarProperty(Of Double)(Me, 0.0R)
            Private ReadOnly m_Y As ComponentScalarProperty(Of Double) = New ComponentScalarProperty(Of Double)(Me, 0.0R)

            ''' <summary>
            ''' Identifies the item in the outer ItemClicked event, and is passed as the argument of
            ''' the click request.
            ''' </summary>
            Friend ReadOnly Property Key As String = String.Empty
            Friend Property X As Double
                Get
                    Return Me.m_X.Value
                End Get
                Set(value As Double)
                    Me.m_X.Value = value
                End Set
            End Property
            Friend Property Y As Double
                Get
                    Return Me.m_Y.Value
                End Get
                Set(value As Double)
                    Me.m_Y.Value = value
                End Set
            End Property
            Private ReadOnly Property ContentContainer As Container
                Get
                    Return Me.ChildComponents.First.CastAs(Of Container)
                End Get
            End Property
            ''' <summary>
            ''' The four literals are reached by index 0 to 3, matching the order in which the
            ''' constructor adds them.
            ''' </summary>
            Private ReadOnly Property ContentContainer_CaptionLiteral As TextLiteral
                Get
                    Return Me.ContentContainer.ChildComponents(0).CastAs(Of TextLiteral)
                End Get
            End Property
            Private ReadOnly Property ContentContainer_SubCaptionLiteral As TextLiteral
                Get
                    Return Me.ContentContainer.ChildComponents(1).CastAs(Of TextLiteral)
                End Get
            End Property
            Private ReadOnly Property ContentContainer_TitleLiteral As TextLiteral
                Get
                    Return Me.ContentContainer.ChildComponents(2).CastAs(Of TextLiteral)
                End Get
            End Property
            Private ReadOnly Property ContentContainer_SubtitleLiteral As TextLiteral
                Get
                    Return Me.ContentContainer.ChildComponents(3).CastAs(Of TextLiteral)
                End Get
            End Property
            Friend Property Caption As String
                Get
                    Return Me.ContentContainer_CaptionLiteral.Value
                End Get
                Set(value As String)
                    ' An empty value hides the literal; the other three texts follow the same
                    ' rule.
                    With Me.ContentContainer_CaptionLiteral
                        .Value = value
                        .Visible = value <> String.Empty
                    End With
                End Set
            End Property
            Friend Property SubCaption As String
                Get
                    Return Me.ContentContainer_SubCaptionLiteral.Value
                End Get
                Set(value As String)
                    With Me.ContentContainer_SubCaptionLiteral
                        .Value = value
                        .Visible = value <> String.Empty
                    End With
                End Set
            End Property
            Friend Property Title As String
                Get
                    Return Me.ContentContainer_TitleLiteral.Value
                End Get
                Set(value As String)
                    With Me.ContentContainer_TitleLiteral
                        .Value = value
                        .Visible = value <> String.Empty
                    End With
                End Set
            End Property
            Friend Property Subtitle As String
                Get
                    Return Me.ContentContainer_SubtitleLiteral.Value
                End Get
                Set(value As String)
                    With Me.ContentContainer_SubtitleLiteral
                        .Value = value
                        .Visible = value <> String.Empty
                    End With
                End Set
            End Property
            ''' <summary>
            ''' Set only in the constructor; LayoutCalculator orders the items by start and turns
            ''' both times into pixel rows.
            ''' </summary>
            Friend ReadOnly Property StartDateTime As Date = Date.MaxValue
            Friend ReadOnly Property EndDateTime As Date = Date.MaxValue
#End Region

#Region "Methods"
            Friend Sub New(pKey As String, pStartDateTime As Date, pEndDateTime As Date, pTextColor As Drawing.Color, pBackgroundColor As Drawing.Color)
                MyBase.New()

                Me.ChildComponents.Add(New Container(ComponentLength.FromPercentage(100.0R),
                                                     ComponentLength.FromPercentage(100.0R),
                                                     ControlStackDirection.Vertical,
                                                     2,
                                                     ControlHorizontalAlignment.Left,
                                                     ControlVerticalAlignment.Top))
                With Me.ContentContainer
                    .Components.AddItems(New TextLiteral(False),
                                         New TextLiteral(False),
                                         New TextLiteral(False),
                                         New TextLiteral(False))
                    .CustomCssClassName = "Base_DayView_Styles_Item_Content"
                    .CustomCssStyleProperties.Add(CssStyleColorProperty.FromColor(pTextColor))
                    .CustomCssStyleProperties.Add(CssStyleBackgroundColorProperty.FromColor(pBackgroundColor))
                    ' The onclick call comes from Page.CreateEventHandlingRequestCall for this
                    ' item; it names the Clicked event declared above and passes the key.
                    .CustomHtmlAttributes.Add(New HtmlAttribute("onclick", Page.CreateEventHandlingRequestCall(Me, "Clicked", pKey, String.Empty, True)))
                End With
                Me.ContentContainer_CaptionLiteral.Bold = True
                Me.ContentContainer_CaptionLiteral.WrapText = False
                Me.ContentContainer_SubCaptionLiteral.Bold = True
                Me.ContentContainer_SubCaptionLiteral.WrapText = False
                Me.ContentContainer_TitleLiteral.WrapText = False
                Me.ContentContainer_SubtitleLiteral.Italic = True
                Me.ContentContainer_SubtitleLiteral.WrapText = False

                _Key = pKey
                ' Setting each text to empty also hides its literal, so a new item shows no text
                ' until the texts are assigned.
                Me.Caption = String.Empty
                Me.SubCaption = String.Empty
                Me.Title = String.Empty
                Me.Subtitle = String.Empty

                Me._StartDateTime = pStartDateTime
                Me._EndDateTime = pEndDateTime

                ' The item handles its own Clicked event so the click can be passed up to the
                ' parent.
                AddHandler Me.Clicked, AddressOf Me.DayViewItem_Clicked
            End Sub

            Protected Overrides Function GetBoxCssClassName() As String
                Return "Base_DayView_Styles_Item"
            End Function
            Protected Overrides Function GetBoxPosition() As ControlPosition
                Return ControlPosition.Absolute
            End Function
            ''' <summary>
            ''' X is read as a percentage of the container width and Y as pixels from its top,
            ''' matching the units LayoutCalculator produces.
            ''' </summary>
            Protected Overrides Function GetBoxX() As ComponentLength
                Return ComponentLength.FromPercentage(Me.X)
            End Function
            Protected Overrides Function GetBoxY() As ComponentLength
                Return ComponentLength.FromAbsolute(Me.Y)
            End Function
            Friend Overrides Function GetBoxStackDirection() As ControlStackDirection
                Return ControlStackDirection.Vertical
            End Function
            Protected Overrides Function GetBoxStackSpacing() As Double
                Return 0
            End Function
            Protected Overrides Function GetBoxHorizontalAlignment() As ControlHorizontalAlignment
                Return ControlHorizontalAlignment.Left
            End Function
            Protected Overrides Function GetBoxVerticalAlignment() As ControlVerticalAlignment
                Return ControlVerticalAlignment.Top
            End Function

            Private Sub DayViewItem_Clicked(pSender As String)
                ' pSender is ignored and the parent gets this item's Key instead. GetParent(Of
                ' DayView) needs the item to sit inside a DayView.
                Me.GetParent(Of DayView).RaiseItemClickedEvent(Me.Key)
            End Sub
#End Region
        End Class
#End Region

#Region "Helper Classes"
        ''' <summary>
        ''' Layout result for one item: X and Width in percent of the container, with Y and Y2 as
        ''' the first and last pixel rows, both inclusive. The MinValue defaults mean a field has
        ''' not been calculated yet.
        ''' </summary>
        Friend Class Extent
#Region "Properties"
            Friend Property X As Double = Double.MinValue
            Friend Property Width As Double = Double.MinValue
            Friend Property Y As Integer = Integer.MinValue
            Friend Property Y2 As Integer = Integer.MinValue
            Friend ReadOnly Property Height As Integer
                Get
                    ' The rows are inclusive, so Y = 720 and Y2 = 740 give a height of 21.
                    Return Me.Y2 - Me.Y + 1
                End Get
            End Property
#End Region

#Region "Methods"
            ''' <summary>
            ''' Ranges that share even one pixel row count as overlapping; an item ending at row 720
            ''' and another starting at row 720 overlap.
            ''' </summary>
            Friend Function OverlapsVertically(pExtent As Extent) As Boolean
                If Me.Y > pExtent.Y2 OrElse
                   Me.Y2 < pExtent.Y Then

                    Return False
                Else
                    Return True
                End If
            End Function
#End Region
        End Class
        ''' <summary>
        ''' Turns one day's items into Extents in two passes: first the pixel rows of each item from
        ''' its times, then a horizontal placement. Items are taken in start order and grouped into
        ''' clusters of chained overlaps. Within a cluster, each item goes into the first column
        ''' whose last item it does not overlap. When a cluster ends, its columns share 100 percent
        ''' of the width equally.
        ''' </summary>
        Friend Class LayoutCalculator
#Region "Properties"
            Private ReadOnly Property Day As Date = Date.MaxValue
            Private ReadOnly Property Items As IEnumerable(Of DayViewItem) = Nothing
            ''' <summary>
            ''' Keyed by item; the constructor creates one empty Extent per item, and BuildLayout
            ''' fills it in.
            ''' </summary>
            Private ReadOnly Property ExtentsByItem As Dictionary(Of DayViewItem, Extent) = New Dictionary(Of DayViewItem, Extent)
            Private ReadOnly Property ContainerY As Integer = Integer.MinValue
            Private ReadOnly Property ContainerY2 As Integer = Integer.MinValue
            Private ReadOnly Property ContainerHeight As Integer
                Get
                    Return Me.ContainerY2 - Me.ContainerY
                End Get
            End Property
            Private ReadOnly Property PixelsPerMinute As Double
                Get
                    ' ContainerHeight is the distance between both end pixels. With ContainerY = 0 and
                    ' ContainerY2 = 1920 it is 1920, giving about 1.333 px per minute.
                    Return Me.ContainerHeight / 1440 'one day has 1440 minutes
                End Get
            End Property
#End Region

#Region "Methods"
            ''' <summary>
            ''' Private, so layouts can only be built through the shared BuildLayout.
            ''' </summary>
            Private Sub New(pDay As Date, pItems As IEnumerable(Of DayViewItem), pContainerY As Integer, pContainerY2 As Integer)
                MyBase.New()

                Me._Day = pDay
                ' A deferred LINQ query: every loop over Items sorts pItems again, and each pass
                ' yields the same start order.
                Me._Items = From mItem In pItems
                            Order By mItem.StartDateTime
                Me._ContainerY = pContainerY
                Me._ContainerY2 = pContainerY2

                'initalize extent per item
                For Each mItem As DayViewItem In Me.Items
                    ' Dictionary.Add throws if the same item occurs twice in pItems.
                    Me.ExtentsByItem.Add(mItem, New Extent)
                Next
            End Sub

            ''' <summary>
            ''' Entry point used by DayView.SetData; it returns the Extents with all fields set for
            ''' every item.
            ''' </summary>
            Friend Shared Function BuildLayout(pDay As Date, pItems As IEnumerable(Of DayViewItem), pContainerY As Integer, pContainerY2 As Integer) As Dictionary(Of DayViewItem, Extent)
                Dim mCalculator As New LayoutCalculator(pDay, pItems, pContainerY, pContainerY2)
                mCalculator.BuildLayout()
                Return mCalculator.ExtentsByItem
            End Function
            Private Sub BuildLayout()
                Dim mColumns As New List(Of List(Of DayViewItem))
                ' mMaxYStack holds the lowest Y2 reached so far in the current cluster; starting
                ' at MinValue makes the first item open a cluster.
                Dim mMaxYStack As Integer = Integer.MinValue
                Dim mItemIsAdded As Boolean = False

                'calculate vertical start and end for each item
                For Each mItem As DayViewItem In Me.Items
                    Me.CalculateVerticalExtent(mItem)
                Next

                For Each mItem As DayViewItem In Me.Items
                    ' The test uses >= while OverlapsVertically is inclusive, so an item that
                    ' starts exactly on the cluster's last row opens a new cluster instead of
                    ' joining it.
                    If Me.ExtentsByItem(mItem).Y >= mMaxYStack Then

                        'if the new item is not on the same timeframe, the current stack can be packed
                        Me.PackItems(mColumns)
                        mColumns.Clear()
                        mMaxYStack = Integer.MinValue
                    End If

                    mItemIsAdded = False
                    ' Only the last item of a column is compared: items arrive sorted by start and
                    ' never overlap within a column, so the last one has the largest Y2.
                    For Each mColumn In mColumns
                        If mColumn.Count = 0 OrElse
                           Not Me.ExtentsByItem(mColumn.Last).OverlapsVertically(Me.ExtentsByItem(mItem)) Then

                            'if the column is empty or the item does not vertically overlap with the last item of the column, add the item to this column
                            mColumn.Add(mItem)
                            mItemIsAdded = True
                            Exit For
                        End If
                    Next
                    If Not mItemIsAdded Then
                        'the item does not fit into any column; create a new column and add the item to it
                        mColumns.Add(New List(Of DayViewItem)(New DayViewItem() {mItem}))
                    End If

                    'should the current stack continue?
                    If Me.ExtentsByItem(mItem).Y2 > mMaxYStack Then
                        mMaxYStack = Me.ExtentsByItem(mItem).Y2
                    End If
                Next

                ' Packs the last cluster, which the loop leaves open.
                If mColumns.Count > 0 Then
                    Me.PackItems(mColumns)
                End If
            End Sub

            ''' <summary>
            ''' Minimum pixel height for the visible text lines of a box; caption plus title, for
            ''' example, needs 21 + 16 = 37.
            ''' </summary>
            Private Function CalculateMinimumHeight(pItem As DayViewItem) As Integer
                Dim mHeight As Integer = 21 '7 top padding + 14 caption/subcaption

                If pItem.SubCaption <> String.Empty Then mHeight += 16
                If pItem.Title <> String.Empty Then mHeight += 16
                If pItem.Subtitle <> String.Empty Then mHeight += 16
                Return mHeight
            End Function
            Private Sub CalculateVerticalExtent(pItem As DayViewItem)
                Dim mExtent As Extent = Nothing
                Dim mMinimumHeight As Integer = Integer.MinValue

                mExtent = Me.ExtentsByItem(pItem)
                mMinimumHeight = Me.CalculateMinimumHeight(pItem)

                ' At 1920 px, 09:00–09:10 gives Y 720 and Y2 733, a height of 14, so Y2 is raised
                ' to 740 to reach 21.
                mExtent.Y = Me.CalculateY(pItem.StartDateTime)
                mExtent.Y2 = Me.CalculateY(pItem.EndDateTime)
                If mExtent.Height < mMinimumHeight Then
                    mExtent.Y2 = mExtent.Y + mMinimumHeight - 1
                End If

                ' Clamping runs after the minimum height, so an item near midnight can end up
                ' shorter than the minimum. At 23:55, Y is 1913 and the minimum of 21 would reach
                ' 1933; clamped to 1920, the height is 8.
                If mExtent.Y < Me.ContainerY Then mExtent.Y = Me.ContainerY
                If mExtent.Y2 > Me.ContainerY2 Then mExtent.Y2 = Me.ContainerY2
            End Sub

            ''' <summary>
            ''' Counts how many columns the item can stretch across to the right, starting with its
            ''' own. It stops at the first later column that holds any item overlapping it, so a
            ''' span is always contiguous.
            ''' </summary>
            Private Function GetItemColumnSpan(pItem As DayViewItem, pColumnIndex As Integer, pColumns As List(Of List(Of DayViewItem))) As Integer
                Dim mNumberOfSpanningCells As Integer = 1

                'check how many cells the item spans
                '-NOTE: For loops are necessary, Lambda expressions would cause a performance drop.
                For Each mColumn In pColumns.Skip(pColumnIndex + 1)
                    For Each mColumnItem In mColumn
                        If Me.ExtentsByItem(mColumnItem).OverlapsVertically(Me.ExtentsByItem(pItem)) Then
                            Return mNumberOfSpanningCells
                        End If
                    Next

                    mNumberOfSpanningCells += 1
                Next
                Return mNumberOfSpanningCells
            End Function
            Private Sub PackItems(pColumns As List(Of List(Of DayViewItem)))
                Dim mNumberOfColumns As Integer = pColumns.Count
                Dim mXIndex As Integer = 0
                Dim mSpan As Integer = 0
                Dim mItemWidth As Double = 0

                For Each mColumn In pColumns
                    For Each mItem In mColumn
                        ' With three columns, an item in column 0 that overlaps only something in
                        ' column 2 gets span 2, so X is 0 and Width is about 66.67 percent.
                        mSpan = Me.GetItemColumnSpan(mItem, mXIndex, pColumns)
                        ' Every column in a cluster gets the same width, set by the cluster's
                        ' column count, so separate clusters can end up with different widths.
                        mItemWidth = 100.0R / mNumberOfColumns

                        With Me.ExtentsByItem(mItem)
                            .X = mXIndex * mItemWidth
                            .Width = mSpan * mItemWidth
                        End With
                    Next

                    mXIndex += 1
                Next
            End Sub
            Private Function CalculateY(pTime As Date) As Integer
                ' Times before Day give a negative Y and times after the day go past ContainerY2;
                ' CalculateVerticalExtent clamps both. Worked example at 1.333 px/min: 09:00 is
                ' 540 min * 1.333 ≈ 720, and CInt gives 720.
                Return CInt(Me.ContainerY + pTime.Subtract(Me.Day).TotalMinutes * Me.PixelsPerMinute)
            End Function
#End Region
        End Class
#End Region
    End Class
End Namespace
