' Supplies fonts for the designer UI: GetNormalUiFont builds a new Segoe UI font of the requested
' size and style on each call, and InitializeFont writes raw font bytes to a .ttf file in the
' temporary directory.
Imports System.IO
Imports QuabeTor.Designer.Io
Imports QuabeTor.Designer.Platform.Windows

Friend Class FontManager

#Region "Constructors"

    Public Sub New()
        MyBase.New()
    End Sub

#End Region

#Region "Methods"

    Private Shared Sub InitializeFont(ByVal pFontData() As Byte, ByVal pName As String)
        File.WriteAllBytes(IoSupporter.GetTemporaryDirectoryPath & "\" & pName & ".ttf", pFontData)

        ' The same temporary path just written is passed to AddFontResource, so the file must
        ' exist before this call.
        Win32Supporter.AddFontResource(IoSupporter.GetTemporaryDirectoryPath & "\" & pName & ".ttf")
    End Sub

    ''' <remarks>
    ''' Static usage only.
    ''' </remarks>
    Friend Shared Function GetNormalUiFont(ByVal pSize As Single, Optional ByVal pStyle As FontStyle = FontStyle.Regular) As Font
        Return New Font("Segoe UI", pSize, pStyle)
    End Function

#End Region
End Class
