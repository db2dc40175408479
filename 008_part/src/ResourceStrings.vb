''' <summary>
''' The setup's own strings are kept in a coded table by number. That table is not part of this
''' build, so each entry comes back as a note that names the entry and says it is absent.
''' </summary>
Class ResourceStrings
    Friend Shared Function GetEntry(id As Integer) As String
        Return String.Concat("[string ", id.ToString, " absent: the string table is not part of this build]")
    End Function
End Class
