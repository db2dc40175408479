Imports System.Text
Imports System.Threading
Imports System.Windows.Forms

Namespace Rendering.GdiPlus
    Friend Class GdiPlusRenderer

        ''' <summary>
        ''' Shared by every caller and keyed by font and text, so a string is measured once per font
        ''' name, size and style. Entries are only ever added.
        ''' </summary>
        Private Shared ReadOnly Property TextMeasureCache As Dictionary(Of String, Size) = New Dictionary(Of String, Size)
        ''' <summary>
        ''' Dictionary is not safe for concurrent writes, so every access goes through this lock.
        ''' </summary>
        Private Shared ReadOnly Property TextMeasureCacheLock As ReaderWriterLockSlim = New ReaderWriterLockSlim()
        Private Shared Property DpiX As Integer = Integer.MinValue
        Private Shared Property DpiY As Integer = Integer.MinValue

#Region "Measurements"

        ''' <summary>
        ''' Tries to get a text measure from cache and if it doesn't exist
        ''' measure the text with the given parameters and add it to cache.
        ''' </summary>
        ''' <param name="pDevice">The device to be used for all render procedures.</param>
        ''' <param name="pText">The text to be measured.</param>
        ''' <param name="pFont">The font to be used to measure the text.</param>
        ''' <returns>GdiPlusTextSize</returns>
        ''' <remarks></remarks>
        Friend Shared Function MeasureText(ByVal pDevice As Graphics, ByVal pText As String, ByVal pFont As Font) As SizeF
            Dim mSize As SizeF = SizeF.Empty
            Dim mCacheKey As String = String.Empty

            ' The write lock is taken even for lookups, because a miss adds under the same lock.
            ' Checking and adding inside one lock keeps two threads from adding the same key,
            ' which would make Add throw.
            TextMeasureCacheLock.EnterWriteLock()
            Try
                ' The key joins font name, point size, style as an integer and the text with a
                ' separator, so the same text in a bold and a regular font gets two entries.
                mCacheKey = pFont.Name & "☼" & pFont.Size.ToString & "☼" & Convert.ToInt32(pFont.Style).ToString & "☼" & pText
                If TextMeasureCache.ContainsKey(mCacheKey) Then 'Already in cache?
                    Return CType(TextMeasureCache(mCacheKey), SizeF)
                Else 'First time.
                    ' NoPrefix measures "&" literally and NoPadding drops the side padding. These
                    ' match the flags used when drawing, so measured and drawn widths agree. The
                    ' unbounded proposed size keeps the text on one line.
                    mSize = TextRenderer.MeasureText(pDevice, pText, pFont, New Size(Integer.MaxValue, Integer.MaxValue), TextFormatFlags.NoPrefix Or TextFormatFlags.NoPadding)
                    ' TextRenderer already returns whole pixels, so the cached Size and the
                    ' returned size hold the same values as a fresh measurement.
                    TextMeasureCache.Add(mCacheKey, New Size(CInt(mSize.Width), CInt(mSize.Height)))
                    Return New Size(CInt(mSize.Width), CInt(mSize.Height))
                End If
            Finally
                TextMeasureCacheLock.ExitWriteLock()
            End Try
        End Function

        ''' <summary>
        ''' Tries to get a text measure from cache and if it doesn't exist
        ''' measure the text with the given parameters and add it to cache.
        ''' </summary>
        ''' <param name="pDevice">The device to be used for all render procedures.</param>
        ''' <param name="pPortion">The portion of text to be measured.</param>
        ''' <param name="pFont">The font to be used to measure the text.</param>
        ''' <returns>GdiPlusTextSize</returns>
        ''' <remarks></remarks>
        Friend Shared Function MeasureText(ByVal pDevice As Graphics, ByVal pPortion As GdiPlusTextPortion, ByVal pFont As Font) As SizeF
            ' The portion's style is applied to the parent font, so portions of one line share a
            ' family and size but may differ in style.
            Using mPortionFont As New Font(pFont, pPortion.Style)
                Return MeasureText(pDevice, pPortion.Text, mPortionFont)
            End Using
        End Function

        ''' <summary>
        ''' Measures the size of the given line.
        ''' </summary>
        ''' <param name="pDevice">The device to be used for all render procedures.</param>
        ''' <param name="pLine">The line to be measured.</param>
        ''' <param name="pFont">The font to be used to measure the text.</param>
        ''' <returns>GdiPlusTextSize</returns>
        ''' <remarks></remarks>
        Friend Shared Function MeasureText(ByVal pDevice As Graphics, ByVal pLine As GdiPlusTextLine, ByVal pFont As Font) As SizeF
            Dim mHeight As Integer = 0
            Dim mWidth As Integer = 0

            ' The line width is the sum of its portions, and its height is the tallest portion.
            ' For example, portions of 40x15 and 25x18 give 65x18.
            For Each mPortion As GdiPlusTextPortion In pLine.Portions
                Dim mSize As SizeF = MeasureText(pDevice, mPortion, pFont)
                mWidth = CInt(mWidth + mSize.Width)
                If mSize.Height > mHeight Then mHeight = CInt(mSize.Height)
            Next

            Return New SizeF(mWidth, mHeight)
        End Function

        ''' <summary>
        ''' Measures the size of the given text.
        ''' </summary>
        ''' <param name="pDevice">The device to be used for all render procedures.</param>
        ''' <param name="pText">The text to be measured.</param>
        ''' <param name="pFont">The font to be used to measure the text.</param>
        ''' <returns>GdiPlusTextSize</returns>
        ''' <remarks></remarks>
        Friend Shared Function MeasureText(ByVal pDevice As Graphics, ByVal pText As GdiPlusText, ByVal pFont As Font) As SizeF
            Dim mHeight As Integer = 0
            Dim mWidth As Integer = 0

            ' The text width is its widest line, and its height is the sum of the line heights.
            ' For example, lines of 65x18 and 90x15 give 90x33.
            For Each line As GdiPlusTextLine In pText.Lines
                Dim mSize As SizeF = MeasureText(pDevice, line, pFont)
                If mSize.Width > mWidth Then
                    mWidth = CInt(mSize.Width)
                End If
                mHeight = CInt(mHeight + mSize.Height)
            Next

            Return New SizeF(mWidth, mHeight)
        End Function

        ''' <summary>
        ''' Calculates the height of a single line.
        ''' </summary>
        ''' <param name="pDevice">The device to be used for all render procedures.</param>
        ''' <param name="pFont">The font to be used to measure the text.</param>
        ''' <returns>Integer</returns>
        ''' <remarks></remarks>
        Friend Shared Function CalculateLineHeight(ByVal pDevice As Graphics, ByVal pFont As Font) As Integer
            ' The sample holds tall letters and letters that reach below the baseline, so the
            ' height covers a full line whatever characters the real text has.
            Return CInt(MeasureText(pDevice, "TltypqI", pFont).Height)
        End Function

