' Stand-in for Microsoft PowerPoint's automation objects (Office is not to be had here), created
' by their ProgId. A presentation is its .pptx file, read with the Open XML SDK, and has its own
' window, titled with the file name, that lists the text of its slides. Nothing can be edited in
' it, so SaveAs writes the file as it is.
Imports DocumentFormat.OpenXml.Packaging

Namespace Office

    <ComVisible(True), ProgId("PowerPoint.Application")>
    Public Class PowerPointApplication

        Public ReadOnly Property Presentations As New PowerPointPresentations()

        Public Sub Quit()
            For Each lPresentation As PowerPointPresentation In Me.Presentations.Items.ToList()
                lPresentation.Close()
            Next
        End Sub

    End Class

    Public Class PowerPointPresentations

        Friend ReadOnly Items As New List(Of PowerPointPresentation)

        Public ReadOnly Property Count As Integer
            Get
                Return Me.Items.Count
            End Get
        End Property

        Public Function Open(ByVal FileName As String) As PowerPointPresentation
            Dim lPresentation As New PowerPointPresentation(Me, FileName)

            Me.Items.Add(lPresentation)
            Return lPresentation
        End Function

    End Class

    Public Class PowerPointPresentation

        Private ReadOnly Presentations As PowerPointPresentations
        Private ReadOnly Window As New OfficeWindow("PowerPoint")
        Public ReadOnly Property FullName As String
        Public Property Saved As Boolean = True

        Friend Sub New(ByVal pPresentations As PowerPointPresentations, ByVal pFilePath As String)
            Me.Presentations = pPresentations
            Me._FullName = Path.GetFullPath(pFilePath)
            Using lDocument As PresentationDocument = PresentationDocument.Open(Me.FullName, False)
                Dim lPart As PresentationPart = lDocument.PresentationPart

                Me.Window.ShowFile(Me.FullName, lPart.Presentation.Descendants(Of DocumentFormat.OpenXml.Presentation.SlideId)().Select(Function(q, i) String.Format("{0}: {1}", i + 1, String.Join(" ", CType(lPart.GetPartById(q.RelationshipId), SlidePart).Slide.Descendants(Of DocumentFormat.OpenXml.Drawing.Text)().Select(Function(t) t.Text)))).ToList())
            End Using
            Me.Window.Show()
        End Sub

        Public Sub Close()
            Me.Presentations.Items.Remove(Me)
            Me.Window.Dispose()
        End Sub

        Public Sub SaveAs(ByVal FileName As String)
            Dim lFilePath As String = Path.GetFullPath(FileName)

            If lFilePath <> Me.FullName Then File.Copy(Me.FullName, lFilePath, True)
            Me._FullName = lFilePath
        End Sub

    End Class

End Namespace
