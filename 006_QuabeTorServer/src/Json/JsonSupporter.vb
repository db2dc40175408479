Imports System.IO

Namespace Json
  Friend Class JsonSupporter

    #Region " 'Shared' declarations "

    #End Region

    #Region " Constructors/Destructors "

    #End Region

    #Region " Shared members "

    ' Prettifies a JSON code by indentating and spacing its nodes
    Friend Shared Function PrettifyJsonCode(ByVal pJson As String) As String
      ' Newtonsoft.Json re-reads the text and writes it with indentation; text it cannot read
      ' makes it throw.
      Dim lJsonReader As Newtonsoft.Json.JsonTextReader = Nothing
      Using lJsonStringReader As New StringReader(pJson)
        Using lJsonStringWriter As New StringWriter()
          lJsonReader = New Newtonsoft.Json.JsonTextReader(lJsonStringReader)
          Dim lJsonWriter As New Newtonsoft.Json.JsonTextWriter(lJsonStringWriter)
          With lJsonWriter
            .Formatting = Newtonsoft.Json.Formatting.Indented
            .WriteToken(lJsonReader)
          End With
          Return lJsonStringWriter.ToString
        End Using
      End Using
    End Function

    ' Returns a string suitable for inclusion into JSON code by correctly escaping quotes and special characters
    Friend Shared Function GetStringLiteral(ByVal pValue As String) As String
      Dim lResult As New System.Text.StringBuilder
      lResult.Append(""""c)
      ' Escapes the quote, backslash, CR, LF and tab, each of which JsonParser reads back to
      ' the same character, and writes other control characters as \u escapes.
      ' Example: a"b becomes "a\"b". A Nothing argument throws when
      ' enumerated.
      For Each lChar As Char In pValue
        Select Case lChar
          Case """"c
            lResult.Append("\""")
          Case "\"c
            lResult.Append("\\")
          Case ChrW(13)
            lResult.Append("\r")
          Case ChrW(10)
            lResult.Append("\n")
          Case ChrW(9)
            lResult.Append("\t")
          Case ChrW(0) To ChrW(31)
            lResult.Append("\u" & AscW(lChar).ToString("x4"))
          Case Else
            lResult.Append(lChar)
        End Select
      Next
      lResult.Append(""""c)
      Return lResult.ToString
    End Function

    #End Region

  End Class
End Namespace
