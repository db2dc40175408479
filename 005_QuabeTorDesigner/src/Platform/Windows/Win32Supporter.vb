Imports System.Runtime.InteropServices

Namespace Platform.Windows

    ''' <summary>
    ''' Holds native Win32 declarations that have no managed counterpart.
    ''' </summary>
    Public Class Win32Supporter

#Region "Methods"

        ''' <summary>
        ''' Changes the position and dimensions of a specified window.
        ''' </summary>
        ''' <param name="pHandle"></param>
        ''' <param name="pX"></param>
        ''' <param name="pY"></param>
        ''' <param name="pWidth"></param>
        ''' <param name="pHeight"></param>
        ''' <param name="pRepaint"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <DllImport("user32.dll")>
        Friend Shared Function MoveWindow(pHandle As IntPtr, pX As Integer, pY As Integer, pWidth As Integer, pHeight As Integer, pRepaint As Boolean) As Boolean

        End Function

        ''' <summary>
        ''' Without a CharSet the string is marshalled as ANSI. The return value is the number of
        ''' fonts added, zero on failure.
        ''' </summary>
        <DllImport("gdi32.dll")>
        Friend Shared Function AddFontResource(pFilename As String) As Integer

        End Function

#End Region

    End Class

End Namespace
