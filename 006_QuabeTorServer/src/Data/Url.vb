' Holds a URL's scheme, host, port and folder as separate parts and joins them into one string.
Namespace Data
  Friend Class Url
    Friend Property Scheme As String = String.Empty
    Friend Property Host As String = String.Empty
    ''' <summary>
    ''' Int16 limits ports to 32767.
    ''' </summary>
    Friend Property Port As Int16 = -32768
    Friend Property Folder As String = String.Empty

    Friend ReadOnly Property FullUrl As String
      Get
        Return (Me.Scheme & "://" & Me.Host & ":" & Me.Port.ToString & "/" & Me.Folder & "/")
      End Get
    End Property

    Friend Sub New(ByVal pScheme As String, ByVal pHost As String, ByVal pPort As Int16, ByVal pFolder As String)
      Me.Scheme = pScheme
      Me.Host = pHost
      Me.Port = pPort
      Me.Folder = pFolder
    End Sub

  End Class
End Namespace
