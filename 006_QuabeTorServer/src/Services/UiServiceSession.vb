' State of one user's UI session: a random 32-character id, the host and user it was made for, its
' page, downloads stored by Guid, and named custom values. Expiration slides: the constructor and
' each ExtendExpiration set it to now plus a span, and HasExpired compares it with the current UTC
' time. Custom values are read and written under the dictionary's lock.
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Cryptography
Imports QuabeTor.Server.Http

Namespace Services
Friend Class UiServiceSession

    Friend ReadOnly Property Id As String = CryptographySupporter.CreateRandomAlphaNumericString(32)

    Friend ReadOnly Property Host As String = String.Empty

    Private m_ExpirationDateTimeUtc As Date = DateTime.UtcNow

    Friend Property ExpirationDateTimeUtc As Date
        Get

            Return m_ExpirationDateTimeUtc
        End Get

        Private Set(value As Date)
            m_ExpirationDateTimeUtc = value
        End Set
    End Property

    Friend ReadOnly Property User As User = Nothing

    Friend ReadOnly Property Page As Ui.Page = Nothing

    Friend ReadOnly Property DownloadsById As New Dictionary(Of Guid, HttpFileDownload)

    Private m_CurrentWorkspace As Workspace = Nothing

    Friend Property CurrentWorkspace As Workspace
        Get

            Return m_CurrentWorkspace
        End Get

        Set(value As Workspace)
            ' Setting the workspace also sets Workspace.Current, before the session keeps its own
            ' copy.
            Workspace.Current = value

            m_CurrentWorkspace = value
        End Set
    End Property

    Friend ReadOnly Property CustomProperties As New QuabeTor.Server.Collections.ConcurrentDictionary(Of String, Object)

    Friend Default Property CustomProperty(pName As String) As Object
        Get
            Using vLock = Me.CustomProperties.CreateLock
                If Not Me.CustomProperties.ContainsKey(pName) Then Return Nothing

                Return Me.CustomProperties(pName)
            End Using
        End Get

        Set(value As Object)
            ' Removing and adding under one lock makes the replacement a single step for other
            ' threads that take the lock.
            Using vLock = Me.CustomProperties.CreateLock
                If Me.CustomProperties.ContainsKey(pName) Then Call Me.CustomProperties.Remove(pName)

                Call Me.CustomProperties.Add(pName, value)
            End Using
        End Set
    End Property

    Friend Sub New(pHost As String, pUser As User, pPageCreator As UiServicePageCreatorDelegate)
        Me.Host = pHost
        Me.User = pUser

        ' The page creator receives the session itself. While it runs, the expiration still holds
        ' the construction instant, so HasExpired can already return True until the next line
        ' runs.
        Me.Page = pPageCreator.Invoke(Me)

        Me.ExtendExpiration(ServerConfiguration.Read.SessionTimeout)
    End Sub

    Friend Function HasExpired() As Boolean
        ' At exactly the expiration instant the session still counts as valid.
        Return DateTime.UtcNow > Me.ExpirationDateTimeUtc
    End Function

    Friend Sub ExtendExpiration(pTimeSpan As TimeSpan)

        Me.ExpirationDateTimeUtc = DateTime.UtcNow.Add(pTimeSpan)
    End Sub

    Friend Function GetCustomProperty(Of T)(pName As String) As T

        ' A missing name gives Nothing, which CType turns into the default value of T.
        Return CType(Me(pName), T)
    End Function

End Class
End Namespace
