' Shows ListItem rows stacked vertically on the ContentCvs canvas and tracks one selected item.
' Each paint runs Render, which has every item draw itself at a running Y position and then sizes
' the canvas to the widest row and the total height. Item edits and selection changes go through
' NotifyContentChanged, which drops a selection no longer in Items and repaints. A
' ListUpdateContext defers painting during bulk edits.
Namespace Ui
Partial Friend Class List
    Inherits BaseControl


    Friend Event SelectedItemChanged()

    Private m_SelectedItem As ListItem = Nothing

    Friend Event ItemDoubleClicked()

    Friend ReadOnly Property Items As New ListItemCollection(Me)

    Friend Property SelectedItem() As ListItem
        Get
            Return m_SelectedItem
        End Get
        Set(ByVal Value As ListItem)
            ' Assigning the current item again does nothing, so there is no repaint and no event.
            ' NotifyContentChanged may reset the value to Nothing before the event fires.
            If Value Is m_SelectedItem Then
                Return
            End If
            m_SelectedItem = Value
            NotifyContentChanged()
            RaiseEvent SelectedItemChanged()
        End Set
    End Property


    Private Property SuppressRendering As Boolean = False
    ''' <summary>
    ''' Set when a paint was skipped under suppression, which tells ListUpdateContext that a refresh
    ''' is owed.
    ''' </summary>
    Private Property RenderingRegistered As Boolean = False

    Private Sub Render(ByVal pDevice As Graphics)

        Dim wMaxWidth As Integer = Integer.MinValue
        Dim wMaxHeight As Integer = Integer.MinValue
        Dim wCurrentX As Integer = Integer.MinValue
        Dim wCurrentY As Integer = Integer.MinValue
        Dim wFont = Nothing

        ' An empty list shrinks the canvas to 10x10 before the suppression check, so this happens
        ' even inside an update context.
        If Items.Count() = 0 Then
            ContentCvs.Size() = New Size(10, 10)
            Return

        ElseIf SuppressRendering Then
            RenderingRegistered = True
            Return

        End If

        wFont = New Font("Segoe UI", 9, FontStyle.Regular)
        ' Row height is the font's line height plus a scaled padding. For example, a 16-pixel line
        ' plus a padding that scales to 4 gives 20-pixel rows.
        Dim wItemHeight As Integer = Rendering.GdiPlus.GdiPlusRenderer.CalculateLineHeight(pDevice, wFont) + DpiContext.Scale(4)

        wCurrentX = 0
        wCurrentY = 0

        ' Each item returns its right edge and the Y of the next row. Three 20-pixel rows end at Y
        ' 60, which becomes the canvas height.
        For Each it As ListItem In Items

            Dim wResult As Point = it.Render(pDevice, wFont, wCurrentX, wCurrentY, wItemHeight)

            If wResult.X > wMaxWidth Then
                wMaxWidth = wResult.X
            End If

            wCurrentY = wResult.Y

        Next

        If ContentCvs.Width <> wMaxWidth OrElse ContentCvs.Height <> wCurrentY Then
            ContentCvs.Size() = New Size(wMaxWidth, wCurrentY)
        End If

        DirectCast(wFont, Font).Dispose()

    End Sub

    Friend Function CreateUpdateContext() As ListUpdateContext
        Return New ListUpdateContext(Me)
    End Function

    ''' <summary>
    ''' Called by the list and by ListItem setters. Clearing a selection whose item was removed goes
    ''' back through SelectedItem, so the change event still fires.
    ''' </summary>
    Friend Sub NotifyContentChanged()
        If Me.SelectedItem IsNot Nothing AndAlso Me.Items.Contains(Me.SelectedItem) = False Then
            Me.SelectedItem = Nothing
        End If
        Refresh()
    End Sub

    Private Sub List_MouseClick(ByVal sender As Object, ByVal e As MouseEventArgs) Handles MyBase.MouseClick
        Me.SelectedItem = Nothing
    End Sub

    Private Sub ContentCvs_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles ContentCvs.Paint
        Me.Render(e.Graphics)
    End Sub

    ''' <summary>
    ''' Hit-tests against the rectangles cached by the last Render. The first match wins, and a
    ''' click below all rows clears the selection.
    ''' </summary>
    Private Sub ContentCvs_MouseClick(ByVal sender As Object, ByVal e As MouseEventArgs) Handles ContentCvs.MouseClick
        For Each it As ListItem In Me.Items

            If it.CachedSelectionRectangle.Contains(e.Location) Then
                Me.SelectedItem = it
                Return
            End If

        Next

        Me.SelectedItem = Nothing
    End Sub

    Private Sub ContentCvs_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles ContentCvs.MouseDoubleClick
        If Me.SelectedItem IsNot Nothing Then
            RaiseEvent ItemDoubleClicked()
        End If
    End Sub

    ''' <summary>
    ''' Meant for a Using block. Construction suppresses painting, and Dispose lifts the suppression
    ''' and refreshes only if a paint was skipped in the meantime.
    ''' </summary>
    Friend Class ListUpdateContext
        Implements IDisposable

        Private ReadOnly Property List As List = Nothing
        Private Property IsDisposed As Boolean = False

        Friend Sub New(ByVal pList As List)
            List = pList
            List.SuppressRendering = True
        End Sub

        Protected Overloads Overridable Sub Dispose(ByVal pDisposing As Boolean)
            If IsDisposed = False Then
                If pDisposing Then
                    List.SuppressRendering = False
                    If List.RenderingRegistered Then
                        List.Refresh()
                    End If
                End If
                IsDisposed = True
            End If
        End Sub

        Overloads Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

    End Class

End Class
End Namespace
