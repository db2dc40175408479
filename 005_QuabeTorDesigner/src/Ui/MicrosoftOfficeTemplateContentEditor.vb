' Hosts an embedded Office editor for a report template's binary content. LoadContent picks the
' Word, Excel or PowerPoint control from the report's runtime type. It writes the template bytes
' to a uniquely named temporary file, adjusts that file, and opens its bytes in the chosen
' control, which becomes the Editor that SaveContent, HasUnsavedChanges and Shutdown work through.
' SaveContent copies the editor's bytes back into the template, and Shutdown closes the editor and
' removes the temporary file. Loading and saving both run under the data context lock.
Imports System.IO
Imports QuabeTor.Designer.Data
Imports QuabeTor.Designer.Interop
Imports QuabeTor.Designer.Io
Imports QuabeTor.Designer.Runtime
Imports QuabeTor.Interop

Namespace Ui
Friend Class MicrosoftOfficeTemplateContentEditor
    Inherits ContentEditor

#Region "Instance Properties"
    ''' <summary>
    ''' Set only by LoadContent to one of the three embedded controls; it is Nothing before content
    ''' loads and after Shutdown.
    ''' </summary>
    Private Property Editor As MsOfficeEditor = Nothing
    Private ReadOnly Property Template As ReportTemplateStructure
        Get
            ' Casts the base Content, so access fails if this editor holds content that is not a
            ' ReportTemplateStructure.
            Return CType(Content, ReportTemplateStructure)
        End Get
    End Property
    ''' <summary>
    ''' Path of the current temporary copy; an empty value means there is no file to delete.
    ''' </summary>
    Private Property TemplateFilePath As String = String.Empty
#End Region

#Region "Instance Methods"
    Friend Overrides Sub Initialize()
        MyBase.Initialize()

        PreloaderLbl.Text = RuntimeContext.Localize("[@Designer.Ui.MicrosoftOfficeTemplateContentEditor.Preloader@]")
    End Sub

    Friend Overrides Sub PerformLayouting()
        MyBase.PerformLayouting()

        ' All three Office controls share the area under the separator, so whichever one
        ' LoadContent shows fills the same space.
        With MsWordEdt
            .Top = SeparatorPnl.Bottom
            .Left = 0
            .Width = ClientRectangle.Width
            .Height = ClientRectangle.Height - .Top
        End With
        With MsExcelEdt
            .Top = MsWordEdt.Top
            .Left = 0
            .Width = MsWordEdt.Width
            .Height = MsWordEdt.Height
        End With
        With MsPowerPointEdt
            .Top = MsWordEdt.Top
            .Left = 0
            .Width = MsWordEdt.Width
            .Height = MsWordEdt.Height
        End With
        With PreloaderLbl
            ' The negative scaled offset lifts the label above the separator's bottom by a
            ' distance adjusted for the display DPI.
            .Top = SeparatorPnl.Bottom + DpiContext.Scale(-33.0F)
            .Left = 0
            .Width = ClientRectangle.Width
            .Height = ClientRectangle.Height - .Top
        End With
    End Sub

    Friend Overrides Sub Shutdown()
        If (Editor IsNot Nothing) Then
            ' Each TypeOf check targets one concrete editor type, so the matching CloseContent
            ' runs.
            If (TypeOf Editor Is MsWordEditor) Then DirectCast(Editor, MsWordEditor).CloseContent()
            If (TypeOf Editor Is MsExcelEditor) Then DirectCast(Editor, MsExcelEditor).CloseContent()
            If (TypeOf Editor Is MsPowerPointEditor) Then DirectCast(Editor, MsPowerPointEditor).CloseContent()

            Editor = Nothing
        End If

        ' Runs even when no editor was loaded, so a temporary file left by a failed load is still
        ' removed.
        DeleteTemplateFile()
    End Sub

    Private Sub DeleteTemplateFile()
        ' Clearing the path makes repeated calls do nothing.
        If Not String.IsNullOrEmpty(TemplateFilePath) AndAlso File.Exists(TemplateFilePath) Then File.Delete(TemplateFilePath)
        TemplateFilePath = String.Empty
    End Sub

    Protected Overrides Function HasUnsavedChanges() As Boolean
        ' When no editor is loaded, there are no unsaved changes.
        Return If(Editor?.HasUnsavedChanges(), False)
    End Function

    Friend Overrides Function SaveContent() As Boolean
        Using DataContext.CreateLock
            Try
                Template.Content = Editor.GetContent()
                Return True
            Catch ex As ComCallRejectedException
                If TypeOf Editor Is MsExcelEditor Then
                    MessageBox.Show(RuntimeContext.LanguageDictionary.Localize("[@Designer.Phrase.Message.ExcelCannotBeSaved.Text@]"), RuntimeContext.LanguageDictionary.Localize("[@Designer.Phrase.Message.ExcelCannotBeSaved.Title@]"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return False
                Else
                    Throw
                End If
            End Try
        End Using
    End Function

    Protected Overrides Function LoadContent() As Boolean
        Using DataContext.CreateLock
            ' If any OpenContent fails, the preloader stays visible and all controls stay hidden,
            ' because the method returns before the final swap.
            PreloaderLbl.Visible = True
            MsExcelEdt.Visible = False
            MsWordEdt.Visible = False
            MsPowerPointEdt.Visible = False

            ' Removes the previous load's temporary copy before a new name is generated.
            DeleteTemplateFile()

            ' The branch is chosen by the report's runtime type, but the bytes always come from
            ' Template.
            Select Case DataContext.TemplateBasedReport.GetType()
                Case GetType(MicrosoftExcelReportStructure)

                    ' Unlike the other branches, the Excel extension and file type are derived
                    ' from the template: a GUID name plus whatever extension IoSupporter returns.
                    TemplateFilePath = IoSupporter.GetTemporaryDirectoryPath() & "\" & Guid.NewGuid().ToString() & IoSupporter.GetTemplateExtension(Template)

                    File.WriteAllBytes(TemplateFilePath, Template.Content)
                    ' The bytes are read back after this call, so the editor opens the adjusted
                    ' file rather than the original Template.Content.
                    IoSupporter.DisableMicrosoftExcelWorkbookAutoCompression(TemplateFilePath)

                    Editor = MsExcelEdt

                    If Not Editor.OpenContent(File.ReadAllBytes(TemplateFilePath), IoSupporter.GetTemplateFileType(Template)) Then
                        Return False
                    End If
                Case GetType(MicrosoftPowerPointReportStructure)
                    TemplateFilePath = IoSupporter.GetTemporaryDirectoryPath() & "\" & Guid.NewGuid().ToString() & ".pptx"

                    File.WriteAllBytes(TemplateFilePath, Template.Content)
                    IoSupporter.DisableMicrosoftPowerPointPresentationAutoCompression(TemplateFilePath)

                    Editor = MsPowerPointEdt

                    If Not Editor.OpenContent(File.ReadAllBytes(TemplateFilePath), FileType.MicrosoftPowerPointPresentation) Then
                        Return False
                    End If
                Case GetType(MicrosoftWordReportStructure)
                    TemplateFilePath = IoSupporter.GetTemporaryDirectoryPath() & "\" & Guid.NewGuid().ToString() & ".docx"

                    File.WriteAllBytes(TemplateFilePath, Template.Content)
                    IoSupporter.DisableMicrosoftWordDocumentAutoCompression(TemplateFilePath)

                    Editor = MsWordEdt

                    If Not Editor.OpenContent(File.ReadAllBytes(TemplateFilePath), FileType.MicrosoftWordDocument) Then
                        Return False
                    End If
            End Select

            ' Only the control selected above is made visible.
            Editor.Visible = True
            PreloaderLbl.Visible = False
        End Using

        Return True
    End Function
#End Region
End Class
End Namespace
