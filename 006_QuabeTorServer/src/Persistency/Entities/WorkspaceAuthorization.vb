' Authorization holding a list of workspace permissions. The two checks ask whether the granted
' list contains any, or all, of the requested permissions. With an empty request, the any-check
' returns False and the all-check returns True. Duplicate entries in either array do not change
' the result.
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
  Friend Class WorkspaceAuthorization
    Inherits Authorization

#Region "Enumerations"
    ''' <summary>
    ''' Every member has an explicit Byte value, so reordering the members does not change their
    ''' numbers.
    ''' </summary>
    Friend Enum WorkspacePermission As Byte
      RequestReportDocumentsFromReports = 0
      RequestReportDocumentsFromDatasourceObjects = 1
      SubscribeToReports = 2
      SubscribeToDatasourceObjects = 3
      ExecuteTasks = 4
      UseAlerting = 5
      ManageContent = 6
      DeployContent = 7
      ViewLibrary = 8
      SpecifyCustomSenderAndReplyToEMailAddresses = 9
      ManageDatasources = 10
      ManageConnections = 11
    End Enum
#End Region

#Region "Private"
    Private _Permissions As WorkspacePermission() = New WorkspacePermission() {}
#End Region

#Region "Interface"
    <EntityProperty()>
    Friend Property Permissions As WorkspacePermission()
      Get
        Return Me._Permissions
      End Get
      Set(value As WorkspacePermission())
        Me._Permissions = value
      End Set
    End Property

    ''' <summary>
    ''' Stops at the first match. With {ExecuteTasks, ViewLibrary} granted, asking for
    ''' (ManageContent, ViewLibrary) returns True on ViewLibrary.
    ''' </summary>
    Friend Function GrantsAnyPermission(ParamArray pPermissions As WorkspacePermission()) As Boolean
      For Each Permission In pPermissions
        If Me.Permissions.Contains(Permission) Then Return True
      Next

      Return False
    End Function
    ''' <summary>
    ''' Stops at the first miss. With {ExecuteTasks, ViewLibrary} granted, asking for (ExecuteTasks,
    ''' ManageContent) returns False on ManageContent.
    ''' </summary>
    Friend Function GrantsAllPermissions(ParamArray pPermissions As WorkspacePermission()) As Boolean
      For Each Permission In pPermissions
        If Not Me.Permissions.Contains(Permission) Then Return False
      Next

      Return True
    End Function
#End Region
  End Class
End Namespace
