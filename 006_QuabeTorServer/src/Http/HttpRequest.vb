' Holds one incoming request in the form the services see: its method, its query and form values
' (each passed through HtmlSupporter.ConvertHtmlToText), its headers, the authenticated user and a
' URL. The URL is rebuilt from the listener's URL and any forwarding headers. GetInitialUrl reads
' those headers through FindHttpHeader, so the constructor must store the headers before it builds
' the URL. SplitHostAndPort serves only GetInitialUrl.
Namespace Http
Friend Class HttpRequest

    Friend ReadOnly Property Url As Data.Url = Nothing

    Friend ReadOnly Property Method As String = String.Empty

    Friend ReadOnly Property Parameters As Dictionary(Of String, String) = New Dictionary(Of String, String)

    Friend ReadOnly Property HttpHeaders As Dictionary(Of String, IEnumerable(Of String)) = New Dictionary(Of String, IEnumerable(Of String))

    Friend ReadOnly Property User As Persistency.Entities.User = Nothing

    Friend Sub New(pUrl As Data.Url, pMethod As String, pQueryParameters As IEnumerable(Of KeyValuePair(Of String, String)), pHttpHeaders As IEnumerable(Of KeyValuePair(Of String, IEnumerable(Of String))), pUser As Persistency.Entities.User)
        Me.Method = pMethod

        For Each vParameter As KeyValuePair(Of String, String) In pQueryParameters
            ' Assigning through the indexer means a repeated key keeps its last value. The
            ' controller passes query pairs before form fields, so a form field replaces a query
            ' value of the same name.
            Me.Parameters(vParameter.Key) = Web.HtmlSupporter.ConvertHtmlToText(vParameter.Value)
        Next

        For Each vHttpHeader As KeyValuePair(Of String, IEnumerable(Of String)) In pHttpHeaders
            ' The dictionary compares keys case-sensitively, and a later duplicate name replaces
            ' an earlier one; lookups go through FindHttpHeader, which ignores case.
            Me.HttpHeaders(vHttpHeader.Key) = vHttpHeader.Value
        Next

        Me.User = pUser

        ' This must stay after the header loop, because GetInitialUrl reads the stored headers.
        Me.Url = Me.GetInitialUrl(pUrl)
    End Sub

    Private Function GetInitialUrl(pUrl As Data.Url) As Data.Url
        Dim vHost As String = String.Empty
        Dim vPort As Int16 = Short.MinValue
        Dim vScheme As String = String.Empty

        vHost = pUrl.Host
        vPort = pUrl.Port
        vScheme = pUrl.Scheme

        Dim vForwardedProto As String = Me.FindHttpHeader("X-Forwarded-Proto")
        Dim vForwardedPort As String = Me.FindHttpHeader("X-Forwarded-Port")
        Dim vForwardedHost As String = Me.FindHttpHeader("X-Forwarded-Host")
        Dim vHostHeader As String = Me.FindHttpHeader("Host")

        ' A forwarded scheme resets the port to that protocol's default before the explicit
        ' overrides below. For example, http on 8080 with X-Forwarded-Proto "https" and Host
        ' "app.local:9443" ends as https, app.local, 9443, and the folder of pUrl is kept.
        If vForwardedProto IsNot Nothing AndAlso vForwardedProto <> vScheme Then
            vScheme = vForwardedProto
            vPort = Web.WebSupporter.GetDefaultPort(Web.WebSupporter.GetProtocol(vScheme))
        End If

        If vForwardedPort IsNot Nothing Then
            ' A value that is not numeric, or that is above 32767, throws here because it must fit
            ' Int16.
            vPort = CShort(Convert.ToInt32(vForwardedPort))
        End If

        ' X-Forwarded-Host wins over Host, and a port inside it overrides both the
        ' X-Forwarded-Port value and the default port.
        If vForwardedHost IsNot Nothing Then
            Dim vHosts As String() = SplitHostAndPort(vForwardedHost)

            vHost = vHosts.First

            If vHosts.Count >= 2 Then vPort = Convert.ToInt16(vHosts(1))
        ElseIf vHostHeader IsNot Nothing Then
            Dim vHosts As String() = SplitHostAndPort(vHostHeader)

            vHost = vHosts.First

            If vHosts.Count >= 2 Then vPort = Convert.ToInt16(vHosts(1))
        End If

        Return New Data.Url(vScheme, vHost, vPort, pUrl.Folder)
    End Function

    ''' <summary>
    ''' Splits "host:port"; a bracketed IPv6 host keeps its brackets and is split only after "]".
    ''' </summary>
    Private Shared Function SplitHostAndPort(pValue As String) As String()
        ' For example, "[::1]:8080" gives {"[::1]", "8080"}, and "[::1]" gives {"[::1]"}.
        If pValue.StartsWith("[") Then
            Dim vEnd As Integer = pValue.IndexOf("]"c)
            If vEnd >= 0 Then
                Dim vRest As String = pValue.Substring(vEnd + 1)
                If vRest.StartsWith(":") Then Return {pValue.Substring(0, vEnd + 1), vRest.Substring(1)}
                Return {pValue.Substring(0, vEnd + 1)}
            End If
        End If

        ' A value without brackets is split at every colon, so "app.local:80" gives {"app.local",
        ' "80"}, and a value with no colon gives a one-element array.
        Return pValue.Split(":"c)
    End Function

    Friend Function FindHttpHeader(pCaseInsensitiveName As String) As String

        ' The scan is linear and ignores case; the first matching name returns its first value,
        ' and a missing header returns Nothing.
        For Each vName As String In Me.HttpHeaders.Keys
            If String.Compare(vName, pCaseInsensitiveName, True) = 0 Then
                Return Me.HttpHeaders(vName).First
            End If
        Next

        Return Nothing
    End Function

End Class
End Namespace
