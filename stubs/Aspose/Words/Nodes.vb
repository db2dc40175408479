' Stand-in for the paid word-processing library (namespace Aspose.Words): the node tree the server
' walks and edits. Every node is a view on an element of the document's Open XML tree
' (DocumentFormat.OpenXml), so edits go straight into the .docx that is saved.
' One section per document: the body and its final section properties.
Imports DocumentFormat.OpenXml
Imports W = DocumentFormat.OpenXml.Wordprocessing

Namespace Aspose.Words

  Public Enum NodeType
    Any
    Document
    Section
    Body
    HeaderFooter
    Table
    Row
    Cell
    Paragraph
    BookmarkStart
    BookmarkEnd
    FieldStart
    FieldSeparator
    FieldEnd
    Run
    Shape
    Comment
  End Enum

  Public Enum StoryType
    None
    MainText
    Comments
    Footnotes
    Endnotes
    PrimaryHeader
    PrimaryFooter
  End Enum

  Public MustInherit Class Node
    Friend El As OpenXmlElement
    Friend Doc As Document
    Public Property CustomNodeId As Integer

    Public MustOverride ReadOnly Property NodeType As NodeType

    Public ReadOnly Property Document As Document
      Get
        Return Me.Doc
      End Get
    End Property

    Public Overridable ReadOnly Property ParentNode As CompositeNode
      Get
        If Me.El Is Nothing Then Return Nothing
        Dim lParent As OpenXmlElement = Me.El.Parent
        Do While lParent IsNot Nothing
          If TypeOf lParent Is W.Body Then Return Me.Doc.FirstSection.Body
          If Tree.IsContainer(lParent) Then Return CType(Me.Doc.Wrap(lParent), CompositeNode)
          lParent = lParent.Parent
        Loop
        Return Nothing
      End Get
    End Property

    Private Function Siblings() As List(Of Node)
      Dim lParent As CompositeNode = Me.ParentNode
      If lParent Is Nothing Then Return New List(Of Node) From {Me}
      Return lParent.ChildList
    End Function

    Public ReadOnly Property NextSibling As Node
      Get
        Dim lSiblings As List(Of Node) = Me.Siblings
        Dim lIndex As Integer = lSiblings.IndexOf(Me)
        Return If(lIndex >= 0 AndAlso lIndex < lSiblings.Count - 1, lSiblings(lIndex + 1), Nothing)
      End Get
    End Property

    Public ReadOnly Property PreviousSibling As Node
      Get
        Dim lSiblings As List(Of Node) = Me.Siblings
        Dim lIndex As Integer = lSiblings.IndexOf(Me)
        Return If(lIndex > 0, lSiblings(lIndex - 1), Nothing)
      End Get
    End Property

    Public Overridable Sub Remove()
      If Me.El IsNot Nothing AndAlso Me.El.Parent IsNot Nothing Then Me.El.Remove()
    End Sub

    ''' <summary>A copy of this node (with its children when pIsCloneChildren), not yet in the tree.</summary>
    Public Function Clone(pIsCloneChildren As Boolean) As Node
      Dim lCopy As OpenXmlElement = If(pIsCloneChildren, Me.El.CloneNode(True), Me.El.CloneNode(False))
      Return Me.Doc.Wrap(lCopy)
    End Function

    Public Function GetAncestor(pType As NodeType) As CompositeNode
      Dim lCurrent As CompositeNode = Me.ParentNode
      Do While lCurrent IsNot Nothing
        If lCurrent.NodeType = pType Then Return lCurrent
        lCurrent = lCurrent.ParentNode
      Loop
      Return Nothing
    End Function

    ''' <summary>The next node in document order (depth first) below pRootNode.</summary>
    Public Function NextPreOrder(pRootNode As Node) As Node
      If TypeOf Me Is CompositeNode AndAlso CType(Me, CompositeNode).HasChildNodes Then Return CType(Me, CompositeNode).FirstChild
      Dim lCurrent As Node = Me
      Do While lCurrent IsNot Nothing AndAlso lCurrent IsNot pRootNode
        Dim lNext As Node = lCurrent.NextSibling
        If lNext IsNot Nothing Then Return lNext
        lCurrent = lCurrent.ParentNode
      Loop
      Return Nothing
    End Function

    ''' <summary>The text of the node, paragraphs ended by a carriage return.</summary>
    Public Overridable Function GetText() As String
      Return String.Empty
    End Function

    Public ReadOnly Property ParentParagraph As Paragraph
      Get
        Return TryCast(Me.GetAncestor(NodeType.Paragraph), Paragraph)
      End Get
    End Property
  End Class

  ''' <summary>Nodes that sit inside a paragraph.</summary>
  Public MustInherit Class Inline
    Inherits Node
  End Class

  Public Class NodeCollection
    Implements IEnumerable(Of Node)
    Private ReadOnly Items As List(Of Node)
    Friend Sub New(pItems As List(Of Node))
      Me.Items = pItems
    End Sub
    Public ReadOnly Property Count As Integer
      Get
        Return Me.Items.Count
      End Get
    End Property
    Default Public ReadOnly Property Item(pIndex As Integer) As Node
      Get
        Return Me.Items(pIndex)
      End Get
    End Property
    Public Function IndexOf(pNode As Node) As Integer
      Return Me.Items.IndexOf(pNode)
    End Function
    Public Function Contains(pNode As Node) As Boolean
      Return Me.Items.Contains(pNode)
    End Function
    Public Function ToArray() As Node()
      Return Me.Items.ToArray
    End Function
    Public Function GetEnumerator() As IEnumerator(Of Node) Implements IEnumerable(Of Node).GetEnumerator
      Return Me.Items.ToList.GetEnumerator
    End Function
    Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
      Return Me.GetEnumerator
    End Function
  End Class

  Public MustInherit Class CompositeNode
    Inherits Node
    Implements IEnumerable(Of Node)

    ''' <summary>The element whose descendants are this node's children.</summary>
    Friend Overridable ReadOnly Property ChildHost As OpenXmlElement
      Get
        Return Me.El
      End Get
    End Property

    Friend Overridable Function ChildList() As List(Of Node)
      Dim lList As New List(Of Node)
      If Me.ChildHost IsNot Nothing Then Tree.CollectChildren(Me.Doc, Me.ChildHost, lList)
      Return lList
    End Function

    Public Function GetChildNodes(pType As NodeType, pIsDeep As Boolean) As NodeCollection
      Dim lList As New List(Of Node)
      For Each lChild As Node In Me.ChildList
        If pType = NodeType.Any OrElse lChild.NodeType = pType Then lList.Add(lChild)
        If pIsDeep AndAlso TypeOf lChild Is CompositeNode Then lList.AddRange(CType(lChild, CompositeNode).GetChildNodes(pType, True))
      Next
      Return New NodeCollection(lList)
    End Function

    Public ReadOnly Property Count As Integer
      Get
        Return Me.ChildList.Count
      End Get
    End Property

    Public ReadOnly Property HasChildNodes As Boolean
      Get
        Return Me.Count > 0
      End Get
    End Property

    Public ReadOnly Property FirstChild As Node
      Get
        Return Me.ChildList.FirstOrDefault
      End Get
    End Property

    Public ReadOnly Property LastChild As Node
      Get
        Return Me.ChildList.LastOrDefault
      End Get
    End Property

    Public Overridable Function AppendChild(pNode As Node) As Node
      Dim lHost As OpenXmlElement = Me.ChildHost
      If pNode.El.Parent IsNot Nothing Then pNode.El.Remove()
      Dim lLast As OpenXmlElement = Tree.AppendAnchor(lHost)
      If lLast Is Nothing Then
        lHost.AppendChild(pNode.El)
      Else
        lLast.InsertBeforeSelf(pNode.El)
      End If
      Return pNode
    End Function

    Public Function InsertBefore(pNewNode As Node, pReferenceNode As Node) As Node
      If pReferenceNode Is Nothing Then Return Me.AppendChild(pNewNode)
      If pNewNode.El.Parent IsNot Nothing Then pNewNode.El.Remove()
      pReferenceNode.El.InsertBeforeSelf(pNewNode.El)
      Return pNewNode
    End Function

    Public Function InsertAfter(pNewNode As Node, pReferenceNode As Node) As Node
      If pReferenceNode Is Nothing Then
        Dim lFirst As Node = Me.FirstChild
        If lFirst Is Nothing Then Return Me.AppendChild(pNewNode)
        Return Me.InsertBefore(pNewNode, lFirst)
      End If
      If pNewNode.El.Parent IsNot Nothing Then pNewNode.El.Remove()
      pReferenceNode.El.InsertAfterSelf(pNewNode.El)
      Return pNewNode
    End Function

    Public Sub RemoveAllChildren()
      For Each lChild As Node In Me.ChildList
        lChild.Remove()
      Next
    End Sub

    Public Overrides Function GetText() As String
      Return String.Concat(Me.ChildList.Select(Function(c) c.GetText))
    End Function

    Public Function GetEnumerator() As IEnumerator(Of Node) Implements IEnumerable(Of Node).GetEnumerator
      Return Me.ChildList.GetEnumerator
    End Function

    Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
      Return Me.GetEnumerator
    End Function
  End Class

  Public MustInherit Class Story
    Inherits CompositeNode
    Public MustOverride ReadOnly Property StoryType As StoryType
  End Class

  ''' <summary>The main text of the (single) section.</summary>
  Public Class Body
    Inherits Story
    Friend Sub New(pDocument As Document, pBody As W.Body)
      Me.Doc = pDocument
      Me.El = pBody
    End Sub
    Public Overrides ReadOnly Property NodeType As NodeType
      Get
        Return NodeType.Body
      End Get
    End Property
    Public Overrides ReadOnly Property StoryType As StoryType
      Get
        Return StoryType.MainText
      End Get
    End Property
    Public Overrides ReadOnly Property ParentNode As CompositeNode
      Get
        Return Me.Doc.FirstSection
      End Get
    End Property
    Public Overrides Sub Remove()
      Me.RemoveAllChildren()
    End Sub
    Public ReadOnly Property Paragraphs As List(Of Paragraph)
      Get
        Return Me.ChildList.OfType(Of Paragraph).ToList
      End Get
    End Property
  End Class

  Public Class Section
    Inherits CompositeNode
    Private ReadOnly _Body As Body
    Friend Sub New(pDocument As Document, pBody As W.Body)
      Me.Doc = pDocument
      Me.El = Nothing
      Me._Body = New Body(pDocument, pBody)
      Me.PageSetup = New PageSetup(pDocument)
    End Sub
    Public Overrides ReadOnly Property NodeType As NodeType
      Get
        Return NodeType.Section
      End Get
    End Property
    Public ReadOnly Property Body As Body
      Get
        Return Me._Body
      End Get
    End Property
    Public ReadOnly Property PageSetup As PageSetup
    Public Overrides ReadOnly Property ParentNode As CompositeNode
      Get
        Return Me.Doc
      End Get
    End Property
    Friend Overrides Function ChildList() As List(Of Node)
      Return New List(Of Node) From {Me._Body}
    End Function
    Public Overrides Function AppendChild(pNode As Node) As Node
      Return Me._Body.AppendChild(pNode)
    End Function
    ''' <summary>The one section stands for the whole body: removing it empties the body.</summary>
    Public Overrides Sub Remove()
      Me._Body.RemoveAllChildren()
    End Sub
  End Class

  Public Class SectionCollection
    Implements IEnumerable(Of Section)
    Private ReadOnly Doc As Document
    Friend Sub New(pDocument As Document)
      Me.Doc = pDocument
    End Sub
    Public ReadOnly Property Count As Integer
      Get
        Return 1
      End Get
    End Property
    Default Public ReadOnly Property Item(pIndex As Integer) As Section
      Get
        If pIndex <> 0 Then Throw New ArgumentOutOfRangeException("index", "This replacement holds one section per document.")
        Return Me.Doc.FirstSection
      End Get
    End Property
    Public Function GetEnumerator() As IEnumerator(Of Section) Implements IEnumerable(Of Section).GetEnumerator
      Return New List(Of Section) From {Me.Doc.FirstSection}.GetEnumerator
    End Function
    Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
      Return Me.GetEnumerator
    End Function
  End Class

  Public Class Paragraph
    Inherits CompositeNode
    Friend Sub New(pDocument As Document, pElement As W.Paragraph)
      Me.Doc = pDocument
      Me.El = pElement
    End Sub
    Public Sub New(pDocument As Document)
      Me.New(pDocument, New W.Paragraph)
      pDocument.Register(Me)
    End Sub
    Public Overrides ReadOnly Property NodeType As NodeType
      Get
        Return NodeType.Paragraph
      End Get
    End Property
    Friend ReadOnly Property P As W.Paragraph
      Get
        Return CType(Me.El, W.Paragraph)
      End Get
    End Property
    Public ReadOnly Property ParagraphFormat As ParagraphFormat
      Get
        Return New ParagraphFormat(Function() Tree.EnsurePPr(Me.P))
      End Get
    End Property
    ''' <summary>The format of the paragraph mark.</summary>
    Public ReadOnly Property ParagraphBreakFont As Font
      Get
        Return New Font(Function()
                          Dim lPPr As W.ParagraphProperties = Tree.EnsurePPr(Me.P)
                          If lPPr.ParagraphMarkRunProperties Is Nothing Then lPPr.ParagraphMarkRunProperties = New W.ParagraphMarkRunProperties
                          Return lPPr.ParagraphMarkRunProperties
                        End Function)
      End Get
    End Property
    Public ReadOnly Property ParentSection As Section
      Get
        Return Me.Doc.FirstSection
      End Get
    End Property
    Public ReadOnly Property Runs As List(Of Run)
      Get
        Return Me.ChildList.OfType(Of Run).ToList
      End Get
    End Property
    Public Overrides Function GetText() As String
      Return MyBase.GetText() & vbCr
    End Function
  End Class

  Public Class Run
    Inherits Inline
    Friend Sub New(pDocument As Document, pElement As W.Run)
      Me.Doc = pDocument
      Me.El = pElement
    End Sub
    Public Sub New(pDocument As Document, pText As String)
      Me.New(pDocument, New W.Run)
      pDocument.Register(Me)
      Me.Text = pText
    End Sub
    Public Sub New(pDocument As Document)
      Me.New(pDocument, String.Empty)
    End Sub
    Public Overrides ReadOnly Property NodeType As NodeType
      Get
        Return NodeType.Run
      End Get
    End Property
    Public ReadOnly Property Font As Font
      Get
        Return New Font(Function() Tree.EnsureRPr(CType(Me.El, W.Run)))
      End Get
    End Property
    ''' <summary>The run's text: tabs as tab characters, line breaks as vertical tabs.</summary>
    Public Property Text As String
      Get
        Return Tree.RunText(Me.El)
      End Get
      Set(value As String)
        Tree.SetRunText(CType(Me.El, W.Run), If(value, String.Empty))
      End Set
    End Property
    Public Overrides Function GetText() As String
      Return Me.Text
    End Function
  End Class

  Public Class BookmarkStart
    Inherits Inline
    Friend Sub New(pDocument As Document, pElement As W.BookmarkStart)
      Me.Doc = pDocument
      Me.El = pElement
    End Sub
    Public Overrides ReadOnly Property NodeType As NodeType
      Get
        Return NodeType.BookmarkStart
      End Get
    End Property
    Public ReadOnly Property Name As String
      Get
        Return If(CType(Me.El, W.BookmarkStart).Name?.Value, String.Empty)
      End Get
    End Property
  End Class

  Public Class BookmarkEnd
    Inherits Inline
    Friend Sub New(pDocument As Document, pElement As W.BookmarkEnd)
      Me.Doc = pDocument
      Me.El = pElement
    End Sub
    Public Overrides ReadOnly Property NodeType As NodeType
      Get
        Return NodeType.BookmarkEnd
      End Get
    End Property
    ''' <summary>The name of the bookmark this end closes (found through the start with the same id).</summary>
    Public ReadOnly Property Name As String
      Get
        Dim lId As String = CType(Me.El, W.BookmarkEnd).Id?.Value
        Dim lStart As W.BookmarkStart = Me.Doc.MainDocument.Descendants(Of W.BookmarkStart).FirstOrDefault(Function(b) b.Id?.Value = lId)
        Return If(lStart?.Name?.Value, String.Empty)
      End Get
    End Property
  End Class

  Public Class Table
    Inherits CompositeNode
    Friend Sub New(pDocument As Document, pElement As W.Table)
      Me.Doc = pDocument
      Me.El = pElement
    End Sub
    Public Overrides ReadOnly Property NodeType As NodeType
      Get
        Return NodeType.Table
      End Get
    End Property
    Friend ReadOnly Property T As W.Table
      Get
        Return CType(Me.El, W.Table)
      End Get
    End Property
    Public ReadOnly Property Rows As Aspose.Words.Tables.RowCollection
      Get
        Return New Aspose.Words.Tables.RowCollection(Me)
      End Get
    End Property
    Public ReadOnly Property FirstRow As Aspose.Words.Tables.Row
      Get
        Return Me.Rows.FirstOrDefault
      End Get
    End Property
    Public ReadOnly Property LastRow As Aspose.Words.Tables.Row
      Get
        Return Me.Rows.LastOrDefault
      End Get
    End Property
    Private Function Properties() As W.TableProperties
      Dim lProperties As W.TableProperties = Me.T.GetFirstChild(Of W.TableProperties)
      If lProperties Is Nothing Then lProperties = Me.T.PrependChild(New W.TableProperties)
      Return lProperties
    End Function
    Public Property Alignment As Aspose.Words.Tables.TableAlignment
      Get
        Dim lJc As W.TableJustification = Me.Properties.TableJustification
        If lJc Is Nothing Then Return Aspose.Words.Tables.TableAlignment.Left
        If lJc.Val.Value = W.TableRowAlignmentValues.Center Then Return Aspose.Words.Tables.TableAlignment.Center
        If lJc.Val.Value = W.TableRowAlignmentValues.Right Then Return Aspose.Words.Tables.TableAlignment.Right
        Return Aspose.Words.Tables.TableAlignment.Left
      End Get
      Set(value As Aspose.Words.Tables.TableAlignment)
        Me.Properties.TableJustification = New W.TableJustification With {.Val = If(value = Aspose.Words.Tables.TableAlignment.Center, W.TableRowAlignmentValues.Center, If(value = Aspose.Words.Tables.TableAlignment.Right, W.TableRowAlignmentValues.Right, W.TableRowAlignmentValues.Left))}
      End Set
    End Property
    Public Property PreferredWidth As Aspose.Words.Tables.PreferredWidth
      Get
        Return Aspose.Words.Tables.PreferredWidth.FromXml(Me.Properties.TableWidth?.Type?.Value, Me.Properties.TableWidth?.Width?.Value)
      End Get
      Set(value As Aspose.Words.Tables.PreferredWidth)
        Me.Properties.TableWidth = New W.TableWidth With {.Type = value.XmlType, .Width = value.XmlWidth}
      End Set
    End Property
    Public Sub AutoFit(pBehavior As Aspose.Words.Tables.AutoFitBehavior)
      Select Case pBehavior
        Case Aspose.Words.Tables.AutoFitBehavior.AutoFitToWindow
          Me.PreferredWidth = Aspose.Words.Tables.PreferredWidth.FromPercent(100)
          Me.Properties.TableLayout = New W.TableLayout With {.Type = W.TableLayoutValues.Autofit}
        Case Aspose.Words.Tables.AutoFitBehavior.AutoFitToContents
          Me.PreferredWidth = Aspose.Words.Tables.PreferredWidth.Auto
          Me.Properties.TableLayout = New W.TableLayout With {.Type = W.TableLayoutValues.Autofit}
        Case Else
          Me.Properties.TableLayout = New W.TableLayout With {.Type = W.TableLayoutValues.Fixed}
      End Select
    End Sub
    Public Overrides Sub Remove()
      Dim lParent As OpenXmlElement = Me.El.Parent
      MyBase.Remove()
      ' A table cell must end with a paragraph.
      If TypeOf lParent Is W.TableCell AndAlso Not lParent.Elements(Of W.Paragraph).Any Then lParent.AppendChild(New W.Paragraph)
    End Sub
  End Class

  ''' <summary>Maps Open XML elements to nodes and walks the tree.</summary>
  Friend Class Tree

    Friend Shared Function IsContainer(pElement As OpenXmlElement) As Boolean
      Return TypeOf pElement Is W.Paragraph OrElse TypeOf pElement Is W.Table OrElse TypeOf pElement Is W.TableRow OrElse TypeOf pElement Is W.TableCell OrElse TypeOf pElement Is W.Body
    End Function

    ''' <summary>Elements whose children are seen as if they stood in the parent.</summary>
    Private Shared Function IsTransparent(pElement As OpenXmlElement) As Boolean
      Return TypeOf pElement Is W.SdtBlock OrElse TypeOf pElement Is W.SdtContentBlock OrElse TypeOf pElement Is W.SdtRun OrElse TypeOf pElement Is W.SdtContentRun OrElse
        TypeOf pElement Is W.SdtRow OrElse TypeOf pElement Is W.SdtContentRow OrElse TypeOf pElement Is W.SdtCell OrElse TypeOf pElement Is W.SdtContentCell OrElse
        TypeOf pElement Is W.Hyperlink OrElse TypeOf pElement Is W.InsertedRun OrElse TypeOf pElement Is W.SimpleField OrElse TypeOf pElement Is W.CustomXmlRun OrElse TypeOf pElement Is W.CustomXmlBlock
    End Function

    Friend Shared Sub CollectChildren(pDocument As Document, pHost As OpenXmlElement, pList As List(Of Node))
      For Each lChild As OpenXmlElement In pHost.ChildElements
        If IsTransparent(lChild) Then
          CollectChildren(pDocument, lChild, pList)
        ElseIf IsNodeElement(lChild) Then
          pList.Add(pDocument.Wrap(lChild))
        End If
      Next
    End Sub

    Friend Shared Function IsNodeElement(pElement As OpenXmlElement) As Boolean
      Return TypeOf pElement Is W.Paragraph OrElse TypeOf pElement Is W.Table OrElse TypeOf pElement Is W.TableRow OrElse TypeOf pElement Is W.TableCell OrElse
        TypeOf pElement Is W.Run OrElse TypeOf pElement Is W.BookmarkStart OrElse TypeOf pElement Is W.BookmarkEnd
    End Function

    ''' <summary>The element new children go before (a section's properties), or Nothing to append.</summary>
    Friend Shared Function AppendAnchor(pHost As OpenXmlElement) As OpenXmlElement
      If TypeOf pHost Is W.Body Then Return pHost.Elements(Of W.SectionProperties).LastOrDefault
      Return Nothing
    End Function

    Friend Shared Function MakeNode(pDocument As Document, pElement As OpenXmlElement) As Node
      If TypeOf pElement Is W.Paragraph Then Return New Paragraph(pDocument, CType(pElement, W.Paragraph))
      If TypeOf pElement Is W.Table Then Return New Table(pDocument, CType(pElement, W.Table))
      If TypeOf pElement Is W.TableRow Then Return New Aspose.Words.Tables.Row(pDocument, CType(pElement, W.TableRow))
      If TypeOf pElement Is W.TableCell Then Return New Aspose.Words.Tables.Cell(pDocument, CType(pElement, W.TableCell))
      If TypeOf pElement Is W.BookmarkStart Then Return New BookmarkStart(pDocument, CType(pElement, W.BookmarkStart))
      If TypeOf pElement Is W.BookmarkEnd Then Return New BookmarkEnd(pDocument, CType(pElement, W.BookmarkEnd))
      If TypeOf pElement Is W.Run Then
        Dim lRun As W.Run = CType(pElement, W.Run)
        Dim lFieldChar As W.FieldChar = lRun.GetFirstChild(Of W.FieldChar)
        If lFieldChar IsNot Nothing Then
          Select Case lFieldChar.FieldCharType.Value
            Case W.FieldCharValues.Begin : Return New Aspose.Words.Fields.FieldStart(pDocument, lRun)
            Case W.FieldCharValues.Separate : Return New Aspose.Words.Fields.FieldSeparator(pDocument, lRun)
            Case Else : Return New Aspose.Words.Fields.FieldEnd(pDocument, lRun)
          End Select
        End If
        If lRun.GetFirstChild(Of W.Drawing) IsNot Nothing OrElse lRun.GetFirstChild(Of W.Picture) IsNot Nothing Then Return New Aspose.Words.Drawing.Shape(pDocument, lRun)
        Return New Run(pDocument, lRun)
      End If
      Throw New InvalidOperationException("No node stands for element " & pElement.LocalName & ".")
    End Function

    Friend Shared Function EnsurePPr(pParagraph As W.Paragraph) As W.ParagraphProperties
      If pParagraph.ParagraphProperties Is Nothing Then pParagraph.ParagraphProperties = New W.ParagraphProperties
      Return pParagraph.ParagraphProperties
    End Function

    Friend Shared Function EnsureRPr(pRun As W.Run) As W.RunProperties
      If pRun.RunProperties Is Nothing Then pRun.RunProperties = New W.RunProperties
      Return pRun.RunProperties
    End Function

    Friend Shared Function RunText(pRun As OpenXmlElement) As String
      Dim lText As New System.Text.StringBuilder
      For Each lChild As OpenXmlElement In pRun.ChildElements
        If TypeOf lChild Is W.Text Then
          lText.Append(lChild.InnerText)
        ElseIf TypeOf lChild Is W.FieldCode Then
          lText.Append(lChild.InnerText)
        ElseIf TypeOf lChild Is W.TabChar Then
          lText.Append(vbTab)
        ElseIf TypeOf lChild Is W.Break OrElse TypeOf lChild Is W.CarriageReturn Then
          lText.Append(ChrW(11))
        End If
      Next
      Return lText.ToString
    End Function

    ''' <summary>Writes text into a run: tabs and line breaks (vertical tab, CR or LF) become their own elements.</summary>
    Friend Shared Sub SetRunText(pRun As W.Run, pText As String)
      Dim lIsCode As Boolean = pRun.GetFirstChild(Of W.FieldCode) IsNot Nothing
      For Each lChild As OpenXmlElement In pRun.ChildElements.ToList
        If TypeOf lChild Is W.Text OrElse TypeOf lChild Is W.FieldCode OrElse TypeOf lChild Is W.TabChar OrElse TypeOf lChild Is W.Break OrElse TypeOf lChild Is W.CarriageReturn Then lChild.Remove()
      Next
      If lIsCode Then
        pRun.AppendChild(New W.FieldCode(pText) With {.Space = SpaceProcessingModeValues.Preserve})
        Return
      End If
      Dim lPart As New System.Text.StringBuilder
      Dim lFlush As Action = Sub()
                               If lPart.Length > 0 Then pRun.AppendChild(New W.Text(lPart.ToString) With {.Space = SpaceProcessingModeValues.Preserve})
                               lPart.Clear()
                             End Sub
      Dim lText As String = pText.Replace(vbCrLf, vbLf)
      For Each lChar As Char In lText
        Select Case lChar
          Case ControlChars.Tab
            lFlush()
            pRun.AppendChild(New W.TabChar)
          Case ChrW(11), ControlChars.Cr, ControlChars.Lf
            lFlush()
            pRun.AppendChild(New W.Break)
          Case Else
            lPart.Append(lChar)
        End Select
      Next
      lFlush()
    End Sub

  End Class

End Namespace
