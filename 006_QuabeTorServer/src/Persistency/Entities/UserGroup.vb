' Named group of users tied to a user directory. It fulfils UserContainer by returning its Name
' and its Users list, so ContainsUser searches this group's members. The Name is also exposed
' through IHaveAName. Validation rejects an empty name. The directory is held both as an entity
' reference and as a separate Id string.
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
  Partial Friend Class UserGroup
    Inherits UserContainer
    Implements IHaveAName

#Region "Private"
    Private _Name As String = String.Empty
    Private _UserDirectory As UserDirectory = Nothing
    ''' <summary>
    ''' Set independently of UserDirectory; nothing in this class derives one from the other.
    ''' </summary>
    Private _UserDirectoryId As String = String.Empty
    ''' <summary>
    ''' Created once per group, and the Users property is read-only. Callers change membership
    ''' through this list instead of replacing it.
    ''' </summary>
    Private _Users As New EntityList(Of User)
#End Region

#Region "Interface"
    ''' <summary>
    ''' Private explicit implementation: Name is reachable through the IHaveAName interface without
    ''' a second public member.
    ''' </summary>
    Private ReadOnly Property IHaveAName_Name As String Implements IHaveAName.Name
      Get
        Return Me.Name
      End Get
    End Property
    <EntityProperty(EntityPropertyFeature.Indexed)>
    Friend Property Name As String
      Get
        Return Me._Name
      End Get
      Set(value As String)
        Me._Name = value
      End Set
    End Property
    <EntityProperty(EntityPropertyFeature.Indexed,
              EntityPropertyFeature.CascadedDeletion)>
    Friend Property UserDirectory As UserDirectory
      Get
        Return Me._UserDirectory
      End Get
      Set(value As UserDirectory)
        Me._UserDirectory = value
      End Set
    End Property
    <EntityProperty(EntityPropertyFeature.Indexed)>
    Friend Property UserDirectoryId As String
      Get
        Return Me._UserDirectoryId
      End Get
      Set(value As String)
        Me._UserDirectoryId = value
      End Set
    End Property
    <ChildEntityList(ChildEntityListFeature.Indexed,
                   ChildEntityListFeature.CascadedRemoval)>
    Friend ReadOnly Property Users As EntityList(Of User)
      Get
        Return Me._Users
      End Get
    End Property
#End Region

#Region "Overrides"
    Protected Overrides Sub CollectValidationMessages(pResult As Validation.EntityValidationResult)
      MyBase.CollectValidationMessages(pResult)

      ' Nothing also compares equal to String.Empty here, so an unset name is flagged too.
      If Me.Name = String.Empty Then
        pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(Me.Name)))
      End If
    End Sub

    Friend Overrides Function GetName() As String
      Return Me.Name
    End Function

    Friend Overrides Function GetUsers() As IEnumerable(Of User)
      ' Hands back the group's own EntityList rather than a snapshot, so ContainsUser sees current
      ' membership.
      Return Me.Users
    End Function
#End Region

  End Class
End Namespace
