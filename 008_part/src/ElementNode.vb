Imports System.IO
Imports System.Xml

Friend Class ElementNode
    Friend ReadOnly Property Name As String = String.Empty
    Friend ReadOnly Property Attributes As New Dictionary(Of String, String)
    Friend ReadOnly Property Children As New List(Of ElementNode)
    Friend Property Text As String = String.Empty

    ''' <summary>
    ''' Creates an <c>ElementNode</c>.
    ''' </summary>
    ''' <param name="nodeName">The element name</param>
    Friend Sub New(ByVal nodeName As String)
        Name = nodeName
    End Sub

    ''' <summary>
    ''' Sets an attribute of the element.
    ''' </summary>
    ''' <param name="key">The attribute or key name</param>
    ''' <param name="value">The object value</param>
    Friend Sub SetAttribute(ByVal key As String, ByVal value As String)
        ' Assigning through the indexer replaces an existing value for the same key instead of
        ' throwing, so calling this twice with one key keeps only the last value.
        Attributes(key) = value
    End Sub

    ''' <summary>
    ''' Gets the attribute value of a specific attribute.
    ''' </summary>
    ''' <param name="key">The key name</param>
    ''' <param name="valueWhenNotExist">The value returned when the attribute doesn't exist</param>
    ''' <returns>The attribute value or <paramref name="valueWhenNotExist"/> if the attribute doesn't exist</returns>
    Friend Function GetAttribute(ByVal key As String, Optional ByVal valueWhenNotExist As String = "") As String
        If (Attributes.ContainsKey(key)) Then
            Return Attributes.Item(key)
        Else
            Return valueWhenNotExist
        End If
    End Function

    ''' <summary>
    ''' Adds a child element
    ''' </summary>
    ''' <param name="child">A serializable child node</param>
    Friend Sub AddChild(ByVal child As ElementNode)
        Children.Add(child)
    End Sub

    ''' <summary>
    ''' Removes a child element
    ''' </summary>
    ''' <param name="child">A serializable child node</param>
    Friend Sub RemoveChild(ByVal child As ElementNode)
        Children.Remove(child)
    End Sub

    ''' <summary>
    ''' Returns the parent of the specific element.
    ''' </summary>
    ''' <param name="child">A serializable (child) node.</param>
    ''' <returns>The parent object or <c>Nothing</c> (<c>Null</c>) if no parent has been found.</returns>
    Friend Function FindParent(ByVal child As ElementNode) As ElementNode
        ' Depth-first search by reference identity, not by name. Returns Nothing when the child is
        ' this node itself or is not in the subtree.
        For Each qElement In Children
            If (qElement Is child) Then
                Return Me
            End If

            Dim found = qElement.FindParent(child)
            If (found IsNot Nothing) Then
                Return found
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Gets all child objects with a particular name. 
    ''' </summary>
    ''' <param name="nodeName">The node to search for.</param>
    Friend Function ChildrenNamed(ByVal nodeName As String) As IEnumerable(Of ElementNode)
        ' The result is lazy, so it reflects the list when it is enumerated. Adding or removing
        ' children while enumerating it throws.
        Return Children.Select(Function(qElement) qElement).Where(Function(qElement) qElement.Name = nodeName)
    End Function

    ''' <summary>
    ''' Gets an element by name.
    ''' </summary>
    ''' <param name="nodeName">The node name</param>
    ''' <returns>The node or <c>Nothing</c> (<c>Null</c>) if not found.</returns>
    Friend Function FindChild(ByVal nodeName As String) As ElementNode
        For Each qElement In Children
            If (qElement.Name = nodeName) Then
                Return qElement
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Tries to find an element (child anywhere in the tree).
    ''' </summary>
    ''' <param name="nodeName">The node name</param>
    ''' <returns>The node or <c>Nothing</c> (<c>Null</c>) if not found.</returns>
    Friend Function FindDescendant(ByVal nodeName As String) As ElementNode
        ' All direct children are checked before any subtree is searched. A direct child named
        ' nodeName wins over a deeper match under an earlier child.
        Dim qElement = FindChild(nodeName)
        If (qElement IsNot Nothing) Then
            Return qElement
        End If

        For Each child In Children
            Dim found = child.FindDescendant(nodeName)
            If (found IsNot Nothing) Then
                Return found
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Converts the element to xml
    ''' </summary>
    ''' <returns>The xml text</returns>
    Friend Function ToXmlString() As String
        Using sw As New StringWriter
            ' The XmlWriter must be disposed before the StringWriter is read, because disposing
            ' flushes its buffered output.
            Using writer = XmlWriter.Create(sw)
                WriteTo(writer)
            End Using
            Return sw.ToString()
        End Using
    End Function

    ''' <summary>
    ''' Writes the element as xml
    ''' </summary>
    ''' <param name="writer">The xml text writer</param>
    Friend Sub WriteTo(ByVal writer As XmlWriter)
        With writer
            ' Name must be a valid XML name. An empty name makes the writer throw.
            .WriteStartElement(Name)
            ' Attributes are written in dictionary enumeration order, so the output order is not
            ' guaranteed to match insertion order.
            For Each j In Attributes
                .WriteAttributeString(j.Key, XmlTreeDocument.ReplaceInvalidChars(j.Value, ResourceStrings.GetEntry(25556)))
            Next
            If (Not String.IsNullOrEmpty(Text)) Then
                .WriteString(XmlTreeDocument.ReplaceInvalidChars(Text, ResourceStrings.GetEntry(25556)))
            End If
            For Each e In Children
                e.WriteTo(writer)
            Next
            .WriteEndElement()
        End With
    End Sub
End Class
