' Minifies JavaScript source with NUglify, returning the minified code or throwing an exception
' carrying the first reported error code and message.
Imports NUglify

Namespace Web

    Friend Class JavaScriptSupporter

#Region "Methods"
        Friend Shared Function Minify(pCode As String) As String
            Dim tUglifyResult As UglifyResult = Uglify.Js(pCode, Nothing, Nothing)
            If (tUglifyResult.HasErrors) Then
                Throw New Exception($"JavaScript minify failed due to error '{tUglifyResult.Errors.First().ErrorCode}: {tUglifyResult.Errors.First().Message}'.")
            Else
                Return tUglifyResult.Code
            End If
        End Function

#End Region
    End Class

End Namespace
