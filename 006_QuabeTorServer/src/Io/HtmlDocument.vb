Imports System.Drawing
Imports System.IO
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Text
Imports QuabeTor.Server.Web

Namespace Io
  ''' <summary>
  ''' Represents an HTML document.
  ''' </summary>
  Friend Class HtmlDocument
    Implements IDisposable

#Region "Abstract Document Classes"
    ''' <summary>
    ''' Represents a node within a document.
    ''' </summary>
    Friend MustInherit Class DocumentNode
      ''' <summary>
      ''' Gets the document this node is part of.
      ''' </summary>
      Protected Friend ReadOnly Property Document As HtmlDocument = Nothing
      ''' <summary>
      ''' Gets the node of the HTML agility pack behind this document node.
      ''' </summary>
      Protected Friend ReadOnly Property SourceNode As HtmlAgilityPack.HtmlNode = Nothing
      ''' <summary>
      ''' Gets the index within the HTML code the node starts at.
      ''' </summary>
      Friend ReadOnly Property StartIndex As Integer
        Get
          ' Offset in the HTML text that was last parsed; it matches the current DOM only right
          ' after SetHtmlCode or RebuildDom.
          Return SourceNode.StreamPosition
        End Get
      End Property
      ''' <summary>
      ''' Gets the index within the HTML code the node ends at.
      ''' </summary>
      Friend ReadOnly Property EndIndex As Integer
        Get
          ' Inclusive end index. Example: a node at 10 with OuterLength 5 covers 10 through 14.
          Return SourceNode.StreamPosition + SourceNode.OuterLength - 1
        End Get
      End Property
      ''' <summary>
      ''' Gets the document nodes representing the direct children of this node.
      ''' </summary>
      Friend ReadOnly Property ChildNodes As DocumentNode() = Nothing
      ''' <summary>
      ''' Initializes a new instance of the <see cref="DocumentNode"/> class.
      ''' </summary>
      ''' <param name="pDocument">The document the node is part of.</param>
      ''' <param name="pSourceNode">The node of the HTML agility pack this node is based on.</param>
      ''' <param name="pChildNodes">The document nodes representing the direct children of this node.</param>
      Friend Sub New(pDocument As HtmlDocument, pSourceNode As HtmlAgilityPack.HtmlNode, pChildNodes As DocumentNode())
        _Document = pDocument
        _SourceNode = pSourceNode
        _ChildNodes = pChildNodes
      End Sub
      ''' <summary>
      ''' Constructs a document node from a source node.
      ''' </summary>
      ''' <param name="pDocument">The document the node is part of.</param>
      ''' <param name="pNode">The source node which to use as a base for the construction of this document node.</param>
      ''' <returns>Returns a document node which was constructed based on the given HTML agility pack node.</returns>
      Friend Shared Function FromSourceNode(pDocument As HtmlDocument, pNode As HtmlAgilityPack.HtmlNode) As DocumentNode
        Dim lChildNode As DocumentNode = Nothing
        Dim lChildNodeList As New List(Of DocumentNode)
        ' Children are built first; comments and other node types yield Nothing and are left out,
        ' so they never show up in ChildNodes or GetAllChildren.
        For Each lSourceChildNode As HtmlAgilityPack.HtmlNode In pNode.ChildNodes
          lChildNode = FromSourceNode(pDocument, lSourceChildNode)
          If lChildNode IsNot Nothing Then lChildNodeList.Add(lChildNode)
        Next
        Select Case pNode.NodeType
          Case HtmlAgilityPack.HtmlNodeType.Text : Return New DocumentTextNode(pNode.InnerText, pDocument, pNode, lChildNodeList.ToArray())
          Case HtmlAgilityPack.HtmlNodeType.Document : Return New DocumentRootElement(pDocument, pNode, lChildNodeList.ToArray())
          Case HtmlAgilityPack.HtmlNodeType.Element
            ' Tag names are compared in lower case; any other element becomes a plain
            ' DocumentElement.
            Select Case pNode.Name.ToLower()
              Case "div" : Return New DocumentDivElement(pDocument, pNode, lChildNodeList.ToArray())
              Case "span" : Return New DocumentSpanElement(pDocument, pNode, lChildNodeList.ToArray())
              Case "br" : Return New DocumentBrElement(pDocument, pNode, lChildNodeList.ToArray())
              Case "img" : Return New DocumentImgElement(pDocument, pNode, lChildNodeList.ToArray())
              Case "body" : Return New DocumentBodyElement(pDocument, pNode, lChildNodeList.ToArray())
              Case Else : Return New DocumentElement(pDocument, pNode, lChildNodeList.ToArray())
            End Select
          Case Else : Return Nothing
        End Select
      End Function
      ''' <summary>
      ''' Gets the outer HTML code of this node.
      ''' </summary>
      ''' <returns>Returns the outer HTML code of this node.</returns>
      Friend Function GetOuterHtmlCode() As String
        Return SourceNode.OuterHtml
      End Function
      ''' <summary>
      ''' Gets the inline style of this node.
      ''' </summary>
      ''' <returns>Returns the inline style of this node.</returns>
      Friend Function GetInlineStyle() As CssStyle
        ' A missing style attribute is parsed as empty CSS.
        Return CssStyle.FromCssCode(SourceNode.GetAttributeValue("style", String.Empty))
      End Function
      ''' <summary>
      ''' Gets all the children of this node.
      ''' </summary>
      ''' <returns>Returns all the children of this node.</returns>
      Friend Function GetAllChildren() As IEnumerable(Of DocumentNode)
        Dim lResults As New List(Of DocumentNode)
        CollectAllChildren(Me, lResults)
        Return lResults
      End Function
      ''' <summary>
      ''' Gets all the children of this node.
      ''' </summary>
      ''' <typeparam name="T">The type of child nodes to return.</typeparam>
      ''' <returns>Returns all the children of this node.</returns>
      Friend Function GetAllChildren(Of T As DocumentNode)() As IEnumerable(Of T)
        Dim lResults As New List(Of T)
        For Each lDocumentNode As DocumentNode In GetAllChildren()
          If (TypeOf lDocumentNode Is T) Then lResults.Add(DirectCast(lDocumentNode, T))
        Next
        Return lResults
      End Function
      ''' <summary>
      ''' Collects all children of a given node.
      ''' </summary>
      ''' <param name="pNode">The node from which to get the children.</param>
      ''' <param name="pResults">The list of nodes collected so far.</param>
      Private Sub CollectAllChildren(pNode As DocumentNode, pResults As List(Of DocumentNode))
        ' Pre-order depth-first walk, so results come in document order.
        For Each lChildNode As DocumentNode In pNode.ChildNodes
          pResults.Add(lChildNode)
          CollectAllChildren(lChildNode, pResults)
        Next
      End Sub
      ''' <summary>
      ''' Gets all parents of this node.
      ''' </summary>
      ''' <typeparam name="T">The type of parent nodes to return.</typeparam>
      ''' <returns>Returns all parent nodes of this node.</returns>
      Friend Function GetParents(Of T As DocumentNode)() As IEnumerable(Of T)
        ' Wraps each ancestor anew through FromSourceNode, which also builds that ancestor's whole
        ' subtree. Results are ordered nearest first and end at the document node. Wrappers are
        ' not shared between calls, so compare them by SourceNode.
        Dim lParent As DocumentNode = FromSourceNode(Document, SourceNode.ParentNode)
        Dim lResults As New List(Of T)
        Do
          If lParent Is Nothing Then Exit Do
          If TypeOf lParent Is T Then lResults.Add(DirectCast(lParent, T))
          If lParent.SourceNode.ParentNode Is Nothing Then Exit Do
          lParent = FromSourceNode(Document, lParent.SourceNode.ParentNode)
        Loop
        Return lResults
      End Function
    End Class
    ''' <summary>
    ''' Represents an HTML element within a document.
    ''' </summary>
    Friend Class DocumentElement
      Inherits DocumentNode
      ''' <summary>
      ''' Initializes a new instance of the <see cref="DocumentElement"/> class.
      ''' </summary>
      ''' <param name="pDocument">The document the node is part of.</param>
      ''' <param name="pSourceNode">The node of the HTML agility pack this node is based on.</param>
      ''' <param name="pChildNodes">The document nodes representing the direct children of this node.</param>
      Friend Sub New(pDocument As HtmlDocument, pSourceNode As HtmlAgilityPack.HtmlNode, pChildNodes As DocumentNode())
        MyBase.New(pDocument, pSourceNode, pChildNodes)
      End Sub
      ''' <summary>
      ''' Checks if an element has a given attribute.
      ''' </summary>
      ''' <param name="pName">The name of the attribute to check for.</param>
      ''' <returns>Returns true if the element has an attribute with the given name; otherwise false.</returns>
      Friend Function HasAttribute(pName As String) As Boolean
        For Each lAttribute As HtmlAgilityPack.HtmlAttribute In SourceNode.Attributes
          If lAttribute.Name = pName Then Return True
        Next
        Return False
      End Function
      ''' <summary>
      ''' Gets the value of a given attribute.
      ''' </summary>
      ''' <param name="pName">The name of the attribute of which to return the value.</param>
      ''' <param name="pDefaultValue">The value to be returned if the element does not have an attribute with the given name.</param>
      ''' <returns>Returns the value of the given attribute.</returns>
      Friend Function GetAttribute(pName As String, Optional pDefaultValue As String = "") As String
        ' The default applies only when the attribute is absent; a present but empty attribute
        ' does not return it.
        If Not HasAttribute(pName) Then
          Return pDefaultValue
        Else
          Return HtmlSupporter.ConvertHtmlToText(SourceNode.GetAttributeValue(pName, String.Empty))
        End If
      End Function
      ''' <summary>
      ''' Sets an attribute of the element.
      ''' </summary>
      ''' <param name="pName">The name of the attribute.</param>
      ''' <param name="pValue">The value to which to set the attribute.</param>
      Friend Sub SetAttribute(pName As String, pValue As String)
        SourceNode.SetAttributeValue(pName, pValue)
      End Sub
      ''' <summary>
      ''' Gets the opening tag of the element.
      ''' </summary>
      ''' <returns>Returns the opening tag of the element.</returns>
      Friend Function GetOpeningTag() As String
        ' The opening tag is the first InnerStartIndex - StreamPosition characters. Example: an
        ' element at 100 whose content starts at 115 gives a 15-character opening tag.
        Return SourceNode.OuterHtml.Substring(0, SourceNode.InnerStartIndex - SourceNode.StreamPosition)
      End Function
      ''' <summary>
      ''' Gets the closing tag of the element.
      ''' </summary>
      ''' <returns>Returns the closing tag of the element.</returns>
      Friend Function GetClosingTag() As String
        ' Skips the opening tag and the inner content; what remains of OuterHtml is the closing
        ' tag, empty for elements without one.
        Return (SourceNode.OuterHtml.Substring(SourceNode.InnerStartIndex - SourceNode.StreamPosition + SourceNode.InnerLength))
      End Function
    End Class
    ''' <summary>
    ''' Represents a text node of a document.
    ''' </summary>
    Friend Class DocumentTextNode
      Inherits DocumentNode
      ''' <summary>
      ''' Gets the text content of the node within the document.
      ''' </summary>
      Friend ReadOnly Property Text As String = String.Empty
      ''' <summary>
      ''' Initializes a new instance of the <see cref="DocumentTextNode"/> class.
      ''' </summary>
      ''' <param name="pText">The text of the text node within the document.</param>
      ''' <param name="pDocument">The document the node is part of.</param>
      ''' <param name="pSourceNode">The node of the HTML agility pack this node is based on.</param>
      ''' <param name="pChildNodes">The document nodes representing the direct children of this node.</param>
      Friend Sub New(pText As String, pDocument As HtmlDocument, pSourceNode As HtmlAgilityPack.HtmlNode, pChildNodes As DocumentNode())
        MyBase.New(pDocument, pSourceNode, pChildNodes)
        Me.Text = pText
      End Sub
    End Class
    ''' <summary>
    ''' Represents the root element of a document.
    ''' </summary>
    Friend Class DocumentRootElement
      Inherits DocumentElement
      ''' <summary>
      ''' Initializes a new instance of the <see cref="DocumentRootElement"/> class.
      ''' </summary>
      ''' <param name="pDocument">The document the node is part of.</param>
      ''' <param name="pSourceNode">The node of the HTML agility pack this node is based on.</param>
      ''' <param name="pChildNodes">The document nodes representing the direct children of this node.</param>
      Friend Sub New(pDocument As HtmlDocument, pSourceNode As HtmlAgilityPack.HtmlNode, pChildNodes As DocumentNode())
        MyBase.New(pDocument, pSourceNode, pChildNodes)
      End Sub
    End Class
    ''' <summary>
    ''' Represents a body element of a document.
    ''' </summary>
    Friend Class DocumentBodyElement
      Inherits DocumentElement
      ''' <summary>
      ''' Initializes a new instance of the <see cref="DocumentBodyElement"/> class.
      ''' </summary>
      ''' <param name="pDocument">The document the node is part of.</param>
      ''' <param name="pSourceNode">The node of the HTML agility pack this node is based on.</param>
      ''' <param name="pChildNodes">The document nodes representing the direct children of this node.</param>
      Friend Sub New(pDocument As HtmlDocument, pSourceNode As HtmlAgilityPack.HtmlNode, pChildNodes As DocumentNode())
        MyBase.New(pDocument, pSourceNode, pChildNodes)
      End Sub
    End Class
    ''' <summary>
    ''' Represents a div element of a document.
    ''' </summary>
    Friend Class DocumentDivElement
      Inherits DocumentElement
      ''' <summary>
      ''' Initializes a new instance of the <see cref="DocumentDivElement"/> class.
      ''' </summary>
      ''' <param name="pDocument">The document the node is part of.</param>
      ''' <param name="pSourceNode">The node of the HTML agility pack this node is based on.</param>
      ''' <param name="pChildNodes">The document nodes representing the direct children of this node.</param>
      Friend Sub New(pDocument As HtmlDocument, pSourceNode As HtmlAgilityPack.HtmlNode, pChildNodes As DocumentNode())
        MyBase.New(pDocument, pSourceNode, pChildNodes)
      End Sub
    End Class
    ''' <summary>
    ''' Represents a span text container within a document.
    ''' </summary>
    Friend Class DocumentSpanElement
      Inherits DocumentElement
      ''' <summary>
      ''' Initializes a new instance of the <see cref="DocumentSpanElement"/> class.
      ''' </summary>
      ''' <param name="pDocument">The document the node is part of.</param>
      ''' <param name="pSourceNode">The node of the HTML agility pack this node is based on.</param>
      ''' <param name="pChildNodes">The document nodes representing the direct children of this node.</param>
      Friend Sub New(pDocument As HtmlDocument, pSourceNode As HtmlAgilityPack.HtmlNode, pChildNodes As DocumentNode())
        MyBase.New(pDocument, pSourceNode, pChildNodes)
      End Sub
    End Class
    ''' <summary>
    ''' Represents a break element within a document.
    ''' </summary>
    Friend Class DocumentBrElement
      Inherits DocumentElement
      ''' <summary>
      ''' Initializes a new instance of the <see cref="DocumentBrElement"/> class.
      ''' </summary>
      ''' <param name="pDocument">The document the node is part of.</param>
      ''' <param name="pSourceNode">The node of the HTML agility pack this node is based on.</param>
      ''' <param name="pChildNodes">The document nodes representing the direct children of this node.</param>
      Friend Sub New(pDocument As HtmlDocument, pSourceNode As HtmlAgilityPack.HtmlNode, pChildNodes As DocumentNode())
        MyBase.New(pDocument, pSourceNode, pChildNodes)
      End Sub
    End Class
    ''' <summary>
    ''' Represents an image within a document.
    ''' </summary>
    Friend Class DocumentImgElement
      Inherits DocumentElement
      ''' <summary>
      ''' Initializes a new instance of the <see cref="DocumentImgElement"/> class.
      ''' </summary>
      ''' <param name="pDocument">The document the node is part of.</param>
      ''' <param name="pSourceNode">The node of the HTML agility pack this node is based on.</param>
      ''' <param name="pChildNodes">The document nodes representing the direct children of this node.</param>
      Friend Sub New(pDocument As HtmlDocument, pSourceNode As HtmlAgilityPack.HtmlNode, pChildNodes As DocumentNode())
        MyBase.New(pDocument, pSourceNode, pChildNodes)
      End Sub
      ''' <summary>
      ''' Checks if the image element contains an embedded image.
      ''' </summary>
      ''' <returns>
      ''' Returns true if the image element contains an embedded image; otherwise false.
      ''' </returns>
      Friend Function HasEmbeddedImage() As Boolean
        ' The data: prefix is checked case-insensitively.
        If GetAttribute("src", String.Empty).ToLower.StartsWith("data:") Then
          Return True
        Else
          Return False
        End If
      End Function
      ''' <summary>
      ''' Checks if the image element contains an image data of a supported format.
      ''' </summary>
      ''' <returns>
      ''' Returns true if the image element contains an image data of a supported format; otherwise false.
      ''' </returns>
      Friend Function HasSupportedEmbeddedImage() As Boolean
        If Not HasEmbeddedImage() Then
          Return False
        ElseIf Not Data.ImageSupporter.GetSupportedMediaTypes().Contains(GetEmbeddedImageMediaType()) Then
          Return False
        Else
          Return True
        End If
      End Function
      ''' <summary>
      ''' Gets the embedded image's media type.
      ''' </summary>
      ''' <returns>
      ''' Returns the embedded image's media type.
      ''' </returns>
      Friend Function GetEmbeddedImageMediaType() As String
        Dim lBase64ImageSource As String = String.Empty
        If Not HasEmbeddedImage() Then Throw New Exception("This image element does not contain an embedded image.")
        lBase64ImageSource = GetAttribute("src", String.Empty)
        ' Takes the part before the first ";" and after the last ":", e.g.
        ' "data:image/png;base64,..." gives "image/png". Without a ";" the part before the first ","
        ' is used, e.g. "data:image/svg+xml,..." gives "image/svg+xml".
        Return (lBase64ImageSource.Substring(0, lBase64ImageSource.IndexOfAny(New Char() {";"c, ","c})).Split(New Char() {":"c}).Last.ToLower)
      End Function
      ''' <summary>
      ''' Gets the embedded image.
      ''' </summary>
      ''' <returns>
      ''' Returns the embedded image.
      ''' </returns>
      Friend Function GetEmbeddedImage() As Drawing.Image
        If Not HasEmbeddedImage() Then Throw New Exception("This image element does not contain an embedded image.")
        Return (HtmlSupporter.ConvertFromBase64ImageSource(GetAttribute("src", String.Empty)))
      End Function
    End Class
    ''' <summary>
    ''' Represents a reference to a node containing content within a document.
    ''' </summary>
    Friend Class DocumentContentContainerReference
      ''' <summary>
      ''' Gets the node containing the content.
      ''' </summary>
      Friend ReadOnly Property Node As DocumentNode = Nothing
      ''' <summary>
      ''' Initializes a new instance of the <see cref="DocumentContentContainerReference"/> class.
      ''' </summary>
      ''' <param name="pNode">The node containing the content.</param>
      Friend Sub New(pNode As DocumentNode)
        _Node = pNode
      End Sub
    End Class
    ''' <summary>
    ''' Represents a reference to a text node containing content.
    ''' </summary>
    Friend Class DocumentTextReference
      Inherits DocumentContentContainerReference
      ''' <summary>
      ''' Initializes a new instance of the <see cref="DocumentTextReference"/> class.
      ''' </summary>
      ''' <param name="pNode">The text node containing the content.</param>
      Friend Sub New(pNode As DocumentNode)
        MyBase.New(pNode)
      End Sub
    End Class
    ''' <summary>
    ''' Represents a reference to an attribute containing content.
    ''' </summary>
    Friend Class DocumentAttributeReference
      Inherits DocumentContentContainerReference
      ''' <summary>
      ''' Gets the name of the attribute containing the content.
      ''' </summary>
      Friend ReadOnly Property AttributeName As String = String.Empty
      ''' <summary>
      ''' Initializes a new instance of the <see cref="DocumentAttributeReference"/> class.
      ''' </summary>
      ''' <param name="pNode">The node owning the attribute.</param>
      ''' <param name="pAttributeName">The name of the attribute containing the content.</param>
      Friend Sub New(pNode As DocumentNode, pAttributeName As String)
        MyBase.New(pNode)
        _AttributeName = pAttributeName
      End Sub
    End Class
    ''' <summary>
    ''' Represents a reference to a picture containing content.
    ''' </summary>
    Friend Class DocumentPictureReference
      Inherits DocumentContentContainerReference
      ''' <summary>
      ''' Gets the width of the picture.
      ''' </summary>
      Friend ReadOnly Property Width As Integer = Integer.MinValue
      ''' <summary>
      ''' Gets the height of the picture.
      ''' </summary>
      Friend ReadOnly Property Height As Integer = Integer.MinValue
      ''' <summary>
      ''' Initializes a new instance of the <see cref="DocumentPictureReference"/> class.
      ''' </summary>
      ''' <param name="pNode">The image element of the picture.</param>
      ''' <param name="pWidth">The width of the picture.</param>
      ''' <param name="pHeight">The height of the picture.</param>
      Friend Sub New(pNode As DocumentNode, pWidth As Integer, pHeight As Integer)
        MyBase.New(pNode)
        _Width = pWidth
        _Height = pHeight
      End Sub
    End Class
    ''' <summary>
    ''' Represents content found within a document.
    ''' </summary>
    Friend MustInherit Class DocumentContent
      ''' <summary>
      ''' Gets the reference to the container of the content.
      ''' </summary>
      Friend ReadOnly Property ContainerReference As DocumentContentContainerReference = Nothing
      ''' <summary>
      ''' Gets the text of the content.
      ''' </summary>
      Friend ReadOnly Property Text As String = String.Empty
      ''' <summary>
      ''' Initializes a new instance of the <see cref="DocumentContent"/> class.
      ''' </summary>
      ''' <param name="pContainerReference">The reference to the container of the content.</param>
      ''' <param name="pText">The text of the content.</param>
      Friend Sub New(pContainerReference As DocumentContentContainerReference, pText As String)
        _ContainerReference = pContainerReference
        _Text = pText
      End Sub
    End Class
    ''' <summary>
    ''' Represents text content found within a document.
    ''' </summary>
    Friend Class DocumentText
      Inherits DocumentContent
      ''' <summary>
      ''' Initializes a new instance of the <see cref="DocumentText"/> class.
      ''' </summary>
      ''' <param name="pContainerReference">The reference to the container of the content.</param>
      ''' <param name="pText">The text of the content.</param>
      Friend Sub New(pContainerReference As DocumentContentContainerReference, pText As String)
        MyBase.New(pContainerReference, pText)
      End Sub
    End Class
    ''' <summary>
    ''' Represents an attribute value found within a document.
    ''' </summary>
    Friend Class DocumentAttributeValue
      Inherits DocumentContent
      ''' <summary>
      ''' Initializes a new instance of the <see cref="DocumentAttributeValue"/> class.
      ''' </summary>
      ''' <param name="pContainerReference">The reference to the container of the content.</param>
      ''' <param name="pText">The text of the content.</param>
      Friend Sub New(pContainerReference As DocumentContentContainerReference, pText As String)
        MyBase.New(pContainerReference, pText)
      End Sub
    End Class
    ''' <summary>
    ''' Represents a picture found within a document.
    ''' </summary>
    Friend Class DocumentPicture
      Inherits DocumentContent
      ''' <summary>
      ''' Gets the image of the picture.
      ''' </summary>
      Friend ReadOnly Property Image As Image = Nothing
      ''' <summary>
      ''' Initializes a new instance of the <see cref="DocumentPicture"/> class.
      ''' </summary>
      ''' <param name="pContainerReference">The reference to the container of the content.</param>
      ''' <param name="pImage">The image of the picture.</param>
      ''' <param name="pImageData">The data tag of the picture.</param>
      Friend Sub New(pContainerReference As DocumentContentContainerReference, pImage As Image, pImageData As String)
        MyBase.New(pContainerReference, pImageData)
        _Image = pImage
      End Sub
    End Class
    ''' <summary>
    ''' Represents a range between two text nodes within a document.
    ''' </summary>
    Friend Class DocumentRange
      ''' <summary>
      ''' Gets the text node the range starts with.
      ''' </summary>
      Friend ReadOnly Property StartNode As DocumentTextNode
      ''' <summary>
      ''' Gets the text node the range ends with.
      ''' </summary>
      Friend ReadOnly Property EndNode As DocumentTextNode = Nothing
      ''' <summary>
      ''' Initializes a new instance of the <see cref="DocumentRange"/> class.
      ''' </summary>
      ''' <param name="pStartNode">The text node the range starts with.</param>
      ''' <param name="pEndNode">The text node the range ends with.</param>
      Friend Sub New(pStartNode As DocumentTextNode, pEndNode As DocumentTextNode)
        _StartNode = pStartNode
        _EndNode = pEndNode
      End Sub
      ''' <summary>
      ''' Gets the HTML code of the range including the start and end nodes.
      ''' </summary>
      ''' <returns>Returns the outer HTML code of the range.</returns>
      Friend Function GetOuterHtmlCode() As String
        ' Covers the start marker's first through the end marker's last character of the text last
        ' parsed. Example: start at 100, end at 180 with OuterLength 6 gives Substring(100, 86),
        ' covering 100 through 185.
        Return StartNode.SourceNode.OwnerDocument.Text.Substring(StartNode.SourceNode.StreamPosition, EndNode.SourceNode.StreamPosition + EndNode.SourceNode.OuterLength - StartNode.SourceNode.StreamPosition)
      End Function
      ''' <summary>
      ''' Gets the HTML code between the start and end nodes of the range.
      ''' </summary>
      ''' <returns>Returns the inner HTML code of the range.</returns>
      Public Function GetInnerHtmlCode() As String
        ' Excludes both markers; where a marker has an only-child wrapper, the wrapper is excluded
        ' too, so the fragment does not begin or end inside it.
        Dim lHtmlCode As String = StartNode.SourceNode.OwnerDocument.Text
        Dim lStartIndex As Integer = 0
        Dim lEndIndex As Integer = 0
        If IsStartNodeParentUnnecessary() Then
          lStartIndex = StartNode.SourceNode.ParentNode.StreamPosition + StartNode.SourceNode.ParentNode.OuterLength
        Else
          lStartIndex = StartNode.SourceNode.StreamPosition + StartNode.SourceNode.OuterLength
        End If
        If IsEndNodeParentUnnecessary() Then
          lEndIndex = EndNode.SourceNode.ParentNode.StreamPosition
        Else
          lEndIndex = EndNode.SourceNode.StreamPosition
        End If
        Return lHtmlCode.Substring(lStartIndex, lEndIndex - lStartIndex)
      End Function
      ''' <summary>
      ''' Checks if the parent of the start node only wraps the start node.
      ''' </summary>
      ''' <returns>Returns true if the parent of the start node is unnecessary; otherwise false.</returns>
      Friend Function IsStartNodeParentUnnecessary() As Boolean
        Return IsParentNodeUnnecessary(StartNode)
      End Function
      ''' <summary>
      ''' Checks if the parent of the end node only wraps the end node.
      ''' </summary>
      ''' <returns>Returns true if the parent of the end node is unnecessary; otherwise false.</returns>
      Friend Function IsEndNodeParentUnnecessary() As Boolean
        Return IsParentNodeUnnecessary(EndNode)
      End Function
      ''' <summary>
      ''' Checks if the parent of a text node is a paragraph, div or span containing only this node.
      ''' </summary>
      ''' <param name="pNode">The text node of which to check the parent.</param>
      ''' <returns>Returns true if the parent node is unnecessary; otherwise false.</returns>
      Private Shared Function IsParentNodeUnnecessary(pNode As DocumentTextNode) As Boolean
        ' Only p, div and span count, and only when the text node is their sole child; such a
        ' wrapper holds nothing besides the marker and is removed or skipped along with it.
        If pNode.SourceNode.ParentNode Is Nothing Then
          Return False
        ElseIf pNode.SourceNode.ParentNode.Name.ToLower() <> "p" AndAlso pNode.SourceNode.ParentNode.Name.ToLower() <> "div" AndAlso pNode.SourceNode.ParentNode.Name.ToLower() <> "span" Then
          Return False
        ElseIf pNode.SourceNode.ParentNode.ChildNodes.Count <> 1 Then
          Return False
        Else
          Return True
        End If
      End Function
    End Class
