' A ToolTip subclass that draws its own content as wrapped text. The Popup handler measures the
' tooltip's text to size the window, and the Draw handler then moves that window next to the
' cursor and paints the background, the border and the text. Both handlers use the same 9pt Segoe
' UI font and the same scaled wrap width of 500. That keeps the size computed in Popup in step
' with what Draw paints.
Imports QuabeTor.Designer.Runtime

Namespace Ui.Desktop
Public Class FormattedToolTip
    Inherits ToolTip
    Public Sub New()
        Call MyBase.New
        Me.InitialDelay = 1000
        ' Short.MaxValue is 32767 ms, so the tip stays up for about 33 seconds unless the pointer
        ' leaves.
        Me.AutoPopDelay = Short.MaxValue
        ' Without OwnerDraw the Draw event is not raised, and the custom painting below would
        ' never run.
        Me.OwnerDraw = True
        Me.ForeColor = Color.FromArgb(80, 80, 80)
        Me.BackColor = Color.FromArgb(255, 255, 245)
    End Sub
    Private Sub FormattedToolTip_Draw(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawToolTipEventArgs) Handles Me.Draw
        Dim pHandle As IntPtr
        Dim pCommandBar As BaseControl
        pCommandBar = UiSupporter.GetBaseControl(e.AssociatedControl)

        ' The tooltip's window handle is not public on ToolTip, so it is read through reflection
        ' for the move call below.
        pHandle = CType(GetType(ToolTip).GetProperty("Handle", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Me), IntPtr)

        ' Places the window 5 to the right and 10 below the cursor (scaled), and keeps the size
        ' chosen in Popup.
        Platform.Windows.Win32Supporter.MoveWindow(pHandle, Cursor.Position.X + pCommandBar.DpiContext.Scale(5.0!), Cursor.Position.Y + pCommandBar.DpiContext.Scale(10.0!), e.Bounds.Width, e.Bounds.Height, False)

        e.DrawBackground()
        e.DrawBorder()
        Using pFont As New Font("Segoe UI", 9)
            ' Text starts at a scaled (5, 5) offset. Popup adds 10 to each dimension, which leaves
            ' a 5-unit margin on each side.
            Rendering.GdiPlus.GdiPlusRenderer.RenderText(e.Graphics, New Point(pCommandBar.DpiContext.Scale(5.0!), pCommandBar.DpiContext.Scale(5.0!)), Rendering.GdiPlus.GdiPlusRenderer.CalculateTextWrap(e.Graphics, e.ToolTipText, pFont, pCommandBar.DpiContext.Scale(500.0!)), pFont, Color.FromArgb(80, 80, 80))
        End Using
    End Sub
    Private Sub FormattedToolTip_Popup(ByVal sender As Object, ByVal e As System.Windows.Forms.PopupEventArgs) Handles Me.Popup
        Dim pText As Rendering.GdiPlus.GdiPlusText = Nothing
        Dim pSize As New SizeF(SizeF.Empty)
        Dim pBaseControl As BaseControl
        pBaseControl = UiSupporter.GetBaseControl(e.AssociatedControl)
        Using pGraphics As Graphics = pBaseControl.CreateGraphics
            Using pFont As New Font("Segoe UI", 9)
                pText = Rendering.GdiPlus.GdiPlusRenderer.CalculateTextWrap(pGraphics, MyBase.GetToolTip(e.AssociatedControl), pFont, pBaseControl.DpiContext.Scale(500.0!))
                pSize = Rendering.GdiPlus.GdiPlusRenderer.MeasureText(pGraphics, pText, pFont)
            End Using
            ' Pads the measured text by a scaled 10. For example, text measuring 200×30 at scale 1
            ' gives a 210×40 tooltip.
            e.ToolTipSize = New Size(CInt(pSize.Width + pBaseControl.DpiContext.Scale(10.0!)), CInt(pSize.Height + pBaseControl.DpiContext.Scale(10.0!)))
        End Using
    End Sub
End Class
End Namespace
