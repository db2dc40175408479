' Keeps an Excel workbook that arrives as bytes open in Excel by writing it to a temporary file.
' The constructor writes the file, creates a new MsExcelApplication, takes that application's
' window and opens the workbook. GetBytes saves a fresh copy of the workbook and returns that
' copy's bytes. Close shuts the workbook and the application, then removes the temporary file.
' Each member after the constructor relies on the application and workbook that the constructor
' set.
Imports QuabeTor.Designer.Interop.MsExcel.Model
Imports QuabeTor.Designer.Io
Imports QuabeTor.Designer.Platform
Imports QuabeTor.Interop
Imports System.IO

Namespace Interop.MsExcel

    Friend Class MsExcelContent

#Region "fields and properties"

        Private FilePath As String = String.Empty
        Private ReadOnly Property FileName As String
            Get
                Return Path.GetFileName(Me.FilePath)
            End Get
        End Property

        ''' <summary>
        ''' The constructor always overwrites this initializer with the passed type, and GetBytes
        ''' saves the workbook in that type.
        ''' </summary>
        Private ReadOnly _FileType As FileType = FileType.MicrosoftExcelWorkbook
        Private ReadOnly Property FileType As FileType
            Get
                Return Me._FileType
            End Get
        End Property

        Friend ReadOnly Property HasUnsavedChanges As Boolean
            Get
                Return Me.Workbook.HasUnsavedChanges
            End Get
        End Property

        Private _Window As Windows.Win32Window = Nothing
        Friend ReadOnly Property Window As Windows.Win32Window
            Get
                Return Me._Window
            End Get
        End Property

        Private _Application As MsExcelApplication = Nothing
        Private ReadOnly Property Application As MsExcelApplication
            Get
                Return Me._Application
            End Get
        End Property

        Private _Workbook As MsExcelWorkbook = Nothing
        Private ReadOnly Property Workbook As MsExcelWorkbook
            Get
                Return Me._Workbook
            End Get
        End Property

#End Region

#Region "constructors"

        Friend Sub New(pContent As Byte(), pFileType As FileType)

            ' The type's extension is appended to a random name in the temp folder; for example
            ' ab12cd34.x5y becomes ab12cd34.x5y.xlsx.
            Me.FilePath = Path.Combine(Path.GetTempPath, Path.GetRandomFileName & IoSupporter.GetExtension(pFileType))
            Me._FileType = pFileType

            ' The file is written before the Try, so a failed write leaves no application or file
            ' to clean up.
            File.WriteAllBytes(Me.FilePath, pContent)

            ' If creating the application or opening the workbook fails, an application that was
            ' already created is closed and the temporary file is deleted before the exception is
            ' rethrown, because the caller never receives an instance on which to call Close.
            Try
                Me._Application = New MsExcelApplication
                Me._Window = Me.Application.Window

                Me._Workbook = Me.Application.Workbooks.Open(Me.FilePath)
            Catch
                If Me.Application IsNot Nothing Then Me.Application.Close()
                File.Delete(Me.FilePath)
                Throw
            End Try
        End Sub

#End Region

#Region "internal functions"

        Friend Sub Close()

            ' The workbook and the application are closed before the file is deleted, because
            ' Excel can keep an open file in use.
            Me.Workbook.Close()
            Me.Application.Close()

            File.Delete(Me.FilePath)

            Return
        End Sub

        Friend Function GetBytes() As Byte()

            Dim fullName As String = String.Empty
            ' The copy goes to a new random temporary name with the same extension, so it never
            ' overwrites FilePath.
            fullName = Path.Combine(Path.GetTempPath, Path.GetRandomFileName & IoSupporter.GetExtension(Me.FileType))

            Me.Workbook.SaveAs(fullName, Me.FileType)
            ' SaveAs moves the open workbook to the file it saves to. Saving back to FilePath
            ' points the workbook at its own temporary file again, which lets the copy at fullName
            ' be read and deleted, and lets Close delete the right file.
            Me.Workbook.SaveAs(Me.FilePath, Me.FileType)

            Dim bytes As Byte() = File.ReadAllBytes(fullName)

            File.Delete(fullName)

            Return bytes
        End Function

#End Region

    End Class

End Namespace
