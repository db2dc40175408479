' Lightweight XML tree: FromString streams through an XmlTextReader and builds XmlElement nodes
' under RootElement, and GetXmlCode writes the tree back through an XmlWriter by asking the root
' to append itself. Only elements, attributes and text nodes are kept; comments, CDATA sections,
' processing instructions and whitespace nodes are skipped, so a round trip drops them. Searches
' delegate to the root element's recursive helpers.
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Xml

Namespace Xml

  Friend Class XmlDocument

    Friend Shared Function FromFile(ByVal pFilePath As String) As XmlDocument
      Return FromString(File.ReadAllText(pFilePath))
    End Function

    Friend Shared Function FromString(ByVal pXmlCode As String) As XmlDocument
      Dim lXmlDocument As New XmlDocument
      Dim lReadElement As XmlElement = Nothing
      ' Holds the open elements from the root down to the current one; each text or end node
      ' belongs to the top entry.
      Dim lElementStack As New Stack(Of XmlElement)

      Using lStringReader As New StringReader(pXmlCode)
        Using lXmlTextReader As New XmlTextReader(lStringReader)
          While lXmlTextReader.Read()
            Select Case lXmlTextReader.NodeType
              Case XmlNodeType.Element
                lReadElement = New XmlElement(lXmlTextReader.Name)

                ' An empty stack means no element is open yet, so this element becomes the root.
                If lElementStack.Count = 0 Then
                  lXmlDocument.RootElement = lReadElement
                Else
                  lElementStack.Peek().Elements.Add(lReadElement)
                End If

                ' A self-closing element yields no EndElement node, so pushing it would leave the
                ' stack unbalanced; it is only attached to its parent.
                If Not lXmlTextReader.IsEmptyElement Then
                  lElementStack.Push(lReadElement)
                End If

                ' Add the element's attributes.
                For lAttributeCounter As Integer = 0 To lXmlTextReader.AttributeCount - 1
                  lXmlTextReader.MoveToAttribute(lAttributeCounter)
                  lReadElement.AttributeValuesByName.Add(lXmlTextReader.Name, lXmlTextReader.Value)
                Next

              Case XmlNodeType.Text
                ' Assigns rather than appends, so with mixed content only the last text run
                ' survives, e.g. "<a>x<b/>y</a>" leaves "y" as the Text of a.
                lElementStack.Peek().Text = lXmlTextReader.Value

              Case XmlNodeType.EndElement
                lElementStack.Pop()

            End Select
          End While
        End Using
      End Using

      Return lXmlDocument
    End Function

    Friend Property RootElement As XmlElement = Nothing

    ''' <summary>
    ''' Compact output with no indentation; RootElement must be set.
    ''' </summary>
    Friend Function GetXmlCode() As String
      Return GetXmlCode(False)
    End Function

    Private Function GetXmlCode(ByVal pPrettyFormat As Boolean) As String
      Dim lXmlWriterSettings As New XmlWriterSettings

      If pPrettyFormat Then
        lXmlWriterSettings.Indent = True
        lXmlWriterSettings.NewLineOnAttributes = True
      Else
        lXmlWriterSettings.Indent = False
        lXmlWriterSettings.NewLineOnAttributes = False
      End If

      Using lStringWriter As New StringWriter
        Using lXmlWriter As XmlWriter = XmlWriter.Create(lStringWriter, lXmlWriterSettings)
          RootElement.AppendXmlCode(lXmlWriter)
        End Using

        Return lStringWriter.ToString()
      End Using
    End Function

    Friend Sub SaveAs(ByVal pFilePath As String)
      File.WriteAllText(pFilePath, GetXmlCode())
    End Sub

    ''' <summary>
    ''' Returns Nothing for an empty document, for the root itself and for an element not in the
    ''' tree; elements are matched by reference.
    ''' </summary>
    Friend Function GetParentElement(ByVal pElement As XmlElement) As XmlElement
      If RootElement Is Nothing Then
        Return Nothing
      Else
        Return RootElement.FindParentElement(pElement)
      End If
    End Function

    ''' <summary>
    ''' Searches the whole tree in document order, root included, since the element helper lists the
    ''' root first; RootElement must be set.
    ''' </summary>
    Friend Function GetAllChildElements(ByVal pTagName As String) As IEnumerable(Of XmlElement)
      Dim lElements As New List(Of XmlElement)

      For Each lElement As XmlElement In RootElement.GetAllChildElements()
        If lElement.TagName = pTagName Then
          lElements.Add(lElement)
        End If
      Next

      Return lElements
    End Function

    ''' <summary>
    ''' The first two alternatives replace lone surrogates, a high one without a following low one
    ''' or a low one without a preceding high one, so proper pairs pass; the third replaces anything
    ''' outside tab, LF, CR, U+0020–U+D7FF and U+E000–U+FFFD, e.g. U+FFFE.
    ''' </summary>
    Friend Shared Function RemoveInvalidXmlCharacters(ByVal pText As String, Optional pReplacement As String = "?") As String
      ' Every character the pattern matches becomes pReplacement; a U+0001 control character turns
      ' into "?".
      Return Regex.Replace(pText, "[\uD800-\uDBFF](?![\uDC00-\uDFFF])|(?<![\uD800-\uDBFF])[\uDC00-\uDFFF]|[^\x09\x0A\x0D\x20-\uD7FF\uE000-\uFFFD\uD800-\uDFFF]", pReplacement)
    End Function

    ''' <summary>
    ''' Round-trips through FromString, so the output is indented with each attribute on its own
    ''' line but keeps only what the parser keeps.
    ''' </summary>
    Friend Shared Function PrettifyXmlCode(ByVal pXmlCode As String) As String
      Return FromString(pXmlCode).GetXmlCode(True)
    End Function

  End Class

End Namespace
