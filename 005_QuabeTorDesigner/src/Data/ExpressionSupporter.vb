Imports System.Text.RegularExpressions
Imports QuabeTor.Interop

Namespace Data
''' <summary>
''' Provides code to replace datasource or report parameter names
''' inside a given expression
''' </summary>
Public Class ExpressionSupporter
#Region "Members"
  Private Const DatasourceFieldPattern As String = "\[Datasource\]\.\[[^\[\]]*\]\.\[Field\]\.\[[^\[\]]*]"
  Private Const SpecificDatasourceFieldPattern As String = "\[Datasource\]\.\[@@NAME@@\]\.\[Field\]\.\[[^\[\]]*]"
  Private Const DatasourceVariablePattern As String = "\[Datasource\]\.\[[^\[\]]*\]\.\[Variable\]\.\[[^\[\]]*]"
  Private Const SpecificDatasourceVariablePattern As String = "\[Datasource\]\.\[@@NAME@@\]\.\[Variable\]\.\[[^\[\]]*]"
  Private Const ReportParameterPattern As String = "\[ReportParameter\]\.\[[^\[\]]*\]"
  Private Const SpecificReportParameterPattern As String = "\[ReportParameter\]\.\[@@NAME@@\]"
#End Region

#Region "Methods"
  ''' <summary>
  ''' Gets the next valid match inside the given expression
  ''' </summary>
  ''' <param name="pExpression">The expression to match</param>
  ''' <param name="pPattern">The pattern to match</param>
  ''' <returns>The next match - if no match exists Null will be returned</returns>
  Private Shared Function GetNextValidMatch(ByVal pExpression As String, ByVal pPattern As String) As Match
    ' Candidates are scanned left to right. The first one that is outside a string constant wins.
    For Each Candidate As Match In Regex.Matches(pExpression, pPattern)
      If Not IsMatchPartOfStringConstant(pExpression, Candidate) Then
        Return Candidate
      End If
    Next
    Return Nothing
  End Function

  ''' <summary>
  ''' Determines whether a match is part of a string constant
  ''' (inside the Tick or Quotation characters)
  ''' </summary>
  ''' <param name="pExpression">The expression to be investigated</param>
  ''' <param name="pMatch">The match to evaluate</param>
  ''' <returns>A boolean value indicating whether the match is a constant</returns>
  Private Shared Function IsMatchPartOfStringConstant(ByVal pExpression As String, ByVal pMatch As Match) As Boolean
    ' Counts quote characters from the start through the match's first character, which is always
    ' '['. An odd count means the match lies inside a literal. For example, "a" &
    ' [ReportParameter].[X] has two quotes before the match, so that match is code. Only the
    ' straight double quote and the two listed code points count; apostrophes do not.
    Dim QuoteCharacterCount As Integer = 0
    For Counter As Integer = 0 To pMatch.Index
      Select Case pExpression.Chars(Counter)
        Case """"c, ChrW(&H201C), ChrW(&H201D)
          QuoteCharacterCount += 1
      End Select
    Next
    If QuoteCharacterCount Mod 2 = 0 Then
      Return False
    Else
      Return True
    End If
  End Function

  ''' <summary>
  ''' Replaces all occurrences of the old reportparameter name in all expressions
  ''' with the new name
  ''' </summary>
  ''' <param name="pOldReportParameterName">The name of the old reportparameter</param>
  ''' <param name="pNewReportParameterName">The new name</param>
  Friend Shared Sub ReplaceAllReportParameterNames(ByVal pOldReportParameterName As String, ByVal pNewReportParameterName As String)
    ' This check is required: with equal names each replacement would match again and the replace
    ' loop would never end.
    If pNewReportParameterName <> pOldReportParameterName Then
      Using DataContext.CreateLock()
        For Each Expression As ExpressionStructure In DataContext.Report.GetAllExpressions()
          Expression.Code = ReplaceReportParameterName(Expression.Code, pOldReportParameterName, pNewReportParameterName)
        Next
      End Using
    End If
  End Sub

  ''' <summary>
  ''' Replaces a specific expression of the given expression
  ''' </summary>
  ''' <param name="pExpression">The expression to be beautified</param>
  ''' <param name="pOldReportParameterName">The reportparameter to be renamed</param>
  ''' <param name="pNewReportParameterName">The reportparameter to be renamed to</param>
  ''' <returns>The beautified expression</returns>
  Private Shared Function ReplaceReportParameterName(ByVal pExpression As String, ByVal pOldReportParameterName As String, ByVal pNewReportParameterName As String) As String
    Dim ReportParameter As Match = Nothing
    Dim Expression As String = pExpression

    Dim RegexReportParameterPatterns As New List(Of String)
    RegexReportParameterPatterns.Add(SpecificReportParameterPattern.Replace("@@NAME@@", Regex.Escape(pOldReportParameterName)))
    For Each RegexReportParameterPattern As String In RegexReportParameterPatterns
      ' Each pass rescans from the start because a replacement shifts later indexes. The cut
      ' length is rebuilt from the old name and equals the match length; for example,
      ' "[ReportParameter].[Year]" is 24 characters.
      Do
        ReportParameter = GetNextValidMatch(Expression, RegexReportParameterPattern)
        If ReportParameter Is Nothing Then Exit Do
        'Replace the reportparameter
        Expression = Expression.Substring(0, ReportParameter.Index) & "[ReportParameter].[" & pNewReportParameterName & "]" & Expression.Substring(ReportParameter.Index + ("[ReportParameter].[" & pOldReportParameterName & "]").Length)
      Loop
    Next
    Return Expression
  End Function

  ''' <summary>
  ''' Replaces all occurrences of the old datasource name in all expressions
  ''' with the new name
  ''' </summary>
  ''' <param name="pOldDatasourceName">The name of the old datasource</param>
  ''' <param name="pNewDatasourceName">The new name</param>
  Friend Shared Sub ReplaceAllDatasourceNames(ByVal pOldDatasourceName As String, ByVal pNewDatasourceName As String)
    ' Equal names must be skipped, or the replace loop would never end.
    If pNewDatasourceName <> pOldDatasourceName Then
      Using DataContext.CreateLock()
        For Each Expression As ExpressionStructure In DataContext.Report.GetAllExpressions()
          Expression.Code = ReplaceDatasourceName(Expression.Code, pOldDatasourceName, pNewDatasourceName)
        Next
      End Using
    End If
  End Sub

  ''' <summary>
  ''' Replaces a specific expression of the given expression
  ''' </summary>
  ''' <param name="pExpression">The expression to be beautified</param>
  ''' <param name="pOldDatasourceName">The datasource to be renamed</param>
  ''' <param name="pNewDatasourceName">The datasource to be renamed to</param>
  ''' <returns>The beautified expression</returns>
  Private Shared Function ReplaceDatasourceName(ByVal pExpression As String, ByVal pOldDatasourceName As String, ByVal pNewDatasourceName As String) As String
    Dim Datasource As Match = Nothing
    Dim Expression As String = pExpression

    Dim RegexDatasourcePatterns As New List(Of String)
    ' Field and Variable references are handled in separate passes, in this order.
    RegexDatasourcePatterns.Add(SpecificDatasourceFieldPattern.Replace("@@NAME@@", Regex.Escape(pOldDatasourceName)))
    RegexDatasourcePatterns.Add(SpecificDatasourceVariablePattern.Replace("@@NAME@@", Regex.Escape(pOldDatasourceName)))
    For Each RegexDatasourcePattern As String In RegexDatasourcePatterns
      Do
        ' Only the "[Datasource].[name]" prefix is swapped and the rest of the match stays. For
        ' example, [Datasource].[Sales].[Field].[Amount] becomes
        ' [Datasource].[Orders].[Field].[Amount].
        Datasource = GetNextValidMatch(Expression, RegexDatasourcePattern)
        If Datasource Is Nothing Then Exit Do
        'Replace the datasource
        Expression = Expression.Substring(0, Datasource.Index) & "[Datasource].[" & pNewDatasourceName & "]" & Expression.Substring(Datasource.Index + ("[Datasource].[" & pOldDatasourceName & "]").Length)
      Loop
    Next
    Return Expression
  End Function
#End Region

End Class
End Namespace
