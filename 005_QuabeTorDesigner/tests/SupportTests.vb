Imports System.Text.RegularExpressions
Imports QuabeTor.Designer.Localization
Imports QuabeTor.Designer.Platform.Windows
Imports QuabeTor.Designer.Ui

Public Class SupportTests

    <Theory>
    <InlineData("en")>
    <InlineData("de")>
    Public Sub LanguageDictionary_FillsThePhraseAndItsParameterFromTheShippedDictionary(ByVal pLanguageCode As String)
        Dim lDictionary As New LanguageDictionary(pLanguageCode)

        Dim lText As String = lDictionary.Localize("[@Designer.Ui.ReportPropertyGrid.Title@]", "Sales")

        Assert.DoesNotContain("[@", lText)
        Assert.EndsWith("Sales", lText)
        Assert.Equal("[@Unknown.Key@]", lDictionary.Localize("[@Unknown.Key@]"))
    End Sub

    <Fact>
    Public Sub HtmlClipboardData_OffsetsPointAtTheDocumentAndTheFragment()
        Dim lData As String = ClipboardSupporter.ConvertToHtmlData("<b>Total</b>")
        Dim lOffset = Function(pName As String) Integer.Parse(Regex.Match(lData, pName & ":(\d+)").Groups(1).Value)

        Assert.True(lData.Substring(lOffset("StartHTML")).StartsWith("<html>"))
        Assert.Equal(lData.Length, lOffset("EndHTML"))
        Assert.Equal("<b>Total</b>", lData.Substring(lOffset("StartFragment"), lOffset("EndFragment") - lOffset("StartFragment")))
    End Sub

    <Fact>
    Public Sub CodeEditor_InsertsAtTheCaretAndLeavesTheCaretBeforeTheOffset()
        Using lEditor As New CodeEditor()
            lEditor.Content = "x = "
            lEditor.CodeRtb.SelectionStart = 4

            lEditor.Insert("Twice()", 1)

            Assert.Equal("x = Twice()", lEditor.Content)
            Assert.Equal(10, lEditor.CodeRtb.SelectionStart)
        End Using
    End Sub

End Class
