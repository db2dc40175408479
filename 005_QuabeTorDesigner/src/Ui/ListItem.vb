' Holds one row of a List: an image, text, an indent level and a Tag, plus a reference to its
' owning list. Changing the image, text or indent asks the parent to repaint, and selection is
' stored on the parent rather than on the item. Render draws the row where the list says, caches
' its clickable rectangle, and returns where the next row starts.
Namespace Ui
Friend Class ListItem
    Private m_Image As Image = Nothing
    Private m_Text As String = String.Empty
    Private m_Indent As Integer = 0
    ''' <summary>
    ''' Filled by Render. List hit-tests clicks against it, so it reflects the last paint.
    ''' </summary>
    Private m_CachedSelectionRectangle As Rectangle = Rectangle.Empty
    ''' <summary>
    ''' Set through SetParent. Without it, the setters change fields without a repaint, and
    ''' selection is unavailable.
    ''' </summary>
    Private Property ParentList As List = Nothing
    Friend Property Tag As Object = Nothing

    Friend Property Image() As Image
        Get
            Return m_Image
        End Get
        Set(ByVal Value As Image)
            If Value Is m_Image Then
                Return
            End If
            m_Image = Value
            NotifyContentChanged()
        End Set
    End Property

    Friend Property Text() As String
        Get
            Return m_Text
        End Get
        Set(ByVal Value As String)
            If Value = m_Text Then
                Return
            End If
            m_Text = Value
            NotifyContentChanged()
        End Set
    End Property

    Friend Property Indent() As Integer
        Get
            Return m_Indent
        End Get
        Set(ByVal Value As Integer)
            If Value = m_Indent Then
                Return
            End If
            m_Indent = Value
            NotifyContentChanged()
        End Set
    End Property

    ''' <summary>
    ''' Selection lives in the parent's SelectedItem, so at most one item per list reports true.
    ''' With no parent, it is always false.
    ''' </summary>
    Friend Property Selected As Boolean
        Get
            If ParentList Is Nothing Then
                Return False
            ElseIf Me.ParentList.SelectedItem Is Me Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            ' Setting false clears the parent's selection only when this item holds it. An
            ' unchanged value returns early.
            If ParentList Is Nothing Then
                Return
            ElseIf Me.ParentList.SelectedItem Is Me = True AndAlso value = True Then
                Return
            ElseIf Me.ParentList.SelectedItem Is Me = False AndAlso value = False Then
                Return
            ElseIf value Then
                Me.ParentList.SelectedItem = Me
            Else
                Me.ParentList.SelectedItem = Nothing
            End If
        End Set
    End Property

    Friend Property CachedSelectionRectangle As Rectangle
        Get
            Return m_CachedSelectionRectangle
        End Get
        Private Set(ByVal value As Rectangle)
            m_CachedSelectionRectangle = value
        End Set
    End Property
    ''' <summary>
    ''' Borrowed from the parent, so Render needs SetParent to have been called first.
    ''' </summary>
    Private ReadOnly Property DpiContext As DpiContext
        Get
            Return ParentList.DpiContext
        End Get
    End Property

    Friend Function Render(ByVal pDevice As Graphics, ByVal pFont As Font, ByVal pX As Single, ByVal pY As Single, ByVal pItemHeight As Single) As Point
        Dim wMaxImageSize As Single = Single.MinValue

        Dim wTempRectangle As Rectangle = Rectangle.Empty

        Dim wImageRectangle As Rectangle = Rectangle.Empty
        Dim wTextRectangle As Rectangle = Rectangle.Empty

        wMaxImageSize = DpiContext.Scale(Image.Width)

        ' The image is centred in a square the size of the row height, then shifted right by
        ' indent steps of image width plus a scaled gap. For example, with a row of 20, an image
        ' of 16, indent 2 and a gap of 3: X = pX + 2 + 38, Y = pY + 2.
        wImageRectangle = New Rectangle(pX + (pItemHeight / 2 - wMaxImageSize / 2) + (Indent * (DpiContext.Scale(3) + wMaxImageSize)), pY + (pItemHeight / 2 - wMaxImageSize / 2), wMaxImageSize, wMaxImageSize)

        Dim wTextSize As SizeF = Rendering.GdiPlus.GdiPlusRenderer.MeasureText(pDevice, Rendering.GdiPlus.GdiPlusText.Parse(Text), pFont)

        ' Text starts a scaled gap to the right of the image and is centred vertically in the row.
        wTextRectangle = New Rectangle(wImageRectangle.Right + DpiContext.Scale(3), pY + (pItemHeight / 2 - wTextSize.Height / 2), wTextSize.Width, wTextSize.Height)

        If Me.Selected Then

            Using wHighlightBrush As New SolidBrush(Color.FromKnownColor(KnownColor.Highlight))
                ' The highlight spans the whole row from X 0, whatever the indent.
                pDevice.FillRectangle(wHighlightBrush, New Rectangle(0, pY, 10000, pItemHeight))
            End Using

        End If

        pDevice.DrawImage(Image, wImageRectangle)


        If Selected Then
            Rendering.GdiPlus.GdiPlusRenderer.RenderText(pDevice, wTextRectangle.Location, Rendering.GdiPlus.GdiPlusText.Parse(Text), pFont, Color.FromKnownColor(KnownColor.HighlightText))
        Else
            Rendering.GdiPlus.GdiPlusRenderer.RenderText(pDevice, wTextRectangle.Location, Rendering.GdiPlus.GdiPlusText.Parse(Text), pFont, Color.FromArgb(60, 60, 60))
        End If


        ' The hit area covers the full row width, so clicks beside short text still select the
        ' item.
        CachedSelectionRectangle = New Rectangle(0, pY, Integer.MaxValue, pItemHeight)

        ' X is the row's right edge plus a gap, which List uses for the canvas width. Y is the top
        ' of the next row.
        Return New Point(wTextRectangle.Right + DpiContext.Scale(3), pY + pItemHeight)

    End Function

    Friend Sub SetParent(ByVal pParentList As List)
        ParentList = pParentList
    End Sub

    Private Sub NotifyContentChanged()
        ' Items without a parent ignore the notification.
        Me.ParentList?.NotifyContentChanged()
    End Sub

End Class
End Namespace
