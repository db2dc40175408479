Class DateTimeUtility
    ''' <summary>
    ''' Marks a date as UTC without shifting it, so it compares directly with Date.UtcNow.
    ''' </summary>
    Friend Shared Function WithKind(value As Date) As Date
        Return Date.SpecifyKind(value, DateTimeKind.Utc)
    End Function
End Class
