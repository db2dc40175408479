''' <summary>
''' Holds the deployment profiles, one for each remote deployment web service.
''' </summary>
Public Class DeploymentConfigurationStructure
    Inherits RootEntityStructure
#Region "Properties"
    ''' <summary>
    ''' The deployment profiles.
    ''' </summary>
    <InteropStructurePropertyAttribute(False)>
    Public ReadOnly Property Profiles As New InteropStructureCollection(Of DeploymentProfileStructure)
#End Region
End Class

''' <summary>
''' Holds where the remote deployment web service is reached, as Protocol, Host and Port. Port is a
''' Short, so only values up to 32767 fit; the default of 14999 is within that range.
''' </summary>
Public Class DeploymentProfileStructure
    Inherits EntityStructure
#Region "Properties"
    ''' <summary>
    ''' The name of the deployment profile.
    ''' </summary>
    ''' <value></value>
    <InteropStructurePropertyAttribute(False)>
    Public Property Name As String = String.Empty
    ''' <summary>
    ''' The communication protocol of the remote deployment web service.
    ''' </summary>
    ''' <value></value>
    <InteropStructurePropertyAttribute(False)>
    Public Property Protocol As WebProtocol = WebProtocol.Http
    ''' <summary>
    ''' The communication host address of the remote deployment web service.
    ''' </summary>
    ''' <value></value>
    <InteropStructurePropertyAttribute(False)>
    Public Property Host As String = String.Empty
    ''' <summary>
    ''' The communication port of the remote deployment web service.
    ''' </summary>
    ''' <value></value>
    <InteropStructurePropertyAttribute(False)>
    Public Property Port As Short = 14999
#End Region
End Class

''' <summary>
''' Carries one package together with its raw Content bytes. Content stays Nothing until it is
''' assigned.
''' </summary>
Public Class DeploymentPackageStructure
    Inherits InteropStructure

#Region "Properties"
    ''' <summary>
    ''' The name.
    ''' </summary>
    ''' <value></value>
    <InteropStructurePropertyAttribute(False)>
    Public Property Name As String = String.Empty
    ''' <summary>
    ''' The description.
    ''' </summary>
    ''' <value></value>
    <InteropStructurePropertyAttribute(False)>
    Public Property Description As String = String.Empty
    ''' <summary>
    ''' The source.
    ''' </summary>
    ''' <value></value>
    <InteropStructurePropertyAttribute(False)>
    Public Property Source As String = String.Empty
    ''' <summary>
    ''' The package content.
    ''' </summary>
    ''' <value></value>
    <InteropStructurePropertyAttribute(False)>
    Public Property Content As Byte() = Nothing
    ''' <summary>
    ''' Flag that indicates if the package was generated using a SilentMode.
    ''' </summary>
    ''' <value></value>
    <InteropStructurePropertyAttribute(False)>
    Public Property SilentMode As Boolean = False
#End Region

#Region "Constructors"
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Stores each argument as given, so passing Nothing replaces the String.Empty defaults with
    ''' Nothing.
    ''' </summary>
    Public Sub New(pName As String, pDescription As String, pSource As String, pContent As Byte(), pSilentMode As Boolean)
        Me.Name = pName
        Me.Description = pDescription
        Me.Source = pSource
        ' The array reference is kept, not copied, so later changes the caller makes to the array
        ' show through here.
        Me.Content = pContent
        Me.SilentMode = pSilentMode
    End Sub
#End Region
End Class

''' <summary>
''' Notifications starts as an empty collection rather than Nothing on a freshly built result.
''' </summary>
Public Class DeploymentResultStructure
    Inherits InteropStructure

#Region "Properties"
    ''' <summary>
    ''' The error notifications.
    ''' </summary>
    <InteropStructurePropertyAttribute(False)>
    Public Property Notifications As New InteropStructureCollection(Of NotificationStructure)
#End Region
End Class
