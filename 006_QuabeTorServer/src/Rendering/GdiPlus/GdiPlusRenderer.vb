#If Not WINRT
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Drawing.Text
Imports System.Threading
Namespace Rendering.GdiPlus
Friend Class GdiPlusRenderer

#Region "Class-Level Declarations"

    ''' <summary>
    ''' Shared by all callers for the life of the process. MeasureText adds an entry for each new
    ''' combination of font and text, and nothing in this class removes entries.
    ''' </summary>
    Private Shared _TextMeasureCache As New Dictionary(Of String, Size)
    Private Shared _TextMeasureCacheLock As New ReaderWriterLockSlim
    Private Shared _DpiX As Integer = Integer.MinValue
    Private Shared _DpiY As Integer = Integer.MinValue

#End Region

#Region "Class-Level Properties"

    Private Shared ReadOnly Property TextMeasureCache() As Dictionary(Of String, Size)
        Get
            Return _TextMeasureCache
        End Get
    End Property

    Private Shared ReadOnly Property TextMeasureCacheLock() As ReaderWriterLockSlim
        Get
            Return _TextMeasureCacheLock
        End Get
    End Property

    Private Shared Property DpiX() As Integer
        Get
            Return _DpiX
        End Get
        Set(ByVal value As Integer)
            _DpiX = value
        End Set
    End Property

    Private Shared Property DpiY() As Integer
        Get
            Return _DpiY
        End Get
        Set(ByVal value As Integer)
            _DpiY = value
        End Set
    End Property

#End Region