#End Region

#Region "Calculations"

        ''' <summary>
        ''' Calculates a text which will fit the given maximum width.
        ''' If the width of the portion overflows the maximum available width, 
        ''' the portion text will be shortened until it fits. When this happens,
        ''' three dots are appended to the text
        ''' </summary>
        ''' <param name="pDevice">The device to be used for all render procedures.</param>
        ''' <param name="pPortion">The portion of text to be calculated.</param>
        ''' <param name="pFont">
        ''' The font to be used to calculate the text. This is not the actual
        ''' portion font but the parent font holder.
        ''' </param>
        ''' <param name="pMaximumWidth">The maximum available width.</param>
        ''' <remarks></remarks>
        Private Shared Sub CalculateText(ByVal pDevice As Graphics, ByVal pPortion As GdiPlusTextPortion, ByVal pFont As Font, ByVal pMaximumWidth As Integer)
            ' Characters are removed one at a time from the end and the rest is measured with
            ' "..." added, until it fits. For example, "Hello" is tried as "Hell...", then
            ' "Hel...", and so on. Text that already fits gets no dots.
            Dim mNewText As String = pPortion.Text
            ' Measured with the portion's own font, built from the parent font.
            Dim mNewFont As Font = pPortion.GetFont(pFont)
            Dim mSize As SizeF = MeasureText(pDevice, mNewText, mNewFont)

            If mSize.Width > pMaximumWidth Then
                Do
                    mNewText = mNewText.Substring(0, mNewText.Length - 1)
                    ' When every character is gone, the portion becomes empty instead of showing
                    ' the dots alone.
                    If mNewText = String.Empty Then 'There is absolutely no way to create a text which fits.
                        pPortion.Text = String.Empty
                        mNewFont.Dispose()
                        Exit Sub
                    End If
                    mSize = MeasureText(pDevice, mNewText & "...", mNewFont)
                Loop While mSize.Width > pMaximumWidth
                mNewText &= "..."
            End If

            pPortion.Text = mNewText
            mNewFont.Dispose()
        End Sub

        ''' <summary>
        ''' Calculates a line which will fit the given maximum width.
        ''' If the width of the line overflows the maximum available width, 
        ''' the line will be shortened until it fits. When this happens,
        ''' three dots are appended to the last visible portion in the line.
        ''' </summary>
        ''' <param name="pDevice">The device to be used for all render procedures.</param>
        ''' <param name="pLine">The line to be calculated.</param>
        ''' <param name="pFont">
        ''' The font to be used to calculate the text. This is not the actual
        ''' portion font but the parent font holder.
        ''' </param>
        ''' <param name="pMaximumWidth">The maximum available width.</param>
        ''' <remarks></remarks>
        Private Shared Sub CalculateText(ByVal pDevice As Graphics, ByVal pLine As GdiPlusTextLine, ByVal pFont As Font, ByVal pMaximumWidth As Integer)
            ' Each pass removes one more visible character from the last portion. When only the
            ' dots are left, that portion is dropped and the one before it is shortened next. For
            ' example, "Hello" becomes "Hell...", then "Hel...", down to "...". The whole line is
            ' measured again on each pass.
            Dim mIsFirstLoop As Boolean = True
            Dim mAppendThreeDots As Boolean = False
            Dim mCutCount As Integer = 0

            Do
                Dim mSize As SizeF = MeasureText(pDevice, pLine, pFont)
                If mSize.Width <= pMaximumWidth Then
                    Exit Do
                End If
                ' Once dots have been added, three of these characters are the dots. The count is
                ' then the number of real characters still visible.
                mCutCount = pLine.Portions.Last.Text.Length 'This is the amount of characters to cut.
                If mAppendThreeDots Then mCutCount -= 3 'If we cut three dots earlier we have to expand our cut regions
                ' Only the dots are left and the line is still too wide, so the whole portion
                ' goes.
                If mCutCount = 0 Then 'We already cut this word but it's still too large we go one step back.
                    mAppendThreeDots = False
                    pLine.Portions.Remove(pLine.Portions.Last) 'Remove last word
                    ' The line may end up with no portions when not even the dots fit.
                    If pLine.Portions.Count = 0 Then 'Already empty? (The width for the text portions is not enough for even one word)
                        Exit Do
                    End If
                End If

                With pLine.Portions.Last
                    If Not mAppendThreeDots Then
                        ' First cut on this portion: drop one character and add the dots.
                        .Text = .Text.Substring(0, .Text.Length - 1) & "..."
                        mAppendThreeDots = True
                    ElseIf mAppendThreeDots = mIsFirstLoop Then
                        ' Later cuts: drop the dots and one more character, then add the dots
                        ' again.
                        .Text = .Text.Substring(0, .Text.Length - 4) & "..."
                    End If
                End With

            Loop

        End Sub

        ''' <summary>
        ''' Calculates a text which will fit the given maximum width.
        ''' If the width of the line overflows the maximum available width, 
        ''' the lines will be shortened until they fit. When this happens,
        ''' three dots are appended to the last visible portions in the lines.
        ''' </summary>
        ''' <param name="pDevice">The device to be used for all render procedures.</param>
        ''' <param name="pText">The text to be calculated.</param>
        ''' <param name="pFont">
        ''' The font to be used to calculate the text. This is not the actual
        ''' text line font but the parent font holder.
        ''' </param>
        ''' <param name="pMaximumWidth">The maximum available width.</param>
        ''' <remarks></remarks>
        Private Shared Sub CalculateText(ByVal pDevice As Graphics, ByVal pText As GdiPlusText, ByVal pFont As Font, ByVal pMaximumWidth As Integer)
            ' Each line is shortened on its own to the same width.
            For Each line As GdiPlusTextLine In pText.Lines
                CalculateText(pDevice, line, pFont, pMaximumWidth)
            Next
        End Sub

        ''' <summary>
        ''' Calculates a text which will fit the given maximum height.
        ''' If the height of the text overflows the maximum available height, 
        ''' the text will be shortened by removing lines until it fits.
        ''' </summary>
        ''' <param name="pDevice">The device to be used for all render procedures.</param>
        ''' <param name="pText">The text to be calculated.</param>
        ''' <param name="pFont">
        ''' The font to be used to calculate the text. This is not the actual
        ''' text line font but the parent font holder.
        ''' </param>
        ''' <param name="pMaximumHeight">The maximum available height.</param>
        ''' <param name="pIncludePartialLine">Enables partial line rendering</param>
        ''' <remarks></remarks>
        Private Shared Sub CalculateText(ByVal pDevice As Graphics, ByVal pText As GdiPlusText, ByVal pFont As Font, ByVal pMaximumHeight As Integer, ByVal pIncludePartialLine As Boolean)
            Dim mHeight As Integer = 0
            Dim mNewLines As New List(Of GdiPlusTextLine)

            ' Lines are kept in order until the running height first exceeds the maximum. That
            ' line is kept only when partial lines are included, and all later ones are dropped.
            ' For example, heights of 15, 15 and 15 with a maximum of 40 keep two lines, because
            ' the third brings the total to 45.
            For Each mLine As GdiPlusTextLine In pText.Lines
                Dim mSize As SizeF = MeasureText(pDevice, mLine, pFont)
                mHeight = CInt(mHeight + mSize.Height)
                If Not pIncludePartialLine AndAlso mHeight > pMaximumHeight Then
                    Exit For
                Else
                    mNewLines.Add(mLine)
                    If mHeight > pMaximumHeight Then
                        Exit For
                    End If
                End If
            Next

            ' The list is replaced in place, so the object passed in is changed. Callers pass a
            ' clone.
            pText.Lines.Clear()
            pText.Lines.AddRange(mNewLines)
        End Sub

        ''' <summary>
        ''' Calculates a text which will fit the given maximum width and given maximum height.
        ''' If the height of the text overflows the maximum available height, 
        ''' the text will be shortened by removing lines until it fits. If the width of the 
        ''' line overflows the maximum available width, the lines will be shortened until they
        ''' fit. When this happens, three dots are appended to the last visible portions in 
        ''' the lines.
        ''' </summary>
        ''' <param name="pDevice">The device to be used for all render procedures.</param>
        ''' <param name="pText">The text to be calculated.</param>
        ''' <param name="pFont">
        ''' The font to be used to calculate the text. This is not the actual
        ''' text line font but the parent font holder.
        ''' </param>
        ''' <param name="pMaximumBounds">The maximum available bounds.</param>
        ''' <param name="pIncludePartialLine">Enables partial line rendering</param>
        ''' <remarks></remarks>
        Private Shared Sub CalculateText(ByVal pDevice As Graphics, ByVal pText As GdiPlusText, ByVal pFont As Font, ByVal pMaximumBounds As Rectangle, ByVal pIncludePartialLine As Boolean)
            'First calculate the text according to the required height
            CalculateText(pDevice, pText, pFont, pMaximumBounds.Height, pIncludePartialLine)
            'After that calculate the text according to the required width
            CalculateText(pDevice, pText, pFont, pMaximumBounds.Width)
        End Sub

        ''' <summary>
        ''' Calculates the maximum possible width of the—probably to be displayed—text.
        ''' </summary>
        ''' <param name="pDevice">The device to be used for all render procedures.</param>
        ''' <param name="pText">The text to be calculated.</param>
        ''' <param name="pFont">
        ''' The font to be used to calculate the text. This is not the actual
        ''' text line font but the parent font holder.
        ''' </param>
        ''' <param name="pMaximumWidth">The maximum available width.</param>
        ''' <returns>Integer</returns>
        ''' <remarks></remarks>
        Public Shared Function CalculateTextWrap(ByVal pDevice As Graphics, ByVal pText As String, ByVal pFont As Font, ByVal pMaximumWidth As Integer) As GdiPlusText
            Dim mNewText As New GdiPlusText

            ' Each parsed line is wrapped separately, so an explicit line break always starts a
            ' new output line.
            For Each mLine As GdiPlusTextLine In GdiPlusText.Parse(pText).Lines
                mNewText.Lines.AddRange(CalculateTextWrap(pDevice, mLine, pFont, pMaximumWidth))
            Next

            Return mNewText
        End Function

        ''' <summary>
        ''' Calculates the text which is to be displayed if the text should be wrapped.
        ''' </summary>
        ''' <param name="pDevice">The device to be used for all render procedures.</param>
        ''' <param name="pLine">The line to be measured.</param>
        ''' <param name="pFont">The font to be used to measure the text.</param>
        ''' <param name="pMaximumWidth">The maximum available width.</param>
        ''' <returns>IEnumerable(Of GdiPlusTextLine)</returns>
        ''' <remarks></remarks>
        Private Shared Function CalculateTextWrap(ByVal pDevice As Graphics, ByVal pLine As GdiPlusTextLine, ByVal pFont As Font, ByVal pMaximumWidth As Integer) As IEnumerable(Of GdiPlusTextLine)
            Dim mAvailableWidth As Single = 0
            Dim mCurrentPortion As GdiPlusTextPortion = Nothing
            Dim mPortions As New List(Of GdiPlusTextPortion)
            Dim mCurrentLine As GdiPlusTextLine = Nothing
            Dim mLines As New List(Of GdiPlusTextLine)

            ' A line that already fits is returned as it is, as the same object, not a copy.
            If (MeasureText(pDevice, pLine, pFont).Width <= pMaximumWidth) Then
                mLines.Add(pLine)
                Return mLines
            End If

            ' The available width starts at the full width for each new output line and shrinks as
            ' portions are placed side by side.
            mAvailableWidth = pMaximumWidth
            mPortions.AddRange(pLine.Portions)

            Do

                If mPortions.Count = 0 Then
                    Exit Do
                End If

                If mCurrentLine Is Nothing Then
                    mCurrentLine = New GdiPlusTextLine
                    mLines.Add(mCurrentLine)
                End If

                ' Portions are taken from the front, so their order is kept across the output
                ' lines.
                mCurrentPortion = mPortions.First
                mPortions.RemoveAt(0) 'This portion is inside the current loop.

                With CalculateSplit(pDevice, mCurrentPortion, pFont, CInt(mAvailableWidth))
                    If (.Item2 Is Nothing) Then ' The portion didn't need to be splitted.
                        mCurrentLine.Portions.Add(.Item1)
                        ' Later portions on the same line only get the width that remains.
                        mAvailableWidth -= MeasureText(pDevice, .Item1, pFont).Width
                    Else ' The portion was splitted and part of it is continued on the next line.
                        ' The remainder goes back to the front of the queue and starts a new line
                        ' at full width.
                        If Not .Item1 Is Nothing Then ' The portion was splitted but the first part is empty (the corresponding word is too long to fit the available space even in an empty line.
                            mCurrentLine.Portions.Add(.Item1)
                            mPortions.Insert(0, .Item2)
                        ElseIf mCurrentLine.Portions.Count = 0 Then
                            ' The first word does not fit even an empty line, so it is placed alone
                            ' and shortened when drawn.
                            Dim mWords As New List(Of String)(.Item2.GetWords)
                            Dim mWordPortion As GdiPlusTextPortion = .Item2.GetClone
                            mWordPortion.Text = mWords(0)
                            mCurrentLine.Portions.Add(mWordPortion)
                            mWords.RemoveAt(0)
                            .Item2.Text = String.Join(Space(1), mWords)
                            If mWords.Count > 0 Then mPortions.Insert(0, .Item2)
                        Else
                            mPortions.Insert(0, .Item2)
                        End If
                        mCurrentLine = Nothing
                        mAvailableWidth = pMaximumWidth
                    End If
                End With

            Loop

            Return mLines
        End Function

        ''' <summary>
        ''' This method calculates how a given portion should be splitted. This has nothing to do with word wrapping
        ''' we assume that without this method. With "splitting" we want to achieve the process of spreading the
        ''' content of a portion to multiple lines.
        ''' </summary>
        ''' <param name="pDevice">The device to be used for all render procedures.</param>
        ''' <param name="pPortion">The portion to be calculated.</param>
        ''' <param name="pFont">
        ''' The font to be used to calculate the text. This is not the actual
        ''' text line font but the parent font holder.
        ''' </param>
        ''' <param name="pMaximumWidth">The maximum available width.</param>
        ''' <returns>Tuple(Of GdiPlusTextPortion, GdiPlusTextPortion)</returns>
        ''' <remarks></remarks>
        Private Shared Function CalculateSplit(ByVal pDevice As Graphics, ByVal pPortion As GdiPlusTextPortion, ByVal pFont As Font, ByVal pMaximumWidth As Integer) As Tuple(Of GdiPlusTextPortion, GdiPlusTextPortion)
            Dim mKeepPortion As GdiPlusTextPortion = Nothing
            Dim mSplitPortion As GdiPlusTextPortion = Nothing
            Dim mKeepText As String = String.Empty
            Dim mWords As New List(Of String)
            Dim mAppendBefore As String = String.Empty
            Dim mSplit As Boolean = False
            Dim mKeeps As Boolean = False
            Dim mSplits As Boolean = False

            ' A portion that fits is returned unchanged as the first item, with no second item.
            If (MeasureText(pDevice, pPortion, pFont).Width <= pMaximumWidth) Then Return New Tuple(Of GdiPlusTextPortion, GdiPlusTextPortion)(pPortion, Nothing)

            mSplit = False
            mWords.AddRange(pPortion.GetWords)
            ' Both parts are clones with emptied text, so they keep the portion's style.
            mKeepPortion = pPortion.GetClone
            mKeepPortion.Text = String.Empty
            mKeeps = True
            mSplitPortion = pPortion.GetClone
            mSplitPortion.Text = String.Empty
            mSplits = True

            ' Words are filled into the kept part until one no longer fits. That word and every
            ' word after it go to the split part, which never gives words back. For example, "one
            ' two three" where only "one two" fits gives "one two" and "three".
            For Each mWord As String In mWords

                If (mSplit) Then

                    ' The flags mark a part that has no word yet, so its first word gets no
                    ' leading space. The words are rejoined with one space each.
                    If Not mSplits Then
                        mSplitPortion.Text &= Space(1)
                    End If
                    mSplits = False
                    mSplitPortion.Text &= mWord

                Else

                    ' Saved so the kept text can be rolled back if this word makes it too wide.
                    mAppendBefore = mKeepPortion.Text
                    If Not mKeeps Then
                        mKeepPortion.Text &= Space(1)
                    End If
                    mKeeps = False
                    mKeepPortion.Text &= mWord

                    ' A word that makes the kept part exactly as wide as the maximum is also moved
                    ' to the next line.
                    If MeasureText(pDevice, mKeepPortion, pFont).Width >= pMaximumWidth Then
                        mKeepPortion.Text = mAppendBefore
                        If Not mSplits Then
                            mSplitPortion.Text &= Space(1)
                        End If
                        mSplits = False
                        mSplitPortion.Text &= mWord
                        mSplit = True
                    End If

                End If

            Next

            ' A part with empty text is returned as Nothing.
            Return New Tuple(Of GdiPlusTextPortion, GdiPlusTextPortion)(If(mKeepPortion.Text = String.Empty, Nothing, mKeepPortion), If(mSplitPortion.Text = String.Empty, Nothing, mSplitPortion))
        End Function

        ''' <summary>
        ''' Calculates the y coordinate based on the given vertical alignment.
        ''' </summary>
        ''' <param name="pRegionHeight">The maximum available height.</param>
        ''' <param name="pContentHeight">The height of the content.</param>
        ''' <param name="pAlignment">The vertical content alignment.</param>
        ''' <returns>Integer</returns>
        ''' <remarks></remarks>
        Private Shared Function CalculateY(ByVal pRegionHeight As Integer, ByVal pContentHeight As Integer, ByVal pAlignment As QuabeTor.Interop.VerticalContentAlignment) As Integer
            Select Case pAlignment
                Case QuabeTor.Interop.VerticalContentAlignment.Top
                    Return 0
                Case QuabeTor.Interop.VerticalContentAlignment.Middle
                    ' For example, a region of 100 and content of 35 give 50 - 17.5 = 32.5, which
                    ' CInt rounds to even, giving 32. Content taller than the region gives a
                    ' negative offset, so it starts above the region.
                    Return CInt(pRegionHeight / 2 - pContentHeight / 2)
                Case QuabeTor.Interop.VerticalContentAlignment.Bottom
                    ' For example, 100 - 35 = 65.
                    Return pRegionHeight - pContentHeight
                Case Else
                    Throw New Exception("The vertical content alignment '" & pAlignment.ToString & "' is unknown.")
            End Select
        End Function

        ''' <summary>
        ''' Calculates the x coordinate based on the given horizontal alignment.
        ''' </summary>
        ''' <param name="pRegionWidth">The maximum available width.</param>
        ''' <param name="pContentWidth">The width of the content.</param>
        ''' <param name="pAlignment">The horizontal content alignment.</param>
        ''' <returns>Integer</returns>
        ''' <remarks></remarks>
        Private Shared Function CalculateX(ByVal pRegionWidth As Integer, ByVal pContentWidth As Integer, ByVal pAlignment As QuabeTor.Interop.HorizontalContentAlignment) As Integer
            Select Case pAlignment
                Case QuabeTor.Interop.HorizontalContentAlignment.Left
                    Return 0
                Case QuabeTor.Interop.HorizontalContentAlignment.Centered
                    ' Same rounding as the vertical centre. Content wider than the region starts
                    ' left of it.
                    Return CInt(pRegionWidth / 2 - pContentWidth / 2)
                Case QuabeTor.Interop.HorizontalContentAlignment.Right
                    Return pRegionWidth - pContentWidth
                Case QuabeTor.Interop.HorizontalContentAlignment.Justified
                    ' Justified text is rejected here, so callers must not pass it.
                    Throw New Exception("The horizontal content alignment '" & pAlignment.ToString & "' is not supported.")
                Case Else
                    Throw New Exception("The horizontal content alignment '" & pAlignment.ToString & "' is unknown.")
            End Select
        End Function

