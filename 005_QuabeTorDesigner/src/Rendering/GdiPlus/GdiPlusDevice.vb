' Draws shapes and styled text onto an in-memory bitmap through one Graphics object, and fits text
' into widths and regions before drawing it. Text comes at three levels: a GdiPlusText holds
' lines, and each line holds portions, each with its own text and style. Measuring, truncating and
' rendering each have one overload per level, built on the level below. The RenderText overloads
' that take a width or region work on a clone: they trim it with CalculateText, measure what is
' left and place it with CalculateX and CalculateY, while CalculateTextWrap breaks text into lines
' at word boundaries. The device owns the bitmap, Graphics and StringFormat and releases them in
' Dispose.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports QuabeTor.Interop

Namespace Rendering.GdiPlus
    Friend Class GdiPlusDevice
        Implements IDisposable

#Region "Properties"

        ''' <summary>
        ''' Every measurement and every drawing call goes through this Graphics, which draws onto
        ''' GdiBitmap.
        ''' </summary>
        Private m_GdiGraphics As Graphics = Nothing

        Friend Property GdiGraphics() As Graphics
            Get
                Return m_GdiGraphics
            End Get
            Private Set(value As Graphics)
                m_GdiGraphics = value
            End Set
        End Property

        Private ReadOnly Property GdiBitmap() As Bitmap = Nothing
        ''' <summary>
        ''' Measuring and drawing share this format, so measured widths match drawn text;
        ''' MeasureTrailingSpaces counts spaces at the end of a portion, which matters when portions
        ''' are placed side by side.
        ''' </summary>
        Private ReadOnly Property TextFormat() As StringFormat = Nothing
        Private Property IsDisposed() As Boolean = False

#End Region

#Region "Methods"

        ''' <summary>
        ''' The canvas starts cleared to white.
        ''' </summary>
        Friend Sub New(pWidth As Integer, pHeight As Integer)
            GdiBitmap = New Bitmap(pWidth, pHeight)
            GdiGraphics = Graphics.FromImage(GdiBitmap)
            TextFormat = New StringFormat(StringFormat.GenericTypographic)
            TextFormat.FormatFlags = StringFormatFlags.MeasureTrailingSpaces
            GdiGraphics.Clear(Color.White)
        End Sub

        ''' <summary>
        ''' The constructor chain clears to white first, so a Nothing cache leaves a blank white
        ''' canvas and a cache is drawn over it at the origin.
        ''' </summary>
        Friend Sub New(pWidth As Integer, pHeight As Integer, pCache As Bitmap)
            Me.New(pWidth, pHeight)

            If pCache Is Nothing Then Exit Sub

            GdiGraphics.DrawImage(pCache, 0, 0)
        End Sub

        ''' <summary>
        ''' The hint is switched to the same ClearTypeGridFit that RenderText uses, so sizes match
        ''' drawn output. The Finally restores the caller's hint even if measuring throws, and a
        ''' layout width of Int32.MaxValue keeps GDI+ from wrapping.
        ''' </summary>
        Friend Function MeasureText(pText As String, pFont As Font) As SizeF
            Dim TextRenderingHint = GdiGraphics.TextRenderingHint

            Try
                GdiGraphics.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit
                Return GdiGraphics.MeasureString(pText, pFont, Int32.MaxValue, TextFormat)
            Finally
                GdiGraphics.TextRenderingHint = TextRenderingHint
            End Try
        End Function

        ''' <summary>
        ''' The portion's style goes on a new Font derived from pFont, and that Font is disposed
        ''' once the size is known.
        ''' </summary>
        Friend Function MeasureText(pPortion As GdiPlusTextPortion, pFont As Font) As SizeF
            Using PortionFont As New Font(pFont, pPortion.Style)
                Return MeasureText(pPortion.Text, PortionFont)
            End Using
        End Function

        ''' <summary>
        ''' A line is as wide as its portions together and as tall as its tallest portion. Width is
        ''' an Integer, so the total is rounded after each addition: two portions 10.4 wide give 10,
        ''' then 20, not 20.8.
        ''' </summary>
        Friend Function MeasureText(pLine As GdiPlusTextLine, pFont As Font) As SizeF
            Dim Height = 0
            Dim Width = 0

            For Each Portion In pLine.Portions
                Dim Size = MeasureText(Portion, pFont)

                Width += Size.Width

                If Size.Height > Height Then Height = CInt(Size.Height)
            Next

            Return New SizeF(Width, Height)
        End Function

        ''' <summary>
        ''' A block is as wide as its widest line and as tall as all its lines stacked, and the
        ''' height total is also rounded after each line.
        ''' </summary>
        Friend Function MeasureText(pText As GdiPlusText, pFont As Font) As SizeF
            Dim Height = 0
            Dim Width = 0

            For Each Line In pText.Lines
                Dim Size = MeasureText(Line, pFont)

                If Size.Width > Width Then Width = CInt(Size.Width)

                Height += Size.Height
            Next

            Return New SizeF(Width, Height)
        End Function

        ''' <summary>
        ''' The line height comes from a fixed sample string rather than the line's own text, so
        ''' every line gets the same height.
        ''' </summary>
        Friend Function CalculateLineHeight(pFont As Font) As Integer
            Return CInt(MeasureText("TltypqI", pFont).Height)
        End Function

        ''' <summary>
        ''' Drops one character at a time from the end and measures the remainder with "..."
        ''' appended until it fits: "Hello" tries "Hell...", then "Hel...", and so on. If no
        ''' character is left, the portion becomes empty with no ellipsis, and the Font from GetFont
        ''' is disposed on both exits.
        ''' </summary>
        Private Sub CalculateText(pPortion As GdiPlusTextPortion, pFont As Font, pMaximumWidth As Integer)
            Dim Text = pPortion.Text
            Dim Font = pPortion.GetFont(pFont)
            Dim Size = MeasureText(Text, Font)

            If Size.Width > pMaximumWidth Then
                Do
                    Text = Text.Substring(0, Text.Length - 1)

                    If Text = String.Empty Then
                        pPortion.Text = String.Empty
                        Font.Dispose()

                        Exit Sub
                    End If

                    Size = MeasureText(Text & "...", Font)
                Loop While Size.Width > pMaximumWidth

                Text &= "..."
            End If

            pPortion.Text = Text
            Font.Dispose()
        End Sub

        ''' <summary>
        ''' Truncates a line from its last portion. Step1 means that portion has no ellipsis yet and
        ''' replaces its last character with "...". Step2 removes the character before the existing
        ''' ellipsis. The line is measured again on each pass: "abc" becomes "ab...", then "a...",
        ''' then "...", and the portion is then removed and the one before it starts again in Step1.
        ''' </summary>
        Private Sub CalculateText(pLine As GdiPlusTextLine, pFont As Font, pMaximumWidth As Integer)
            Const Step1 As Boolean = False
            Const Step2 As Boolean = True

            Dim CurrentState = Step1
            Dim TimeToRemove As Int32

            Do
                Dim Size = MeasureText(pLine, pFont)

                If Size.Width <= pMaximumWidth Then Exit Sub

                TimeToRemove = pLine.Portions.Last.Text.Length

                ' In Step2 the three ellipsis characters are not counted as removable text.
                If CurrentState = Step2 Then TimeToRemove -= 3

                If TimeToRemove = 0 Then
                    CurrentState = Step1

                    pLine.Portions.Remove(pLine.Portions.Last)

                    ' When every portion is gone, the line is left empty.
                    If pLine.Portions.Count = 0 Then Exit Do
                End If

                With pLine.Portions.Last
                    If CurrentState = Step1 Then
                        .Text = .Text.Substring(0, .Text.Length - 1) & "..."

                        CurrentState = Step2
                    ElseIf CurrentState = Step2 Then
                        .Text = .Text.Substring(0, .Text.Length - 4) & "..."
                    End If
                End With
            Loop
        End Sub

        ''' <summary>
        ''' Each line is cut to the width on its own, so short lines stay whole.
        ''' </summary>
        Private Sub CalculateText(pText As GdiPlusText, pFont As Font, pMaximumWidth As Integer)
            For Each Line In pText.Lines
                CalculateText(Line, pFont, pMaximumWidth)
            Next
        End Sub

        ''' <summary>
        ''' Keeps the leading lines whose running height stays within pMaximumHeight, and with
        ''' pIncludePartialLine the first line that overflows it, and drops the rest. The height
        ''' total is Integer, so it is rounded after each line.
        ''' </summary>
        Private Sub CalculateText(pText As GdiPlusText, pFont As Font, pMaximumHeight As Integer, pIncludePartialLine As Boolean)
            Dim Height As Int32
            Dim Lines As New List(Of GdiPlusTextLine)

            For Each Line In pText.Lines
                Dim Size = MeasureText(Line, pFont)

                Height += Size.Height

                If Not pIncludePartialLine AndAlso Height > pMaximumHeight Then Exit For

                Lines.Add(Line)

                If Height > pMaximumHeight Then Exit For
            Next

            ' The kept lines replace the list in place, so the caller's GdiPlusText (a clone in
            ' RenderText) is changed.
            pText.Lines.Clear()

            pText.Lines.AddRange(Lines)
        End Sub

        ''' <summary>
        ''' The height is cut first, so width truncation runs only on the lines that are kept.
        ''' </summary>
        Private Sub CalculateText(pText As GdiPlusText, pFont As Font, pMaximumBounds As Rectangle, pIncludePartialLine As Boolean)
            CalculateText(pText, pFont, pMaximumBounds.Height, pIncludePartialLine)
            CalculateText(pText, pFont, pMaximumBounds.Width)
        End Sub

        ''' <summary>
        ''' Each line from GdiPlusText.Parse is wrapped on its own, and the wrapped lines are
        ''' appended in order into one new GdiPlusText.
        ''' </summary>
        Public Function CalculateTextWrap(pText As String, pFont As Font, pMaximumWidth As Integer) As GdiPlusText
            Dim Lines As New GdiPlusText

            For Each Line In GdiPlusText.Parse(pText).Lines
                Lines.Lines.AddRange(CalculateTextWrap(Line, pFont, pMaximumWidth))
            Next

            Return Lines
        End Function

        ''' <summary>
        ''' A line that already fits is returned unchanged as the only element. Otherwise portions
        ''' are taken from the front of a queue, and MaximumWidth holds the width left on the
        ''' current line. Each portion is split against that width, and any rest goes back to the
        ''' front of the queue for the next line.
        ''' </summary>
        Private Function CalculateTextWrap(pLine As GdiPlusTextLine, pFont As Font, pMaximumWidth As Integer) As IEnumerable(Of GdiPlusTextLine)
            Dim MaximumWidth = 0.0F
            Dim Portion As GdiPlusTextPortion = Nothing
            Dim Portions As New List(Of GdiPlusTextPortion)
            Dim Line As GdiPlusTextLine = Nothing
            Dim Lines As New List(Of GdiPlusTextLine)

            If MeasureText(pLine, pFont).Width <= pMaximumWidth Then
                Lines.Add(pLine)

                Return Lines
            End If

            MaximumWidth = pMaximumWidth

            Portions.AddRange(pLine.Portions)

            Do
                If Portions.Count = 0 Then Exit Do

                If Line Is Nothing Then
                    Line = New GdiPlusTextLine

                    Lines.Add(Line)
                End If

                Portion = Portions.First

                Portions.RemoveAt(0)

                With CalculateSplit(Portion, pFont, CInt(MaximumWidth))
                    ' The whole portion fits, so it stays on this line and uses up its measured
                    ' width.
                    If .Item2 Is Nothing Then
                        Line.Portions.Add(.Item1)

                        MaximumWidth -= MeasureText(.Item1, pFont).Width
                    Else
                        ' Part fits, so the fitting words stay here and the rest starts the next
                        ' line.
                        If .Item1 IsNot Nothing Then
                            Line.Portions.Add(.Item1)

                            Portions.Insert(0, .Item2)
                        ElseIf Line.Portions.Count = 0 Then
                            ' A word wider than a whole line is placed alone on its own line.
                            Dim RestWords As New List(Of String)(.Item2.GetWords)
                            Dim FirstWordPortion = .Item2.GetClone

                            FirstWordPortion.Text = RestWords(0)
                            Line.Portions.Add(FirstWordPortion)

                            ' The words after the first are joined again with single spaces and
                            ' queued first, so they continue on the next line.
                            If RestWords.Count > 1 Then
                                Dim RestPortion = .Item2.GetClone

                                RestPortion.Text = String.Join(Space(1), RestWords.GetRange(1, RestWords.Count - 1).ToArray)
                                Portions.Insert(0, RestPortion)
                            End If
                        Else
                            ' Nothing fits, but the line already holds text, so the whole portion
                            ' is tried again on a fresh line.
                            Portions.Insert(0, .Item2)
                        End If

                        ' The current line is closed, and the next pass opens a new one with the
                        ' full width available.
                        Line = Nothing

                        MaximumWidth = pMaximumWidth
                    End If
                End With
            Loop

            Return Lines
        End Function

        ''' <summary>
        ''' Splits a portion at a word boundary into a part that fits and the rest, with Nothing on
        ''' a side that would be empty. If the whole portion fits, the same instance comes back as
        ''' Item1. Otherwise both sides are clones and keep the style.
        ''' </summary>
        Private Function CalculateSplit(pPortion As GdiPlusTextPortion, pFont As Font, pMaximumWidth As Integer) As Tuple(Of GdiPlusTextPortion, GdiPlusTextPortion)
            Dim PortionFit As GdiPlusTextPortion = Nothing
            Dim PortionRest As GdiPlusTextPortion = Nothing
            Dim TextFit As String = String.Empty
            Dim Words As New List(Of String)
            Dim TextBackup As String = String.Empty
            Dim PortionBreak = False
            Dim IsFirstWord = False
            Dim IsFirstWordOfFit As Boolean

            If MeasureText(pPortion, pFont).Width <= pMaximumWidth Then
                Return New Tuple(Of GdiPlusTextPortion, GdiPlusTextPortion)(pPortion, Nothing)
            End If

            PortionBreak = False

            Words.AddRange(pPortion.GetWords)

            PortionFit = pPortion.GetClone

            PortionFit.Text = String.Empty
            IsFirstWordOfFit = True

            PortionRest = pPortion.GetClone

            PortionRest.Text = String.Empty
            IsFirstWord = True

            For Each Word In Words
                ' Once a word has overflowed, every later word goes to the rest, even a short one
                ' that might still fit.
                If PortionBreak Then
                    If Not IsFirstWord Then PortionRest.Text &= Space(1)

                    IsFirstWord = False

                    PortionRest.Text &= Word
                Else
                    TextBackup = PortionFit.Text

                    If Not IsFirstWordOfFit Then PortionFit.Text &= Space(1)

                    IsFirstWordOfFit = False

                    PortionFit.Text &= Word

                    ' Reaching the limit exactly also counts as overflow. For "aa bb cc", where
                    ' only "aa bb" stays below the width, Fit is "aa bb" and Rest is "cc".
                    If MeasureText(PortionFit, pFont).Width >= pMaximumWidth Then
                        PortionFit.Text = TextBackup

                        If Not IsFirstWord Then PortionRest.Text &= Space(1)

                        IsFirstWord = False

                        PortionRest.Text &= Word

                        PortionBreak = True
                    End If
                End If
            Next

            ' An empty Fit means the first word alone is too wide, and CalculateTextWrap handles
            ' that case on its own.
            Return New Tuple(Of GdiPlusTextPortion, GdiPlusTextPortion)(If(PortionFit.Text = String.Empty, Nothing, PortionFit), If(PortionRest.Text = String.Empty, Nothing, PortionRest))
        End Function

        ''' <summary>
        ''' Gives the content's top offset inside the region. For a region 100 high and content 30
        ''' high, Middle gives 35 and Bottom gives 70, and content taller than the region gives a
        ''' negative offset.
        ''' </summary>
        Private Function CalculateY(pRegionHeight As Integer, pContentHeight As Integer, pAlignment As VerticalContentAlignment) As Integer
            Select Case pAlignment
                Case VerticalContentAlignment.Top
                    Return 0
                Case VerticalContentAlignment.Middle
                    Return CInt(pRegionHeight / 2 - pContentHeight / 2)
                Case VerticalContentAlignment.Bottom
                    Return pRegionHeight - pContentHeight
                Case Else
                    Throw New Exception("The vertical content alignment '" & pAlignment.ToString & "' is unknown.")
            End Select
        End Function

        ''' <summary>
        ''' Gives the left offset the same way: width 200 and content 50 give 75 for Centered and
        ''' 150 for Right. Justified is rejected with an exception.
        ''' </summary>
        Private Function CalculateX(pRegionWidth As Integer, pContentWidth As Integer, pAlignment As HorizontalContentAlignment) As Integer
            Select Case pAlignment
                Case HorizontalContentAlignment.Left
                    Return 0
                Case HorizontalContentAlignment.Centered
                    Return CInt(pRegionWidth / 2 - pContentWidth / 2)
                Case HorizontalContentAlignment.Right
                    Return pRegionWidth - pContentWidth
                Case HorizontalContentAlignment.Justified
                    Throw New Exception("The horizontal content alignment '" & pAlignment.ToString & "' is not supported.")
                Case Else
                    Throw New Exception("The horizontal content alignment '" & pAlignment.ToString & "' is unknown.")
            End Select
        End Function

        ''' <summary>
        ''' Draws with the same hint and format that MeasureText uses, so the text lands within its
        ''' measured size. The caller's hint is restored afterwards.
        ''' </summary>
        Friend Sub RenderText(pLocation As Point, pPortion As GdiPlusTextPortion, pFont As Font, pColor As Color)
            Dim TextRenderingHint = GdiGraphics.TextRenderingHint

            Try
                GdiGraphics.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit
                Using TextBrush As New SolidBrush(pColor), PortionFont As Font = pPortion.GetFont(pFont)
                    GdiGraphics.DrawString(pPortion.Text, PortionFont, TextBrush, pLocation, TextFormat)
                End Using
            Finally
                GdiGraphics.TextRenderingHint = TextRenderingHint
            End Try
        End Sub

        ''' <summary>
        ''' The clone keeps the caller's portion from being truncated.
        ''' </summary>
        Friend Sub RenderText(pLocation As Point, pPortion As GdiPlusTextPortion, pFont As Font, pColor As Color, pMaximumWidth As Integer)
            Dim Portion = pPortion.GetClone

            CalculateText(Portion, pFont, pMaximumWidth)
            RenderText(pLocation, Portion, pFont, pColor)
        End Sub

        ''' <summary>
        ''' Unless partial rendering is allowed, a portion taller than the region is not drawn at
        ''' all. Otherwise it is truncated to the region width and aligned by its truncated size.
        ''' </summary>
        Friend Sub RenderText(pRegion As Rectangle, pPortion As GdiPlusTextPortion, pFont As Font, pColor As Color, pHorizontalAlignment As HorizontalContentAlignment, pVerticalAlignment As VerticalContentAlignment, Optional pRenderPartially As Boolean = False)
            Dim Size = SizeF.Empty
            Dim Portion = pPortion.GetClone

            If Not pRenderPartially AndAlso MeasureText(Portion, pFont).Height > pRegion.Height Then Exit Sub

            CalculateText(Portion, pFont, pRegion.Width)

            Size = MeasureText(Portion, pFont)

            RenderText(New Point(pRegion.X + CalculateX(pRegion.Width, CInt(Size.Width), pHorizontalAlignment), pRegion.Y + CalculateY(pRegion.Height, CInt(Size.Height), pVerticalAlignment)), Portion, pFont, pColor)
        End Sub

        ''' <summary>
        ''' Portions are drawn left to right, each starting where the previous one's measured width
        ''' ends. The Integer position rounds after each portion.
        ''' </summary>
        Friend Sub RenderText(pLocation As Point, pLine As GdiPlusTextLine, pFont As Font, pColor As Color)
            Dim Location = pLocation.X

            For Each Portion In pLine.Portions
                RenderText(New Point(Location, pLocation.Y), Portion, pFont, pColor)

                Location += MeasureText(Portion, pFont).Width
            Next
        End Sub

        Friend Sub RenderText(pLocation As Point, pLine As GdiPlusTextLine, pFont As Font, pColor As Color, pMaximumWidth As Integer)
            Dim Line = pLine.GetClone

            CalculateText(Line, pFont, pMaximumWidth)
            RenderText(pLocation, Line, pFont, pColor)
        End Sub

        ''' <summary>
        ''' Same flow as the portion overload: skip a line that is too tall, truncate to the width,
        ''' then align by the truncated size.
        ''' </summary>
        Friend Sub RenderText(pRegion As Rectangle, pLine As GdiPlusTextLine, pFont As Font, pColor As Color, pHorizontalAlignment As HorizontalContentAlignment, pVerticalAlignment As VerticalContentAlignment, Optional pRenderPartially As Boolean = False)
            Dim Size = SizeF.Empty
            Dim Line = pLine.GetClone

            If Not pRenderPartially AndAlso MeasureText(Line, pFont).Height > pRegion.Height Then Exit Sub

            CalculateText(Line, pFont, pRegion.Width)

            Size = MeasureText(Line, pFont)

            RenderText(New Point(pRegion.X + CalculateX(pRegion.Width, CInt(Size.Width), pHorizontalAlignment), pRegion.Y + CalculateY(pRegion.Height, CInt(Size.Height), pVerticalAlignment)), Line, pFont, pColor)
        End Sub

        ''' <summary>
        ''' Lines step down by the fixed sample height from CalculateLineHeight, not by each line's
        ''' own measured height.
        ''' </summary>
        Friend Sub RenderText(pLocation As Point, pText As GdiPlusText, pFont As Font, pColor As Color)
            Dim Location = pLocation.Y
            Dim LineHeight = CalculateLineHeight(pFont)

            For Each Line In pText.Lines
                RenderText(New Point(pLocation.X, Location), Line, pFont, pColor)

                Location += LineHeight
            Next
        End Sub

        Friend Sub RenderText(pLocation As Point, pText As GdiPlusText, pFont As Font, pColor As Color, pMaximumWidth As Integer)
            Dim Text = pText.GetClone

            CalculateText(Text, pFont, pMaximumWidth)
            RenderText(pLocation, Text, pFont, pColor)
        End Sub

        ''' <summary>
        ''' Lines that overflow the height are dropped, the rest are truncated to the width, and the
        ''' remaining block is aligned as a whole. Every line starts at the same X, so within the
        ''' block the lines are left-aligned.
        ''' </summary>
        Friend Sub RenderText(pRegion As Rectangle, pText As GdiPlusText, pFont As Font, pColor As Color, pHorizontalAlignment As HorizontalContentAlignment, pVerticalAlignment As VerticalContentAlignment, Optional pIncludePartialLine As Boolean = False)
            Dim Size = SizeF.Empty
            Dim Text = pText.GetClone

            CalculateText(Text, pFont, pRegion, pIncludePartialLine)

            Size = MeasureText(Text, pFont)

            RenderText(New Point(pRegion.X + CalculateX(pRegion.Width, CInt(Size.Width), pHorizontalAlignment), pRegion.Y + CalculateY(pRegion.Height, CInt(Size.Height), pVerticalAlignment)), Text, pFont, pColor)
        End Sub

        ''' <summary>
        ''' The string overloads parse the text into lines and portions, then pass it to the
        ''' matching GdiPlusText overload.
        ''' </summary>
        Friend Sub RenderText(pLocation As Point, pText As String, pFont As Font, pColor As Color)
            RenderText(pLocation, GdiPlusText.Parse(pText), pFont, pColor)
        End Sub

        Friend Sub RenderText(pLocation As Point, pText As String, pFont As Font, pColor As Color, pMaximumWidth As Integer)
            RenderText(pLocation, GdiPlusText.Parse(pText), pFont, pColor, pMaximumWidth)
        End Sub

        Friend Sub RenderText(pRegion As Rectangle, pText As String, pFont As Font, pColor As Color, pHorizontalAlignment As HorizontalContentAlignment, pVerticalAlignment As VerticalContentAlignment, Optional pIncludePartialLine As Boolean = False)
            RenderText(pRegion, GdiPlusText.Parse(pText), pFont, pColor, pHorizontalAlignment, pVerticalAlignment, pIncludePartialLine)
        End Sub

        ''' <summary>
        ''' pLocation is the circle's center, so half the diameter is taken off each coordinate. The
        ''' fill is drawn first so the border stays visible on top.
        ''' </summary>
        Friend Sub RenderCircle(pLocation As Point, pDiameter As Single, pBorderColor As Color, pFillColor As Color)
            Using FillBrush As New SolidBrush(pFillColor), BorderPen As New Pen(pBorderColor)
                GdiGraphics.FillEllipse(FillBrush, pLocation.X - pDiameter / 2, pLocation.Y - pDiameter / 2, pDiameter, pDiameter)
                GdiGraphics.DrawEllipse(BorderPen, pLocation.X - pDiameter / 2, pLocation.Y - pDiameter / 2, pDiameter, pDiameter)
            End Using
        End Sub

        ''' <summary>
        ''' pLocation is the top-left corner. The fill is drawn first, then the border over it.
        ''' </summary>
        Friend Sub RenderRectangle(pLocation As Point, pWidth As Single, pHeight As Single, pBorderColor As Color, pFillColor As Color)
            Using FillBrush As New SolidBrush(pFillColor), BorderPen As New Pen(pBorderColor)
                GdiGraphics.FillRectangle(FillBrush, pLocation.X, pLocation.Y, pWidth, pHeight)
                GdiGraphics.DrawRectangle(BorderPen, pLocation.X, pLocation.Y, pWidth, pHeight)
            End Using
        End Sub

        Friend Sub RenderRectangle(pRectangle As Rectangle, pBorderColor As Color, pFillColor As Color)
            Using FillBrush As New SolidBrush(pFillColor), BorderPen As New Pen(pBorderColor)
                GdiGraphics.FillRectangle(FillBrush, pRectangle)
                GdiGraphics.DrawRectangle(BorderPen, pRectangle)
            End Using
        End Sub

        ''' <summary>
        ''' A copy is returned, so the caller's bitmap stays usable after the device is disposed.
        ''' </summary>
        Friend Function GetBitmap() As Bitmap
            Return CType(GdiBitmap.Clone, Bitmap)
        End Function

        ''' <summary>
        ''' Text hints set here or in SetMaximumQuality are overridden during MeasureText and
        ''' RenderText and restored afterwards.
        ''' </summary>
        Friend Sub SetDefaultQuality()
            With GdiGraphics
                .SmoothingMode = SmoothingMode.Default
                .TextRenderingHint = TextRenderingHint.SystemDefault
                .PixelOffsetMode = PixelOffsetMode.Default
            End With
        End Sub

        Friend Sub SetMaximumQuality()
            With GdiGraphics
                .SmoothingMode = SmoothingMode.HighQuality
                .TextRenderingHint = TextRenderingHint.ClearTypeGridFit
                .PixelOffsetMode = PixelOffsetMode.HighQuality
            End With
        End Sub

#Region "IDisposable"

        ''' <summary>
        ''' IsDisposed makes repeated calls do nothing. The Graphics is released before the bitmap
        ''' it draws on.
        ''' </summary>
        Private Sub IDisposable_Dispose() Implements IDisposable.Dispose
            If Not IsDisposed Then
                IsDisposed = True

                GdiGraphics.Dispose()

                GdiBitmap.Dispose()

                TextFormat.Dispose()
            End If

            GC.SuppressFinalize(Me)
        End Sub

#End Region

#End Region

    End Class
End Namespace
