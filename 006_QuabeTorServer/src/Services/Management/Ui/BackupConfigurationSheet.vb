' Edits the backup configuration on a one-page sheet: whether backups run, how often, the
' destination directory, how many backups to keep and whether to zip them. The entity comes from
' BackupConfiguration.Read when the sheet is built, and these overrides do not call MyBase. The
' IsActive checkbox drives the other four fields. They start disabled, and its CheckedChanged
' handler enables or disables all four together to match its state.
Namespace Services.Management.Ui
Friend Class BackupConfigurationSheet
    Inherits QuabeTor.Server.Ui.EntitySheet(Of Persistency.Entities.BackupConfiguration)

#Region "General Page"
    Private WithEvents GeneralPage_IsActiveField As New QuabeTor.Server.Ui.CheckboxField("[@ManagementService.Ui.BackupConfigurationSheet.GeneralPage.IsActiveField.Title@]")
    Private WithEvents GeneralPage_FrequencyField As New QuabeTor.Server.Ui.DropDownField("[@ManagementService.Ui.BackupConfigurationSheet.GeneralPage.FrequencyField.Title@]")
    Private WithEvents GeneralPage_DestinationDirectoryPathField As New QuabeTor.Server.Ui.TextField("[@ManagementService.Ui.BackupConfigurationSheet.GeneralPage.DestinationDirectoryPathField.Title@]")
    Private WithEvents GeneralPage_NumberOfBackupsToKeepField As New QuabeTor.Server.Ui.NumberField("[@ManagementService.Ui.BackupConfigurationSheet.GeneralPage.NumberOfBackupsToKeepField.Title@]", 1, 1000)
    Private WithEvents GeneralPage_CompressToZipFiles As New QuabeTor.Server.Ui.CheckboxField("[@ManagementService.Ui.BackupConfigurationSheet.GeneralPage.CompressToZipFilesField.Title@]")
#End Region

#Region "Constructors"
    Friend Sub New()
        ' The configuration is read once here and handed to EntitySheet, so the sheet edits
        ' whatever Read returned at construction time.
        MyBase.New(QuabeTor.Server.Ui.Symbol.Backup, Persistency.Entities.BackupConfiguration.Read)
        Initialize()
    End Sub
#End Region

#Region "Methods"

#Region "Initialize UI"
    Protected Overrides Sub InitializeUi()
        MyBase.InitializeUi()

        With Pages.AddItem(New QuabeTor.Server.Ui.Sheet.SheetPage("[@ManagementService.Ui.BackupConfigurationSheet.GeneralPage.Title@]")).Components.AddItem(New QuabeTor.Server.Ui.Group).CastAs(Of QuabeTor.Server.Ui.Group).Components
            .Add(GeneralPage_IsActiveField)
            ' All four dependent fields follow the checkbox: ticking it enables them and clearing
            ' it disables them, whatever values the fields hold.
            AddHandler GeneralPage_IsActiveField.CheckedChanged, Sub()
                                                                     GeneralPage_FrequencyField.Enabled = GeneralPage_IsActiveField.Checked
                                                                     GeneralPage_DestinationDirectoryPathField.Enabled = GeneralPage_IsActiveField.Checked
                                                                     GeneralPage_NumberOfBackupsToKeepField.Enabled = GeneralPage_IsActiveField.Checked
                                                                     GeneralPage_CompressToZipFiles.Enabled = GeneralPage_IsActiveField.Checked
                                                                 End Sub
            ' Each dependent field is disabled before it is added; only the CheckedChanged handler
            ' above ever enables it.
            GeneralPage_FrequencyField.Enabled = False
            .Add(GeneralPage_FrequencyField)
            GeneralPage_DestinationDirectoryPathField.Enabled = False
            .Add(GeneralPage_DestinationDirectoryPathField)
            GeneralPage_NumberOfBackupsToKeepField.Enabled = False
            .Add(GeneralPage_NumberOfBackupsToKeepField)
            GeneralPage_CompressToZipFiles.Enabled = False
            .Add(GeneralPage_CompressToZipFiles)
        End With

        SelectedPage = Pages.First
    End Sub

    Friend Overrides Function GetWindowWidth() As QuabeTor.Server.Ui.ComponentLength
        Return QuabeTor.Server.Ui.ComponentLength.FromAbsolute(750)
    End Function

    Friend Overrides Function GetWindowHeight() As QuabeTor.Server.Ui.ComponentLength
        Return QuabeTor.Server.Ui.ComponentLength.FromAbsolute(315)
    End Function
#End Region

#Region "Load Supporting Data"
    Protected Overrides Sub LoadSupportingData()
        ' Fills the frequency drop-down from the BackupConfigurationFrequency enum, so its tags
        ' are the enum values used by SelectItemByTag and GetSelectedTag below.
        GeneralPage_FrequencyField.PopulateEnumValues(Of Persistency.Entities.BackupConfiguration.BackupConfigurationFrequency)()
    End Sub
#End Region

#Region "User Interface <-> Entity"
    Protected Overrides Sub LoadEntityIntoUserInterface()
        GeneralPage_IsActiveField.Checked = Entity.IsActive
        GeneralPage_FrequencyField.SelectItemByTag(Entity.Frequency)
        GeneralPage_DestinationDirectoryPathField.Text = Entity.DestinationDirectoryPath
        GeneralPage_NumberOfBackupsToKeepField.Value = Entity.NumberOfBackupsToKeep
        GeneralPage_CompressToZipFiles.Checked = Entity.CompressToZipFiles
    End Sub

    Protected Overrides Sub WriteEntityFromUserInterface()
        ' Written regardless of IsActive, so the dependent fields are saved even while they are
        ' disabled.
        Entity.IsActive = GeneralPage_IsActiveField.Checked
        ' Falls back to Daily when no frequency is selected.
        Entity.Frequency = GeneralPage_FrequencyField.GetSelectedTag(Of Persistency.Entities.BackupConfiguration.BackupConfigurationFrequency)(Persistency.Entities.BackupConfiguration.BackupConfigurationFrequency.Daily)
        Entity.DestinationDirectoryPath = GeneralPage_DestinationDirectoryPathField.Text
        ' The field's bounds of 1 to 1000 lie well inside Short's range of -32768 to 32767, so
        ' CShort cannot overflow for values within them; CShort rounds a fractional value to the
        ' nearest whole number, with halves going to even.
        Entity.NumberOfBackupsToKeep = CShort(GeneralPage_NumberOfBackupsToKeepField.Value)
        Entity.CompressToZipFiles = GeneralPage_CompressToZipFiles.Checked
    End Sub
#End Region

#End Region

End Class
End Namespace