#End Region

#Region "Text Rendering"

        ''' <summary>
        ''' Renders the given portion.
        ''' </summary>
        ''' <param name="pDevice">The device to be used for all render procedures.</param>
        ''' <param name="pLocation">The location at which the text should be drawn on x/y.</param>
        ''' <param name="pPortion">The portion of text to be rendered.</param>
        ''' <param name="pFont">
        ''' The font to be used to draw the text. This is not the actual
        ''' portion font but the parent font holder.
        ''' </param>
        ''' <param name="pColor">The color the text should be drawn in.</param>
        ''' <remarks></remarks>
        Friend Shared Sub RenderText(ByVal pDevice As Graphics, ByVal pLocation As Point, ByVal pPortion As GdiPlusTextPortion, ByVal pFont As Font, ByVal pColor As Color)
            ' Same flags as used when measuring, so drawn text matches the cached sizes.
            Using mPortionFont As Font = pPortion.GetFont(pFont)
                TextRenderer.DrawText(pDevice, pPortion.Text, mPortionFont, pLocation, pColor, TextFormatFlags.NoPrefix Or TextFormatFlags.NoPadding)
            End Using
        End Sub

        ''' <summary>
        ''' Renders the given portion in a line with a given maximum width.
        ''' </summary>
        ''' <param name="pDevice">The device to be used for all render procedures.</param>
        ''' <param name="pLocation">The location at which the text should be drawn on x/y.</param>
        ''' <param name="pPortion">The portion of text to be rendered.</param>
        ''' <param name="pFont">
        ''' The font to be used to draw the text. This is not the actual
        ''' portion font but the parent font holder.
        ''' </param>
        ''' <param name="pColor">The color the text should be drawn in.</param>
        ''' <param name="pMaximumWidth">The maximum width of the portions line.</param>
        ''' <remarks></remarks>
        Friend Shared Sub RenderText(ByVal pDevice As Graphics, ByVal pLocation As Point, ByVal pPortion As GdiPlusTextPortion, ByVal pFont As Font, ByVal pColor As Color, ByVal pMaximumWidth As Integer)
            ' A clone is shortened, so the caller's portion keeps its full text.
            Dim mNewPortion As GdiPlusTextPortion = pPortion.GetClone()
            CalculateText(pDevice, mNewPortion, pFont, pMaximumWidth)
            RenderText(pDevice, pLocation, mNewPortion, pFont, pColor)
        End Sub

        ''' <summary>
        ''' Renders the given portion in a region.
        ''' </summary>
        ''' <param name="pDevice">The device to be used for all render procedures.</param>
        ''' <param name="pRegion">The boundaries to be rendered in.</param>
        ''' <param name="pPortion">The portion of text to be rendered.</param>
        ''' <param name="pFont">
        ''' The font to be used to draw the text. This is not the actual
        ''' portion font but the parent font holder.
        ''' </param>
        ''' <param name="pColor">The color the text should be drawn in.</param>
        ''' <param name="pHorizontalAlignment">The horizontal text content alignment to be used when rendering the text.</param>
        ''' <param name="pVerticalAlignment">The vertical text content alignment to be used when rendering the text.</param>
        ''' <param name="pRenderPartially">Enables partial portion rendering</param>
        ''' <remarks></remarks>
        Friend Shared Sub RenderText(ByVal pDevice As Graphics, ByVal pRegion As Rectangle, ByVal pPortion As GdiPlusTextPortion, ByVal pFont As Font, ByVal pColor As Color, ByVal pHorizontalAlignment As QuabeTor.Interop.HorizontalContentAlignment, ByVal pVerticalAlignment As QuabeTor.Interop.VerticalContentAlignment, Optional ByVal pRenderPartially As Boolean = False)
            Dim mSize As SizeF = SizeF.Empty
            Dim mNewPortion As GdiPlusTextPortion = pPortion.GetClone()

            ' Without partial rendering, text taller than the region is not drawn at all. This
            ' check uses the height before shortening.
            If Not pRenderPartially AndAlso MeasureText(pDevice, mNewPortion, pFont).Height > pRegion.Height Then Exit Sub
            CalculateText(pDevice, mNewPortion, pFont, pRegion.Width)
            ' Measured after shortening, so the alignment uses the width of the text actually
            ' drawn.
            mSize = MeasureText(pDevice, mNewPortion, pFont)
            RenderText(pDevice, New Point(pRegion.X + CalculateX(pRegion.Width, CInt(mSize.Width), pHorizontalAlignment), pRegion.Y + CalculateY(pRegion.Height, CInt(mSize.Height), pVerticalAlignment)), mNewPortion, pFont, pColor)
        End Sub

        ''' <summary>
        ''' Renders the given text in a single line.
        ''' </summary>
        ''' <param name="pDevice">The device to be used for all render procedures.</param>
        ''' <param name="pLocation">The location at which the text should be drawn on x/y.</param>
        ''' <param name="pLine">The text line to be rendered.</param>
        ''' <param name="pFont">
        ''' The font to be used to draw the text. This is not the actual
        ''' text line font but the parent font holder.
        ''' </param>
        ''' <param name="pColor">The color the text should be drawn in.</param>
        ''' <remarks></remarks>
        Friend Shared Sub RenderText(ByVal pDevice As Graphics, ByVal pLocation As Point, ByVal pLine As GdiPlusTextLine, ByVal pFont As Font, ByVal pColor As Color)
            Dim mX As Integer = pLocation.X

            For Each mPortion As GdiPlusTextPortion In pLine.Portions
                RenderText(pDevice, New Point(mX, pLocation.Y), mPortion, pFont, pColor)
                ' Each portion starts where the previous one ended, matching the summed width used
                ' when measuring.
                mX = CInt(mX + MeasureText(pDevice, mPortion, pFont).Width)
            Next
        End Sub

        ''' <summary>
        ''' Renders the given text in a single line with a given maximum width.
        ''' </summary>
        ''' <param name="pDevice">The device to be used for all render procedures.</param>
        ''' <param name="pLocation">The location at which the text should be drawn on x/y.</param>
        ''' <param name="pLine">The text line to be rendered.</param>
        ''' <param name="pFont">
        ''' The font to be used to draw the text. This is not the actual
        ''' text line font but the parent font holder.
        ''' </param>
        ''' <param name="pColor">The color the text should be drawn in.</param>
        ''' <param name="pMaximumWidth">The maximum width of the text line.</param>
        ''' <remarks></remarks>
        Friend Shared Sub RenderText(ByVal pDevice As Graphics, ByVal pLocation As Point, ByVal pLine As GdiPlusTextLine, ByVal pFont As Font, ByVal pColor As Color, ByVal pMaximumWidth As Integer)
            ' A clone is shortened, because shortening removes portions from the line.
            Dim mNewLine As GdiPlusTextLine = pLine.GetClone()
            CalculateText(pDevice, mNewLine, pFont, pMaximumWidth)
            RenderText(pDevice, pLocation, mNewLine, pFont, pColor)
        End Sub

        ''' <summary>
        ''' Renders the given line in a region.
        ''' </summary>
        ''' <param name="pDevice">The device to be used for all render procedures.</param>
        ''' <param name="pRegion">The boundaries to be rendered in.</param>
        ''' <param name="pLine">The line to be rendered.</param>
        ''' <param name="pFont">
        ''' The font to be used to draw the text. This is not the actual
        ''' text line font but the parent font holder.
        ''' </param>
        ''' <param name="pColor">The color the text should be drawn in.</param>
        ''' <param name="pHorizontalAlignment">The horizontal text content alignment to be used when rendering the text.</param>
        ''' <param name="pVerticalAlignment">The vertical text content alignment to be used when rendering the text.</param>
        ''' <param name="pRenderPartially">Enables partial portion rendering</param>
        ''' <remarks></remarks>
        Friend Shared Sub RenderText(ByVal pDevice As Graphics, ByVal pRegion As Rectangle, ByVal pLine As GdiPlusTextLine, ByVal pFont As Font, ByVal pColor As Color, ByVal pHorizontalAlignment As QuabeTor.Interop.HorizontalContentAlignment, ByVal pVerticalAlignment As QuabeTor.Interop.VerticalContentAlignment, Optional ByVal pRenderPartially As Boolean = False)
            Dim mSize As SizeF = SizeF.Empty
            Dim mNewLine As GdiPlusTextLine = pLine.GetClone()

            If Not pRenderPartially AndAlso MeasureText(pDevice, mNewLine, pFont).Height > pRegion.Height Then Exit Sub
            ' Shortened to the width before measuring, so the alignment uses the width of the text
            ' actually drawn.
            CalculateText(pDevice, mNewLine, pFont, pRegion.Width)
            mSize = MeasureText(pDevice, mNewLine, pFont)
            RenderText(pDevice, New Point(pRegion.X + CalculateX(pRegion.Width, CInt(mSize.Width), pHorizontalAlignment), pRegion.Y + CalculateY(pRegion.Height, CInt(mSize.Height), pVerticalAlignment)), mNewLine, pFont, pColor)
        End Sub

        ''' <summary>
        ''' Renders the given text.
        ''' </summary>
        ''' <param name="pDevice">The device to be used for all render procedures.</param>
        ''' <param name="pLocation">The location at which the text should be drawn on x/y.</param>
        ''' <param name="pText">The text to be rendered.</param>
        ''' <param name="pFont">
        ''' The font to be used to draw the text. This is not the actual
        ''' text line font but the parent font holder.
        ''' </param>
        ''' <param name="pColor">The color the text should be drawn in.</param>
        ''' <remarks></remarks>
        Friend Shared Sub RenderText(ByVal pDevice As Graphics, ByVal pLocation As Point, ByVal pText As GdiPlusText, ByVal pFont As Font, ByVal pColor As Color)
            Dim mY As Integer = pLocation.Y
            ' Lines are spaced by the fixed line height, not by each line's measured height.
            Dim mLineHeight As Integer = CalculateLineHeight(pDevice, pFont)

            For Each mLine As GdiPlusTextLine In pText.Lines
                RenderText(pDevice, New Point(pLocation.X, mY), mLine, pFont, pColor)
                mY += mLineHeight
            Next
        End Sub

        ''' <summary>
        ''' Renders the given text with a given maximum width.
        ''' </summary>
        ''' <param name="pDevice">The device to be used for all render procedures.</param>
        ''' <param name="pLocation">The location at which the text should be drawn on x/y.</param>
        ''' <param name="pText">The text to be rendered.</param>
        ''' <param name="pFont">
        ''' The font to be used to draw the text. This is not the actual
        ''' text line font but the parent font holder.
        ''' </param>
        ''' <param name="pColor">The color the text should be drawn in.</param>
        ''' <param name="pMaximumWidth">The maximum width of the text.</param>
        ''' <remarks></remarks>
        Friend Shared Sub RenderText(ByVal pDevice As Graphics, ByVal pLocation As Point, ByVal pText As GdiPlusText, ByVal pFont As Font, ByVal pColor As Color, ByVal pMaximumWidth As Integer)
            ' A clone is shortened, so the caller's lines and portions stay unchanged.
            Dim mNewText As GdiPlusText = pText.GetClone()
            CalculateText(pDevice, mNewText, pFont, pMaximumWidth)
            RenderText(pDevice, pLocation, mNewText, pFont, pColor)
        End Sub

        ''' <summary>
        ''' Renders the given text in a region.
        ''' </summary>
        ''' <param name="pDevice">The device to be used for all render procedures.</param>
        ''' <param name="pRegion">The boundaries to be rendered in.</param>
        ''' <param name="pText">The text to be rendered.</param>
        ''' <param name="pFont">
        ''' The font to be used to draw the text. This is not the actual
        ''' text line font but the parent font holder.
        ''' </param>
        ''' <param name="pColor">The color the text should be drawn in.</param>
        ''' <param name="pHorizontalAlignment">The horizontal text content alignment to be used when rendering the text.</param>
        ''' <param name="pVerticalAlignment">The vertical text content alignment to be used when rendering the text.</param>
        ''' <param name="pIncludePartialLine">Enables partial line rendering</param>
        ''' <remarks></remarks>
        Friend Shared Sub RenderText(ByVal pDevice As Graphics, ByVal pRegion As Rectangle, ByVal pText As GdiPlusText, ByVal pFont As Font, ByVal pColor As Color, ByVal pHorizontalAlignment As QuabeTor.Interop.HorizontalContentAlignment, ByVal pVerticalAlignment As QuabeTor.Interop.VerticalContentAlignment, Optional ByVal pIncludePartialLine As Boolean = False)
            Dim mSize As SizeF = SizeF.Empty
            Dim mNewText As GdiPlusText = pText.GetClone()

            ' Lines are dropped for height before shortening for width. The result is then
            ' measured so the alignment uses the remaining text.
            CalculateText(pDevice, mNewText, pFont, pRegion, pIncludePartialLine)
            mSize = MeasureText(pDevice, mNewText, pFont)
            RenderText(pDevice, New Point(pRegion.X + CalculateX(pRegion.Width, CInt(mSize.Width), pHorizontalAlignment), pRegion.Y + CalculateY(pRegion.Height, CInt(mSize.Height), pVerticalAlignment)), mNewText, pFont, pColor)
        End Sub

        ''' <summary>
        ''' Renders the given text.
        ''' </summary>
        ''' <param name="pDevice">The device to be used for all render procedures.</param>
        ''' <param name="pLocation">The location at which the text should be drawn on x/y.</param>
        ''' <param name="pText">The text to be rendered.</param>
        ''' <param name="pFont">
        ''' The font to be used to draw the text. This is not the actual
        ''' text line font but the parent font holder.
        ''' </param>
        ''' <param name="pColor">The color the text should be drawn in.</param>
        ''' <remarks></remarks>
        Friend Shared Sub RenderText(ByVal pDevice As Graphics, ByVal pLocation As Point, ByVal pText As String, ByVal pFont As Font, ByVal pColor As Color)
            RenderText(pDevice, pLocation, GdiPlusText.Parse(pText), pFont, pColor)
        End Sub

        ''' <summary>
        ''' Renders the given text with a given maximum width.
        ''' </summary>
        ''' <param name="pDevice">The device to be used for all render procedures.</param>
        ''' <param name="pLocation">The location at which the text should be drawn on x/y.</param>
        ''' <param name="pText">The text to be rendered.</param>
        ''' <param name="pFont">
        ''' The font to be used to draw the text. This is not the actual
        ''' text line font but the parent font holder.
        ''' </param>
        ''' <param name="pColor">The color the text should be drawn in.</param>
        ''' <param name="pMaximumWidth">The maximum width of the text.</param>
        ''' <remarks></remarks>
        Friend Shared Sub RenderText(ByVal pDevice As Graphics, ByVal pLocation As Point, ByVal pText As String, ByVal pFont As Font, ByVal pColor As Color, ByVal pMaximumWidth As Integer)
            RenderText(pDevice, pLocation, GdiPlusText.Parse(pText), pFont, pColor, pMaximumWidth)
        End Sub

        ''' <summary>
        ''' Renders the given text in a region.
        ''' </summary>
        ''' <param name="pDevice">The device to be used for all render procedures.</param>
        ''' <param name="pRegion">The boundaries to be rendered in.</param>
        ''' <param name="pText">The text to be rendered.</param>
        ''' <param name="pFont">
        ''' The font to be used to draw the text. This is not the actual
        ''' text line font but the parent font holder.
        ''' </param>
        ''' <param name="pColor">The color the text should be drawn in.</param>
        ''' <param name="pHorizontalAlignment">The horizontal text content alignment to be used when rendering the text.</param>
        ''' <param name="pVerticalAlignment">The vertical text content alignment to be used when rendering the text.</param>
        ''' <param name="pIncludePartialLine">Enables partial line rendering</param>
        ''' <remarks></remarks>
        Friend Shared Sub RenderText(ByVal pDevice As Graphics, ByVal pRegion As Rectangle, ByVal pText As String, ByVal pFont As Font, ByVal pColor As Color, ByVal pHorizontalAlignment As QuabeTor.Interop.HorizontalContentAlignment, ByVal pVerticalAlignment As QuabeTor.Interop.VerticalContentAlignment, Optional ByVal pIncludePartialLine As Boolean = False)
            RenderText(pDevice, pRegion, GdiPlusText.Parse(pText), pFont, pColor, pHorizontalAlignment, pVerticalAlignment, pIncludePartialLine)
        End Sub

