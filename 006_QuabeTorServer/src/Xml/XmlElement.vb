' Mutable XML element node holding a tag name, attributes by name, ordered child elements and one
' text value, with recursive search and serialization over its subtree. XmlDocument's parser fills
' these nodes, and its writer calls AppendXmlCode on the root, which recurses through every child.
' Parent lookup and removal match elements by reference.
Imports System.IO
Imports System.Xml

Namespace Xml

  Friend Class XmlElement

    Friend Property TagName As String = String.Empty
    Friend ReadOnly Property AttributeValuesByName As New Dictionary(Of String, String)
    Friend ReadOnly Property Elements As New List(Of XmlElement)
    Friend Property Text As String = String.Empty

    Friend Sub New(ByVal pTagName As String)
      TagName = pTagName
    End Sub

    ''' <summary>
    ''' Overwrites an existing value, unlike the dictionary Add used while parsing.
    ''' </summary>
    Friend Sub SetAttribute(pName As String, pValue As String)
      AttributeValuesByName(pName) = pValue
    End Sub

    ''' <summary>
    ''' A missing attribute yields pDefaultValue, "" unless given, so it looks the same as an empty
    ''' attribute.
    ''' </summary>
    Friend Function GetAttribute(pName As String, Optional pDefaultValue As String = "") As String
      If Not AttributeValuesByName.ContainsKey(pName) Then
        Return pDefaultValue
      End If

      Return AttributeValuesByName(pName)
    End Function

    Friend Sub AppendElement(ByVal pElement As XmlElement)
      Elements.Add(pElement)
    End Sub

    ''' <summary>
    ''' Affects only direct children and only the first occurrence; an element that is absent or
    ''' deeper causes no error and no change.
    ''' </summary>
    Friend Sub RemoveElement(ByVal pElement As XmlElement)
      Elements.Remove(pElement)
    End Sub

    ''' <summary>
    ''' Depth-first search of the subtree; returns Nothing when pElement is Me or is not below Me.
    ''' </summary>
    Friend Function FindParentElement(ByVal pElement As XmlElement) As XmlElement
      Dim lParentElement As XmlElement = Nothing

      For Each lChildElement As XmlElement In Elements
        If lChildElement Is pElement Then
          Return Me
        Else
          lParentElement = lChildElement.FindParentElement(pElement)
          If lParentElement IsNot Nothing Then
            Return lParentElement
          End If
        End If
      Next

      Return Nothing
    End Function

    ''' <summary>
    ''' Pre-order list with Me first, so it is never empty; for a with children b (holding d) and c
    ''' it gives a, b, d, c.
    ''' </summary>
    Friend Function GetAllChildElements() As IEnumerable(Of XmlElement)
      Dim lElements As New List(Of XmlElement)

      lElements.Add(Me)
      For Each lChildElement As XmlElement In Elements
        lElements.AddRange(lChildElement.GetAllChildElements())
      Next

      Return lElements
    End Function

    Friend Function GetChildElements(ByVal pTagName As String) As IEnumerable(Of XmlElement)
      ' Deferred query over direct children only; it runs when enumerated, so it reflects later
      ' changes to Elements.
      Return From qElement As XmlElement In Elements Where qElement.TagName = pTagName
    End Function

    Friend Function GetFirstChildElement(pTagName As String) As XmlElement
      For Each lChildElement As XmlElement In Elements
        If lChildElement.TagName = pTagName Then
          Return lChildElement
        End If
      Next

      Return Nothing
    End Function

    ''' <summary>
    ''' Checks all direct children before descending child by child, so the match is not always the
    ''' shallowest: in a→(b→(c→x1), d→x2), searching x from a returns x1 before x2.
    ''' </summary>
    Friend Function FindFirstChildElement(pTagName As String) As XmlElement
      Dim lFirstChildElement As XmlElement = GetFirstChildElement(pTagName)

      If lFirstChildElement IsNot Nothing Then
        Return lFirstChildElement
      End If

      For Each lChildElement As XmlElement In Elements
        lFirstChildElement = lChildElement.FindFirstChildElement(pTagName)
        If lFirstChildElement IsNot Nothing Then
          Return lFirstChildElement
        End If
      Next

      Return Nothing
    End Function

    Friend Function GetXmlCode() As String
      Using lStringWriter As New StringWriter()
        Using lXmlWriter As XmlWriter = XmlWriter.Create(lStringWriter)
          AppendXmlCode(lXmlWriter)
        End Using

        Return lStringWriter.ToString()
      End Using
    End Function

    ''' <summary>
    ''' Writes attributes and text before any children, so text that stood after a child in the
    ''' source moves in front of it; empty Text is skipped. Values and text pass through
    ''' RemoveInvalidXmlCharacters so the writer gets no characters XML forbids, while tag and
    ''' attribute names are written unchanged.
    ''' </summary>
    Friend Sub AppendXmlCode(ByVal pXmlWriter As XmlWriter)
      With pXmlWriter
        .WriteStartElement(TagName)

        For Each lKeyValuePair As KeyValuePair(Of String, String) In AttributeValuesByName
          .WriteAttributeString(lKeyValuePair.Key, XmlDocument.RemoveInvalidXmlCharacters(lKeyValuePair.Value))
        Next

        If Text <> String.Empty Then
          .WriteString(XmlDocument.RemoveInvalidXmlCharacters(Text))
        End If

        For Each lChildElement As XmlElement In Elements
          lChildElement.AppendXmlCode(pXmlWriter)
        Next

        .WriteEndElement()
      End With
    End Sub

  End Class

End Namespace
