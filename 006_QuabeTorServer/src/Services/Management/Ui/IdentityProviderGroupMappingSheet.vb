' Provides a one-page edit sheet for an IdentityProviderGroupMapping. It holds an identity
' provider group name, an administrator flag and an optional user group. LoadSupportingData fills
' the user group drop-down, LoadEntityIntoUserInterface copies the entity's values into the
' fields, and WriteEntityFromUserInterface copies them back. The user group picker is enabled only
' while the add-to-user-group checkbox is ticked.
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Ui

Namespace Services.Management.Ui
Friend Class IdentityProviderGroupMappingSheet
    Inherits EntitySheet(Of IdentityProviderGroupMapping)

    Private ReadOnly Property GeneralPage_IdentityProviderGroupNameField As New TextField("[@ManagementService.Ui.IdentityProviderGroupMappingSheet.GeneralPage.IdentityProviderGroupNameField.Title@]")
    Private ReadOnly Property GeneralPage_UsersOfThisGroupAreAdministratorsField As New CheckboxField("[@ManagementService.Ui.IdentityProviderGroupMappingSheet.GeneralPage.UsersOfThisGroupAreAdministratorsField.Title@]")
    Private ReadOnly Property GeneralPage_AddToUserGroupField As New CheckboxField("[@ManagementService.Ui.IdentityProviderGroupMappingSheet.GeneralPage.AddUsersToUserGroupField.Title@]")
    Private ReadOnly Property GeneralPage_UserGroupField As New DropDownField("[@ManagementService.Ui.IdentityProviderGroupMappingSheet.GeneralPage.UserGroupField.Title@]")

    Friend Sub New(pIdentityProviderGroupMapping As IdentityProviderGroupMapping)
        MyBase.New(Symbol.IdentityProvider, pIdentityProviderGroupMapping)

        Initialize()
    End Sub

    ''' <summary>
    ''' Passes Nothing as the mapping, so the base sheet is built without a supplied entity.
    ''' </summary>
    Friend Sub New()
        Me.New(Nothing)
    End Sub

    Protected Overrides Sub InitializeUi()
        MyBase.InitializeUi()

        ' Adds the general page, places a group on it, and puts all four fields into that group's
        ' components in display order.
        With Me.Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.IdentityProviderGroupMappingSheet.GeneralPage.Title@]")).Components.AddItem(New Group).CastAs(Of Group).Components
            .Add(Me.GeneralPage_IdentityProviderGroupNameField)
            .Add(Me.GeneralPage_UsersOfThisGroupAreAdministratorsField)
            .Add(Me.GeneralPage_AddToUserGroupField)
            ' Links the picker's enabled state to the checkbox so a group can be chosen only when
            ' users are to be added to one.
            AddHandler Me.GeneralPage_AddToUserGroupField.CheckedChanged, Sub() Me.GeneralPage_UserGroupField.Enabled = Me.GeneralPage_AddToUserGroupField.Checked
            ' Starts disabled to match an unchecked checkbox until that checkbox raises
            ' CheckedChanged.
            Me.GeneralPage_UserGroupField.Enabled = False
            .Add(Me.GeneralPage_UserGroupField)
        End With
    End Sub

    Friend Overrides Function GetWindowWidth() As ComponentLength
        Return ComponentLength.FromAbsolute(600)
    End Function

    Friend Overrides Function GetWindowHeight() As ComponentLength
        Return ComponentLength.FromAbsolute(280)
    End Function

    Protected Overrides Sub LoadSupportingData()
        MyBase.LoadSupportingData()

        With Me.GeneralPage_UserGroupField.Items
            ' Clears the old items first so that loading again does not list groups twice.
            .Clear()

            ' Lists only user groups whose UserDirectory is Nothing. Each item uses the group's Id
            ' as its key and the UserGroup entity as its tag.
            For Each lGroup In RuntimeContext.Repository.QueryEntities(Of UserGroup)(New EntityPropertyQueryCondition(NameOf(UserGroup.UserDirectory), EntityPropertyQueryOperator.Equals, Nothing))
                .Add(New DropDownInput.DropDownItem(lGroup.Id.ToString, lGroup.Name, lGroup))
            Next
        End With
    End Sub

    Protected Overrides Sub LoadEntityIntoUserInterface()
        With Me.Entity
            Me.GeneralPage_IdentityProviderGroupNameField.Text = .IdentityProviderGroupName
            Me.GeneralPage_UsersOfThisGroupAreAdministratorsField.Checked = .UsersOfThisGroupAreAdministrators
            Me.GeneralPage_AddToUserGroupField.Checked = .AddUsersToUserGroup
            ' Matches by tag against the items added in LoadSupportingData. A group that was not
            ' loaded there cannot be selected.
            Me.GeneralPage_UserGroupField.SelectItemByTag(.UserGroup)
        End With
    End Sub

    Protected Overrides Sub WriteEntityFromUserInterface()
        With Me.Entity
            .IdentityProviderGroupName = Me.GeneralPage_IdentityProviderGroupNameField.Text
            .UsersOfThisGroupAreAdministrators = Me.GeneralPage_UsersOfThisGroupAreAdministratorsField.Checked
            .AddUsersToUserGroup = Me.GeneralPage_AddToUserGroupField.Checked
            ' When the checkbox is cleared, the stored group is reset to Nothing, so a selection
            ' left in the disabled picker is not saved.
            If .AddUsersToUserGroup Then
                .UserGroup = Me.GeneralPage_UserGroupField.GetSelectedTag(Of UserGroup)(Nothing)
            Else
                .UserGroup = Nothing
            End If
        End With
    End Sub
End Class
End Namespace
