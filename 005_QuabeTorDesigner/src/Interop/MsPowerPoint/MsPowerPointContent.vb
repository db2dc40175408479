' Keeps a PowerPoint presentation that arrives as bytes open through a temporary file. Unlike the
' Excel and Word counterparts, it reuses a running PowerPoint instance when one exists, and it
' takes its window from the presentation rather than from the application. Close and GetBytes both
' rely on the application and presentation that the constructor set.
Imports QuabeTor.Designer.Interop.MsPowerPoint.Model
Imports QuabeTor.Interop
Imports QuabeTor.Designer.Io
Imports QuabeTor.Designer.Platform
Imports System.IO

Namespace Interop.MsPowerPoint

    Friend Class MsPowerPointContent

#Region "fields and properties"

        ' ReSharper disable once InconsistentNaming
        Private FilePath As String = String.Empty
        Private ReadOnly Property FileName As String
            Get
                Return Path.GetFileName(Me.FilePath)
            End Get
        End Property

        Friend ReadOnly Property HasUnsavedChanges As Boolean
            Get
                Return Me.Presentation.HasUnsavedChanges
            End Get
        End Property

        Private _Window As Windows.Win32Window = Nothing
        Friend ReadOnly Property Window As Windows.Win32Window
            Get
                Return Me._Window
            End Get
        End Property

        Private _Application As MsPowerPointApplication = Nothing
        Private ReadOnly Property Application As MsPowerPointApplication
            Get
                Return Me._Application
            End Get
        End Property

        Private _Presentation As MsPowerPointPresentation = Nothing
        Private ReadOnly Property Presentation As MsPowerPointPresentation
            Get
                Return Me._Presentation
            End Get
        End Property

#End Region

#Region "constructors"

        Friend Sub New(pContent As Byte(), pFileType As FileType)

            ' The temporary name gets the extension of pFileType, but the type is not kept.
            ' GetBytes therefore always uses the presentation extension for its copy.
            Me.FilePath = Path.Combine(Path.GetTempPath, Path.GetRandomFileName & IoSupporter.GetExtension(pFileType))

            'write content/template to disk
            File.WriteAllBytes(Me.FilePath, pContent)


            'get the running ppt application instance or create a new one
            Me._Application = DirectCast(MsPowerPointApplication.GetOrCreateInstance, MsPowerPointApplication)

            Me._Presentation = Me.Application.Presentations.Open(Me.FilePath)
            ' The window belongs to this presentation, not to the possibly shared application.
            Me._Window = Me.Presentation.Window
        End Sub

#End Region

#Region "internal functions"

        Friend Sub Close()

            Me.Presentation.Close()

            ' The application may hold presentations opened elsewhere, so it is quit only when
            ' closing this one leaves none open. For example, with 2 open, closing this one leaves
            ' 1, and PowerPoint keeps running.
            If Me.Application.Presentations.Count = 0 Then
                Me.Application.Close()
            End If

            ' The file is deleted only after the presentation has been closed.
            File.Delete(Me.FilePath)
        End Sub

        Friend Function GetBytes() As Byte()

            'save the file
            Dim fullName As String = String.Empty
            fullName = Path.Combine(Path.GetTempPath, Path.GetRandomFileName & IoSupporter.GetExtension(FileType.MicrosoftPowerPointPresentation))

            ' The copy under a new random temporary name supplies the returned bytes and is then
            ' deleted. Saving again to FilePath points the open presentation back at its own
            ' temporary file, so Close deletes the file the presentation is actually using.
            Me.Presentation.SaveAs(fullName)

            Me.Presentation.SaveAs(Me.FilePath)

            Dim bytes As Byte() = File.ReadAllBytes(fullName)

            File.Delete(fullName)

            Return bytes
        End Function

#End Region

    End Class

End Namespace
