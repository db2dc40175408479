' Reformats an XML string by parsing it into a document and saving it to a string through an
' indenting writer.
Imports System.IO
Imports System.Xml

Namespace Xml
    Friend Class XmlSupporter
        Friend Shared Function PrettifyXmlCode(pXmlCode As String) As String
            Dim oXmlDocument As XmlDocument = New XmlDocument()
            Dim oXmlWriterSettings As XmlWriterSettings = New XmlWriterSettings()

            ' Create the XmlDocument object from the XML code.
            oXmlDocument.LoadXml(pXmlCode)

            ' Apply styles to writer
            oXmlWriterSettings.Indent = True
            ' Puts each attribute on its own line; this takes effect only because Indent is on.
            oXmlWriterSettings.NewLineOnAttributes = True

            Using oStringWriter As StringWriter = New StringWriter()

                Using oXmlWriter As XmlWriter = XmlWriter.Create(oStringWriter, oXmlWriterSettings)

                    ' Save the document to prettify
                    oXmlDocument.Save(oXmlWriter)
                End Using

                ' Read only after the inner Using has disposed the writer, which flushes its
                ' buffered output into the StringWriter.
                Return oStringWriter.ToString()
            End Using
        End Function
    End Class
End Namespace
