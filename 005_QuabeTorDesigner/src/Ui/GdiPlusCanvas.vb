' Hosts a scrollable drawing surface whose pixels come entirely from event handlers. A layout pass
' sizes the DPI-scaled vertical scrollbar and the picture box, then a render pass asks listeners
' for the content size and configures the scrollbar. It then raises Render with a fresh
' GdiPlusDevice whose bitmap becomes the picture box image. Scrollbar position maps to a pixel
' offset through the overflow height kept in the scrollbar's Tag, and mouse events are shifted by
' that offset into content coordinates.
Namespace Ui
Partial Friend Class GdiPlusCanvas
    Inherits BaseControl

    Friend Event Render(pDevice As Designer.Rendering.GdiPlus.GdiPlusDevice, pSection As Rectangle, pRegion As Rectangle)
    Friend Event QueryContentSize(ByRef pSize As Size, pAvailableSize As Size)
    Friend Event CanvasClicked(pLocation As Point)
    Friend Event CanvasMouseMoved(pLocation As Point)

    ''' <summary>
    ''' Reentrancy guard: changing scrollbar properties during a render raises ValueChanged, which
    ''' calls PerformRendering again, and the flag makes that nested call do nothing.
    ''' </summary>
    Private Property IsCurrentlyBeingRendered As Boolean = False

    Private Sub PerformLayouting()
        Me.VerticalSbr.Width = Me.DpiContext.Scale(17)

        With Me.ContentPbx
            .Top = 0
            .Left = 0
            .Width = MyBase.ClientRectangle.Width - Me.VerticalSbr.Width
            .Height = MyBase.ClientRectangle.Height
        End With

        Me.PerformRendering()
    End Sub

    Friend Function GetCanvasSize() As Size
        Return New Size(MyBase.ClientRectangle.Width - Me.VerticalSbr.Width, MyBase.ClientRectangle.Height)
    End Function

    Friend Sub PerformRendering(Optional pScrollToBottom As Boolean = False)
        Dim lCanvasSize As Size = System.Drawing.Size.Empty
        Dim lContentSize As Size = System.Drawing.Size.Empty

        If Not Me.IsCurrentlyBeingRendered Then
            Me.IsCurrentlyBeingRendered = True

            Try
                lCanvasSize = Me.GetCanvasSize()
                RaiseEvent QueryContentSize(lContentSize, lCanvasSize)

                ' When the content fits, the scrollbar is disabled so GetScrollOffsetY yields 0.
                If lContentSize.Height <= lCanvasSize.Height Then
                    With Me.VerticalSbr
                        .Enabled = False
                        .Minimum = 0
                        .Maximum = 100
                        .Value = 0
                        .LargeChange = 25
                    End With
                Else
                    With Me.VerticalSbr
                        If .Enabled Then
                            Dim lScrollPositionOffsetY As Integer = .Value
                        End If

                        .Enabled = True
                        .SmallChange = 1
                        .LargeChange = 10
                        .Minimum = 0
                        ' Maximum 109 with LargeChange 10 lets Value reach only 0 to 100, so Value
                        ' acts as a percentage of the overflow height stored in Tag.
                        .Maximum = 109
                        .Tag = lContentSize.Height - lCanvasSize.Height

                        If pScrollToBottom Then
                            .Value = Me.GetScrollMaximumY()
                        End If
                    End With
                End If

                Using lDevice As New Rendering.GdiPlus.GdiPlusDevice(lCanvasSize.Width, lCanvasSize.Height)
                    ' Section is the visible slice in content coordinates, and region is where
                    ' that slice lands on the device.
                    RaiseEvent Render(lDevice, New Rectangle(0, Me.GetScrollOffsetY(), lCanvasSize.Width, lCanvasSize.Height), New Rectangle(0, 0, lCanvasSize.Width, lCanvasSize.Height))
                    Me.ContentPbx.Image = lDevice.GetBitmap()
                End Using
            Finally
                Me.IsCurrentlyBeingRendered = False
            End Try
        End If

    End Sub

    Private Function GetScrollOffsetY() As Integer
        ' Example: content 1500 high and canvas 500 give Tag 1000, and Value 50 gives an offset of
        ' 500.
        Return CInt(If(Me.VerticalSbr.Enabled, (Me.VerticalSbr.Value * Me.VerticalSbr.Tag / 100), 0))
    End Function

    Private Function GetScrollMaximumY() As Integer
        ' With the values set in PerformRendering this is 1 + 109 - 10 = 100, the largest
        ' reachable Value.
        Return 1 + Me.VerticalSbr.Maximum - Me.VerticalSbr.LargeChange
    End Function

    Private Sub GdiPlusCanvas_DpiContextChanged() Handles Me.DpiContextChanged
        If Me.DpiContext IsNot Nothing Then
            Me.PerformLayouting()
            Me.PerformRendering()
        End If
    End Sub

    Private Sub GdiPlusCanvas_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        If Me.DpiContext IsNot Nothing Then
            Me.PerformLayouting()
            Me.PerformRendering()
        End If
    End Sub

    Private Sub VerticalSbr_ValueChanged(sender As Object, e As EventArgs) Handles VerticalSbr.ValueChanged
        Me.PerformRendering()
    End Sub

    Private Sub ContentPbx_MouseClick(sender As Object, e As MouseEventArgs) Handles ContentPbx.MouseClick
        ' Adds the scroll offset so listeners receive content coordinates rather than picture box
        ' coordinates.
        RaiseEvent CanvasClicked(New Point(e.X, e.Y + Me.GetScrollOffsetY()))
    End Sub

    Private Sub ContentPbx_MouseMove(sender As Object, e As MouseEventArgs) Handles ContentPbx.MouseMove
        RaiseEvent CanvasMouseMoved(New Point(e.X, e.Y + Me.GetScrollOffsetY()))
    End Sub

End Class
End Namespace
