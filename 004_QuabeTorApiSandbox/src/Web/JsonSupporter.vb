' Reformats a JSON string as indented text by streaming its tokens from a reader over the input
' into a writer set to indented formatting.
Imports System.IO
Imports Newtonsoft.Json

Namespace Web
    Friend Class JsonSupporter
        Friend Shared Function PrettifyJsonCode(pJson As String) As String
            Dim oJsonTextReader As JsonTextReader = Nothing
            Using oStringReader As StringReader = New StringReader(pJson)
                Using oStringWriter As StringWriter = New StringWriter

                    oJsonTextReader = New JsonTextReader(oStringReader)

                    Dim oJsonTextWriter As JsonTextWriter = New JsonTextWriter(oStringWriter) With {
                        .Formatting = Formatting.Indented
                    }

                    ' WriteToken copies the reader's token structure into the writer, so malformed
                    ' JSON raises a reader exception here.
                    oJsonTextWriter.WriteToken(oJsonTextReader)

                    Return oStringWriter.ToString()
                End Using
            End Using
        End Function
    End Class
End Namespace
