' Wraps one window handle and reads that window's title or lists its child windows through the
' Win32Supporter declarations. Instances come from Win32Supporter.GetProcessWindows and from
' GetChildWindows itself.
#Region "Imports"

Imports System.Text

#End Region

Namespace Platform.Windows

  ''' <summary>
  ''' Enables basic interaction with windows by means of the WIN32 API.
  ''' </summary>
  Friend Class Win32Window

#Region "Declarations - Properties"
    Friend ReadOnly Property Handle As IntPtr = IntPtr.Zero
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Creates a new <see cref="Win32Window"/> object.
    ''' </summary>
    ''' <param name="pHandle">The window handle.</param>
    Friend Sub New(pHandle As IntPtr)
      Me.Handle = pHandle
    End Sub

#End Region

#Region "Methods - View"
    Friend Function GetTitle() As String
      Dim lLength As Int32
      Dim lText As StringBuilder

      ' One extra character leaves room for the terminating null. A 5-character title gives a
      ' 6-character buffer, and a window with no title gives 1 and an empty string.
      lLength = Win32Supporter.GetWindowTextLength(Me.Handle) + 1
      lText = New StringBuilder(lLength)
      Win32Supporter.GetWindowText(Me.Handle, lText, lLength)

      Return lText.ToString
    End Function

    Friend Function GetChildWindows() As IEnumerable(Of Win32Window)
      Dim lChildren As New List(Of Win32Window)
      ' The callback returns True so enumeration runs to the last window.
      Dim lFunction As Win32Supporter.EnumWindowsProc = Function(pHandle As IntPtr, pParameter As IntPtr)
                                                          lChildren.Add(New Win32Window(pHandle))
                                                          Return True
                                                        End Function

      ' EnumChildWindows also visits children of children, so the list holds all descendants, not
      ' only direct children.
      Win32Supporter.EnumChildWindows(CInt(Me.Handle), lFunction, CInt(IntPtr.Zero))

      Return lChildren
    End Function

#End Region

  End Class

End Namespace
