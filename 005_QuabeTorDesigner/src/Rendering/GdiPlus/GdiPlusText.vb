Imports System.Text
Namespace Rendering.GdiPlus
    ''' <summary>
    ''' Represent's an object which contains a line list whereby the lines
    ''' itself contain portion lists. This has the aim to display formated
    ''' texts like HTML but with thrown-away formating for easy rendering.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class GdiPlusText

#Region "Properties"

        ''' <summary>
        ''' The line list.
        ''' </summary>
        ''' <value></value>
        ''' <returns>GdiPlusTextLineList</returns>
        ''' <remarks></remarks>
        Friend ReadOnly Property Lines As New List(Of GdiPlusTextLine)

#End Region

#Region "Methods"

        ''' <summary>
        ''' Creates a clone of this object and returns it.
        ''' </summary>
        ''' <returns>GdiPlusText</returns>
        ''' <remarks></remarks>
        Friend Function GetClone() As GdiPlusText
            ' Each line is cloned rather than shared, because the renderer removes and shortens
            ' portions on clones. Shared lines would change this text too.
            Dim mNewText As New GdiPlusText

            For Each mLine As GdiPlusTextLine In Lines
                mNewText.Lines.Add(mLine.GetClone)
            Next

            Return mNewText
        End Function

#End Region

#Region "Static Methods"

        ''' <summary>
        ''' Parses a text and returns a GdiPlusText object.
        ''' </summary>
        ''' <param name="pText">The text which contains the formatting which should be parsed.</param>
        ''' <returns>GdiPlusText</returns>
        ''' <remarks></remarks>
        Friend Shared Function Parse(ByVal pText As String) As GdiPlusText
            Dim mReturnText As New GdiPlusText
            ' Line breaks in the text are turned into "<br>", so both split the same way.
            Dim mText As String = pText.Replace(Environment.NewLine, "<br>")
            Dim mIndex As Integer = 0
            Dim mNextIndex As Integer = 0
            Dim mTextLine As String = String.Empty

            Do
                ' The search ignores casing, so a tag in any casing splits the line
                ' text.
                mNextIndex = mText.IndexOf("<br>", mIndex, StringComparison.OrdinalIgnoreCase)
                If mNextIndex = -1 Then
                    ' The text after the last tag becomes the last line. "a<br>" gives "a" and an
                    ' empty line, and an empty string gives one empty line.
                    mTextLine = mText.Substring(mIndex)
                    mReturnText.Lines.Add(GdiPlusTextLine.Parse(mTextLine))
                    Exit Do
                Else
                    mTextLine = mText.Substring(mIndex, mNextIndex - mIndex)
                    mReturnText.Lines.Add(GdiPlusTextLine.Parse(mTextLine))
                    ' Skips the four characters of the tag.
                    mIndex = mNextIndex + 4
                End If
            Loop

            Return mReturnText
        End Function

#End Region

        Friend Function ToPlainText() As String
            Dim builder = New StringBuilder
            ' Lines are joined with no separator between them.
            For Each line As GdiPlusTextLine In Lines
                builder.Append(line.ToPlainText)
            Next
            Return builder.ToString
        End Function
    End Class

End Namespace
