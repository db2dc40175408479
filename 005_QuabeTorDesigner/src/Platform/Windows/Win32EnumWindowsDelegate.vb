' Callback signature taking a window handle and a caller-supplied pointer, returning Boolean.
Namespace Platform.Windows
Friend Delegate Function Win32EnumWindowsDelegate(ByVal pHandle As IntPtr, ByVal pParameter As IntPtr) As Boolean
End Namespace
