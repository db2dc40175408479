' Builds a dialog control that shows a notification: a title row with a symbol chosen by
' notification type, an HTML message body with item lists and categories, optional scrollable
' panels for additional information and a stack trace, and a footer with buttons. The constructor
' creates the child tree in a fixed order, and the private accessor properties reach each child
' purely by its position, so the two must change together. Box sizing overrides work out the
' height from which optional panels the notification has. A footer click closes the page's
' notification dialog, then raises Closed with the entity, the tag and a cancel flag.
Imports QuabeTor.Server.Web

Namespace Ui
  Friend Class NotificationDialog
    Inherits Control


    ''' <summary>
    ''' Raised after the page has been told to close the dialog; the result says whether Cancel or
    ''' OK was pressed.
    ''' </summary>
    Friend Event Closed(ByVal pResult As NotificationDialogResult)

    ''' <summary>
    ''' The constructor adds exactly two top-level containers, so the title row is the first child
    ''' and the content column is the child at index 1.
    ''' </summary>
    Private ReadOnly Property TitleContainer As Container
      Get
        Return ChildComponents.First.CastAs(Of Container)
      End Get
    End Property

    Private ReadOnly Property TitleLabel As Label
      Get
        ' The label is added after the type symbol, so it is always the last child; for a type
        ' matched by no case it is the only child.
        Return TitleContainer.ChildComponents.Last.CastAs(Of Label)
      End Get
    End Property

    Private ReadOnly Property ContentContainer As Container
      Get
        ' Content children, in the order the constructor adds them: 0 message, 1
        ' additional-information title, 2 its outer container, 3 stack-trace title, 4 its outer
        ' container, 5 footer. Inserting a child shifts every later index and breaks these
        ' accessors.
        Return ChildComponents(1).CastAs(Of Container)
      End Get
    End Property

    Private ReadOnly Property MessageLabel As Label
      Get
        Return ContentContainer.ChildComponents(0).CastAs(Of Label)
      End Get
    End Property

    Private ReadOnly Property AdditionalInformationTitleLabel As Label
      Get
        Return ContentContainer.ChildComponents(1).CastAs(Of Label)
      End Get
    End Property

    Private ReadOnly Property AdditionalInformationOuterContainer As Container
      Get
        Return ContentContainer.ChildComponents(2).CastAs(Of Container)
      End Get
    End Property

    Private ReadOnly Property AdditionalInformationInnerContainer As Container
      Get
        Return AdditionalInformationOuterContainer.ChildComponents.First.CastAs(Of Container)
      End Get
    End Property

    Private ReadOnly Property AdditionalInformationLabel As Label
      Get
        Return AdditionalInformationInnerContainer.ChildComponents.First.CastAs(Of Label)
      End Get
    End Property


    Private ReadOnly Property StackTraceTitleLabel As Label
      Get
        Return ContentContainer.ChildComponents(3).CastAs(Of Label)
      End Get
    End Property

    Private ReadOnly Property StackTraceOuterContainer As Container
      Get
        Return ContentContainer.ChildComponents(4).CastAs(Of Container)
      End Get
    End Property

    Private ReadOnly Property StackTraceInnerContainer As Container
      Get
        Return StackTraceOuterContainer.ChildComponents.First.CastAs(Of Container)
      End Get
    End Property

    Private ReadOnly Property StackTraceLabel As Label
      Get
        Return StackTraceInnerContainer.ChildComponents.First.CastAs(Of Label)
      End Get
    End Property


    Private ReadOnly Property FooterContainer As Container
      Get
        ' The footer is the sixth and last content child, so Last is the same as index 5.
        Return ContentContainer.ChildComponents.Last.CastAs(Of Container)
      End Get
    End Property


    ''' <summary>
    ''' Read by GetBoxHeight after construction to decide which optional panels take up space.
    ''' </summary>
    Private _Notification As Data.Notification = Nothing
    Private ReadOnly Property Notification As Data.Notification
      Get
        Return _Notification
      End Get
    End Property

    Private _Entity As Persistency.Entity = Nothing
    ''' <summary>
    ''' Optional and may be Nothing; it is handed back unchanged in every NotificationDialogResult.
    ''' </summary>
    Friend ReadOnly Property Entity As Persistency.Entity
      Get
        Return _Entity
      End Get
    End Property


    ''' <summary>
    ''' The children must be built before any accessor property is used, because each accessor
    ''' indexes into children that earlier steps created.
    ''' </summary>
    Friend Sub New(ByVal pNotification As Data.Notification, Optional ByVal pEntity As Persistency.Entity = Nothing, Optional ByVal pTag As Object = Nothing, Optional ByVal pClosedEventHandler As ClosedEventHandler = Nothing)
      Dim lLocalizedNotification As Data.LocalizedNotification = Nothing
      Dim lContentBuilder As System.Text.StringBuilder = Nothing

      ' Title and message come from the localized form, while additional information and the stack
      ' trace are read from the notification itself.
      lLocalizedNotification = pNotification.GetLocalizedNotification

      ' A horizontal title row and a vertical content column; this must run first, since every
      ' accessor below depends on them.
      Me.ChildComponents.AddItems(New Container(ComponentLength.FromPercentage(100), ComponentLength.FromAutomatic, ControlStackDirection.Horizontal, 0.0, ControlHorizontalAlignment.Left, ControlVerticalAlignment.Center), New Container(ComponentLength.FromPercentage(100), ComponentLength.FromAutomatic, ControlStackDirection.Vertical, 0.0, ControlHorizontalAlignment.Left, ControlVerticalAlignment.Top))
      With ContentContainer
        .CustomCssClassName = "Base_NotificationDialog_ContentContainer"

        ' Content stretches to full height only when an optional panel exists, matching the fixed
        ' height GetBoxHeight returns; otherwise its height stays automatic.
        If pNotification.HasStackTrace OrElse pNotification.HasAdditionalInformation Then .Height = ComponentLength.FromPercentage(100)

        ' Six children, in the order the positional accessors expect; the last is a right-aligned
        ' horizontal footer with 10.0 spacing between buttons.
        .Components.AddItems(New Label, New Label, New Container(ComponentLength.FromPercentage(100), ComponentLength.FromPercentage(100), ControlStackDirection.Vertical, 0.0, ControlHorizontalAlignment.Left, ControlVerticalAlignment.Top), New Label, New Container(ComponentLength.FromPercentage(100), ComponentLength.FromPercentage(100), ControlStackDirection.Vertical, 0.0, ControlHorizontalAlignment.Left, ControlVerticalAlignment.Top), New Container(ComponentLength.FromPercentage(100), ComponentLength.FromAutomatic, ControlStackDirection.Horizontal, 10.0, ControlHorizontalAlignment.Right, ControlVerticalAlignment.Center))
      End With
      ' Adds the symbol and CSS class for the type; a type matched by no case gets neither, and
      ' only the label below is added.
      With TitleContainer.Components
        Select Case pNotification.Type
          Case Data.Notification.NotificationType.Question
            TitleContainer.Components.AddItem(Symbol.Question)
            TitleContainer.CustomCssClassName = "Base_NotificationDialog_Title_Question"

          Case Data.Notification.NotificationType.Information
            TitleContainer.Components.AddItem(Symbol.Information)
            TitleContainer.CustomCssClassName = "Base_NotificationDialog_Title_Information"

          Case Data.Notification.NotificationType.Warning
            TitleContainer.Components.AddItem(Symbol.Warning)
            TitleContainer.CustomCssClassName = "Base_NotificationDialog_Title_Warning"

          Case Data.Notification.NotificationType.Exception
            TitleContainer.Components.AddItem(Symbol.Exception)
            TitleContainer.CustomCssClassName = "Base_NotificationDialog_Title_Exception"

        End Select
        ' Inside this With block, .Add targets the title row's components, so the label lands
        ' after any symbol.
        .Add(New Label)
      End With
      ' Each inner container is added before the next line asks for it through the accessor, which
      ' reads the outer container's first child.
      AdditionalInformationOuterContainer.Components.AddItem(New Container(ComponentLength.FromPercentage(100), ComponentLength.FromPercentage(100), ControlStackDirection.Horizontal, 0.0, ControlHorizontalAlignment.Left, ControlVerticalAlignment.Top))
      AdditionalInformationInnerContainer.Components.AddItem(New Label)
      StackTraceOuterContainer.Components.AddItem(New Container(ComponentLength.FromPercentage(100), ComponentLength.FromPercentage(100), ControlStackDirection.Vertical, 0.0, ControlHorizontalAlignment.Left, ControlVerticalAlignment.Top))
      StackTraceInnerContainer.Components.AddItem(New Label)
      With TitleLabel
        .CustomCssClassName = "Base_NotificationDialog_Title_Caption"
        .Text = lLocalizedNotification.Title
      End With
      With MessageLabel
        .CustomCssClassName = "Base_NotificationDialog_Message"
        .Width = ComponentLength.FromPercentage(100)
        ' Message markup is the message text, then a list of item messages, then one div per
        ' category holding a title span and that category's own list.
        lContentBuilder = New System.Text.StringBuilder
        lContentBuilder.Append(lLocalizedNotification.Message)
        lContentBuilder.Append(HtmlSupporter.ConvertToEnumerationHtmlCode(lLocalizedNotification.GetItemMessages, "Base_NotificationDialog_Listing"))
        For Each lCategory As Data.LocalizedNotificationCategory In lLocalizedNotification.Categories
          lContentBuilder.Append("<div class='Base_NotificationDialog_Category'>")
          lContentBuilder.Append($"<span class='Base_NotificationDialog_CategoryTitle'>{lCategory.Title}</span><br>")
          lContentBuilder.Append(HtmlSupporter.ConvertToEnumerationHtmlCode(lCategory.GetItemMessages, "Base_NotificationDialog_CategoryListing"))
          lContentBuilder.Append("</div>")
        Next
        ' Wrapping is on and text is justified, so a long message stays within the dialog's
        ' 750-pixel maximum width.
        .Text = lContentBuilder.ToString
        .WrapText = True
        .HorizontalAlignment = HorizontalTextAlignment.Justified
      End With
      With AdditionalInformationTitleLabel
        ' Panels without content are hidden rather than left out, so the child indices above stay
        ' fixed for every notification.
        .Visible = pNotification.HasAdditionalInformation
        .CustomCssClassName = "Base_NotificationDialog_AdditionalInformation_Title"
        .Text = "ADDITIONAL INFORMATION"
      End With
      With AdditionalInformationOuterContainer
        .Visible = pNotification.HasAdditionalInformation
        .CustomcssClassName = "Base_NotificationDialog_AdditionalInformationOuterContainer"
      End With
      With AdditionalInformationInnerContainer
        ' Additional information shows scrollbars only when its text overflows; because wrapping
        ' is off below, long lines scroll sideways.
        .HorizontalScrollingType = ControlScrollingType.Automatic
        .VerticalScrollingType = ControlScrollingType.Automatic
      End With
      With AdditionalInformationLabel
        .Visible = pNotification.HasAdditionalInformation
        .CustomCssClassName = "Base_NotificationDialog_AdditionalInformation"
        .Text = pNotification.AdditionalInformation
        .Height = ComponentLength.FromAutomatic
        .VerticalAlignment = ControlVerticalAlignment.Top
        .WrapText = False
      End With
      With StackTraceTitleLabel
        .Visible = pNotification.HasStackTrace
        .CustomCssClassName = "Base_NotificationDialog_StackTrace_Title"
        .Text = "STACK TRACE"
      End With
      With StackTraceOuterContainer
        .Visible = pNotification.HasStackTrace
        .CustomCssClassName = "Base_NotificationDialog_StackTraceOuterContainer"
      End With
      With StackTraceInnerContainer
        ' The stack trace always shows both scrollbars, and with wrapping off each frame stays on
        ' one line.
        .HorizontalScrollingType = ControlScrollingType.Always
        .VerticalScrollingType = ControlScrollingType.Always
      End With
      With StackTraceLabel
        .Visible = pNotification.HasStackTrace
        .CustomCssClassName = "Base_NotificationDialog_StackTrace"
        .Text = pNotification.StackTrace
        .Height = ComponentLength.FromAutomatic
        .VerticalAlignment = ControlVerticalAlignment.Top
        .WrapText = False
      End With
      With FooterContainer
        .CustomCssClassName = "Base_NotificationDialog_Footer"
        ' OK is added for every type and Cancel only for Question; both buttons carry a symbol and
        ' an empty caption.
        .Components.Add(New Button(Symbol.Okay, String.Empty))
        AddHandler .Components.Last.CastAs(Of Button).Clicked, AddressOf OkayButton_Clicked
        Select Case pNotification.Type
          Case Data.Notification.NotificationType.Question
            .Components.Add(New Button(Symbol.Cancel, String.Empty))
            AddHandler .Components.Last.CastAs(Of Button).Clicked, AddressOf CancelButton_Clicked

        End Select
      End With
      Me._Notification = pNotification
      Me._Entity = pEntity
      Me.Tag = pTag
      ' Attached last, and only if given; callers using the shorter overloads can still attach a
      ' handler to Closed themselves.
      If pClosedEventHandler IsNot Nothing Then AddHandler Me.Closed, pClosedEventHandler
    End Sub

    ''' <summary>
    ''' Same as the main constructor, without a Closed handler.
    ''' </summary>
    Friend Sub New(ByVal pNotification As Data.Notification, ByVal pEntity As Persistency.Entity, ByVal pTag As Object)
      Me.New(pNotification, pEntity, pTag, Nothing)
    End Sub

    ''' <summary>
    ''' No entity and no tag, so the result's Entity and Tag are Nothing.
    ''' </summary>
    Friend Sub New(ByVal pNotification As Data.Notification, ByVal pClosedEventHandler As ClosedEventHandler)
      Me.New(pNotification, Nothing, Nothing, pClosedEventHandler)
    End Sub

    Friend Sub New(ByVal pNotification As Data.Notification)
      Me.New(pNotification, Nothing, Nothing, Nothing)
    End Sub


    Protected Overrides Function GetBoxCssClassName() As String
      Return "Base_NotificationDialog"
    End Function

    Friend Overrides Function GetBoxWidth() As ComponentLength
      Return ComponentLength.FromAutomatic
    End Function

    ''' <summary>
    ''' Height is the sum of panel allowances: both panels give 500 + 250 = 750, stack trace only
    ''' gives 500, additional information only gives 250, neither leaves the height automatic.
    ''' Double.MinValue is never returned, since it is reset to 0 in the only branch that uses it.
    ''' </summary>
    Friend Overrides Function GetBoxHeight() As ComponentLength
      Dim lHeight As Double = Double.MinValue

      If Me.Notification.HasStackTrace OrElse Me.Notification.HasAdditionalInformation Then
        lHeight = 0
        If Me.Notification.HasStackTrace Then lHeight += 500
        If Me.Notification.HasAdditionalInformation Then lHeight += 250

        Return ComponentLength.FromAbsolute(lHeight)
      Else
        Return ComponentLength.FromAutomatic
      End If
    End Function

    ''' <summary>
    ''' Vertical stacking places the title row above the content column.
    ''' </summary>
    Friend Function GetBoxStackDirection() As ControlStackDirection
      Return ControlStackDirection.Vertical
    End Function

    Protected Overrides Function GetBoxCustomCssStyleProperties() As CssStylePropertyCollection
      ' Keeps the base properties and adds a width range of 400 to 750 pixels and a maximum height
      ' of half the viewport, which can cap the absolute height from GetBoxHeight (750 can exceed
      ' it on a small screen).
      Return New CssStylePropertyCollection(MyBase.GetBoxCustomCssStyleProperties, CssStyleMinWidthProperty.FromPixels(400), CssStyleMaxWidthProperty.FromPixels(750), CssStyleMaxHeightProperty.FromViewPointPercentage(50))
    End Function


    Private Sub OkayButton_Clicked(ByVal pSender As String)
      ' Closes first, then raises Closed with HasBeenCancelled False, so handlers run after the
      ' close request has been made.
      Page.CloseNotificationDialog()
      RaiseEvent Closed(New NotificationDialogResult(Me, Me.Entity, Me.Tag, False))
    End Sub

    ''' <summary>
    ''' Same order as OK, but the result reports HasBeenCancelled True; this button exists only for
    ''' Question notifications.
    ''' </summary>
    Private Sub CancelButton_Clicked(ByVal pSender As String)
      Page.CloseNotificationDialog()
      RaiseEvent Closed(New NotificationDialogResult(Me, Me.Entity, Me.Tag, True))
    End Sub

    ''' <summary>
    ''' Read-only bundle passed with Closed: the dialog, its entity and tag, and which button closed
    ''' it, all set once in the constructor.
    ''' </summary>
    Friend Class NotificationDialogResult

      Private _Dialog As NotificationDialog = Nothing
      Friend ReadOnly Property Dialog As NotificationDialog
        Get
          Return _Dialog
        End Get
      End Property

      Private _Entity As Persistency.Entity = Nothing
      Friend ReadOnly Property Entity As Persistency.Entity
        Get
          Return _Entity
        End Get
      End Property

      Private _Tag As Object = Nothing
      Friend ReadOnly Property Tag As Object
        Get
          Return _Tag
        End Get
      End Property

      Private _HasBeenCancelled As Boolean = False
      Friend ReadOnly Property HasBeenCancelled As Boolean
        Get
          Return _HasBeenCancelled
        End Get
      End Property


      Friend Sub New(ByVal pDialog As NotificationDialog, ByVal pEntity As Persistency.Entity, ByVal pTag As Object, ByVal pHasBeenCancelled As Boolean)
        MyBase.New()
        Me._Dialog = pDialog
        Me._Entity = pEntity
        Me._Tag = pTag
        Me._HasBeenCancelled = pHasBeenCancelled
      End Sub

    End Class

  End Class
End Namespace
