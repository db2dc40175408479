Class LicenseInfo
    Private productValue As String = String.Empty
    Private customerValue As String = String.Empty
    Private machineNameValue As String = String.Empty
    ''' <summary>
    ''' MaxValue marks a license with no expiry. HasExpiry relies on this exact value.
    ''' </summary>
    Private expiryValue As Date = DateTime.MaxValue
    Private tierValue As Int16 = 1
    Friend ReadOnly Property Product() As String
        Get
            Return productValue
        End Get
    End Property
    Friend ReadOnly Property Customer() As String
        Get
            Return customerValue
        End Get
    End Property
    Friend ReadOnly Property MachineName() As String
        Get
            Return machineNameValue
        End Get
    End Property

    Friend ReadOnly Property Expiry() As Date
        Get
            Return expiryValue
        End Get
    End Property

    Friend ReadOnly Property HasExpiry() As Boolean
        Get
            Return Not (Me.Expiry = DateTime.MaxValue)
        End Get
    End Property

    Friend ReadOnly Property Tier() As Int16
        Get
            Return tierValue
        End Get
    End Property

    ''' <summary>
    ''' The decrypted key starts with two three-digit lengths. For "003002abcPAYLOADxy", LP = 3 + 6
    ''' = 9 drops "003002abc" and sdp = 2 drops "xy", leaving the inner encrypted payload.
    ''' </summary>
    Private Sub New(key As String)
        Dim LP As Int16 = 17
        Dim sdp As Int16 = 17
        Dim res As String = String.Empty
        Dim id As String = String.Empty

        res = RijndaelHelper.DecryptFromBase64String(key)
        LP = Convert.ToInt16(res.Substring(0, 3)) + 6
        sdp = Convert.ToInt16(res.Substring(3, 3))
        res = res.Substring(LP)
        res = res.Substring(0, res.Length - sdp)

        Dim raw As ElementNode = XmlTreeDocument.ParseXml(RijndaelHelper.DecryptFromBase64String(res)).RootNode
        productValue = raw.GetAttribute("C", "")
        customerValue = raw.GetAttribute("P", "")
        machineNameValue = raw.GetAttribute("E", "")
        ' X holds a tick count, parsed with the invariant culture.
        expiryValue = DateTimeUtility.WithKind(New Date(Convert.ToInt64(raw.GetAttribute("X", ""), System.Globalization.CultureInfo.InvariantCulture)))
        tierValue = Convert.ToInt16(raw.GetAttribute("S", ""), System.Globalization.CultureInfo.InvariantCulture)
        raw = Nothing

    End Sub

    ''' <summary>
    ''' Any decrypt, substring or parse failure yields Nothing instead of an exception.
    ''' </summary>
    Friend Shared Function TryLoad(key As String) As LicenseInfo
        Try
            Return New LicenseInfo(key)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    Friend Function IsValid() As Boolean
        ' The machine name is compared case-insensitively. A RootPath of exactly "Server" skips
        ' the machine check.
        If Me.MachineName.ToUpper = AppInfo.MachineName.ToUpper OrElse SetupState.RootPath = "Server" Then
            If Me.HasExpiry Then
                ' Expiry is compared against UTC time.
                If (Date.UtcNow > Me.Expiry) Then
                    Return False
                Else
                    Return True
                End If
            Else
                Return True
            End If
        Else
            Return False
        End If
    End Function

End Class