#Region "Class-Level Methods"

    ''' <summary>
    ''' Measures without a device; NoPadding keeps the result free of the padding that could only be
    ''' computed against a device.
    ''' </summary>
    Friend Overloads Shared Function MeasureText(ByVal pText As String, ByVal pFont As Font) As SizeF
        Return MeasureText(Nothing, pText, pFont)
    End Function

    ''' <summary>
    ''' Results are cached by font name, size, style and text only. The device is not part of the
    ''' key, so the first measurement of a given string decides the size returned for every device,
    ''' including the deviceless overload. Sizes are stored as whole pixels.
    ''' </summary>
    Friend Overloads Shared Function MeasureText(ByVal pDevice As Graphics, ByVal pText As String, ByVal pFont As Font) As SizeF

        'local declarations
        Dim nSize As New SizeF
        Dim nKey As String = String.Empty

        'enterprise-level frameworks need threadsafe code; it can't be helped
        TextMeasureCacheLock.EnterWriteLock()
        ' A write lock covers lookups as well, because a miss adds to the shared Dictionary inside
        ' the same critical section, and Dictionary does not support a concurrent writer.
        Try

            'establish the cache key
            nKey = pFont.Name & "☼" & pFont.Size.ToString & "☼" & Convert.ToInt32(pFont.Style).ToString & "☼" & pText

            'has this text already been measured?
            If TextMeasureCache.ContainsKey(nKey) Then

                'we've already measured this text; read its size from our cache
                Return TextMeasureCache(nKey)

            Else

                'we haven't measured this text yet; measure it now
                If pDevice Is Nothing Then

                    'you can only use a NULL screen device for computing pixel-accurate results if you pass NoPadding into MeasureText; 
                    'otherwise, the proper amount of padding (on all four sides of the string) must be taken into account, which we
                    'cannot do without a graphics device
                    nSize = System.Windows.Forms.TextRenderer.MeasureText(pText, pFont, New Drawing.Size(Integer.MaxValue, Integer.MaxValue), System.Windows.Forms.TextFormatFlags.NoPrefix Or System.Windows.Forms.TextFormatFlags.NoPadding)

                Else

                    'measure the font against the passed device
                    nSize = System.Windows.Forms.TextRenderer.MeasureText(pDevice, pText, pFont, New Drawing.Size(Integer.MaxValue, Integer.MaxValue), System.Windows.Forms.TextFormatFlags.NoPrefix Or System.Windows.Forms.TextFormatFlags.NoPadding)

                End If

                'set the full text portion's size, and add the measured text portion to our cache
                TextMeasureCache.Add(nKey, New Size(CType(nSize.Width, Integer), CType(nSize.Height, Integer)))

                'return the computed size
                Return New Size(CType(nSize.Width, Integer), CType(nSize.Height, Integer))

            End If

        Finally
            ' Runs on both Return paths and when measuring throws, so the lock is always released.
            TextMeasureCacheLock.ExitWriteLock()
        End Try

    End Function

    ''' <summary>
    ''' The portion's style is applied to the base font. Style is part of the cache key, so bold and
    ''' plain text in one font are cached separately.
    ''' </summary>
    Friend Overloads Shared Function MeasureText(ByVal pDevice As Graphics, ByVal pPortion As GdiPlusTextPortion, ByVal pFont As Font) As SizeF
        Using nFont As New Font(pFont, pPortion.Style)
            Return MeasureText(pDevice, pPortion.Text, nFont)
        End Using
    End Function

    ''' <summary>
    ''' Portions sit side by side, so width is the sum and height is the tallest. Portions measuring
    ''' 40×12 and 25×14 give 65×14. Cached sizes are whole pixels, so accumulating in Integers loses
    ''' nothing.
    ''' </summary>
    Friend Overloads Shared Function MeasureText(ByVal pDevice As Graphics, ByVal pLine As GdiPlusTextLine, ByVal pFont As Font) As SizeF

        Dim nHeight As Integer = 0
        Dim nWidth As Integer = 0

        For Each nPortion In pLine.Portions
            Dim nSize = MeasureText(pDevice, nPortion, pFont)
            nWidth += nSize.Width
            If nSize.Height > nHeight Then nHeight = nSize.Height
        Next

        Return New SizeF(nWidth, nHeight)

    End Function

    ''' <summary>
    ''' Lines stack, so width is the widest line and height is the sum of line heights.
    ''' </summary>
    Friend Overloads Shared Function MeasureText(ByVal pDevice As Graphics, ByVal pText As GdiPlusText, ByVal pFont As Font) As SizeF

        Dim nHeight As Integer = 0
        Dim nWidth As Integer = 0

        For Each nLine In pText.Lines
            Dim nSize = MeasureText(pDevice, nLine, pFont)
            If nSize.Width > nWidth Then nWidth = nSize.Width
            nHeight += nSize.Height
        Next

        Return New SizeF(nWidth, nHeight)

    End Function

    Friend Shared Function CalculateLineHeight(ByVal pDevice As Graphics, ByVal pFont As Font) As Integer
        ' The sample mixes tall letters and descenders, so the measured height covers the font's
        ' full ascent and descent.
        Return MeasureText(pDevice, "TltypqI", pFont).Height
    End Function

    ''' <summary>
    ''' Trims characters off the end and measures each candidate with "..." appended, so the final
    ''' text with its ellipsis is no wider than pMaximumWidth. If no character fits beside the
    ''' ellipsis, the portion becomes empty rather than "...". Text that already fits is left
    ''' untouched.
    ''' </summary>
    Private Overloads Shared Sub CalculateText(ByVal pDevice As Graphics, ByVal pPortion As GdiPlusTextPortion, ByVal pFont As Font, ByVal pMaximumWidth As Integer)

        'local declarations
        Dim nText As String = pPortion.Text
        Dim nFont As Font = pPortion.GetFont(pFont)
        Dim nSize As SizeF = MeasureText(pDevice, nText, nFont)

        'does the portion width fall outside the maximum line width we can fit within this region?
        If nSize.Width > pMaximumWidth Then

            Do

                'eliminate the last character from the string
                nText = nText.Substring(0, nText.Length - 1)

                'if the text string is now empty, exit this text portion
                If nText = String.Empty Then
                    pPortion.Text = String.Empty
                    nFont.Dispose()
                    Exit Sub
                Else
                    nSize = MeasureText(pDevice, nText & "...", nFont)
                End If

            Loop While nSize.Width > pMaximumWidth

            nText = nText & "..."

        End If

        pPortion.Text = nText
        nFont.Dispose()

    End Sub

    ''' <summary>
    ''' Shortens the line from its end until it fits. On the first pass the last portion loses one
    ''' character and gains "...". On each later pass it loses one more character and keeps the
    ''' ellipsis. For "Hello" the passes give "Hell...", "Hel...", "He...", "H..." and "...". The
    ''' next pass removes the portion and carries on with the one before it. Once every portion is
    ''' removed, the line is left empty.
    ''' </summary>
    Private Overloads Shared Sub CalculateText(ByVal pDevice As Graphics, ByVal pLine As GdiPlusTextLine, ByVal pFont As Font, ByVal pMaximumWidth As Integer)

        Const TRUNCATED As Boolean = True

        'local declarations
        Dim nSize As SizeF
        Dim nTruncated As Boolean = False
        Dim nPortionLength As Integer = 0

        Do

            'does the current line width fall within the maximum width of this region?
            nSize = MeasureText(pDevice, pLine, pFont)
            ' On an already truncated portion the length includes the three ellipsis characters,
            ' which the next step subtracts.
            If nSize.Width <= pMaximumWidth Then Exit Do Else nPortionLength = pLine.Portions.Last.Text.Length

            'has the last string been truncated?
            If nTruncated Then nPortionLength -= 3 'yes; account for the ellipse characters in our content length calculations
            ' Zero means only "..." or nothing is left, so the portion is dropped. Clearing
            ' nTruncated makes the new last portion, which has no ellipsis yet, start with the
            ' single-character step in this same pass, without remeasuring.
            If nPortionLength = 0 Then nTruncated = False : pLine.Portions.Remove(pLine.Portions.Last) : If pLine.Portions.Count = 0 Then Exit Do

            'retrieve the last text portion, and truncate it's contents by a single character then suffix the ellipsis (...) (NOTE: 
            'this is strictly for speed purposes, only removing one character at a time will consume way too much processing time;
            'at the same time, word-wrapping the text must be at least one-character accurate (i.e. just "working the strings" 
            'without employing MeasureString will never do because different characters take up different amounts of space in the 
            'string and will cause problems when truncating the string, especially with some string content patterns, and may even 
            'result in an infinite loop if you aren't getting the correct length of the truncated string "just right")
            With pLine.Portions.Last()

                'truncate the last word by one character, unless we've already truncated from the end of the line once 
                'before; in that case, we need to remove more than one character so we can add the ellipses (...) characters 
                'after width-searching
                If Not nTruncated Then

                    'truncate the string, and suffix the ellipse string to it
                    .Text = .Text.Substring(0, .Text.Length - 1) & "..."

                    'flag this portion as being truncated
                    nTruncated = True

                ElseIf nTruncated = TRUNCATED Then

                    'truncate another three characters from the end of the portion (we truncated the last character before, 
                    '...for a total of four slashed off the end, and add back the ellipse string
                    .Text = .Text.Substring(0, .Text.Length - 4) & "..."

                End If

            End With

        Loop

    End Sub

    Private Overloads Shared Sub CalculateText(ByVal pDevice As Graphics, ByVal pText As GdiPlusText, ByVal pFont As Font, ByVal pMaximumWidth As Integer)
        For Each nLine In pText.Lines
            CalculateText(pDevice, nLine, pFont, pMaximumWidth)
        Next
    End Sub

    ''' <summary>
    ''' Keeps lines from the top while their running height stays within pMaximumHeight. It stops at
    ''' the first line that overflows, even if later lines are shorter, and keeps that line only
    ''' with pIncludePartialLine. Example: with a limit of 30
    ''' and line heights 12, 12, 12, two lines are kept (24), since the third would reach 36. pText
    ''' is changed in place, so callers pass a clone.
    ''' </summary>
    Private Overloads Shared Sub CalculateText(ByVal pDevice As Graphics, ByVal pText As GdiPlusText, ByVal pFont As Font, ByVal pMaximumHeight As Integer, ByVal pIncludePartialLine As Boolean)

        ' local declarations
        Dim nHeight As Integer = 0
        Dim nLines As New List(Of GdiPlusTextLine)

        'keep only the lines that fit within the maximum height
        For Each nLine In pText.Lines
            Dim nSize = MeasureText(pDevice, nLine, pFont)
            nHeight += nSize.Height
            If (Not pIncludePartialLine) AndAlso nHeight > pMaximumHeight Then Exit For
            nLines.Add(nLine)
            If nHeight > pMaximumHeight Then Exit For
        Next

        pText.Lines.Clear()
        pText.Lines.AddRange(nLines)

    End Sub

    Private Overloads Shared Sub CalculateText(ByVal pDevice As Graphics, ByVal pText As GdiPlusText, ByVal pFont As Font, ByVal pMaximumBounds As Rectangle, ByVal pIncludePartialLine As Boolean)

        ' Height is trimmed first, so width truncation only runs on lines that will be drawn.
        CalculateText(pDevice, pText, pFont, pMaximumBounds.Height, pIncludePartialLine)
        CalculateText(pDevice, pText, pFont, pMaximumBounds.Width)

    End Sub

    ''' <summary>
    ''' Each line from GdiPlusText.Parse is wrapped on its own, and the wrapped lines are appended
    ''' in order.
    ''' </summary>
    Public Shared Function CalculateTextWrap(ByVal pDevice As Graphics, ByVal pText As String, ByVal pFont As Font, ByVal pMaximumWidth As Integer) As GdiPlusText

        ' local declarations
        Dim nNewText As New GdiPlusText

        'wrap each input line into one or more output lines
        For Each pLine In GdiPlusText.Parse(pText).Lines
            nNewText.Lines.AddRange(CalculateTextWrap(pDevice, pLine, pFont, pMaximumWidth))
        Next

        Return nNewText

    End Function

    ''' <summary>
    ''' nLineWidth is the width still free on the line being filled. A portion that fits is placed
    ''' whole and its width is subtracted. A portion that must split ends the current line, and its
    ''' remainder goes back to the head of the queue to be split again against the full width. A
    ''' line that already fits is returned as the same object, not a clone.
    ''' </summary>
    Private Shared Function CalculateTextWrap(ByVal pDevice As Graphics, ByVal pLine As GdiPlusTextLine, ByVal pFont As Font, ByVal pMaximumWidth As Integer) As IEnumerable(Of GdiPlusTextLine)

        'local declarations
        Dim nLineWidth As Single = 0
        Dim nPortion As GdiPlusTextPortion = Nothing
        Dim nPortionsToWrap As New List(Of GdiPlusTextPortion)
        Dim nNewLine As GdiPlusTextLine = Nothing
        Dim nNewLines As New List(Of GdiPlusTextLine)

        'no word-wrapping necessary?
        If MeasureText(pDevice, pLine, pFont).Width <= pMaximumWidth Then

            'no; return the processed line as-is
            nNewLines.Add(pLine)
            Return nNewLines

        End If

        'track the size of the available line content as it pertains to our word-wrapping calculations
        nLineWidth = pMaximumWidth

        'add the line portions to our queue
        nPortionsToWrap.AddRange(pLine.Portions)

        Do Until nPortionsToWrap.Count = 0

            'prepare a new line that we can populate with content
            If nNewLine Is Nothing Then
                ' The new line joins the result as soon as it is created and is then filled by
                ' reference.
                nNewLine = New GdiPlusTextLine
                nNewLines.Add(nNewLine)
            End If

            '*** remove from the queue the next portion to wrap
            nPortion = nPortionsToWrap.First
            nPortionsToWrap.RemoveAt(0)

            'request that our subroutine wrap the text portion
            With CalculateSplit(pDevice, nPortion, pFont, nLineWidth)

                'do we have a split?
                If .Item2 Is Nothing Then

                    'no; we only have a remainder; add it to our current line
                    nNewLine.Portions.Add(.Item1)

                    'subtract the width of the portion that written into the line from the available line size
                    nLineWidth -= MeasureText(pDevice, .Item1, pFont).Width

                Else

                    'yes; add the first portion to our current line if one exists
                    If .Item1 IsNot Nothing Then nNewLine.Portions.Add(.Item1)

                    'a first word too wide even for an empty line stands alone on it
                    Dim nWords As New List(Of String)(.Item2.GetWords)
                    If .Item1 Is Nothing AndAlso nNewLine.Portions.Count = 0 Then
                        nNewLine.Portions.Add(.Item2.GetClone)
                        nNewLine.Portions.Last.Text = nWords(0)
                        nWords.RemoveAt(0)
                        .Item2.Text = String.Join(Space(1), nWords)
                    End If

                    'start a new line
                    nNewLine = Nothing

                    'insert the remainder at the beginning of the content queue
                    If nWords.Count > 0 Then nPortionsToWrap.Insert(0, .Item2)

                    'start the available line width back at the maximum amount again for the second line
                    nLineWidth = pMaximumWidth

                End If

            End With

        Loop

        Return nNewLines

    End Function

    ''' <summary>
    ''' Splits a portion at a word boundary. The first result holds the leading words whose measured
    ''' width stays below pMaximumWidth, and the second holds all remaining words, rejoined with one
    ''' space each. An empty side comes back as Nothing. A portion that already fits comes back
    ''' unchanged as Item1.
    ''' </summary>
    Private Shared Function CalculateSplit(ByVal pDevice As Graphics, ByVal pPortion As GdiPlusTextPortion, ByVal pFont As Font, ByVal pMaximumWidth As Integer) As Tuple(Of GdiPlusTextPortion, GdiPlusTextPortion)

        'local declarations
        Dim nPortion1 As GdiPlusTextPortion = Nothing
        Dim nPortion2 As GdiPlusTextPortion = Nothing
        Dim nPreviousPortion1Content As String = String.Empty
        Dim nWordsInPortion As New List(Of String)
        Dim nPreviousPortionContent As String = String.Empty
        Dim nMaximumWidthExceeded As Boolean = False
        Dim nInitialPortion1Word As Boolean = False
        Dim nInitialPortion2Word As Boolean = False

        'do we need to word-wrap?
        If MeasureText(pDevice, pPortion, pFont).Width <= pMaximumWidth Then

            'no; return the original segment as is
            Return New Tuple(Of GdiPlusTextPortion, GdiPlusTextPortion)(pPortion, Nothing)

        Else

            'we need to word-wrap the current portion, so do so now; note that the WordWrap variable will 
            'return two portions of text: the first portion (whose width will never exceed the designated maximum), 
            'and the second portion which marks the position where the next line should start from
            nMaximumWidthExceeded = False

            'create a collection of words in our current segment
            nWordsInPortion.AddRange(pPortion.GetWords())

            'clone the current segment
            nPortion1 = pPortion.GetClone()
            ' The clones carry the source portion's formatting; only the text is rebuilt word by
            ' word.
            nPortion1.Text = String.Empty
            ' These flags keep the first word of each part from getting a leading space.
            nInitialPortion1Word = True ' first word for portion1
            nPortion2 = pPortion.GetClone()
            nPortion2.Text = String.Empty
            nInitialPortion2Word = True

            'coming into this method call, the current portion exceeds the current maximum width; prepare
            'to loop through this segments words to split them into two portions differently

            'loop until the line is computed
            For Each nWord In nWordsInPortion

                'is the maximum width of a single portion exceeded?
                If nMaximumWidthExceeded Then

                    'yes; keep filling the second line to its maximum width (and add a space before adding
                    'the current word if another word has already been used)
                    If Not (nInitialPortion2Word) Then nPortion2.Text = nPortion2.Text & Space(1)
                    nInitialPortion2Word = False
                    nPortion2.Text = nPortion2.Text & nWord

                Else

                    'no; the maximum width has not yet been exceeded by a single portion; track the last
                    'text we've written to the first portion
                    nPreviousPortion1Content = nPortion1.Text

                    'add the next word to the first portion
                    If Not nInitialPortion1Word Then nPortion1.Text = nPortion1.Text & Space(1)
                    nInitialPortion1Word = False ' first text written to portion1
                    nPortion1.Text = nPortion1.Text & nWord

                    'we now need to check to see if we've just exceeded the total width of the line
                    'with the last word we added to portion 1
                    If MeasureText(pDevice, nPortion1, pFont).Width >= pMaximumWidth Then

                        'yes; the writing of the current word will place us over the maximum width of
                        'the current line; assume the previous line text as the ending of the first
                        'portion and begin writing the current word into the second portion (and add a space before
                        'adding the current word if another word has already been used)
                        nPortion1.Text = nPreviousPortion1Content
                        If Not nInitialPortion2Word Then nPortion2.Text = nPortion2.Text & Space(1)
                        nInitialPortion2Word = False
                        nPortion2.Text = nPortion2.Text & nWord

                        'the width of the first portion has been set
                        nMaximumWidthExceeded = True

                    End If

                End If

            Next

            'return the two portions
            Return New Tuple(Of GdiPlusTextPortion, GdiPlusTextPortion) _
            (If(nPortion1.Text = String.Empty, Nothing, nPortion1),
            If(nPortion2.Text = String.Empty, Nothing, nPortion2))

        End If

    End Function

    ''' <summary>
    ''' The / operator divides as Double, and Return converts to Integer with banker's rounding. A
    ''' region of 25 with content of 10 gives 7.5, returned as 8; content of 12 gives 6.5, returned
    ''' as 6. Content taller than the region gives a negative offset, which places text above the
    ''' region's top.
    ''' </summary>
    Private Overloads Shared Function CalculateY(ByVal pRegionHeight As Integer, ByVal pContentHeight As Integer, ByVal pAlignment As Data.VerticalContentAlignment) As Integer

        'calculate the vertical alignment within the defined display region as it relates to the height of our text
        Select Case pAlignment
            Case Data.VerticalContentAlignment.Top : Return 0
            Case Data.VerticalContentAlignment.Middle : Return (pRegionHeight / 2) - (pContentHeight / 2)
            Case Data.VerticalContentAlignment.Bottom : Return pRegionHeight - pContentHeight
            Case Else : Throw New Exception("The vertical content alignment '" & pAlignment.ToString & "' is unknown.")
        End Select

    End Function

    ''' <summary>
    ''' Centered uses the same rounding as CalculateY. Justified raises an exception instead of
    ''' being laid out.
    ''' </summary>
    Private Overloads Shared Function CalculateX(ByVal pRegionWidth As Integer, ByVal pContentWidth As Integer, ByVal pAlignment As Data.HorizontalContentAlignment) As Integer

        'calculate the horizontal alignment within the defined display region as it relates to the width of our text
        Select Case pAlignment
            Case Data.HorizontalContentAlignment.Left : Return 0
            Case Data.HorizontalContentAlignment.Centered : Return (pRegionWidth / 2) - (pContentWidth / 2)
            Case Data.HorizontalContentAlignment.Right : Return pRegionWidth - pContentWidth
            Case Data.HorizontalContentAlignment.Justified : Throw New Exception("The horizontal content alignment '" & pAlignment.ToString & "' is not supported.")
            Case Else : Throw New Exception("The horizontal content alignment '" & pAlignment.ToString & "' is unknown.")
        End Select

    End Function

    ''' <summary>
    ''' Drawing goes through Graphics.DrawString, while every measurement here uses TextRenderer.
    ''' The two lay text out differently, so drawn text can be somewhat wider or narrower than the
    ''' size used for wrapping and alignment.
    ''' </summary>
    Friend Overloads Shared Sub RenderText(ByVal pDevice As Graphics, ByVal pLocation As Point, ByVal pPortion As GdiPlusTextPortion, ByVal pFont As Font, ByVal pColor As Color)
        Using nFont As Font = pPortion.GetFont(pFont), nBrush As New SolidBrush(pColor)
            pDevice.DrawString(pPortion.Text, nFont, nBrush, pLocation)
        End Using
    End Sub

    ''' <summary>
    ''' Works on a clone, so the caller's portion keeps its full text.
    ''' </summary>
    Friend Overloads Shared Sub RenderText(ByVal pDevice As Graphics, ByVal pLocation As Point, ByVal pPortion As GdiPlusTextPortion, ByVal pFont As Font, ByVal pColor As Color, ByVal pMaximumWidth As Integer)
        Dim nNewTextPortion = pPortion.GetClone()
        Call CalculateText(pDevice, nNewTextPortion, pFont, pMaximumWidth)
        RenderText(pDevice, pLocation, nNewTextPortion, pFont, pColor)
    End Sub

    ''' <summary>
    ''' If the portion as given is taller than the region and partial rendering is off, nothing is
    ''' drawn. Truncation only shortens width, so the height decision is made before it.
    ''' </summary>
    Friend Overloads Shared Sub RenderText(ByVal pDevice As Graphics, ByVal pRegion As Rectangle, ByVal pPortion As GdiPlusTextPortion, ByVal pFont As Font, ByVal pColor As Color, ByVal pHorizontalAlignment As Data.HorizontalContentAlignment, ByVal pVerticalAlignment As Data.VerticalContentAlignment, Optional ByVal pRenderPartially As Boolean = False)

        'local declarations
        Dim nMetric As New SizeF
        Dim nPortion = pPortion.GetClone()

        If Not pRenderPartially AndAlso MeasureText(pDevice, nPortion, pFont).Height > pRegion.Height Then Exit Sub

        'resize the text to fit within this region
        CalculateText(pDevice, nPortion, pFont, pRegion.Width)

        'get the bounds of the text as it is rendered
        nMetric = MeasureText(pDevice, nPortion, pFont)

        'render the text line
        RenderText(pDevice, New Point(pRegion.X + CalculateX(pRegion.Width, CType(nMetric.Width, Integer), pHorizontalAlignment), pRegion.Y + CalculateY(pRegion.Height, CType(nMetric.Height, Integer), pVerticalAlignment)), nPortion, pFont, pColor)

    End Sub

    ''' <summary>
    ''' Each portion starts where the previous one's measured width ends.
    ''' </summary>
    Friend Overloads Shared Sub RenderText(ByVal pDevice As Graphics, ByVal pLocation As Point, ByVal pLine As GdiPlusTextLine, ByVal pFont As Font, ByVal pColor As Color)

        'local declarations
        Dim nXOffset As Integer

        'variable screen location tracking
        nXOffset = pLocation.X

        'loop through all text portions
        For Each nTextPortion In pLine.Portions

            'render the current portion
            RenderText(pDevice, New Point(nXOffset, pLocation.Y), nTextPortion, pFont, pColor)

            'calculate the width of the current portion
            nXOffset += MeasureText(pDevice, nTextPortion, pFont).Width

        Next

    End Sub

    Friend Overloads Shared Sub RenderText(ByVal pDevice As Graphics, ByVal pLocation As Point, ByVal pLine As GdiPlusTextLine, ByVal pFont As Font, ByVal pColor As Color, ByVal pMaximumWidth As Integer)
        Dim nNewTextLine = pLine.GetClone()
        Call CalculateText(pDevice, nNewTextLine, pFont, pMaximumWidth)
        RenderText(pDevice, pLocation, nNewTextLine, pFont, pColor)
    End Sub

    Friend Overloads Shared Sub RenderText(ByVal pDevice As Graphics, ByVal pRegion As Rectangle, ByVal pLine As GdiPlusTextLine, ByVal pFont As Font, ByVal pColor As Color, ByVal pHorizontalAlignment As Data.HorizontalContentAlignment, ByVal pVerticalAlignment As Data.VerticalContentAlignment, Optional ByVal pRenderPartially As Boolean = False)

        'local declarations
        Dim nMetric As New SizeF
        Dim nLine = pLine.GetClone()

        If Not pRenderPartially AndAlso MeasureText(pDevice, nLine, pFont).Height > pRegion.Height Then Exit Sub

        'resize the text to fit within this region
        CalculateText(pDevice, nLine, pFont, pRegion.Width)

        'get the bounds of the text as it is rendered
        nMetric = MeasureText(pDevice, nLine, pFont)

        'render the text line
        RenderText(pDevice, New Point(pRegion.X + CalculateX(pRegion.Width, CType(nMetric.Width, Integer), pHorizontalAlignment), pRegion.Y + CalculateY(pRegion.Height, CType(nMetric.Height, Integer), pVerticalAlignment)), nLine, pFont, pColor)

    End Sub

    ''' <summary>
    ''' Every line advances by the fixed CalculateLineHeight, whereas MeasureText of a GdiPlusText
    ''' sums each line's own measured height. The region overload aligns by the latter.
    ''' </summary>
    Friend Overloads Shared Sub RenderText(ByVal pDevice As Graphics, ByVal pLocation As Point, ByVal pText As GdiPlusText, ByVal pFont As Font, ByVal pColor As Color)

        'local declarations
        Dim nYOffset As Integer
        Dim nLineHeight As Integer = CalculateLineHeight(pDevice, pFont)

        'variable screen location tracking
        nYOffset = pLocation.Y

        'loop through all text lines
        For Each nTextLine In pText.Lines

            'render the current line
            RenderText(pDevice, New Point(pLocation.X, nYOffset), nTextLine, pFont, pColor)

            'move down by the height of one line
            nYOffset += nLineHeight

        Next

    End Sub

    Friend Overloads Shared Sub RenderText(ByVal pDevice As Graphics, ByVal pLocation As Point, ByVal pText As GdiPlusText, ByVal pFont As Font, ByVal pColor As Color, ByVal pMaximumWidth As Integer)
        Dim nNewTextLine = pText.GetClone()
        Call CalculateText(pDevice, nNewTextLine, pFont, pMaximumWidth)
        RenderText(pDevice, pLocation, nNewTextLine, pFont, pColor)
    End Sub

    ''' <summary>
    ''' Unlike the portion and line overloads, this one has no all-or-nothing height check. Lines
    ''' that do not fit are dropped, and the remaining block is aligned as a whole.
    ''' </summary>
    Friend Overloads Shared Sub RenderText(ByVal pDevice As Graphics, ByVal pRegion As Rectangle, ByVal pText As GdiPlusText, ByVal pFont As Font, ByVal pColor As Color, ByVal pHorizontalAlignment As Data.HorizontalContentAlignment, ByVal pVerticalAlignment As Data.VerticalContentAlignment, Optional ByVal pIncludePartialLine As Boolean = False)

        'local declarations
        Dim nMetric As SizeF = Nothing
        Dim nText As GdiPlusText = pText.GetClone()

        'resize the text to fit within this region
        CalculateText(pDevice, nText, pFont, pRegion, pIncludePartialLine)

        'get the bounds of the text as it is rendered
        nMetric = MeasureText(pDevice, nText, pFont)

        'render the text line
        RenderText(pDevice, New Point(pRegion.X + CalculateX(pRegion.Width, CType(nMetric.Width, Integer), pHorizontalAlignment), pRegion.Y + CalculateY(pRegion.Height, CType(nMetric.Height, Integer), pVerticalAlignment)), nText, pFont, pColor)

    End Sub

    Friend Overloads Shared Sub RenderText(ByVal pDevice As Graphics, ByVal pLocation As Point, ByVal pText As String, ByVal pFont As Font, ByVal pColor As Color)
        RenderText(pDevice, pLocation, GdiPlusText.Parse(pText), pFont, pColor)
    End Sub

    Friend Overloads Shared Sub RenderText(ByVal pDevice As Graphics, ByVal pLocation As Point, ByVal pText As String, ByVal pFont As Font, ByVal pColor As Color, ByVal pMaximumWidth As Integer)
        RenderText(pDevice, pLocation, GdiPlusText.Parse(pText), pFont, pColor, pMaximumWidth)
    End Sub

    Friend Overloads Shared Sub RenderText(ByVal pDevice As Graphics, ByVal pRegion As Rectangle, ByVal pText As String, ByVal pFont As Font, ByVal pColor As Color, ByVal pHorizontalAlignment As Data.HorizontalContentAlignment, ByVal pVerticalAlignment As Data.VerticalContentAlignment, Optional ByVal pIncludePartialLine As Boolean = False)
        RenderText(pDevice, pRegion, GdiPlusText.Parse(pText), pFont, pColor, pHorizontalAlignment, pVerticalAlignment, pIncludePartialLine)
    End Sub

    ''' <summary>
    ''' Layout of the hidden data: byte 0 holds the character count and each following byte one
    ''' character, packed three per pixel as R, G and B from pixel (0,0) rightwards. For "Hi" the
    ''' bytes are 2, 72, 105, and pixel (0,0) becomes RGB(2, 72, 105). For "abc" the bytes 3, 97,
    ''' 98, 99 are padded to six and fill two pixels. DecodeImageData depends on this exact order.
    ''' </summary>
    Friend Overloads Shared Function EncodeImageData(ByVal pImage As Image, ByVal pData As String) As Image

        'local declarations
        Dim nImage As Bitmap = Nothing
        Dim nRow As Byte = 0
        Dim nColumn As Byte = 0
        Dim nDataBytes As New List(Of Byte)
        Dim nDataByteIndex As Integer = 0
        Dim nFont As New Font("Arial", 30, System.Drawing.FontStyle.Bold)
        Dim nPictureDataStringWidth As Integer = Integer.MinValue

        'only small amounts of data data can actually be encoded in our vertical bar; enforce a near-
        'overkill amount of max data for now or until performance testing
        If pData.Length > 255 Then Throw New Exception("The data to be encoded into an image cannot exceed 255 characters.")

        '*** assemble the data into groups of three for each pixel located in the first top row of the
        '*** picture widget

        'add the length of the string data to the head of the byte array
        nDataBytes.Add(CType(pData.Length, Byte))

        'add each character to the byte array
        For Each nCharacter In pData
            ' Asc maps through the current ANSI code page, so encoding and decoding must run under
            ' the same code page. A code outside 0 to 255 makes the Byte conversion throw
            ' OverflowException.
            nDataBytes.Add(CType(Asc(nCharacter), Byte))
        Next

        'add padding to the string data to ensure the string is compromised of perfect tuplets
        Do Until nDataBytes.Count Mod 3 = 0
            'add byte padding to order the string in "3-byte tuplets"
            nDataBytes.Add(CType(0, Byte))
        Loop

        '*** set the pixel data

        'create a new bitmap image to modify the pixels of
        nImage = New Bitmap(pImage)

        '*** insert the data at the far-left-most pixels of the first row

        For nPixelIndex As Byte = CType(1, Byte) To CType(nDataBytes.Count / 3, Byte)

            'compute the next data byte offset from the byte array
            nDataByteIndex = (nPixelIndex - 1) * 3

            'set the next pixel to the next three bytes
            nImage.SetPixel(nColumn, nRow, Color.FromArgb(nDataBytes(nDataByteIndex), nDataBytes(nDataByteIndex + 1), nDataBytes(nDataByteIndex + 2)))

            'increment the pixel column/row
            nColumn += 1
            ' Wraps onto the next row after the last column. With the 255-character limit at most
            ' 86 pixels are written (256 bytes padded to 258), so one row holds everything in
            ' images at least 86 pixels wide.
            If nColumn > nImage.Width - 1 Then nColumn = 0 : nRow += 1

        Next

        '*** add encoded visible text of the picture data to the image when the object is being designed on the
        '*** background layout; this information will be invisible at runtime

        'does this text width fall outside the maximum width of the image width?
        Using nGraphics = Graphics.FromImage(nImage)

            'calculate the width of the string
            Do
                ' Shrinks the font one point at a time from 30 until the text is at most 305
                ' pixels wide, and each size tried is added to the measurement cache. If the size
                ' reaches zero, the Font constructor throws.
                nPictureDataStringWidth = MeasureText(nGraphics, pData, nFont).Width
                If nPictureDataStringWidth <= 305 Then Exit Do
                nFont = New Font(nFont.Name, nFont.Size - 1, System.Drawing.FontStyle.Bold)
            Loop

            'add the text to the picture
            nGraphics.DrawString(pData, nFont, New SolidBrush(Color.Black), CType((nImage.Width / 2) - (nPictureDataStringWidth / 2), Single), 440)

        End Using

        'return the segmented image
        Return nImage

    End Function

    ''' <summary>
    ''' BMP is lossless, so the encoded pixel values survive being saved. A lossy format would alter
    ''' them, and DecodeImageData would then read different bytes.
    ''' </summary>
    Friend Overloads Shared Function EncodeImageDataAsByteArrary(ByVal pImage As Image, ByVal pData As String) As Byte()
        Using nStream As New System.IO.MemoryStream()
            EncodeImageData(pImage, pData).Save(nStream, ImageFormat.Bmp)
            Return nStream.ToArray
        End Using
    End Function

    ''' <summary>
    ''' Reverses EncodeImageData. R of pixel (0,0) is the character count and its G and B are the
    ''' first two characters. Later pixels, from column 1 onwards, give three bytes each until at
    ''' least that many character bytes are collected. Every image decodes to some string; nothing
    ''' marks an image as encoded.
    ''' </summary>
    Friend Shared Function DecodeImageData(ByVal pImage As Image) As String

        'local declarations
        Dim nData As String = String.Empty
        Dim nImage As Bitmap = Nothing
        Dim nDataByteCount As Byte = 0
        Dim nDataBytes As New List(Of Byte)
        Dim nDataByteIndex As Integer = 0
        Dim nColumn As Integer = 1
        Dim nRow As Integer = 0
        Dim nColor As Color
        Dim nPixel = New Color()

        '*** extract the data bytes from the image; start with the number of encoded bytes, followed by the G and B, and R bytes

        'fetch the image
        nImage = New Bitmap(pImage)

        'load the retrieved pixel data into an array of bytes; start with the number of data bytes
        nPixel = nImage.GetPixel(0, 0)
        nDataByteCount = nPixel.R
        nDataBytes.Add(nPixel.G)
        nDataBytes.Add(nPixel.B)

        'reset the pixel's values
        nPixel = New Color()

        Do Until nDataBytes.Count >= nDataByteCount

            'load the data byte
            nColor = nImage.GetPixel(nColumn, nRow)
            nDataBytes.Add(nColor.R)
            nDataBytes.Add(nColor.G)
            nDataBytes.Add(nColor.B)

            'reset the actual colors
            nColor = New Color()

            'start the next byte
            nColumn += 1
            If nColumn > nImage.Width - 1 Then nColumn = 0 : nRow += 1

        Loop

        '*** assemble the bytes into its string representation

        'remove any empty bytes from the string
        Do
        Loop While nDataBytes.Remove(0)

        'assemble the string
        For Each nByte In nDataBytes
            ' Every zero byte was removed above, wherever it sat, so a NUL character in the data
            ' is lost along with the padding. An empty string encodes as pixel RGB(0, 0, 0) and
            ' decodes back to empty. Chr maps each byte back through the ANSI code page that Asc
            ' used when encoding.
            nData &= Chr(nByte)
        Next

        'return the string data
        Return nData

    End Function

    ''' <summary>
    ''' The image is stretched to exactly pSize, so a different aspect ratio distorts it.
    ''' </summary>
    Friend Overloads Shared Function GetResizedImage(ByVal pImage As Image, ByVal pSize As Size) As Image

        'local declarations
        Dim nImage As Image = Nothing

        'create an image in the new size
        nImage = New Bitmap(pSize.Width, pSize.Height)

        'create a new image of the target size, scaling the source to fit the destination
        Using nGraphics As Graphics = Graphics.FromImage(nImage)

            'set up our canvas
            nGraphics.SmoothingMode = SmoothingMode.HighQuality
            nGraphics.CompositingQuality = CompositingQuality.HighQuality
            nGraphics.InterpolationMode = InterpolationMode.HighQualityBicubic
            nGraphics.PixelOffsetMode = PixelOffsetMode.HighQuality
            nGraphics.TextRenderingHint = TextRenderingHint.AntiAliasGridFit

            'draw the scaled image
            nGraphics.DrawImage(pImage, New Rectangle(New Point(0, 0), pSize))

        End Using

        'return the resized image
        Return nImage

    End Function

    ''' <summary>
    ''' The source is drawn at a negative offset, so the pixel at (pLeft, pTop) lands at the origin
    ''' and everything outside the new bitmap is clipped. Margins that use up the whole width or
    ''' height give a non-positive size, and the Bitmap constructor throws. DrawImage with only a
    ''' point draws at the source's physical size, so a source whose resolution differs from the new
    ''' bitmap's is scaled.
    ''' </summary>
    Friend Overloads Shared Function GetCroppedImage(ByVal pImage As Image, ByVal pTop As Integer, ByVal pBottom As Integer, ByVal pLeft As Integer, ByVal pRight As Integer) As Image

        Dim nImage As Image = Nothing

        'create an image that is the width minus the margins and height minus the margins of the source image
        nImage = New Bitmap(pImage.Width - pLeft - pRight, pImage.Height - pTop - pBottom)

        Using nGraphics As Graphics = Graphics.FromImage(nImage)

            'set up "layer 1" of our canvas
            nGraphics.DrawImage(pImage, New Point(0 - pLeft, 0 - pTop))

        End Using

        Return nImage

    End Function

    ''' <summary>
    ''' Crops away the blank margins found by GetCroppingData.
    ''' </summary>
    Friend Overloads Shared Function GetCroppedImage(ByVal pImage As Image) As Image

        Dim nCropping As Data.CroppingData = Nothing

        '*** get the cropping that will isolate only meaningful data from our source image

        nCropping = GetCroppingData(pImage)

        '*** crop the source image

        Return GetCroppedImage(pImage, nCropping.Top, nCropping.Bottom, nCropping.Left, nCropping.Right)

    End Function

    ''' <summary>
    ''' A row or column counts as blank when every pixel in it is either fully transparent (alpha 0)
    ''' or has R, G and B all 255, whatever its alpha. Each margin counts the blank rows or columns
    ''' from its edge. Example: in a 10×10 blank image whose only other pixel is at (3, 6), the
    ''' margins are top 6, bottom 3, left 3 and right 6, so cropping leaves 1×1. An image with no
    ''' such pixel keeps all margins at zero and is not cropped.
    ''' </summary>
    Friend Shared Function GetCroppingData(ByVal pImage As Image) As Data.CroppingData

        'local declarations
        Dim nTopMargin As Integer = 0
        Dim nBottomMargin As Integer = 0
        Dim nLeftMargin As Integer = 0
        Dim nRightMargin As Integer = 0
        Dim nContinue As Boolean = False
        Dim nCropping As New Data.CroppingData

        Using nImage As New Bitmap(pImage)

            '*** determine cropping margins from the top of our source image

            'using the primary axis, find the plane of the image where the blank area ends
            For nY As Integer = 0 To nImage.Height - 1

                'assume every pixel of this plane is transparent or white
                nContinue = True

                'using the secondary axis, determine if every pixel is transparent or white; 
                'once this is no longer true, stop
                For nX As Integer = 0 To nImage.Width - 1

                    'analyze the next pixel
                    Dim nColor As Color = nImage.GetPixel(nX, nY)

                    'is this pixel transparent?
                    If Not nColor.A = 0 Then

                        'no; then is this pixel not white?
                        If nColor.R <> 255 OrElse nColor.G <> 255 OrElse nColor.B <> 255 Then

                            'yes; this isn't a transparent pixel or white pixel, so we must stop examining planes from this 
                            'axis by exiting the current plane's loop
                            nContinue = False
                            Exit For

                        End If

                    End If

                Next

                'have we found a non-qualifying pixel value that we can't crop away?
                If Not nContinue Then

                    'yes; record the primary axis as the top crop point, and discontinue primary-axis examination
                    nTopMargin = nY
                    Exit For

                End If

            Next

            '*** determine cropping margins from the bottom of our source image

            'using the primary axis, find the plane of the image where the blank area ends
            For nY As Integer = nImage.Height - 1 To 0 Step -1

                'assume every pixel of this plane is transparent or white
                nContinue = True

                'using the secondary axis, determine if every pixel is transparent or white; 
                'once this is no longer true, stop
                For nX As Integer = 0 To nImage.Width - 1

                    'analyze the next pixel
                    Dim nColor As Color = nImage.GetPixel(nX, nY)

                    'is this pixel transparent?
                    If Not nColor.A = 0 Then

                        'no; then is this pixel not white?
                        If nColor.R <> 255 OrElse nColor.G <> 255 OrElse nColor.B <> 255 Then

                            'yes; this isn't a transparent pixel or white pixel, so we must stop examining planes from this 
                            'axis by exiting the current plane's loop
                            nContinue = False
                            Exit For

                        End If

                    End If

                Next

                'have we found a non-qualifying pixel value that we can't crop away?
                If Not nContinue Then

                    'yes; record the primary axis as the bottom crop point, and discontinue primary-axis examination
                    nBottomMargin = nImage.Height - nY - 1
                    Exit For

                End If

            Next

            '*** determine cropping margins from the left of our source image

            'using the primary axis, find the plane of the image where the blank area ends
            For nX As Integer = 0 To nImage.Width - 1

                'assume every pixel of this plane is transparent or white
                nContinue = True

                'using the secondary axis, determine if every pixel is transparent or white; 
                'once this is no longer true, stop
                For nY As Integer = 0 To nImage.Height - 1

                    'analyze the next pixel
                    Dim nColor As Color = nImage.GetPixel(nX, nY)

                    'is this pixel transparent?
                    If Not nColor.A = 0 Then

                        'no; then is this pixel not white?
                        If nColor.R <> 255 OrElse nColor.G <> 255 OrElse nColor.B <> 255 Then

                            'yes; this isn't a transparent pixel or white pixel, so we must stop examining planes from this 
                            'axis by exiting the current plane's loop
                            nContinue = False
                            Exit For

                        End If

                    End If

                Next

                'have we found a non-qualifying pixel value that we can't crop away?
                If Not nContinue Then

                    'yes; record the primary axis as the left crop point, and discontinue primary-axis examination
                    nLeftMargin = nX
                    Exit For

                End If

            Next

            '*** determine cropping margins from the right of our source image

            'using the primary axis, find the plane of the image where the blank area ends
            For nX As Integer = nImage.Width - 1 To 0 Step -1

                'assume every pixel of this plane is transparent or white
                nContinue = True

                'using the secondary axis, determine if every pixel is transparent or white; 
                'once this is no longer true, stop
                For nY As Integer = 0 To nImage.Height - 1

                    'analyze the next pixel
                    Dim nColor As Color = nImage.GetPixel(nX, nY)

                    'is this pixel transparent?
                    If Not nColor.A = 0 Then

                        'no; then is this pixel not white?
                        If nColor.R <> 255 OrElse nColor.G <> 255 OrElse nColor.B <> 255 Then

                            'yes; this isn't a transparent pixel or white pixel, so we must stop examining planes from this 
                            'axis by exiting the current plane's loop
                            nContinue = False
                            Exit For

                        End If

                    End If

                Next

                'have we found a non-qualifying pixel value that we can't crop away?
                If Not nContinue Then

                    'yes; record the primary axis as the right crop point, and discontinue primary-axis examination
                    nRightMargin = nImage.Width - nX - 1
                    Exit For

                End If

            Next

            'the image is 1-px in either dimension, return an unmodified image
            If nTopMargin = nImage.Height Then nTopMargin = nImage.Height - 1 : nBottomMargin = 0
            If nLeftMargin = nImage.Width Then nLeftMargin = nImage.Width - 1 : nRightMargin = 0

        End Using

        'return the cropping
        nCropping.Top = nTopMargin
        nCropping.Bottom = nBottomMargin
        nCropping.Left = nLeftMargin
        nCropping.Right = nRightMargin

        Return nCropping

    End Function

    ''' <summary>
    ''' Only exactly opaque pure white is replaced; near-white and partly transparent white stay as
    ''' they are. Rows are scanned first from both ends, turning white pixels transparent up to the
    ''' first other pixel, and then columns are scanned from the top and bottom. Transparent does
    ''' not compare equal to White, so a column scan stops at a pixel that a row scan already
    ''' cleared.
    ''' </summary>
    Friend Shared Function GetTransparentImage(ByVal pImage As Image) As Image

        'local declarations
        Dim nColor As Color = Color.Empty
        Dim nBitmap As Bitmap = New Bitmap(pImage)

        '*** replace all clean white pixels with transparent pixels starting at the top, working our way down

        'we need to start evaluating color from the top row and work our way down
        For nY As Integer = 0 To nBitmap.Height - 1

            'the inspection will start on the left and move right until a non-white pixel is encountered
            For nX As Integer = 0 To nBitmap.Width - 1

                'get the color values of the current pixel
                nColor = nBitmap.GetPixel(nX, nY)

                'is the current pixel white?
                If nColor.ToArgb() <> System.Drawing.Color.White.ToArgb Then

                    'no; stop inspecting and start again at the next row down
                    Exit For

                Else

                    'replace the old color with a transparent value
                    nBitmap.SetPixel(nX, nY, System.Drawing.Color.Transparent)

                    'continue inspecting the next pixel in the row from left to right
                    Continue For
                End If
            Next

            'reset the color for the next pass
            nColor = Color.Empty

            'the inspection will start on the right and move left until a non-white pixel is encountered
            For nX As Integer = nBitmap.Width - 1 To 0 Step -1

                'get the color values of the current pixel
                nColor = nBitmap.GetPixel(nX, nY)

                'is the current pixel white?
                If Not nColor.ToArgb() = System.Drawing.Color.White.ToArgb Then

                    'no; stop inspecting and start again at the next row down
                    Exit For

                Else

                    'replace the old color with a transparent value
                    nBitmap.SetPixel(nX, nY, System.Drawing.Color.Transparent)

                    'continue inspecting the next pixel in the row from right to left
                    Continue For

                End If

            Next

            'reset the color for the next pass
            nColor = Color.Empty

        Next

        'we need to start converting from the left and working our way across
        For nX As Integer = 0 To nBitmap.Width - 1

            'the inspection will start at the top and move down until a non-white pixel is encountered
            For nY As Integer = 0 To nBitmap.Height - 1

                'get the color values of the current pixel
                nColor = nBitmap.GetPixel(nX, nY)

                'is the current pixel white?
                If nColor.ToArgb() <> System.Drawing.Color.White.ToArgb Then

                    'no; stop inspecting and start again at the next column across
                    Exit For

                Else

                    'replace the old color with a transparent value
                    nBitmap.SetPixel(nX, nY, System.Drawing.Color.Transparent)

                    'continue inspecting the next pixel in the column from top to bottom
                    Continue For

                End If
            Next

            'reset the color for the next pass
            nColor = Color.Empty

            'the inspection will start at the bottom and move up until a non-white pixel is encountered
            For nY As Integer = nBitmap.Height - 1 To 0 Step -1

                'get the color values of the current pixel
                nColor = nBitmap.GetPixel(nX, nY)

                'is the current pixel white?
                If Not nColor.ToArgb() = System.Drawing.Color.White.ToArgb Then

                    'no; stop inspecting and start again at the next column across
                    Exit For

                Else

                    'replace the old color with a transparent value
                    nBitmap.SetPixel(nX, nY, System.Drawing.Color.Transparent)

                    'continue inspecting the next pixel in the column from bottom to top
                    Continue For

                End If

            Next

        Next

        Return nBitmap

    End Function

#End Region

End Class
End Namespace

#End If
