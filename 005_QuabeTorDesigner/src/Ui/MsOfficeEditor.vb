' Base control for editors that host a foreign Office window. Its content methods do nothing and
' report no content, so subclasses override them and call EnableRegularUiUpdates once their window
' is reparented. A timer then polls which window has the foreground and where the mouse is, and
' hands activation between the parent form and the Office window. OfficeWindowActivated records
' whether this code has last handed activation to the Office window. Resize events rerun the
' subclass's UpdateContentPosition so the embedded window follows the control's size.
Imports QuabeTor.Designer.Platform.Windows
Imports QuabeTor.Interop

Namespace Ui
Friend Class MsOfficeEditor
    Inherits BaseControl

    Public Sub New()
        MyBase.New

        Me.OfficeWindow = Nothing
        Me.OfficeWindowActivated = false
        InitializeComponent
    End Sub

    '------------------------
    ' Regelmäßige Aktualisierungen
    '------------------------

    Private Property OfficeWindow As Win32Window
    Private Property OfficeWindowActivated As Boolean
    ''' <summary>
    ''' Must be called after the subclass has reparented its window, because every tick reads
    ''' OfficeWindow.
    ''' </summary>
    Protected Sub EnableRegularUiUpdates(pOfficeWindow As Win32Window)
        Me.OfficeWindow = pOfficeWindow
        ' The flag is reset so that the first tick treats a newly opened window as not yet
        ' activated.
        Me.OfficeWindowActivated = false
        Me.UpdateTmr.Enabled = true
    End Sub

    ''' <summary>
    ''' OfficeWindow is left set, so a later EnableRegularUiUpdates simply replaces it.
    ''' </summary>
    Protected Sub DisableRegularUiUpdates
        Me.UpdateTmr.Enabled = false
    End Sub

    ''' <summary>
    ''' With these defaults, an editor that overrides nothing opens nothing, returns no bytes and
    ''' never reports unsaved changes.
    ''' </summary>
    Friend overridable Function OpenContent(pContent As Byte(), pFileType As FileType) As Boolean
        Return False
    End Function

    Friend overridable Function GetContent() As Byte()
        Return Nothing
    End Function

    Friend overridable Sub CloseContent
    End Sub

    Friend overridable Function HasUnsavedChanges() As Boolean
        Return False
    End Function

    '--------------------------
    ' Positionen aktualisieren
    '--------------------------

    Protected overridable Sub UpdateContentPosition
    End Sub

    ''' <summary>
    ''' Subclasses only position their window when content exists, so resizing before OpenContent is
    ''' harmless.
    ''' </summary>
    Private Sub MsOfficeEditor_SizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged
        Me.UpdateContentPosition
    End Sub

    '---------------------
    ' Fenster-Aufteilung
    '---------------------

    Private Sub UpdateTmr_Tick(sender As Object, e As EventArgs) Handles UpdateTmr.Tick
        Dim lParentForm As Form = Nothing
        Dim lIsParentWindowTheForegroundWindow As Boolean = false
        Dim lIsOfficeInstanceInForeground As Boolean = false

        Dim lMousePosition As System.Drawing.Point = Control.MousePosition
        Dim lMouseScreen As Screen = Screen.FromPoint(lMousePosition)
        Dim lControlScreen As Screen = Screen.FromControl(Me)

        Dim lControlPositionOnScreen As Rectangle = Me.RectangleToScreen(Me.ClientRectangle)

        ' The mouse counts as over the control only if it is on the same screen and inside the
        ' client rectangle converted to screen coordinates.
        Dim lMouseAboveControl As Boolean = false

        'Aktive Fenster ermitteln
        lParentForm = Me.FindForm

        ' The parent form is foreground when the raw foreground handle equals the form's handle.
        lIsParentWindowTheForegroundWindow = If((Win32Window.GetForegroundWindow = lParentForm.Handle), true, false)
        lIsOfficeInstanceInForeground = Me.OfficeWindow.IsForegroundWindow

        'Bestimmen, ob die Maus sich über dem Control befindet
        If (lMouseScreen.DeviceName = lControlScreen.DeviceName) AndAlso (lControlPositionOnScreen.Contains(lMousePosition)) Then
            lMouseAboveControl = true
        Else
            lMouseAboveControl = false
        End If

        '----------------------
        ' Aktivierung von User
        '----------------------

        'Office reagiert nicht, wenn es nicht das aktive Fenster ist.
        'Daher muss dieses zwangsweise befördert werden

        If lIsOfficeInstanceInForeground AndAlso Not Me.OfficeWindowActivated Then
            ' This branch handles the Office window gaining the foreground on its own while the
            ' flag is still false. The form is activated first and the Office window second, so
            ' the Office window ends up active. The tick then returns without running the standard
            ' handling below.
            Me.OfficeWindowActivated = true
            lParentForm.Activate
            Me.OfficeWindow.Activate
            Return
        End If
        
        '--------------------
        ' Standardverhalten
        '--------------------

        'Controls aktualisieren
        If Me.Visible AndAlso lParentForm.Visible AndAlso (Not lParentForm.WindowState = FormWindowState.Minimized) AndAlso Not Ui.ContextMenu.IsAnyContextMenuOpen Then
            ' The standard handling only runs while the control and the form are shown, the form
            ' is not minimized and no context menu is open.
            If lIsOfficeInstanceInForeground AndAlso Not lMouseAboveControl Then
                'Wenn das Office-Fenster im Vordergrund liegt, aber die Maus nicht darüber, soll das Office-Fenster
                'inaktiv gesetzt werden
                
                Me.OfficeWindowActivated = false
                ' With the flag now false, the ElseIf branch can reactivate the Office window once
                ' the mouse returns.
                lParentForm.Focus
            ElseIf lIsParentWindowTheForegroundWindow AndAlso Not Me.OfficeWindowActivated Then
                ' Suppose the form is foreground, the flag is false and the mouse moves onto the
                ' control. The Office window is then activated once, and setting the flag stops
                ' this from repeating on every tick.
                If lMouseAboveControl Then
                    Me.OfficeWindowActivated = true
                    lParentForm.Activate
                    Me.OfficeWindow.Activate
                End If
            End If
        End If
    End Sub
End Class
End Namespace
