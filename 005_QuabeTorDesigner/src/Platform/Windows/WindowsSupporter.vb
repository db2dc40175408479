' Reads and writes string values in the 64-bit registry view, and reads fall back to a default the
' caller supplies.
Imports Microsoft.Win32

Namespace Platform.Windows
    Friend Class WindowsSupporter

#Region "Methods"

        Friend Shared Function ReadRegistryString(pHive As RegistryHive, pKey As String, pName As String, pDefaultValue As String) As String
            Try
                ' A missing subkey makes OpenSubKey return Nothing, so GetValue throws; the Catch
                ' turns that, and any other failure, into pDefaultValue.
                Using subkey = RegistryKey.OpenBaseKey(pHive, RegistryView.Registry64).OpenSubKey(pKey)
                    Return CType(subkey.GetValue(pName, pDefaultValue), String)
                End Using
            Catch ex As Exception
                Return pDefaultValue
            End Try
        End Function

        Friend Shared Sub WriteRegistryString(pHive As RegistryHive, pKey As String, pName As String, pValue As String)
            Using subkey As RegistryKey = RegistryKey.OpenBaseKey(pHive, RegistryView.Registry64).CreateSubKey(pKey)
                subkey.SetValue(pName, pValue)
            End Using
        End Sub

#End Region

    End Class
End Namespace
