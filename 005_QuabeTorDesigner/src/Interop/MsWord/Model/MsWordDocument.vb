' Wraps one open Word document: it reports unsaved state, saves, closes, and turns linked pictures
' into embedded ones. EmbedPictures walks the inline-shape collection, which is created on first
' access. For each linked picture it goes through that shape's LinkFormat to keep the picture in
' the document and break the link, and it leaves the shape's size as it was.
Imports QuabeTor.Designer.Platform

Namespace Interop.MsWord.Model

    Friend Class MsWordDocument : Inherits ComObject

#Region "fields and properties"

        ' ReSharper disable once InconsistentNaming
        Private m_InlineShapeCollection As MsWordInlineShapeCollection = Nothing

        Friend ReadOnly Property HasUnsavedChanges As Boolean
            Get
                ' Inverts Word's Saved flag, so a successful SaveAs makes this False.
                Return Not GetComProperty(Of Boolean)("Saved")
            End Get
        End Property

        Friend ReadOnly Property InlineShapes As MsWordInlineShapeCollection
            Get
                If Me.m_InlineShapeCollection Is Nothing Then
                    Me.m_InlineShapeCollection = New MsWordInlineShapeCollection(GetComProperty(Of Object)("InlineShapes"))
                    RegisterChildObject(Me.m_InlineShapeCollection)
                End If

                Return Me.m_InlineShapeCollection
            End Get
        End Property

#End Region

#Region "constructors"

        Friend Sub New(pProxyObject As Object)

            MyBase.New(pProxyObject, Nothing)

        End Sub

#End Region

#Region "internal functions"

        ''' <summary>
        ''' Closes the document and then releases its wrapper, so the object must not be used
        ''' afterwards.
        ''' </summary>
        Friend Sub Close()
            InvokeComMethod("Close")
            [Release]()
        End Sub

        Friend Sub SaveAs(pFilePath As String)

            InvokeComMethod("SaveAs", pFilePath)
        End Sub

        Friend Sub EmbedPictures()
            Dim width As Long = Long.MinValue
            Dim height As Long = Long.MinValue

            ' The For bound is evaluated once, so Count is read a single time. Indexes are
            ' zero-based, and Item converts them to Word's 1-based positions.
            For imagePos As Integer = 0 To Me.InlineShapes.Count - 1
                ' Each call builds and registers a new shape wrapper, even for a position reached
                ' before.
                Dim inlineShape = Me.InlineShapes.Item(imagePos)

                'embed linked pictures
                If inlineShape.Type = MsWordInlineShapeType.LinkedPicture Then

                    'store the original width and height
                    width = inlineShape.Width
                    ' Width and height are captured before Update and BreakLink and written back
                    ' afterwards, so the embedded picture keeps the size it had in the document.
                    height = inlineShape.Height


                    'embed the linked image
                    inlineShape.LinkFormat.SavePictureWithDocument = True
                    ' SavePictureWithDocument is set before Update and BreakLink, so the refreshed
                    ' picture data is stored in the document and stays there once the link is
                    ' removed.
                    inlineShape.LinkFormat.Update()

                    inlineShape.LinkFormat.BreakLink()

                    'restore the original width and height
                    inlineShape.Width = width
                    inlineShape.Height = height

                    ' Clearing the variable drops only this local reference; the wrapper stays
                    ' registered with the shape collection.
                    inlineShape = Nothing
                End If
            Next

        End Sub

#End Region

    End Class

End Namespace
