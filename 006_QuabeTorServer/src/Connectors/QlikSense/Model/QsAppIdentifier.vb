' Holds an app's id, display name and container name, all set once by the constructor. FullName
' joins the container and the name into one backslash-separated string.
Namespace Connectors.QlikSense.Model
  Friend Class QsAppIdentifier

#Region "Instance Variables"

    Private _AppId As String = String.Empty
    Private _Name As String = String.Empty
    Private _ContainerName As String = String.Empty

#End Region

#Region "Instance Properties"

    Friend ReadOnly Property AppId As String
      Get
        Return _AppId
      End Get
    End Property

    Friend ReadOnly Property Name As String
      Get
        Return _Name
      End Get
    End Property

    Friend ReadOnly Property ContainerName As String
      Get
        Return _ContainerName
      End Get
    End Property

    ''' <summary>
    ''' Built on each read, so a container "Shared" and a name "Sales" give "Shared\Sales"; an empty
    ''' container still leaves the leading backslash.
    ''' </summary>
    Friend ReadOnly Property FullName As String
      Get
        Return Me.ContainerName & "\" & Me.Name
      End Get
    End Property

#End Region

#Region "Constructors"

    Friend Sub New(ByVal pAppId As String, ByVal pName As String, ByVal pContainerName As String)

      _AppId = pAppId
      _Name = pName
      _ContainerName = pContainerName

    End Sub

#End Region

  End Class
End Namespace
