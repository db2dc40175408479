Imports System.Xml

''' <summary>
''' An xml document read into a tree of <c>ElementNode</c> objects.
''' </summary>
Friend Class XmlTreeDocument
    Friend ReadOnly Property RootNode As ElementNode

    Private Sub New(rootNode As ElementNode)
        Me.RootNode = rootNode
    End Sub

    ''' <summary>
    ''' Parses xml text. Attributes, child elements and the text of each element are kept.
    ''' </summary>
    ''' <param name="xml">The xml text</param>
    Friend Shared Function ParseXml(ByVal xml As String) As XmlTreeDocument
        Dim document As New XmlDocument
        document.LoadXml(xml)
        Return New XmlTreeDocument(ReadElement(document.DocumentElement))
    End Function

    Private Shared Function ReadElement(ByVal element As XmlElement) As ElementNode
        Dim node As New ElementNode(element.Name)
        For Each attribute As XmlAttribute In element.Attributes
            node.SetAttribute(attribute.Name, attribute.Value)
        Next
        For Each child As XmlNode In element.ChildNodes
            Select Case child.NodeType
                Case XmlNodeType.Element
                    node.AddChild(ReadElement(DirectCast(child, XmlElement)))
                Case XmlNodeType.Text, XmlNodeType.CDATA
                    node.Text &= child.Value
            End Select
        Next
        Return node
    End Function

    ''' <summary>
    ''' Replaces each character that xml cannot hold with the replacement text.
    ''' </summary>
    Friend Shared Function ReplaceInvalidChars(ByVal value As String, ByVal replacement As String) As String
        Dim result As New Text.StringBuilder
        For Each c In value
            If XmlConvert.IsXmlChar(c) Then
                result.Append(c)
            Else
                result.Append(replacement)
            End If
        Next
        Return result.ToString
    End Function
End Class
