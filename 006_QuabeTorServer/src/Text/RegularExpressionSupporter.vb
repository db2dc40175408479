' Wraps .NET regular expressions for case-insensitive use: a yes/no match test, gathering every
' match of one or several patterns into one list ordered by position in the text, and escaping
' literal text for use inside a pattern.
Imports System.Text.RegularExpressions

Namespace Text

  Friend Class RegularExpressionSupporter

#Region "Methods"

#Region "Methods - Friend"

    Friend Shared Function Matches(pPattern As String, pText As String) As Boolean

      ' A null text never matches, so callers need not check for it.
      If pText Is Nothing Then Return False

      Return System.Text.RegularExpressions.Regex.Match(pText, pPattern, RegexOptions.Compiled Or RegexOptions.IgnoreCase).Success

    End Function

    Friend Shared Function GetAllMatches(pPattern As String, pText As String) As IEnumerable(Of Match)

      Return GetAllMatches(New String() {pPattern}, pText)

    End Function

    ''' <summary>
    ''' Matches of all patterns are pooled and then sorted by start index, so with patterns "b" and
    ''' "a" on "ab" the "a" match comes first; overlapping or duplicate matches from different
    ''' patterns are all kept.
    ''' </summary>
    Friend Shared Function GetAllMatches(pPatterns As String(), pText As String) As IEnumerable(Of Match)

      Dim lMatches As New List(Of Match)
      Dim lMatchesSorted As New List(Of Match)

      ' A null text gives an empty list.
      If pText Is Nothing Then Return lMatches

      For Each lPattern As String In pPatterns

        For Each lMatch In Regex.Matches(pText, lPattern, RegexOptions.IgnoreCase)

          lMatches.Add(lMatch)

        Next

      Next

      ' NOTE: The regex matches are ordered by their index
      For Each lMatch In From qMatch In lMatches Order By qMatch.Index

        lMatchesSorted.Add(lMatch)

      Next

      Return lMatchesSorted

    End Function

    Friend Shared Function Escape(pText As String) As String

      Return Regex.Escape(pText)

    End Function

#End Region

#End Region

  End Class

End Namespace
