' Holds in-memory files and returns the first one whose name matches case-insensitively, or
' Nothing if none does.
Namespace Data
  Friend Class FileCollection
    Friend ReadOnly Property Files As New List(Of Io.MemoryFile)
    Friend Function GetFile(ByVal pName As String) As Io.MemoryFile
      For Each wFile In Files
        If wFile.Name.ToLower = pName.ToLower Then Return wFile
      Next
      Return Nothing
    End Function
  End Class
End Namespace
