' Shows one deployment profile in a single-page sheet and copies its name, protocol, host, port
' and access key between the entity and the fields. The constructor hands the profile and a symbol
' to the base sheet and then calls Initialize. InitializeUi lays the fields into one group on the
' page. LoadSupportingData fills the protocol list that LoadEntityIntoUserInterface selects from
' by tag. The access key is stored encrypted on the entity, appears as plain text in its field,
' and is encrypted again on every write.
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Ui
Imports QuabeTor.Server.Web

Namespace Services.Management.Ui
    Friend Class DeploymentProfileSheet : Inherits EntitySheet(Of DeploymentProfile)

        Private ReadOnly Property GeneralPage_NameField As New TextField("[@ManagementService.Ui.DeploymentProfileSheet.GeneralPage.NameField.Title@]")
        Private ReadOnly Property GeneralPage_ProtocolField As New DropDownField("[@ManagementService.Ui.DeploymentProfileSheet.GeneralPage.ProtocolField.Title@]")
        Private ReadOnly Property GeneralPage_HostField As New TextField("[@ManagementService.Ui.DeploymentProfileSheet.GeneralPage.HostField.Title@]")
        Private ReadOnly Property GeneralPage_AccessKeyField As New TextField("[@ManagementService.Ui.DeploymentProfileSheet.GeneralPage.AccessKey.Title@]")
        ''' <summary>
        ''' The field is given bounds of 1 and 32767.
        ''' </summary>
        Private ReadOnly Property GeneralPage_PortField As New NumberField("[@ManagementService.Ui.DeploymentProfileSheet.GeneralPage.PortField.Title@]", 1, 32767)

        Friend Sub New()
            ' Passes Nothing on to the other constructor, so both constructors share one path
            ' through the base constructor and Initialize.
            Me.New(Nothing)
        End Sub

        Friend Sub New(ByVal pDeploymentProfile As DeploymentProfile)
            MyBase.New(Symbol.Deployment, pDeploymentProfile)
            ' Initialize runs only after the base constructor has received the profile.
            Me.Initialize()
        End Sub

        Protected Overrides Sub InitializeUi()
            MyBase.InitializeUi()

            ' Creates the only page and one Group on it. The result of AddItem is cast to Group so
            ' the fields go into that group's component list and not straight onto the page.
            Dim lComponents = Me.Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.DeploymentProfileSheet.GeneralPage.Title@]")).Components.AddItem(New Group).CastAs(Of Group)().Components
            ' The fields appear in the group in the order they are added here, so the port comes
            ' before the access key.
            lComponents.Add(Me.GeneralPage_NameField)
            lComponents.Add(Me.GeneralPage_ProtocolField)
            lComponents.Add(Me.GeneralPage_HostField)
            lComponents.Add(Me.GeneralPage_PortField)
            lComponents.Add(Me.GeneralPage_AccessKeyField)

            ' The sheet has just this one page, so First selects the general page.
            Me.SelectedPage = Me.Pages.First()
        End Sub

        Friend Overrides Function GetWindowWidth() As ComponentLength
            ' The window is a fixed 550 by 340 and does not depend on its content.
            Return ComponentLength.FromAbsolute(550)
        End Function

        Friend Overrides Function GetWindowHeight() As ComponentLength
            Return ComponentLength.FromAbsolute(340)
        End Function

        Protected Overrides Sub LoadSupportingData()
            MyBase.LoadSupportingData()

            ' Only the Http and Https values are offered in the protocol list.
            Me.GeneralPage_ProtocolField.PopulateSelectedEnumValues(WebProtocol.Http, WebProtocol.Https)
        End Sub

        Protected Overrides Sub LoadEntityIntoUserInterface()
            Me.GeneralPage_NameField.Text = Me.Entity.Name
            ' The entity's protocol is found by tag among the items that LoadSupportingData added.
            Me.GeneralPage_ProtocolField.SelectItemByTag(Me.Entity.Protocol)
            Me.GeneralPage_HostField.Text = Me.Entity.Host
            Me.GeneralPage_PortField.Value = Me.Entity.Port
            Me.GeneralPage_AccessKeyField.Text = Me.Entity.AccessKey.PlainText
        End Sub

        Protected Overrides Sub WriteEntityFromUserInterface()
            Me.Entity.Name = Me.GeneralPage_NameField.Text
            ' If no item is selected, Http is used as the protocol.
            Me.Entity.Protocol = Me.GeneralPage_ProtocolField.GetSelectedTag(Of WebProtocol)(WebProtocol.Http)
            Me.Entity.Host = Me.GeneralPage_HostField.Text
            Me.Entity.Port = Me.GeneralPage_PortField.Value
            ' Every write builds a new EncryptedString from the field text, which replaces the key
            ' the entity held before.
            Me.Entity.AccessKey = Data.EncryptedString.FromPlainText(Me.GeneralPage_AccessKeyField.Text)
        End Sub

    End Class
End Namespace
