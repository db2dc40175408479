Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Windows.Forms

''' <summary>
''' Drags with the pointer of the X display (Xvfb) as a user does: presses the left button on a
''' point of one control, moves the pointer to a point of another and lets go there. The test's
''' thread runs the forms' messages meanwhile, and with them the drag loop that the press starts.
''' </summary>
Friend NotInheritable Class PointerDrag

    Private Const ButtonPress As Integer = 4
    Private Const ButtonRelease As Integer = 5

    <DllImport("libX11.so.6")>
    Private Shared Function XOpenDisplay(ByVal pName As IntPtr) As IntPtr
    End Function
    <DllImport("libX11.so.6")>
    Private Shared Function XDefaultRootWindow(ByVal pDisplay As IntPtr) As IntPtr
    End Function
    <DllImport("libX11.so.6")>
    Private Shared Function XWarpPointer(ByVal pDisplay As IntPtr, ByVal pSourceWindow As IntPtr, ByVal pTargetWindow As IntPtr, ByVal pSourceX As Integer, ByVal pSourceY As Integer, ByVal pSourceWidth As UInteger, ByVal pSourceHeight As UInteger, ByVal pX As Integer, ByVal pY As Integer) As Integer
    End Function
    <DllImport("libX11.so.6")>
    Private Shared Function XSendEvent(ByVal pDisplay As IntPtr, ByVal pWindow As IntPtr, ByVal pPropagate As Boolean, ByVal pEventMask As IntPtr, ByVal pEvent As Byte()) As Integer
    End Function
    <DllImport("libX11.so.6")>
    Private Shared Function XFlush(ByVal pDisplay As IntPtr) As Integer
    End Function
    <DllImport("libX11.so.6")>
    Private Shared Function XCloseDisplay(ByVal pDisplay As IntPtr) As Integer
    End Function

    Friend Shared Sub Drag(ByVal pSource As Control, ByVal pSourcePoint As Point, ByVal pTarget As Control, ByVal pTargetPoint As Point)
        Dim lStart As Point = pSource.PointToScreen(pSourcePoint)
        Dim lEnd As Point = pTarget.PointToScreen(pTargetPoint)
        Dim lSourceWindow As IntPtr = pSource.Handle
        Dim lTargetWindow As IntPtr = pTarget.Handle
        Dim lDisplay As IntPtr = XOpenDisplay(IntPtr.Zero)
        Dim lRoot As IntPtr = XDefaultRootWindow(lDisplay)
        Dim lMoveTo = Sub(pPoint As Point)
                          XWarpPointer(lDisplay, IntPtr.Zero, lRoot, 0, 0, 0, 0, pPoint.X, pPoint.Y)
                          XFlush(lDisplay)
                          Thread.Sleep(150)
                      End Sub
        Dim lPointer As New Thread(Sub()
                                       lMoveTo(lStart)
                                       SendButton(lDisplay, lRoot, ButtonPress, lSourceWindow, pSourcePoint, lStart)
                                       Thread.Sleep(500)
                                       For lStep As Integer = 1 To 5
                                           lMoveTo(New Point(lStart.X + (lEnd.X - lStart.X) * lStep \ 5, lStart.Y + (lEnd.Y - lStart.Y) * lStep \ 5))
                                       Next
                                       Thread.Sleep(500)
                                       SendButton(lDisplay, lRoot, ButtonRelease, lTargetWindow, pTargetPoint, lEnd)
                                       Thread.Sleep(500)
                                   End Sub)
        lPointer.Start()
        While lPointer.IsAlive
            Application.DoEvents()
            Thread.Sleep(10)
        End While
        Application.DoEvents()
        XCloseDisplay(lDisplay)
    End Sub

    ''' <summary>
    ''' Sends the left button's XButtonEvent (its 64-bit layout) to the window under the pointer.
    ''' </summary>
    Private Shared Sub SendButton(ByVal pDisplay As IntPtr, ByVal pRoot As IntPtr, ByVal pType As Integer, ByVal pWindow As IntPtr, ByVal pPoint As Point, ByVal pScreenPoint As Point)
        Dim lEvent(191) As Byte
        Dim lPut = Sub(pOffset As Integer, pBytes As Byte()) Array.Copy(pBytes, 0, lEvent, pOffset, pBytes.Length)
        lPut(0, BitConverter.GetBytes(pType))
        lPut(16, BitConverter.GetBytes(1))
        lPut(24, BitConverter.GetBytes(pDisplay.ToInt64()))
        lPut(32, BitConverter.GetBytes(pWindow.ToInt64()))
        lPut(40, BitConverter.GetBytes(pRoot.ToInt64()))
        lPut(64, BitConverter.GetBytes(pPoint.X))
        lPut(68, BitConverter.GetBytes(pPoint.Y))
        lPut(72, BitConverter.GetBytes(pScreenPoint.X))
        lPut(76, BitConverter.GetBytes(pScreenPoint.Y))
        ' The state before a release holds the pressed left button (Button1Mask).
        lPut(80, BitConverter.GetBytes(If(pType = ButtonRelease, 256, 0)))
        lPut(84, BitConverter.GetBytes(1))
        lPut(88, BitConverter.GetBytes(1))
        XSendEvent(pDisplay, pWindow, True, New IntPtr(If(pType = ButtonRelease, 8, 4)), lEvent)
        XFlush(pDisplay)
    End Sub

End Class
