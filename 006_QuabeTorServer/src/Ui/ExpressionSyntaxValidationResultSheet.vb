' Shows the result of a failed expression compile in a single-page sheet. The constructor fills a
' read-only message box with one line per compiler error and a monospace code box with the
' compiled source, each line numbered by AddLineNumbers. Both boxes use the same four-digit line
' number format, so an error's line number can be found in the code box. A single Close header
' button closes the sheet without a result.
Option Explicit On
Option Infer Off

Imports System.Text
Imports QuabeTor.Server.Compilers

Namespace Ui
Friend Class ExpressionSyntaxValidationResultSheet
  Inherits WindowSheet


  Private ReadOnly _ResultPage_ErrorMessagesField As New TextField($"[@Core.Ui.ExpressionSyntaxValidationResultSheet.ResultPage.ErrorMessagesField.Title@]")
  Private ReadOnly _ResultPage_CodeField As New TextField($"[@Core.Ui.ExpressionSyntaxValidationResultSheet.ResultPage.CodeField.Title@]")

  Private ReadOnly Property ResultPage_ErrorMessagesField As TextField
    Get
      Return _ResultPage_ErrorMessagesField
    End Get
  End Property

  Private ReadOnly Property ResultPage_CodeField As TextField
    Get
      Return _ResultPage_CodeField
    End Get
  End Property

  Private ReadOnly _CompilerException As ExpressionCompilerException = Nothing

  Private ReadOnly Property CompilerException As ExpressionCompilerException
    Get
      Return _CompilerException
    End Get
  End Property

  Friend Sub New(pCompilerException As ExpressionCompilerException)
    MyBase.New(Symbol.Test, $"[@Core.Ui.ExpressionSyntaxValidationResultSheet.Title@]")

    'Create the expression result page
    Dim rGroup As Group =
      Pages.AddItem(New SheetPage($"[@Core.Ui.ExpressionSyntaxValidationResultSheet.ResultPage.Title@]")).
            Components.AddItem(New Group).
            CastAs(Of Group)

    ' Adds 5 units of spacing between the stacked message and code boxes.
    rGroup.StackSpacing = 5

    'Components will be added to these ComponentCollections
    With rGroup.Components
      With ResultPage_ErrorMessagesField
        ' The message box takes the top quarter of the page height and the code box below takes
        ' the remaining three quarters.
        .Width = ComponentLength.FromPercentage(100)
        .Height = ComponentLength.FromPercentage(25)
        .Multiline = True
        .IsReadOnly = True

        .Text = GetMessages(pCompilerException)
      End With
      .Add(ResultPage_ErrorMessagesField)

      With ResultPage_CodeField
        .Width = ComponentLength.FromPercentage(100)
        .Height = ComponentLength.FromPercentage(75)
        .FontType = UiFontType.Monospace
        .Text = AddLineNumbers(pCompilerException.Code)
        .Multiline = True
        .IsReadOnly = True
      End With
      .Add(ResultPage_CodeField)
    End With

    SelectedPage = Pages.First

    'Header buttons
    HeaderButtons.Add(New Button(Symbol.Cancel, $"[@Core.Ui.ExpressionSyntaxValidationResultSheet.HeaderButton.Close.Tooltip@]"))
    HeaderButtons.Last.Key = "Close"
    ' This handler is attached to the button's own Clicked event and receives the key set on the
    ' line above.
    AddHandler HeaderButtons.Last.Clicked, AddressOf ExpressionEditorSheet_HeaderButtonClicked
  End Sub

  Private Function GetMessages(pCompilerException As ExpressionCompilerException) As String
    Dim rSb As New StringBuilder

    For rMessageIndex As Integer = 0 To pCompilerException.ErrorMessages.Count - 1
      If rSb.Length > 0 Then
        rSb.AppendLine()
      End If

      rSb.AppendLine("Line " & pCompilerException.ErrorMessageLineNumbers(rMessageIndex).ToString("0000") & ": " & pCompilerException.ErrorMessages(rMessageIndex))
    Next

    Return rSb.ToString
  End Function

  Private Function AddLineNumbers(pCode As String) As String
    Dim rLineNumberCount As Integer = 0
    Dim rSb As New StringBuilder

    ' Platform newlines are turned into line feeds before splitting, so text with either ending
    ' yields one entry per line. Example: "a" and "b" on two lines give "0001    a" and "0002
    ' b". A trailing newline adds one final numbered empty line.
    For Each rCodeLine As String In pCode.Replace(Environment.NewLine, ControlChars.Lf).Split({ControlChars.Lf})
      rLineNumberCount += 1

      rSb.AppendLine(rLineNumberCount.ToString("0000") & "    " & rCodeLine)
    Next

    Return rSb.ToString
  End Function

  ''' <summary>
  ''' Fixed size of 950 by 800 absolute units, wide enough for numbered code lines.
  ''' </summary>
  Friend Overrides Function GetWindowWidth() As ComponentLength
    Return ComponentLength.FromAbsolute(950)
  End Function

  Friend Overrides Function GetWindowHeight() As ComponentLength
    Return ComponentLength.FromAbsolute(800)
  End Function

  Private Sub ExpressionEditorSheet_HeaderButtonClicked(pSender As String)
    Select Case pSender
      Case "Close"
        'just close the window without performing changes
        Window.Close(New Window.WindowResult(Window, Nothing, Nothing, False, True))
    End Select
  End Sub
End Class
End Namespace
