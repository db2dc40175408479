' Edits the VB.NET code of a local module inside a ContentEditor. Initialize sets up the code
' editor and adds a syntax-validation button to the toolbar. LoadContent and SaveContent copy Code
' between the stored module and the editor under a DataContext lock. HasUnsavedChanges compares
' the two, and GetContent returns a detached copy holding the editor's current text.
Imports System.ComponentModel
Imports QuabeTor.Interop
Imports QuabeTor.Designer.Data
Imports QuabeTor.Designer.Runtime

Namespace Ui
Friend Class LocalModuleContentEditor
    Inherits ContentEditor


#Region "[properties]"

    Private ReadOnly Property LocalModule As LocalModuleStructure
        Get
            Return CType(Me.Content, LocalModuleStructure)
        End Get
    End Property

#End Region

#Region "[methods]"

    Friend Overrides Sub Initialize()
        ' A new button is created and added on each call.
        Dim validateSyntaxBtn As ToolStripButton = Nothing

        Call Me.CodeEdt.InitializeVbNet()

        validateSyntaxBtn = New ToolStripButton(My.Resources.Image_ValidateSyntax_016)
        validateSyntaxBtn.ToolTipText = RuntimeContext.Localize("[@Designer.Ui.LocalModuleContentEditor.MainTsp.PerformSyntaxCheck.Tooltip@]")
        AddHandler validateSyntaxBtn.Click, AddressOf Me.MainTsp_ValidateSyntaxItm_Click

        Call Me.AddButton(validateSyntaxBtn)
    End Sub

    Friend Overrides Sub PerformLayouting()
        Call MyBase.PerformLayouting()

        With Me.CodeEdt
            ' Starting one pixel above the separator's Bottom overlaps its last row, so no gap
            ' shows.
            .Top = Me.SeparatorPnl.Bottom - 1
            .Left = 0
            .Width = Me.ClientRectangle.Width
            .Height = Me.ClientRectangle.Height - .Top
            .FontSize = Me.DpiContext.Scale(12.0F)
        End With
    End Sub

    Protected Overrides Function HasUnsavedChanges() As Boolean
        ' Any difference between the editor text and the stored code counts as unsaved.
        If Me.CodeEdt.Content = Me.LocalModule.Code Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Builds a new structure with the stored Id and Name but the editor's current code, leaving
    ''' the stored module unchanged.
    ''' </summary>
    Friend Function GetContent() As LocalModuleStructure
        Dim localModuleStructure As LocalModuleStructure = New LocalModuleStructure

        localModuleStructure.Id = Me.LocalModule.Id
        localModuleStructure.Name = Me.LocalModule.Name
        localModuleStructure.Code = Me.CodeEdt.Content

        Return localModuleStructure
    End Function

    Friend Overrides Function SaveContent() As Boolean

        ' The lock guards the write into the shared data model.
        Using DataContext.CreateLock
            Me.LocalModule.Code = Me.CodeEdt.Content
            Return True
        End Using
    End Function

    Protected Overrides Function LoadContent() As Boolean

        Using DataContext.CreateLock
            Me.CodeEdt.Content = Me.LocalModule.Code
        End Using
        Return True
    End Function

#End Region


#Region "[event handlers]"

    Private Sub MainTsp_ValidateSyntaxItm_Click(sender As Object, e As EventArgs)
        Call UiSupporter.PerformSyntaxValidation(Nothing, Guid.Empty, String.Empty, String.Empty)
    End Sub

#End Region

End Class
End Namespace
