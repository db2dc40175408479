Imports System.IO
Imports QuabeTor.Server.Io
Imports Xunit

''' <summary>An ini file is read and written back as it stands.</summary>
Public Class IniFileTests

  <Fact>
  Public Sub AnEntryAboveTheFirstSectionIsReadAndWrittenBack()
    Dim lPath = Path.GetTempFileName()
    Try
      Dim lText = "Version=7" & Environment.NewLine & "[Settings 7]" & Environment.NewLine & "KeepCustomFormatInXLSX=1" & Environment.NewLine
      File.WriteAllText(lPath, lText)
      Dim lIniFile As New IniFile(lPath)
      Assert.Equal("7", lIniFile.GetSection("", False).GetEntry("Version", False).Value)
      lIniFile.SaveAs(lPath)
      Assert.Equal(lText, File.ReadAllText(lPath))
    Finally
      File.Delete(lPath)
    End Try
  End Sub

End Class