#End Region

        ''' <summary>
        ''' This method encodes every given string into the given image.
        ''' </summary>
        ''' <param name="pImage">The image which is used to store the encoded data.</param>
        ''' <param name="pData">The data which should be stored inside the image.</param>
        ''' <returns>Data stored image</returns>
        ''' <remarks></remarks>
        Friend Shared Function EncodeImageData(ByVal pImage As Image, ByVal pData As String) As Image

#Region "Variable Dictionary"
            '          Name          Type                                      Scope
            '          -------------------------------------------------------------------------
            Dim mTarget             As Bitmap                                   = Nothing 'Sub
            Dim mY                  As Byte                                     =    0    'Sub
            Dim mX                  As Byte                                     =    0    'Sub
            Dim mComponents         As New List(Of Byte)                               'Sub
            Dim mLookup             As Integer                                  =    0    'Sub
            Dim mDataSizeFont       As Font                                     = New Font("Arial", 30.0!, FontStyle.Bold) 'Sub
            Dim mDataSizeTextwidth  As Integer                                  =    Integer.MinValue 'Sub
#End Region

#Region "Data Encoding"

            ' The length is stored in a single byte, so 255 characters is the most that can be
            ' read back.
            If pData.Length > 255 Then Throw New Exception("The data to be encoded into an image cannot exceed 255 characters.")
            'The first 1 byte of information is the size of the data.
            mComponents.Add(CByte(pData.Length))

            'All the following bytes contains the data as they are converted to their ASCII equalient.
            For Each mChar As Char In pData
                ' Asc gives the character's code in the system ANSI code page. A value above 255
                ' makes CByte throw.
                mComponents.Add(CByte(Asc(mChar)))
            Next

            'Append so much bytes as needed to divide the component count by 3 without a rest.
            Do While Not (mComponents.Count Mod 3) = 0
                ' Each pixel holds three bytes in R, G and B, so zeros are added up to a multiple
                ' of three. For example, 6 characters give 7 bytes, padded to 9, which fill 3
                ' pixels.
                mComponents.Add(0)
            Loop

            ' Writes go to a copy, so the image passed in is not changed.
            mTarget = New Bitmap(pImage)

            ' At most 255 + 1 bytes, padded to 258, give 86 pixels, so the Byte counters cannot
            ' overflow.
            For mI As Byte = 1 To CByte(mComponents.Count / 3)

                'The number of the component.
                mLookup = (mI - 1) * 3

                'Access all 3 components of a each pixel and set the color
                mTarget.SetPixel(mX, mY, Color.FromArgb(mComponents(mLookup), mComponents(mLookup + 1), mComponents(mLookup + 2)))

                mX += 1

                ' Pixels are filled left to right from (0, 0) and wrap to the next row at the
                ' image width. Decoding reads them in the same order.
                If mX > mTarget.Width - 1 Then
                    mX = 0
                    mY += CByte(1)
                End If

            Next

            'Get a Graphics object for the target image.
            Using pGraphic As Graphics = Graphics.FromImage(mTarget)

                'We want the text to be not bigger than 305 pixels.
                'Therefore we try using the 30 point font and measure the size
                'if the font is too big we use the next smaller size.
                'Loop until we find a proper size.
                Do
                    ' The font shrinks by one point until the text is at most 305 pixels wide. If
                    ' even 1 point is too wide, the next step asks for a 0-point font, which Font
                    ' rejects with an exception.
                    mDataSizeTextwidth = CInt(MeasureText(pGraphic, pData, mDataSizeFont).Width)
                    If mDataSizeTextwidth <= 305 Then Exit Do 'Yes we found a proper font size, let's get out of here.
                    mDataSizeFont = New Font(mDataSizeFont.Name, mDataSizeFont.Size - 1.0!, FontStyle.Bold)
                Loop

                'Draw using the current font and precalculated position.
                pGraphic.DrawString(pData, mDataSizeFont, New SolidBrush(Color.Black), CSng(mTarget.Width / 2 - mDataSizeTextwidth / 2), 440.0!)
            End Using

            ' The data takes at most 86 rows, all above the text drawn 440 pixels down, so drawing
            ' does not overwrite it. The caller owns the returned bitmap.
            Return mTarget
#End Region

        End Function
        ''' <summary>
        ''' This method decodes previously encoded data from an image and returns the encoded string.
        ''' </summary>
        ''' <param name="pImage">The encoded image to decode data from.</param>
        ''' <returns>The decoded string</returns>
        ''' <remarks></remarks>
        Friend Shared Function DecodeImageData(ByVal pImage As Image) As String

#Region "Variable Dictionary"
            '          Name          Type                                      Scope
            '          -------------------------------------------------------------------------
            Dim mReturn             As String                                   = String.Empty
            Dim mSource             As Bitmap                                   = Nothing 'Sub
            Dim mRawSize            As Byte                                     =    0    'Sub
            Dim mComponents         As New List(Of Byte)                               'Sub
            Dim mY                  As Integer                                  =    0    'Sub
            ' Pixel (0, 0) is read before the loop, so reading starts at the second pixel.
            Dim mX                  As Integer                                  =    1    'Sub
            'The following code is the opposite of the code above. For detailed information see above.
#End Region

            mSource = New Bitmap(pImage)

            'Read the value which states the byte count of the returned data.
            With mSource.GetPixel(0, 0)
                ' R of the first pixel holds the length. G and B are already the first two data
                ' bytes.
                mRawSize = .R
                mComponents.Add(.G)
                mComponents.Add(.B)
            End With

            Do

                ' Reading stops once at least the stated number of bytes is collected. Any extra
                ' bytes are padding zeros. For example, a length of 4 reads two pixels and gets 5
                ' bytes, one of them padding.
                If mComponents.Count >= mRawSize Then
                    Exit Do
                End If

                'Extract number of bytes and get the character they stand for.
                With mSource.GetPixel(mX, mY)
                    mComponents.Add(.R)
                    mComponents.Add(.G)
                    mComponents.Add(.B)
                End With

                mX += 1
                ' Wraps at the image width, the same way encoding does.
                If mX > mSource.Width - 1 Then mX = 0 : mY += 1

            Loop

            ' Removes the padding zeros, and any data character with code 0 as well. An encoded
            ' empty string has a length of 0 and two zero bytes, so it comes back empty.
            Do While mComponents.Remove(0)
            Loop

            For Each mValue As Byte In mComponents
                ' Chr maps each byte back through the ANSI code page, mirroring Asc when encoding.
                mReturn &= Chr(mValue)
            Next

            Return mReturn
        End Function
    End Class

End Namespace
