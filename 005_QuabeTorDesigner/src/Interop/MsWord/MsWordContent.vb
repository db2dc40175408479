' Keeps a Word document that arrives as bytes open in its own Word instance through a temporary
' file. The constructor writes the file, creates an MsWordApplication (which locates Word's window
' itself) and opens the document. GetBytes embeds pictures, saves a copy and returns that copy's
' bytes. Close shuts the document and Word, then deletes the file. If starting Word or opening the
' document fails, the constructor removes what it created before rethrowing.
Imports QuabeTor.Designer.Interop.MsWord.Model
Imports QuabeTor.Designer.Io
Imports QuabeTor.Designer.Platform.Windows
Imports QuabeTor.Interop
Imports System.IO

Namespace Interop.MsWord

    Friend Class MsWordContent

#Region "fields and properties"

        Private _FilePath As String = String.Empty
        Private Property FilePath As String
            Get
                Return Me._FilePath
            End Get
            Set(value As String)
                Me._FilePath = value
            End Set
        End Property

        ''' <summary>
        ''' The constructor always replaces this initializer with the passed type, which sets the
        ''' extension of the copy made by GetBytes.
        ''' </summary>
        Private ReadOnly _FileType As FileType = FileType.MicrosoftWordDocument
        Private ReadOnly Property FileType As FileType
            Get
                Return Me._FileType
            End Get
        End Property

        Friend ReadOnly Property HasUnsavedChanges As Boolean
            Get
                Return Me.Document.HasUnsavedChanges
            End Get
        End Property

        Private _Window As Win32Window = Nothing
        Friend ReadOnly Property Window As Win32Window
            Get
                Return Me._Window
            End Get
        End Property

        Private _Application As MsWordApplication = Nothing
        Private ReadOnly Property Application As MsWordApplication
            Get
                Return Me._Application
            End Get
        End Property

        Private _Document As MsWordDocument = Nothing
        Private ReadOnly Property Document As MsWordDocument
            Get
                Return Me._Document
            End Get
        End Property

        Friend Property BeforeDocumentSaveHandler As Action(Of MsWordDocument) = Nothing

#End Region

#Region "constructors"

        Friend Sub New(pContent As Byte(), pFileType As FileType)

            Me.FilePath = Path.Combine(Path.GetTempPath, Path.GetRandomFileName & IoSupporter.GetExtension(pFileType))
            Me._FileType = pFileType

            'write content/template to disk
            File.WriteAllBytes(Me.FilePath, pContent)

            ' If MsWordApplication cannot find Word's window, it quits Word itself and throws, so
            ' _Application stays Nothing. The check in Catch therefore closes Word only when
            ' Documents.Open fails after Word has started.
            Try
                'create a new word application instance
                Me._Application = New MsWordApplication

                Me._Window = Me.Application.Window

                Me._Document = Me.Application.Documents.Open(Me.FilePath)
            Catch
                If Me.Application IsNot Nothing Then Me.Application.Close()
                File.Delete(Me.FilePath)
                Throw
            End Try
        End Sub

#End Region

#Region "internal functions"

        Friend Sub Close()

            ' The document is closed before Word, and Word before the file is deleted, because
            ' Word keeps the opened file in use until then.
            Me.Document.Close()
            Me.Application.Close()

            File.Delete(Me.FilePath)

            Return
        End Sub

        Friend Function GetBytes() As Byte()

            Dim fullName As String = String.Empty
            ' The copy uses a new random temporary name with the kept type's extension, so it
            ' never collides with FilePath.
            fullName = Path.Combine(Path.GetTempPath, Path.GetRandomFileName & IoSupporter.GetExtension(Me.FileType))

            ' This runs before both saves, so the returned copy and the working file both include
            ' whatever it changed in the document.
            Me.Document.EmbedPictures()

            Me.Document.SaveAs(fullName)
            ' SaveAs moves the open document to the file it saves to. Saving back to FilePath
            ' points the document at its own temporary file again, so the copy at fullName can be
            ' read and deleted, and Close deletes the right file.
            Me.Document.SaveAs(Me.FilePath)

            Dim bytes As Byte() = File.ReadAllBytes(fullName)

            File.Delete(fullName)

            Return bytes
        End Function

#End Region

    End Class

End Namespace
