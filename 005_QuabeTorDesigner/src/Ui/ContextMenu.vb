' A context menu strip that keeps a shared flag telling other code whether a menu is open; the
' Opened handler sets it and the Closed handler clears it.
Namespace Ui
Friend Class ContextMenu
    Inherits System.Windows.Forms.ContextMenuStrip

    ''' <summary>
    ''' Holds a single boolean rather than a count, so closing any instance clears it.
    ''' </summary>
    Private Shared m_IsAnyContextMenuOpen As Boolean = False
    Friend Shared Property IsAnyContextMenuOpen As Boolean
        Get
            Return m_IsAnyContextMenuOpen
        End Get
        Private Set(value As Boolean)
            m_IsAnyContextMenuOpen = value
        End Set
    End Property

    Friend Sub New(pContainer As System.ComponentModel.IContainer)
        MyBase.New(pContainer)
    End Sub

    Private Sub ContextMenu_Opened(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Opened
        IsAnyContextMenuOpen = True
    End Sub

    Private Sub ContextMenu_Closed(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolStripDropDownClosedEventArgs) Handles Me.Closed
        IsAnyContextMenuOpen = False
    End Sub

End Class
End Namespace
