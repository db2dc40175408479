Imports System.Text.RegularExpressions
Imports QuabeTor.Designer.Localization
Imports QuabeTor.Designer.Platform.Windows
Imports QuabeTor.Designer.Rendering.GdiPlus
Imports QuabeTor.Designer.Ui
Imports QuabeTor.Designer.Web
Imports System.Drawing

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
    Public Sub HtmlImageSources_BecomePngDataOfTheSameImageWhenTheirBase64HoldsAPlus()
        Dim lChanges As Boolean = False
        Dim lHtml As String = HtmlSupporter.ConvertImageSourcesToBase64ImageSources("<p><img src=""data:image/bmp;base64,Qk06AAAAAAAAADYAAAAoAAAAAQAAAAEAAAABABgAAAAAAAQAAAATCwAAEwsAAAAAAAAAAAAA+/AAAA==""></p>", lChanges)

        Assert.True(lChanges)
        Using lImage As Bitmap = DirectCast(HtmlSupporter.ConvertFromBase64ImageSource(Regex.Match(lHtml, "src=""(data:image/png;base64,[^""]+)""").Groups(1).Value), Bitmap)
            Assert.Equal(Color.FromArgb(0, &HF0, &HFB).ToArgb(), lImage.GetPixel(0, 0).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub TextWrap_PutsAWordWiderThanTheLineAloneOnItsLineAndWrapsTheRest()
        Using lBitmap As New Drawing.Bitmap(10, 10), lGraphics As Drawing.Graphics = Drawing.Graphics.FromImage(lBitmap), lFont As New Drawing.Font(Drawing.FontFamily.GenericSansSerif, 10)
            Dim lWrap = Threading.Tasks.Task.Run(Function() GdiPlusRenderer.CalculateTextWrap(lGraphics, "Salesdevelopment by year", lFont, 40))

            Assert.True(lWrap.Wait(5000))
            Assert.Equal("Salesdevelopment", lWrap.Result.Lines(0).ToPlainText())
            Assert.Equal("Salesdevelopment by year", String.Join(" ", lWrap.Result.Lines.Select(Function(q) q.ToPlainText())))
        End Using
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

    <Fact>
    Public Sub NumberField_KeepsAValueAboveTheShortRangeWhenItsFieldGetsTheFocus()
        Using lField As New NumberField() With {.MaximumValue = Integer.MaxValue}
            lField.Value = 40000

            GetType(System.Windows.Forms.Control).GetMethod("OnGotFocus", System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance).Invoke(lField.ValueFld, {EventArgs.Empty})
            lField.ValueFld.Text = String.Empty

            Assert.Equal(40000, lField.Value)
        End Using
    End Sub

End Class
