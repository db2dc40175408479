' Wraps a window handle so callers can read its title, test whether it has focus, bring it up,
' re-parent it, and read or set its bounds. Title, Activate, SetParent and SetPosition first look
' for a Windows Forms control of this process with that handle and, if one exists, work through
' it; otherwise they call user32. GetForegroundWindow and GetAllWindows catch TypeLoadException
' from the native call and fall back to the forms of this process. Re-parenting a control replaces
' the stored handle, so later calls on the same instance use the control's new handle.
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Windows.Forms

Namespace Platform.Windows

    Friend Class Win32Window

#Region "Methods"

        <DllImport("user32.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
        Private Shared Function GetWindowText(pHandle As IntPtr, pTarget As StringBuilder, pLength As Int32) As Int32

        End Function

        <DllImport("user32.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
        Private Shared Function GetWindowTextLength(pHandle As IntPtr) As Int32

        End Function

#End Region

#Region "Properties"

        ''' <summary>
        ''' Not read-only, because SetParent swaps in the control's handle after re-parenting.
        ''' </summary>
        Private _Handle As IntPtr = IntPtr.Zero

        Private ReadOnly Property Handle As IntPtr
            Get
                Return Me._Handle
            End Get
        End Property

        ''' <summary>
        ''' The control of this process that has the handle, if any. Where user32 is not to be had
        ''' (Mono), such a window (the Office stand-in's) is handled through Windows Forms.
        ''' </summary>
        Private ReadOnly Property Control As Control
            Get
                Return System.Windows.Forms.Control.FromHandle(Handle)
            End Get
        End Property

        Friend ReadOnly Property Title As String
            Get
                If Me.Control IsNot Nothing Then Return Me.Control.Text

                ' One extra slot for the terminating null, so a title of 6 characters gets
                ' capacity 7 and is returned whole.
                Dim returnValue As New StringBuilder(GetWindowTextLength(Handle) + 1)

                GetWindowText(Handle, returnValue, returnValue.Capacity)

                Return returnValue.ToString

            End Get
        End Property

        Friend ReadOnly Property IsForegroundWindow As Boolean
            Get
                ' Goes through the fallback-aware GetForegroundWindow, so without user32 this
                ' compares against the active form's handle.
                If GetForegroundWindow() = Handle Then Return True Else Return False
            End Get
        End Property

#End Region

#Region "Constructors"

        Friend Sub New(pHandle As IntPtr)

            Me._Handle = pHandle

        End Sub

#End Region

#Region "Methods"

        <DllImport("user32.dll", EntryPoint:="GetForegroundWindow", SetLastError:=True)> _
        Private Shared Function GetNativeForegroundWindow() As IntPtr

        End Function

        ''' <summary>
        ''' Without user32 (Mono) the active form of this process is the foreground window.
        ''' </summary>
        Friend Shared Function GetForegroundWindow() As IntPtr
            Try
                Return GetNativeForegroundWindow()
            Catch ex As TypeLoadException
                ' No active form yields IntPtr.Zero, which matches no wrapped handle.
                Return If(Form.ActiveForm Is Nothing, IntPtr.Zero, Form.ActiveForm.Handle)
            End Try
        End Function

        <DllImport("user32.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
        Private Shared Function EnumWindows(pEnumerator As Win32EnumWindowsDelegate, pParameter As IntPtr) As Boolean

        End Function

        <DllImport("user32.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
        Private Shared Function SetParent(pHandle As IntPtr, pParentHandle As IntPtr) As IntPtr

        End Function

        <DllImport("user32.dll", SetLastError:=False)> _
        Private Shared Function GetWindowRect(pHandle As IntPtr, ByRef pRectangle As Win32Rectangle) As Boolean

        End Function

        <DllImport("user32.dll")> _
        Friend Shared Function GetDpiForWindow(pHandle As IntPtr) As Integer

        End Function

        Friend Sub Activate()

            If Me.Control IsNot Nothing Then Me.Control.BringToFront() : Return
            ' Zero position and size are sent with IgnoreMove and IgnoreResize. IntPtr.Zero as the
            ' insert-after handle is HWND_TOP in Win32.
            SetWindowPos(Handle, IntPtr.Zero, 0, 0, 0, 0, _
                         Windows.Win32SetWindowPosFlag.IgnoreMove Or _
                         Windows.Win32SetWindowPosFlag.IgnoreResize Or _
                         Windows.Win32SetWindowPosFlag.ShowWindow)

        End Sub

        Friend Sub SetParent(pControl As Control)

            Dim lControl As Control = Me.Control
            If lControl IsNot Nothing Then
                ' As with SetParent, the window stays as visible as it was and remains this window,
                ' though Windows Forms hides a form that stops being top-level and gives it a new
                ' handle as a child.
                Dim lVisible As Boolean = lControl.Visible
                If TypeOf lControl Is Form Then DirectCast(lControl, Form).TopLevel = False
                lControl.Parent = pControl
                lControl.Visible = lVisible
                ' The form got a new handle as a child. Without this update, Handle would keep the
                ' old one, Control would find nothing, and later calls would take the native path.
                Me._Handle = lControl.Handle
                Return
            End If

            ' Native path: the window keeps its handle, so _Handle stays as it is.
            SetParent(Handle, pControl.Handle)

        End Sub

        Friend Sub RemoveParent()

            ' Always native, with no Control check. A null parent in Win32 makes the desktop the
            ' parent again.
            SetParent(Handle, IntPtr.Zero)

        End Sub

        Friend Function GetPosition() As System.Drawing.Rectangle

            Return GetPosition(Handle)

        End Function

        Friend Shared Function GetPosition(pHandle As Integer) As System.Drawing.Rectangle

            Dim win32Position As New Win32Rectangle

            ' The return value is not checked. If the call fails, the structure keeps its default
            ' values and ToRectangle gives an empty rectangle at 0,0.
            GetWindowRect(pHandle, win32Position)

            Return win32Position.ToRectangle

        End Function

        Friend Sub SetPosition(pX As Integer, pY As Integer, pWidth As Integer, pHeight As Integer)

            ' For a control with a parent, SetBounds takes coordinates relative to that parent.
            If Me.Control IsNot Nothing Then Me.Control.SetBounds(pX, pY, pWidth, pHeight) : Return
            ' DoNotActivate moves and sizes the window without taking focus from the current
            ' foreground window.
            SetWindowPos(Handle, IntPtr.Zero, pX, pY, pWidth, pHeight, Windows.Win32SetWindowPosFlag.DoNotActivate)

        End Sub

        <DllImport("user32.dll", SetLastError:=True)> _
        Private Shared Function SetWindowPos(pHandle As IntPtr, pInsertAfterHandle As IntPtr, pX As Integer, pY As Integer, pWidth As Integer, pHeight As Integer, pFlag As Win32SetWindowPosFlag) As Boolean

        End Function

        Friend Shared Function GetAllWindows() As IEnumerable(Of Win32Window)

            Dim returnValue As New Generic.List(Of Win32Window)

            Try
                ' EnumWindows runs the callback for each top-level window before it returns.
                ' Returning True keeps the enumeration going, so the list is complete when the
                ' call ends.
                EnumWindows(Function(ByVal pHandle As Integer, ByVal pParameter As IntPtr) As Boolean

                                returnValue.Add(New Win32Window(pHandle))

                                Return True

                            End Function, IntPtr.Zero)
            Catch ex As TypeLoadException
                ' Without user32 (Mono): the forms of this process.
                returnValue.AddRange(Application.OpenForms.Cast(Of Form)().Where(Function(q) q.IsHandleCreated).Select(Function(q) New Win32Window(q.Handle)))
            End Try

            ' Read-only wrapper, so callers cannot add to or remove from the collected list.
            Return New ObjectModel.ReadOnlyCollection(Of Win32Window)(returnValue)

        End Function

#End Region

    End Class

End Namespace
