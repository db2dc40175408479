''' <summary>
''' The setup's layout numbers are kept in a coded table by index. That table is not part of this
''' build, so a page that needs one of them cannot be built and says so.
''' </summary>
Class NumericConstants
    Friend Shared Function wt(index As Integer) As Integer
        Throw New InvalidOperationException(String.Concat("Number ", index.ToString, " is absent: the number table is not part of this build."))
    End Function

    Friend Shared Function wv(index As Integer) As Single
        Throw New InvalidOperationException(String.Concat("Number ", index.ToString, " is absent: the number table is not part of this build."))
    End Function
End Class
