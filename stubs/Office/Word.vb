' Stand-in for Microsoft Word's automation objects (Office is not to be had here), created by
' their ProgId. A document is its .docx file, held open with the Open XML SDK; the window lists
' its paragraphs. Its inline pictures are listed, and a linked picture whose file is at hand is
' embedded when its link is broken; nothing else can be edited.
Imports DocumentFormat.OpenXml.Packaging
Imports Drawing = DocumentFormat.OpenXml.Drawing
Imports DocumentFormat.OpenXml.Drawing.Wordprocessing

Namespace Office

    <ComVisible(True), ProgId("Word.Application")>
    Public Class WordApplication

        Friend ReadOnly Window As New OfficeWindow("Word")
        Public Property Left As Integer

        Public ReadOnly Property Documents As WordDocuments
            Get
                Return New WordDocuments(Me)
            End Get
        End Property

        Public WriteOnly Property Visible As Boolean
            Set(value As Boolean)
                Me.Window.Visible = value
            End Set
        End Property

        Public Sub Quit()
            Me.Window.Dispose()
        End Sub

        ''' <summary>
        ''' Nothing is left unsaved, so SaveChanges has nothing to do.
        ''' </summary>
        Public Sub Quit(ByVal SaveChanges As Object)
            Me.Quit()
        End Sub

    End Class

    Public Class WordDocuments

        Private ReadOnly Application As WordApplication

        Friend Sub New(ByVal pApplication As WordApplication)
            Me.Application = pApplication
        End Sub

        Public Function Open(ByVal FileName As Object) As WordDocument
            Dim lDocument As New WordDocument(CStr(FileName))

            Me.Application.Window.ShowFile(CStr(FileName), lDocument.Package.MainDocumentPart.Document.Body.Elements(Of DocumentFormat.OpenXml.Wordprocessing.Paragraph)().Select(Function(q) q.InnerText))
            Return lDocument
        End Function

    End Class

    Public Class WordDocument

        Private ReadOnly Content As New MemoryStream()
        Friend ReadOnly Package As WordprocessingDocument
        Public Property Saved As Boolean = True

        Friend Sub New(ByVal pFilePath As String)
            Dim lBytes As Byte() = File.ReadAllBytes(pFilePath)

            Me.Content.Write(lBytes, 0, lBytes.Length)
            Me.Package = WordprocessingDocument.Open(Me.Content, True)
        End Sub

        Public ReadOnly Property InlineShapes As WordInlineShapes
            Get
                Return New WordInlineShapes(Me)
            End Get
        End Property

        Public Sub Close()
            Me.Package.Dispose()
        End Sub

        Public Sub SaveAs(ByVal FileName As Object)
            Me.Package.Save()
            File.WriteAllBytes(CStr(FileName), Me.Content.ToArray())
            Me.Saved = True
        End Sub

    End Class

    Public Class WordInlineShapes

        Private ReadOnly Document As WordDocument
        Private ReadOnly Items As List(Of Inline)

        Friend Sub New(ByVal pDocument As WordDocument)
            Me.Document = pDocument
            Me.Items = pDocument.Package.MainDocumentPart.Document.Descendants(Of Inline)().ToList()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Me.Items.Count
            End Get
        End Property

        ''' <summary>
        ''' One-based, as in Word.
        ''' </summary>
        Public Function Item(ByVal Index As Integer) As WordInlineShape
            Return New WordInlineShape(Me.Document, Me.Items(Index - 1))
        End Function

    End Class

    Public Class WordInlineShape

        Friend ReadOnly Document As WordDocument
        Private ReadOnly Shape As Inline

        Friend Sub New(ByVal pDocument As WordDocument, ByVal pShape As Inline)
            Me.Document = pDocument
            Me.Shape = pShape
        End Sub

        Friend ReadOnly Property Picture As Drawing.Blip
            Get
                Return Me.Shape.Descendants(Of Drawing.Blip)().FirstOrDefault()
            End Get
        End Property

        ''' <summary>
        ''' wdInlineShapeLinkedPicture (4) for a picture kept as a link, wdInlineShapePicture (3)
        ''' otherwise.
        ''' </summary>
        Public ReadOnly Property Type As Integer
            Get
                Return If(Me.Picture?.Link IsNot Nothing, 4, 3)
            End Get
        End Property

        ''' <summary>
        ''' In points; the file holds EMU, 12700 to the point.
        ''' </summary>
        Public Property Width As Single
            Get
                Return Me.Shape.Extent.Cx.Value / 12700.0F
            End Get
            Set(value As Single)
                Me.Shape.Extent.Cx = CLng(value * 12700)
            End Set
        End Property

        Public Property Height As Single
            Get
                Return Me.Shape.Extent.Cy.Value / 12700.0F
            End Get
            Set(value As Single)
                Me.Shape.Extent.Cy = CLng(value * 12700)
            End Set
        End Property

        Public ReadOnly Property LinkFormat As WordLinkFormat
            Get
                Return New WordLinkFormat(Me)
            End Get
        End Property

    End Class

    Public Class WordLinkFormat

        Private ReadOnly Shape As WordInlineShape

        Friend Sub New(ByVal pShape As WordInlineShape)
            Me.Shape = pShape
        End Sub

        Public Property SavePictureWithDocument As Boolean

        Public Sub Update()
        End Sub

        ''' <summary>
        ''' Takes the linked file into the document when SavePictureWithDocument is set and the
        ''' file is at hand; the picture then no longer refers to it.
        ''' </summary>
        Public Sub BreakLink()
            Dim lPart As MainDocumentPart = Me.Shape.Document.Package.MainDocumentPart
            Dim lPicture As Drawing.Blip = Me.Shape.Picture
            Dim lTarget As Uri = lPart.ExternalRelationships.Single(Function(q) q.Id = lPicture.Link.Value).Uri

            If Not Me.SavePictureWithDocument OrElse Not lTarget.IsAbsoluteUri OrElse Not File.Exists(lTarget.LocalPath) Then Return
            Dim lImage As ImagePart = lPart.AddImagePart("image/" & Path.GetExtension(lTarget.LocalPath).TrimStart("."c).ToLowerInvariant().Replace("jpg", "jpeg"))
            Using lStream As FileStream = File.OpenRead(lTarget.LocalPath)
                lImage.FeedData(lStream)
            End Using
            lPicture.Embed = lPart.GetIdOfPart(lImage)
            lPicture.Link = Nothing
            Me.Shape.Document.Saved = False
        End Sub

    End Class

End Namespace
