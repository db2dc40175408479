' Shows a modal dialog for a localized notification, with an icon chosen by type, the wrapped
' message, bulleted items, titled groups of bulleted items, and optional additional-information
' and stack-trace fields. Show builds the form, sets the icon, stores the notification and runs
' ShowDialog. The content panel's Paint handler draws all the text with the GdiPlus renderer and
' tracks a running y position and the widest right edge. From those it places the optional fields
' and resizes the form to fit, so layout depends on painting and on the stored notification.
Imports QuabeTor.Designer.Rendering.GdiPlus
Imports QuabeTor.Interop

Namespace Ui

    Friend Class NotificationForm
        Inherits BaseForm

#Region "Fields"

        ''' <summary>
        ''' Stays Nothing until Show assigns it, and the Paint handler reads every part of it, so it
        ''' must be set before the form is first painted.
        ''' </summary>
        Private Property Notification As LocalizedNotificationStructure = Nothing

#End Region

#Region "Constructor"

        Friend Sub New()

            ' This call is required by the designer.
            InitializeComponent()

            ' Add any initialization after the InitializeComponent() call.
            Initialize()

        End Sub

#End Region

#Region "Methods"

        Friend Overrides Sub Initialize()

            ' Configure form
            Width = DpiContext.Scale(650)
            ' This starting size is only provisional, because the Paint handler replaces it with a
            ' size fitted to the drawn content.
            Height = DpiContext.Scale(531)
            CenterToParent()

            ' Initialize base control
            MyBase.Initialize()

        End Sub

        Friend Overrides Sub PerformLayouting()

            ' Layout form
            MyBase.PerformLayouting()

            ' Layout close button
            With CloseBtn
                .Width = DpiContext.Scale(28)
                .Height = DpiContext.Scale(26)
                ' Anchors the button 10 scaled pixels in from the bottom-right corner of the
                ' current client area.
                .Top = ClientRectangle.Height - DpiContext.Scale(10) - .Height
                .Left = ClientRectangle.Width - DpiContext.Scale(10) - .Width
                .Image = DpiContext.Scale(My.Resources.Image_Okay_016)
            End With

            ' Layout content panel
            With ContentPnl
                .Width = ClientRectangle.Width
                ' The panel stops 10 scaled pixels above the close button, so the button is never
                ' covered by the drawn content.
                .Height = CloseBtn.Top - DpiContext.Scale(10)
                .Left = 0
                .Top = 0
            End With

            ' Layout image picture box
            With ImagePbx
                .Width = DpiContext.Scale(30)
                .Height = DpiContext.Scale(30)
                .Top = DpiContext.Scale(22)
                .Left = DpiContext.Scale(22)
            End With

            ' Layout the rest
            AdditionalInformationLbl.Left = DpiContext.Scale(19)
            AdditionalInformationFld.Font = DpiContext.Scale(New Font("Segoe UI", 9, FontStyle.Regular))
            StackTraceFld.Font = DpiContext.Scale(New Font("Segoe UI", 9, FontStyle.Regular))

        End Sub

        ''' <summary>
        ''' If the type matches none of the three cases, the picture box is left without an image.
        ''' Dispose is called explicitly because a form shown with ShowDialog is only hidden when it
        ''' closes, not disposed.
        ''' </summary>
        Friend Shared Sub Show(pNotification As LocalizedNotificationStructure)

            ' Create form
            Dim vInstance As New NotificationForm With {.Text = pNotification.Title}
            Select Case pNotification.Type
                Case NotificationType.Information : vInstance.ImagePbx.Image = vInstance.DpiContext.Scale(My.Resources.Image_Win32MessageBox_Information_030)
                Case NotificationType.Warning : vInstance.ImagePbx.Image = vInstance.DpiContext.Scale(My.Resources.Image_Win32MessageBox_Warning_030)
                Case NotificationType.[Exception] : vInstance.ImagePbx.Image = vInstance.DpiContext.Scale(My.Resources.Image_Win32MessageBox_Error_030)
            End Select

            ' Show form
            vInstance.Notification = pNotification
            vInstance.Refresh()
            vInstance.ShowDialog()
            vInstance.Dispose()

        End Sub

#End Region

#Region "Event Handlers"

        ''' <summary>
        ''' vTextHeight works as the y cursor for the next block, and vMaxTextWidth holds the
        ''' furthest right edge reached so far. Both feed the field placement and the final resize.
        ''' </summary>
        Private Sub ContentPnl_Paint(sender As Object, e As PaintEventArgs) Handles ContentPnl.Paint
            Dim g As Graphics = e.Graphics

            Dim vFont As Font = System.Drawing.SystemFonts.DialogFont
            Dim vLineHeight As Integer = vFont.Height
            Dim vText As GdiPlusText = Nothing
            Dim vLeft As Integer = 0
            ' Text wraps at the available width from the indent to this edge. At 100% scaling the
            ' message at x 60 wraps within 740 pixels.
            Dim vRightEdge As Integer = DpiContext.Scale(800)
            Dim vTextWidth As Integer = 0
            Dim vMaxTextWidth As Integer = 0
            Dim vTextHeight As Integer = 0

            ' Calculate and draw notification message
            vLeft = DpiContext.Scale(60)
            vTextHeight = DpiContext.Scale(20)
            vText = GdiPlusRenderer.CalculateTextWrap(g, Notification.Message, vFont, vRightEdge - vLeft)
            GdiPlusRenderer.RenderText(g, New Point(vLeft, vTextHeight), vText, vFont, Color.FromKnownColor(KnownColor.ControlText))
            ' Adding vLeft turns the measured width into the right edge of the block, which the
            ' resize step compares across all blocks.
            vTextWidth = CInt(GdiPlusRenderer.MeasureText(g, vText, vFont).Width + vLeft)
            If vTextWidth > vMaxTextWidth Then vMaxTextWidth = vTextWidth
            ' Each wrapped line is counted as one font height, so three lines advance the cursor
            ' by three times vFont.Height.
            vTextHeight += vLineHeight * vText.Lines.Count
            vTextHeight += DpiContext.Scale(10)

            ' Calculate and draw notification items
            vLeft = DpiContext.Scale(75)
            For Each vItem In Notification.Items
                vText = GdiPlusRenderer.CalculateTextWrap(g, vItem.Message, vFont, vRightEdge - vLeft)
                GdiPlusRenderer.RenderText(g, New Point(vLeft - DpiContext.Scale(15), vTextHeight - 1), "•", vFont, Color.FromKnownColor(KnownColor.ControlText))
                GdiPlusRenderer.RenderText(g, New Point(vLeft, vTextHeight), vText, vFont, Color.FromKnownColor(KnownColor.ControlText))
                vTextWidth = CInt(GdiPlusRenderer.MeasureText(g, vText, vFont).Width + vLeft)
                If vTextWidth > vMaxTextWidth Then vMaxTextWidth = vTextWidth
                vTextHeight += vLineHeight * vText.Lines.Count
            Next

            ' Calculate and draw notification categories and items
            For Each vCategory In Notification.Categories
                vTextHeight += DpiContext.Scale(10)
                vLeft = DpiContext.Scale(90)
                vText = GdiPlusRenderer.CalculateTextWrap(g, "<b>" & vCategory.Title & "</b>", vFont, vRightEdge - vLeft)
                GdiPlusRenderer.RenderText(g, New Point(vLeft, vTextHeight), vText, vFont, Color.FromKnownColor(KnownColor.ControlText))
                vTextWidth = CInt(GdiPlusRenderer.MeasureText(g, vText, vFont).Width + vLeft)
                If vTextWidth > vMaxTextWidth Then vMaxTextWidth = vTextWidth
                vTextHeight += vLineHeight * vText.Lines.Count
                vTextHeight += DpiContext.Scale(5)
                vLeft = DpiContext.Scale(115)
                For Each vItem In vCategory.Items
                    vText = GdiPlusRenderer.CalculateTextWrap(g, vItem.Message, vFont, vRightEdge - vLeft)
                    GdiPlusRenderer.RenderText(g, New Point(vLeft - DpiContext.Scale(15), vTextHeight - 1), "•", vFont, Color.FromKnownColor(KnownColor.ControlText))
                    GdiPlusRenderer.RenderText(g, New Point(vLeft, vTextHeight), vText, vFont, Color.FromKnownColor(KnownColor.ControlText))
                    vTextWidth = CInt(GdiPlusRenderer.MeasureText(g, vText, vFont).Width + vLeft)
                    If vTextWidth > vMaxTextWidth Then vMaxTextWidth = vTextWidth
                    vTextHeight += vLineHeight * vText.Lines.Count
                Next
            Next

            ' Layout additional information
            If Notification.AdditionalInformation <> String.Empty Then

                ' Show and label
                AdditionalInformationLbl.Visible = True
                AdditionalInformationFld.Visible = True

                ' Set text
                AdditionalInformationFld.Text = Notification.AdditionalInformation

                ' Make sure label is drawn at some minimum
                AdditionalInformationLbl.Top = Math.Max(vTextHeight + DpiContext.Scale(10), DpiContext.Scale(67))
                AdditionalInformationLbl.Left = DpiContext.Scale(16)
                AdditionalInformationFld.Top = AdditionalInformationLbl.Bottom + DpiContext.Scale(5)
                AdditionalInformationFld.Left = DpiContext.Scale(22)
                ' The 22 pixel margin is used on both sides, so the field is centred across the
                ' client width.
                AdditionalInformationFld.Width = ClientRectangle.Width - 2 * AdditionalInformationFld.Left
                AdditionalInformationFld.Height = DpiContext.Scale(96)

                ' Update y-pos
                vTextHeight = AdditionalInformationFld.Bottom

            Else

                AdditionalInformationLbl.Visible = False
                AdditionalInformationFld.Visible = False

            End If

            ' Layout stack trace
            If Notification.StackTrace <> String.Empty Then

                ' Show and label
                StackTraceLbl.Visible = True
                StackTraceFld.Visible = True

                ' Set text
                StackTraceFld.Text = Notification.StackTrace

                ' Make sure label is drawn at some minimum
                StackTraceLbl.Top = Math.Max(vTextHeight + DpiContext.Scale(10), DpiContext.Scale(67))
                StackTraceLbl.Left = DpiContext.Scale(16)
                StackTraceFld.Top = StackTraceLbl.Bottom + DpiContext.Scale(5)
                StackTraceFld.Left = DpiContext.Scale(22)
                StackTraceFld.Width = ClientRectangle.Width - 2 * StackTraceFld.Left
                StackTraceFld.Height = DpiContext.Scale(96)

                ' Update y-pos
                vTextHeight = StackTraceFld.Bottom

            Else

                StackTraceLbl.Visible = False
                StackTraceFld.Visible = False

            End If

            ' Resize
            vMaxTextWidth = Math.Max(vMaxTextWidth, DpiContext.Scale(250))
            ' Resizing only when the size differs means that later paints with an unchanged layout
            ' leave the size alone.
            If ClientRectangle.Width <> vMaxTextWidth + DpiContext.Scale(30) OrElse
               ClientRectangle.Height <> vTextHeight + DpiContext.Scale(60) Then
                Size = New System.Drawing.Size(Width - ClientRectangle.Width + vMaxTextWidth + DpiContext.Scale(30),
                                               Height - ClientRectangle.Height + vTextHeight + DpiContext.Scale(60))
            End If
            CenterToScreen()
            ' The button is placed again because the resize just above can move the client's
            ' bottom-right corner. BringToFront keeps it drawn above the content panel.
            With CloseBtn
                .Width = DpiContext.Scale(28)
                .Height = DpiContext.Scale(26)
                .Top = ClientRectangle.Height - DpiContext.Scale(10) - .Height
                .Left = ClientRectangle.Width - DpiContext.Scale(10) - .Width
                .Image = DpiContext.Scale(My.Resources.Image_Okay_016)
                .BringToFront()
            End With

        End Sub

        ''' <summary>
        ''' Closing ends ShowDialog, which returns control to Show so that it can dispose the form.
        ''' </summary>
        Private Sub CloseBtn_Click(sender As Object, e As EventArgs) Handles CloseBtn.Click

            ' Close form
            Close()

        End Sub

#End Region

    End Class

End Namespace