#End Region

    Private m_RootElement As DocumentRootElement = Nothing

    Private Property Document As HtmlAgilityPack.HtmlDocument = Nothing

    Friend Property RootElement As DocumentRootElement
      Get
        Return m_RootElement
      End Get
      Private Set(value As DocumentRootElement)
        m_RootElement = value
      End Set
    End Property

    ''' <summary>
    ''' Starts from an empty page; unlike the file and byte constructors it does not tag pictures,
    ''' and neither does FromHtmlCode.
    ''' </summary>
    Friend Sub New()
      SetHtmlCode("<html><body></body></html>")
    End Sub
    Friend Sub New(pFilePath As String)
      ' File.ReadAllText detects the encoding from a byte order mark and otherwise reads UTF-8.
      SetHtmlCode(File.ReadAllText(pFilePath))
      InitializePictures()
    End Sub
    Friend Sub New(pContent As Byte())
      ' Bytes are always decoded as UTF-8, whatever charset the HTML declares.
      SetHtmlCode(System.Text.Encoding.UTF8.GetString(pContent))
      InitializePictures()
    End Sub
    Friend Shared Function FromHtmlCode(pCode As String) As HtmlDocument
      Dim lDocument As New HtmlDocument
      lDocument.SetHtmlCode(pCode)
      Return lDocument
    End Function
    ''' <summary>
    ''' These are the only types SaveAs and GetContent handle; any other type throws there.
    ''' </summary>
    Friend Shared Function GetSupportedOutputFileTypes() As FileType()
      Return New FileType() {FileType.HtmlDocument, FileType.AdobePdfDocument}
    End Function
    ''' <summary>
    ''' Re-parses the serialized HTML so that StreamPosition, OuterLength and the DocumentNode
    ''' wrapper tree match the current text again. Every method that edits the DOM ends with this or
    ''' with SetHtmlCode, and the index-based splicing in ReplaceContainer, ReplaceRange and
    ''' DocumentRange depends on it. Any DocumentNode or content reference obtained before the call
    ''' points into the discarded tree afterwards.
    ''' </summary>
    Private Sub RebuildDom()
      SetHtmlCode(GetHtmlCode())
    End Sub
    ''' <summary>
    ''' Replaces the whole parsed tree; the RootElement wrapper tree is built only here and is not
    ''' updated by later edits to Document.
    ''' </summary>
    Friend Sub SetHtmlCode(pCode As String)
      Document = New HtmlAgilityPack.HtmlDocument
      Document.LoadHtml(pCode)
      RootElement = DocumentRootElement.FromSourceNode(Me, Document.DocumentNode)
    End Sub
    Friend Function GetHtmlCode() As String
      Return RootElement.GetOuterHtmlCode
    End Function
    Friend Sub Close()
    End Sub
    Friend Sub SaveAs(pFilePath As String, pFileType As FileType, pPageSize As PageSize, pPageOrientation As Data.PageOrientation)
      Select Case pFileType
        Case FileType.AdobePdfDocument : File.WriteAllBytes(pFilePath, GetContent(pFileType, pPageSize, pPageOrientation))
        Case FileType.HtmlDocument : File.WriteAllText(pFilePath, GetHtmlCode())
        Case Else : Throw New Exception("HTML Documents cannot be saved as file type '" & pFileType.ToString() & "'.")
      End Select
    End Sub
    ''' <summary>
    ''' For PDF, Aspose.PDF lays the HTML out on pages sized from pPageSize, converts to PDF 1.6
    ''' with file size optimization and sets the title from the title element.
    ''' </summary>
    Friend Function GetContent(pFileType As FileType, pPageSize As PageSize, pPageOrientation As Data.PageOrientation) As Byte()
      Dim lHtmlLoadOptions As Aspose.Pdf.HtmlLoadOptions = Nothing
      Dim lPdfSaveOptions As Aspose.Pdf.PdfFormatConversionOptions = Nothing
      Select Case pFileType
        Case FileType.HtmlDocument : Return System.Text.Encoding.UTF8.GetBytes(GetHtmlCode())
        Case FileType.AdobePdfDocument
          Using lHtmlStream As New MemoryStream
            Using lStreamWriter As New StreamWriter(lHtmlStream)
              lStreamWriter.Write(GetHtmlCode())
              lStreamWriter.Flush()
              ' Flushed and rewound so Aspose reads the whole HTML from the start; the PDF
              ' document is created inside the writer's Using because disposing the writer also
              ' closes the stream.
              lHtmlStream.Position = 0
              lHtmlLoadOptions = New Aspose.Pdf.HtmlLoadOptions()
              With lHtmlLoadOptions.PageInfo
                Select Case pPageOrientation
                  ' 28.3465 is the number of points in a centimetre, so a 21 cm width becomes
                  ' about 595.3 pt.
                  Case Data.PageOrientation.Portrait : .Width = Convert.ToDouble(pPageSize.Width) * 28.3465 : .Height = Convert.ToDouble(pPageSize.Height) * 28.3465 : .IsLandscape = False
                  ' Landscape swaps the page size's width and height.
                  Case Data.PageOrientation.Landscape : .Width = Convert.ToDouble(pPageSize.Height) * 28.3465 : .Height = Convert.ToDouble(pPageSize.Width) * 28.3465 : .IsLandscape = True
                End Select
                With .Margin
                  .Top = Convert.ToDouble(pPageSize.MarginTop) * 28.3465
                  .Bottom = Convert.ToDouble(pPageSize.MarginBottom) * 28.3465
                  .Left = Convert.ToDouble(pPageSize.MarginLeft) * 28.3465
                  .Right = Convert.ToDouble(pPageSize.MarginRight) * 28.3465
                End With
              End With
              Using lDocument As New Aspose.Pdf.Document(lHtmlStream, lHtmlLoadOptions)
                lPdfSaveOptions = New Aspose.Pdf.PdfFormatConversionOptions(Aspose.Pdf.PdfFormat.v_1_6)
                lPdfSaveOptions.OptimizeFileSize = True
                lDocument.Convert(lPdfSaveOptions)
                ' GetTitle returns an empty string when the template has no title.
                lDocument.SetTitle(GetTitle)
                Using lPdfStream As New MemoryStream
                  lDocument.Save(lPdfStream)
                  Return lPdfStream.ToArray()
                End Using
              End Using
            End Using
          End Using
        Case Else : Throw New Exception("The content of an HTML document cannot be returned in file type '" & pFileType.ToString() & "'.")
      End Select
    End Function
    ''' <summary>
    ''' Renders a low-resolution preview on white, on a 21 by 29.7 cm page at 15 dpi, which is about
    ''' 124 by 175 pixels.
    ''' </summary>
    Friend Function GetThumbnail() As Image
      Dim lImageRenderingOptions As Aspose.Html.Rendering.Image.ImageRenderingOptions = Nothing
      lImageRenderingOptions = New Aspose.Html.Rendering.Image.ImageRenderingOptions
      lImageRenderingOptions.BackgroundColor = Drawing.Color.White
      lImageRenderingOptions.HorizontalResolution = Aspose.Html.Drawing.Unit.FromDotsPerInch(15)
      lImageRenderingOptions.VerticalResolution = Aspose.Html.Drawing.Unit.FromDotsPerInch(15)
      With lImageRenderingOptions.PageSetup.AnyPage
        .Margin = New Aspose.Html.Drawing.Margin(10)
        .Size.Width = Aspose.Html.Drawing.Unit.FromCentimeters(21)
        .Size.Height = Aspose.Html.Drawing.Unit.FromCentimeters(29.7)
      End With
      Using lStream As New MemoryStream
        Using lImageDevice As New Aspose.Html.Rendering.Image.ImageDevice(lImageRenderingOptions, lStream)
          Using lHtmlRenderer As New Aspose.Html.Rendering.HtmlRenderer()
            Using lHtmlDocument As New Aspose.Html.HTMLDocument(GetHtmlCode(), "")
              lHtmlRenderer.Render(lImageDevice, lHtmlDocument)
              lStream.Position = 0
              Using lImage As Drawing.Image = Drawing.Image.FromStream(lStream)
                Return New Bitmap(lImage)
              End Using
            End Using
          End Using
        End Using
      End Using
    End Function
    ''' <summary>
    ''' The tag is set on the img element of the current tree and the DOM is rebuilt, so the
    ''' reference must be current and is stale afterwards.
    ''' </summary>
    Friend Sub SetPictureTag(pReference As DocumentPictureReference, pTag As String)
      DirectCast(pReference.Node, DocumentImgElement).SetAttribute("data-mdtag", pTag)
      RebuildDom()
    End Sub
    ''' <summary>
    ''' Tags each embedded image of a supported media type with a data-mdtag value from
    ''' GdiPlusRenderer.DecodeImageData, which FindContent matches placeholder patterns against.
    ''' Images whose src is not a data URI of a supported type get no tag.
    ''' </summary>
    Private Sub InitializePictures()
      For Each lImgElement As DocumentImgElement In RootElement.GetAllChildren(Of DocumentImgElement)()
        If lImgElement.HasSupportedEmbeddedImage() Then
          Using lImage As Drawing.Image = lImgElement.GetEmbeddedImage()
            lImgElement.SetAttribute("data-mdtag", Rendering.GdiPlus.GdiPlusRenderer.DecodeImageData(lImage))
          End Using
        End If
      Next
      RebuildDom()
    End Sub
    ''' <summary>
    ''' Without width and height, or with both auto, the image's natural size is used. With one side
    ''' auto, the other value is used for both sides, e.g. width auto and height 80 gives 80 by 80.
    ''' </summary>
    Private Function EvaluatePlaceholderPictureSize(pImage As Image, pWidthProperty As CssStyleWidthProperty, pHeightProperty As CssStyleHeightProperty) As Tuple(Of Integer, Integer)
      If pWidthProperty Is Nothing AndAlso pHeightProperty Is Nothing Then
        Return New Tuple(Of Integer, Integer)(pImage.Width, pImage.Height)
      ElseIf (pWidthProperty Is Nothing OrElse pWidthProperty.Type = CssStyleLengthValueProperty.LengthType.Auto) AndAlso (pHeightProperty Is Nothing OrElse pHeightProperty.Type = CssStyleLengthValueProperty.LengthType.Auto) Then
        Return New Tuple(Of Integer, Integer)(pImage.Width, pImage.Height)
      ElseIf pWidthProperty Is Nothing OrElse pWidthProperty.Type = CssStyleLengthValueProperty.LengthType.Auto Then
        Return New Tuple(Of Integer, Integer)(CInt(pHeightProperty.Value), CInt(pHeightProperty.Value))
      ElseIf pHeightProperty Is Nothing OrElse pHeightProperty.Type = CssStyleLengthValueProperty.LengthType.Auto Then
        Return New Tuple(Of Integer, Integer)(CInt(pWidthProperty.Value), CInt(pWidthProperty.Value))
      Else
        Return New Tuple(Of Integer, Integer)(CInt(pWidthProperty.Value), CInt(pHeightProperty.Value))
      End If
    End Function
    ''' <summary>
    ''' Returns the nearest ancestor of type T that all given nodes share, searched among the first
    ''' node's ancestors in nearest-first order. Gives Nothing for an empty input or when no
    ''' ancestor is common to all; with a single node its nearest ancestor of type T is returned.
    ''' </summary>
    Private Function GetSharedParent(Of T As DocumentNode)(pNodes As IEnumerable(Of DocumentNode)) As T
      Dim lMainEnumerable As IEnumerable(Of T) = Nothing
      Dim lAdditionalEnumerables As New List(Of IEnumerable(Of T))
      Dim lNodes As New List(Of HtmlAgilityPack.HtmlNode)
      Dim lSharedParent As Boolean = False
      If pNodes.Count = 0 Then
        Return Nothing
      ElseIf pNodes.Count = 1 Then
        Return pNodes.First.GetParents(Of T).FirstOrDefault()
      Else
        lMainEnumerable = pNodes.First.GetParents(Of T)()
        For lIndex As Integer = 1 To pNodes.Count - 1
          lAdditionalEnumerables.Add(pNodes(lIndex).GetParents(Of T)())
        Next
        For Each lMainParent As T In lMainEnumerable
          lSharedParent = True
          For Each lAdditionalEnumerable As IEnumerable(Of T) In lAdditionalEnumerables
            lNodes.Clear()
            For Each lAdditionalParent As T In lAdditionalEnumerable
              lNodes.Add(lAdditionalParent.SourceNode)
            Next
            ' Identity is checked on SourceNode because each GetParents call returns different
            ' wrapper objects for the same element.
            If Not lNodes.Contains(lMainParent.SourceNode) Then
              lSharedParent = False
              Exit For
            End If
          Next
          If lSharedParent Then Return lMainParent
        Next
        Return Nothing
      End If
    End Function
    ''' <summary>
    ''' Isolates one node per pass and re-parses in between, because FindNonIsolatedTextNode walks
    ''' the wrapper tree, which does not reflect edits until RebuildDom. Ends once no text node
    ''' holds a match together with other text.
    ''' </summary>
    Friend Sub IsolateTextNodes(ParamArray pPatterns As String())
      Dim lNodeToIsolate As HtmlAgilityPack.HtmlTextNode = Nothing
      Do
        lNodeToIsolate = FindNonIsolatedTextNode(pPatterns)
        If lNodeToIsolate Is Nothing Then Exit Do
        IsolateTextNode(lNodeToIsolate, pPatterns)
        RebuildDom()
      Loop
    End Sub
    ''' <summary>
    ''' Splits one text node so that every match ends up alone in a text node wrapped in a new span,
    ''' with the text around it kept in plain text nodes. Example: a 15-character text with
    ''' 3-character matches at indexes 3 and 11 yields text(0..2), span(3..5), text(6..10),
    ''' span(11..13), and the original node keeps the character at 14. The arithmetic assumes the
    ''' matches arrive ordered by Index and do not overlap.
    ''' </summary>
    Private Sub IsolateTextNode(pNode As HtmlAgilityPack.HtmlTextNode, ParamArray pPatterns As String())
      Dim lText As String = String.Empty
      Dim lParentNode As HtmlAgilityPack.HtmlNode = Nothing
      Dim lReferenceNode As HtmlAgilityPack.HtmlNode = Nothing
      Dim lTextNode As HtmlAgilityPack.HtmlTextNode = Nothing
      ' Inclusive end of the previous match; -1 makes the first gap start at index 0.
      Dim lLastMatchEndIndex As Integer = -1
      lText = pNode.Text
      lParentNode = pNode.ParentNode
      For Each lMatch As System.Text.RegularExpressions.Match In RegularExpressionSupporter.GetAllMatches(pPatterns, lText)
        ' A zero-length gap means this match directly follows the previous one, so no empty text
        ' node is inserted.
        If lMatch.Index - lLastMatchEndIndex - 1 <> 0 Then
          lTextNode = pNode.Clone
          lTextNode.Text = lText.Substring(lLastMatchEndIndex + 1, lMatch.Index - lLastMatchEndIndex - 1)
          lParentNode.InsertBefore(lTextNode, pNode)
        End If
        ' The span makes the match the only child of its parent, which is the case
        ' IsParentNodeUnnecessary recognizes when ranges are deleted, extracted or stripped.
        lReferenceNode = HtmlAgilityPack.HtmlNode.CreateNode("<span/>")
        lParentNode.InsertBefore(lReferenceNode, pNode)
        lTextNode = pNode.Clone
        lTextNode.Text = lMatch.Value
        lReferenceNode.AppendChild(lTextNode)
        lLastMatchEndIndex = lMatch.Index + lMatch.Length - 1
      Next
      ' The original node holds whatever follows the last match; if the matches reach the end of
      ' the text it is removed instead.
      If lLastMatchEndIndex <> lText.Length - 1 Then
        pNode.Text = lText.Substring(lLastMatchEndIndex + 1)
      Else
        pNode.Remove()
      End If
    End Sub
    ''' <summary>
    ''' Returns the first text node in document order that contains a match but is not made up of
    ''' that match alone; a node whose whole text equals a match counts as already isolated.
    ''' </summary>
    Private Function FindNonIsolatedTextNode(ParamArray pPatterns As String()) As HtmlAgilityPack.HtmlTextNode
      For Each lNode As DocumentTextNode In RootElement.GetAllChildren(Of DocumentTextNode)
        For Each lMatch As System.Text.RegularExpressions.Match In RegularExpressionSupporter.GetAllMatches(pPatterns, lNode.Text)
          If Not lNode.Text = lMatch.Value Then
            ' Splitting is not applied inside title, so a match there must be the entire title
            ' text.
            If lNode.SourceNode.ParentNode.Name.ToLower() = "title" Then
              Throw New Exception("The title tag of an HTML template must not contain any other content if it contains the reference to a report element.")
            Else
              Return DirectCast(lNode.SourceNode, HtmlAgilityPack.HtmlTextNode)
            End If
          End If
        Next
      Next
      Return (Nothing)
    End Function
    ''' <summary>
    ''' Removes the start marker, the end marker, every node between them, and the p, div or span
    ''' that only wraps either marker. Returns the smallest StreamPosition among the removed nodes,
    ''' taken from the text before removal, or Integer.MinValue if nothing was collected.
    ''' ReplaceRange uses it as an insertion index in the HTML serialized after the removal, relying
    ''' on the text ahead of that position being unaffected. The DOM must be freshly parsed when
    ''' this is called.
    ''' </summary>
    Friend Function DeleteRange(pRange As DocumentRange) As Integer
      Dim lMustInclude As Boolean = False
      Dim lFirstAppropriateNode As HtmlAgilityPack.HtmlNode = Nothing
      Dim lFirstAppropriateNodePosition As Integer = Integer.MinValue
      Dim lNodeList As New List(Of HtmlAgilityPack.HtmlNode)
      ' Descendants are visited in document order, so collection starts at the start marker and
      ' stops at the end marker.
      For Each lNode As HtmlAgilityPack.HtmlNode In Document.DocumentNode.Descendants
        If lNode Is pRange.StartNode.SourceNode Then
          lNodeList.Add(lNode)
          lMustInclude = True
        ElseIf lNode Is pRange.EndNode.SourceNode Then
          lNodeList.Add(lNode)
          Exit For
        ElseIf lMustInclude = True Then
          ' Ancestors of the end marker are left out, because removing one would also remove the
          ' end marker and the content after it.
          If (Not lNode.Descendants.Contains(pRange.EndNode.SourceNode)) Then lNodeList.Add(lNode)
        End If
      Next
      If pRange.IsStartNodeParentUnnecessary() Then lNodeList.Add(pRange.StartNode.SourceNode.ParentNode)
      If pRange.IsEndNodeParentUnnecessary() AndAlso Not lNodeList.Contains(pRange.EndNode.SourceNode.ParentNode) Then lNodeList.Add(pRange.EndNode.SourceNode.ParentNode)
      ' Positions are read before any Remove call.
      lFirstAppropriateNode = (From qNode In lNodeList Select qNode Order By qNode.StreamPosition).FirstOrDefault
      If lFirstAppropriateNode IsNot Nothing Then lFirstAppropriateNodePosition = lFirstAppropriateNode.StreamPosition
      For Each lNode As HtmlAgilityPack.HtmlNode In lNodeList
        lNode.Remove()
      Next
      Me.RebuildDom()
      Return lFirstAppropriateNodePosition
    End Function
    ''' <summary>
    ''' Returns the HTML between the markers as a balanced fragment. The inner code starts and ends
    ''' in the middle of the tree, so the opening tags of the start marker's ancestors and the
    ''' closing tags of the end marker's ancestors, up to their nearest shared ancestor, are added
    ''' around it. Example: both markers under one table, the start marker in a td of one tr and the
    ''' end marker in a td of another, gives "&lt;tr&gt;&lt;td&gt;" in front and
    ''' "&lt;/td&gt;&lt;/tr&gt;" after.
    ''' </summary>
    Friend Function ExtractRange(pRange As DocumentRange) As String
      Dim lOpeningTags As String = String.Empty
      Dim lClosingTags As String = String.Empty
      Dim lParents As IEnumerable(Of DocumentNode) = Nothing
      Dim lSharedParent As DocumentNode = GetSharedParent(Of DocumentNode)({pRange.StartNode, pRange.EndNode})
      Dim lSkip As New Dictionary(Of DocumentNode, Integer)
      ' A skip count of 1 drops the wrapper that GetInnerHtmlCode already cut off, so its tag is
      ' not added a second time.
      lSkip.Add(pRange.StartNode, If(pRange.IsStartNodeParentUnnecessary(), 1, 0))
      lSkip.Add(pRange.EndNode, If(pRange.IsEndNodeParentUnnecessary(), 1, 0))
      lParents = pRange.StartNode.GetParents(Of DocumentNode)
      For Each lParent As DocumentNode In lParents
        ' Compared by SourceNode because GetParents builds new wrapper objects on every call.
        If lParent.SourceNode Is lSharedParent.SourceNode Then
          Exit For
        Else
          ' Ancestors come nearest first, so each opening tag is prepended to end up outermost
          ' first.
          If lSkip(pRange.StartNode) > 0 Then lSkip(pRange.StartNode) -= 1 Else lOpeningTags = DirectCast(lParent, DocumentElement).GetOpeningTag() & lOpeningTags
        End If
      Next
      lParents = pRange.EndNode.GetParents(Of DocumentNode)
      For Each lParent As DocumentNode In lParents
        If lParent.SourceNode Is lSharedParent.SourceNode Then
          Exit For
        Else
          ' Closing tags are appended nearest first, which already gives the correct nesting.
          If lSkip(pRange.EndNode) > 0 Then lSkip(pRange.EndNode) -= 1 Else lClosingTags &= DirectCast(lParent, DocumentElement).GetClosingTag
        End If
      Next
      Return lOpeningTags & pRange.GetInnerHtmlCode() & lClosingTags
    End Function
    ''' <summary>
    ''' Inserts the replacement where the first removed node began, in the text serialized after
    ''' DeleteRange.
    ''' </summary>
    Friend Sub ReplaceRange(pRange As DocumentRange, pHtmlCode As String)
      Dim lStartNodePosition As Integer = Integer.MinValue
      Dim lHtmlCode As String = String.Empty
      lStartNodePosition = DeleteRange(pRange)
      lHtmlCode = GetHtmlCode()
      lHtmlCode = lHtmlCode.Substring(0, lStartNodePosition) & pHtmlCode & lHtmlCode.Substring(lStartNodePosition)
      SetHtmlCode(lHtmlCode)
    End Sub
    ''' <summary>
    ''' Removes only the two markers and keeps the content between them. A marker's parent left
    ''' without children is removed too, which drops the span added by IsolateTextNodes.
    ''' </summary>
    Friend Sub StripRange(pRange As DocumentRange)
      Dim lStartNodeParent As HtmlAgilityPack.HtmlNode = Nothing
      Dim lEndNodeParent As HtmlAgilityPack.HtmlNode = Nothing
      ' Parents are captured first because Remove detaches the markers from them.
      lStartNodeParent = pRange.StartNode.SourceNode.ParentNode
      lEndNodeParent = pRange.EndNode.SourceNode.ParentNode
      pRange.StartNode.SourceNode.Remove()
      pRange.EndNode.SourceNode.Remove()
      If lStartNodeParent.ChildNodes.Count = 0 Then lStartNodeParent.Remove()
      If lEndNodeParent.ChildNodes.Count = 0 Then lEndNodeParent.Remove()
      RebuildDom()
    End Sub
    ''' <summary>
    ''' Returns the text of the first descendant of the first title element, or an empty string if
    ''' there is no title or it is empty.
    ''' </summary>
    Friend Function GetTitle() As String
      For Each lNode As HtmlAgilityPack.HtmlNode In Document.DocumentNode.Descendants
        If lNode.Name.ToLower() = "title" Then
          Return If(lNode.Descendants.FirstOrDefault()?.InnerText, String.Empty)
        End If
      Next
      Return String.Empty
    End Function
    ''' <summary>
    ''' Falls back to the whole document when there is no body element.
    ''' </summary>
    Friend Function GetBodyCode() As String
      For Each lNode As HtmlAgilityPack.HtmlNode In Document.DocumentNode.Descendants
        If lNode.Name.ToLower() = "body" Then
          Return (lNode.InnerHtml)
        End If
      Next
      Return GetHtmlCode()
    End Function
    ''' <summary>
    ''' Collects every place whose entire value matches the pattern, which is wrapped in ^ and $:
    ''' tagged pictures first, then text nodes, then attribute values. Because text nodes only match
    ''' as a whole, placeholders sharing a node with other text are found only after
    ''' IsolateTextNodes.
    ''' </summary>
    Friend Function FindContent(pPattern As String) As IEnumerable(Of DocumentContent)
      Dim lImage As Drawing.Image = Nothing
      Dim lStyle As CssStyle = Nothing
      Dim lContentList As New List(Of DocumentContent)
      Dim lWidth As Integer = Integer.MinValue
      Dim lHeight As Integer = Integer.MinValue
      For Each lImgElement As DocumentImgElement In RootElement.GetAllChildren(Of DocumentImgElement)()
        If RegularExpressionSupporter.Matches($"^{pPattern}$", lImgElement.GetAttribute("data-mdtag", "")) Then
          lImage = lImgElement.GetEmbeddedImage()
          lStyle = lImgElement.GetInlineStyle()
          ' The size for the replacement picture comes from the inline style, falling back to the
          ' embedded image's own size.
          With EvaluatePlaceholderPictureSize(lImage, lStyle.WidthProperty, lStyle.HeightProperty)
            lWidth = .Item1
            lHeight = .Item2
          End With
          lContentList.Add(New DocumentPicture(New DocumentPictureReference(lImgElement, lWidth, lHeight), lImage, lImgElement.GetAttribute("data-mdtag", "")))
        End If
      Next
      For Each lNode As DocumentTextNode In RootElement.GetAllChildren(Of DocumentTextNode)()
        If RegularExpressionSupporter.Matches($"^{pPattern}$", lNode.Text) Then lContentList.Add(New DocumentText(New DocumentTextReference(lNode), lNode.Text))
      Next
      For Each lNode As DocumentNode In RootElement.GetAllChildren(Of DocumentNode)()
        For Each lAttribute As HtmlAgilityPack.HtmlAttribute In lNode.SourceNode.Attributes
          ' data-mdtag is skipped because tagged pictures are already reported as DocumentPicture
          ' above.
          If lAttribute.Name <> "data-mdtag" AndAlso RegularExpressionSupporter.Matches($"^{pPattern}$", lAttribute.Value) Then lContentList.Add(New DocumentAttributeValue(New DocumentAttributeReference(lNode, lAttribute.Name), lAttribute.Value))
        Next
      Next
      Return lContentList
    End Function
    ''' <summary>
    ''' Writes a value into a container found by FindContent. The cases match the exact runtime
    ''' type, so a subclass of Data.DataTable, Data.Hyperlink or Data.Graphic goes to the fallback
    ''' branch. After the rebuild at the end the reference points into the discarded tree.
    ''' </summary>
    Friend Sub SetContainerContent(pReference As DocumentContentContainerReference, pValue As Object)
      Dim lLastImage As Data.Graphic = Nothing
      Dim lStyle As String = String.Empty
      Select Case pReference.GetType()
        Case GetType(DocumentTextReference)
          Select Case pValue?.GetType()
            Case GetType(Data.DataTable) : WriteTableContent(pReference, pValue)
            ' Url and display text are HTML-encoded before being placed in the anchor.
            Case GetType(Data.Hyperlink) : ReplaceContainer(pReference, "<a href='" & System.Net.WebUtility.HtmlEncode(DirectCast(pValue, Data.Hyperlink).Url) & "' target='_blank'>" & System.Net.WebUtility.HtmlEncode(DirectCast(pValue, Data.Hyperlink).EffectiveText) & "</a>")
            ' The text node stays in place and takes the HTML-encoded ToString of the value, or an
            ' empty string for Nothing, as its text.
            Case Else : DirectCast(pReference.Node.SourceNode, HtmlAgilityPack.HtmlTextNode).Text = System.Net.WebUtility.HtmlEncode(If(pValue Is Nothing, String.Empty, pValue.ToString))
          End Select
        Case GetType(DocumentAttributeReference)
          With DirectCast(pReference, DocumentAttributeReference)
            ' Nothing sets the attribute to an empty string; a Data.Graphic becomes a base64 image
            ' source.
            .Node.SourceNode.SetAttributeValue(.AttributeName, If(pValue Is Nothing, String.Empty, If(TypeOf (pValue) Is Data.Graphic, HtmlSupporter.ConvertToBase64ImageSource(DirectCast(pValue, Data.Graphic).Image), pValue.ToString())))
          End With
        Case GetType(DocumentPictureReference)
          If pValue IsNot Nothing AndAlso pValue.GetType = GetType(Data.Graphic) Then
            With DirectCast(pReference.Node, DocumentImgElement)
              lLastImage = DirectCast(pValue, Data.Graphic)
              .SetAttribute("src", HtmlSupporter.ConvertToBase64ImageSource(lLastImage.Image))
              .SetAttribute("width", lLastImage.IntendedWidth.ToString())
              .SetAttribute("height", lLastImage.IntendedHeight.ToString())
              ' The picture is re-tagged from the new image so later FindContent calls match
              ' against what is now shown.
              .SetAttribute("data-mdtag", Rendering.GdiPlus.GdiPlusRenderer.DecodeImageData(lLastImage.Image))
              With .GetInlineStyle
                ' Inline width and height are cleared so the width and height attributes set above
                ' decide the size.
                .WidthProperty = Nothing
                .HeightProperty = Nothing
                lStyle = .ToCssCode
              End With
              .SetAttribute("style", lStyle)
            End With
          Else
            ReplaceContainer(pReference, System.Net.WebUtility.HtmlEncode(If(pValue Is Nothing, String.Empty, pValue.ToString())))
          End If
      End Select
      RebuildDom()
    End Sub
    Friend Sub DeleteContainer(pReference As DocumentContentContainerReference)
      pReference.Node.SourceNode.Remove()
      RebuildDom()
    End Sub
    ''' <summary>
    ''' Splices new HTML over the node's exact character range in the current serialization and
    ''' re-parses. The node must come from the current tree, otherwise StartIndex and EndIndex refer
    ''' to different text.
    ''' </summary>
    Private Sub ReplaceContainer(pReference As DocumentContentContainerReference, pHtmlCode As String)
      Dim lHtmlCode As String = String.Empty
      Dim lBefore As String = String.Empty
      Dim lAfter As String = String.Empty
      lHtmlCode = GetHtmlCode()
      lBefore = lHtmlCode.Substring(0, pReference.Node.StartIndex)
      ' EndIndex is inclusive; when the node ends the document there is no trailing text.
      If pReference.Node.EndIndex + 1 < lHtmlCode.Length Then lAfter = lHtmlCode.Substring(pReference.Node.EndIndex + 1)
      SetHtmlCode(lBefore & pHtmlCode & lAfter)
    End Sub
    ''' <summary>
    ''' Renders the table as HTML and replaces the placeholder text node with it. The first pass
    ''' records cells covered by merges; the second writes only the remaining cells, with colspan or
    ''' rowspan. Example: a cell in row 0, column 1 merged horizontally with MergedCellCount 3 gets
    ''' colspan 3, and columns 2 and 3 of row 0 are skipped.
    ''' </summary>
    Private Sub WriteTableContent(pReference As DocumentTextReference, pTable As Data.DataTable)
      Dim lGraphic As Data.Graphic = Nothing
      Dim lRow As Data.DataTableRow = Nothing
      Dim lCell As Data.DataTableCell = Nothing
      Dim lColumn As Data.DataTableColumn = Nothing
      Dim lWidth As Integer = Integer.MinValue
      Dim lTable As String = String.Empty
      Dim lCellColumnSpan As Integer = 0
      Dim lCellRowSpan As Integer = 0
      Dim lStyle As CssStylePropertyCollection = Nothing
      ' Vertical skips are keyed by column and list row indexes; horizontal skips are keyed by row
      ' and list column indexes.
      Dim lVerticallySkippedCells As New Dictionary(Of Integer, List(Of Integer))
      Dim lHorizontallySkippedCells As New Dictionary(Of Integer, List(Of Integer))
      For lRowIndex As Integer = 0 To pTable.Rows.Count - 1
        lRow = pTable.Rows(lRowIndex)
        For lCellIndex As Integer = 0 To lRow.Cells.Count - 1
          lCell = lRow.Cells(lCellIndex)
          If lCell.MergeHorizontally Then
            If Not lHorizontallySkippedCells.ContainsKey(lRowIndex) Then lHorizontallySkippedCells.Add(lRowIndex, New List(Of Integer))
            For lMergedCellIndex As Integer = lCellIndex + 1 To lCellIndex + lCell.MergedCellCount - 1
              lHorizontallySkippedCells(lRowIndex).Add(lMergedCellIndex)
            Next
          End If
          If lCell.MergeVertically Then
            If Not lVerticallySkippedCells.ContainsKey(lCellIndex) Then lVerticallySkippedCells.Add(lCellIndex, New List(Of Integer))
            For lMergedCellIndex As Integer = lRowIndex + 1 To lRowIndex + lCell.MergedCellCount - 1
              lVerticallySkippedCells(lCellIndex).Add(lMergedCellIndex)
            Next
          End If
        Next
      Next
      With New System.Text.StringBuilder
        .Append("<table style='border-collapse:collapse;'>")
        For lRowIndex As Integer = 0 To pTable.Rows.Count - 1
          lRow = pTable.Rows(lRowIndex)
          .Append("<tr>")
          For lCellIndex As Integer = 0 To lRow.Cells.Count - 1
            If lVerticallySkippedCells.ContainsKey(lCellIndex) AndAlso lVerticallySkippedCells(lCellIndex).Contains(lRowIndex) Then Continue For
            If lHorizontallySkippedCells.ContainsKey(lRowIndex) AndAlso lHorizontallySkippedCells(lRowIndex).Contains(lCellIndex) Then Continue For
            lCell = lRow.Cells(lCellIndex)
            ' Columns are looked up by cell index, so no row may have more cells than the table
            ' has columns.
            lColumn = pTable.Columns(lCellIndex)
            ' MergedCellCount serves as the span in either direction, so a cell merged both ways
            ' spans the same number of rows and columns.
            If lCell.MergeHorizontally Then lCellColumnSpan = lCell.MergedCellCount Else lCellColumnSpan = 1
            If lCell.MergeVertically Then lCellRowSpan = lCell.MergedCellCount Else lCellRowSpan = 1
            lStyle = lCell.Style.GetCssStylePropertyCollection
            ' A spanning cell takes its alignment from the merged-cells setting, replacing the
            ' alignment in its own style.
            If lCellColumnSpan > 1 Then lStyle.AddReplacement(Of CssStyleTextAlignProperty)(CssStyleTextAlignProperty.FromHorizontalContentAlignment(lCell.HorizontallyMergedCellsContentAlignment))
            If lCellRowSpan > 1 Then lStyle.AddReplacement(Of CssStyleVerticalAlignProperty)(CssStyleVerticalAlignProperty.FromVerticalContentAlignment(lCell.VerticallyMergedCellsContentAlignment))
            Select Case lColumn.WidthType
              Case Data.DataTableColumnWidthType.PixelsFromExpression
                lWidth = lColumn.EvaluateWidthExpression()
                lStyle.Add(CssStyleWidthProperty.FromPixels(lWidth))
                ' min-width keeps the cell from being narrowed below the computed pixel width.
                lStyle.Add(CssStyleMinWidthProperty.FromPixels(lWidth))
              Case Data.DataTableColumnWidthType.PercentageFromExpression
                lStyle.Add(CssStyleWidthProperty.FromPercentage(lColumn.EvaluateWidthExpression))
            End Select
            Select Case lRow.HeightType
              Case Data.DataTableRowHeightType.PixelsFromExpression : lStyle.Add(CssStyleHeightProperty.FromPixels(lRow.EvaluateHeightExpression))
            End Select
            .Append("<td " & If(lCellColumnSpan > 1, "colspan='" & lCellColumnSpan.ToString() & "' ", String.Empty) & If(lCellRowSpan > 1, "rowspan='" & lCellRowSpan.ToString() & "' ", String.Empty) & "style='" & lStyle.ToCssDeclaration() & "'>")
            ' Indentation goes before the content for left or unset alignment and after it for
            ' right alignment; centred cells get none. Each level adds eight non-breaking spaces.
            If (Not lCell.Style.HorizontalContentAlignment.IsApplicable() OrElse lCell.Style.HorizontalContentAlignment.Value = Data.HorizontalContentAlignment.Left) Then
              For lIndentCounter As Integer = 1 To lCell.IndentLevel : .Append("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;") : Next
            End If
            Select Case lCell.ValueType
              Case Data.DataTableCellValueType.Hyperlink : .Append("<a href='" & System.Net.WebUtility.HtmlEncode(lCell.HyperlinkUrl) & "' style='" & lCell.Style.GetTextCssStylePropertyCollection.ToCssDeclaration() & "' target=_blank>" & System.Net.WebUtility.HtmlEncode(lCell.GetDisplayValue()) & "</a>")
              Case Data.DataTableCellValueType.Image : If Not lCell.Value Is Nothing Then .Append("<img src='" & HtmlSupporter.ConvertToBase64ImageSource(lCell.Value) & "'/>")
              Case Data.DataTableCellValueType.Graphic
                If Not lCell.Value Is Nothing Then
                  lGraphic = lCell.Value
                  ' Shown at the image size divided by ZoomFactor; Convert.ToInt32 rounds halves
                  ' to even, so a 301 px side at factor 2 becomes 150 px.
                  .Append("<img src='" & HtmlSupporter.ConvertToBase64ImageSource(lGraphic.Image) & "' style='width:" & Convert.ToInt32(lGraphic.Image.Width / lGraphic.ZoomFactor) & "px;height:" & Convert.ToInt32(lGraphic.Image.Height / lGraphic.ZoomFactor) & "px'/>")
                End If
              ' Plain values are HTML-encoded.
              Case Else : .Append(System.Net.WebUtility.HtmlEncode(lCell.GetDisplayValue()))
            End Select
            If (lCell.Style.HorizontalContentAlignment.IsApplicable() AndAlso lCell.Style.HorizontalContentAlignment.Value = Data.HorizontalContentAlignment.Right) Then
              For lIndentCounter As Integer = 1 To lCell.IndentLevel : .Append("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;") : Next
            End If
            .Append("</td>")
          Next
          .Append("</tr>")
        Next
        .Append("</table>")
        lTable = .ToString()
      End With
      ReplaceContainer(pReference, lTable)
    End Sub
    Protected Sub Dispose() Implements IDisposable.Dispose
      Close()
    End Sub
  End Class
End Namespace
