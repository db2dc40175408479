' Presents a sheet for editing a synchronize-user-directory action, with a general page holding
' one user-directory drop-down followed by the appearance page. LoadSupportingData fills the
' drop-down with the repository's user directories, each item tagged with its entity.
' LoadEntityIntoUserInterface selects the item whose tag matches the action's directory, and
' WriteEntityFromUserInterface copies the selected tag back. Both therefore depend on the list
' having been filled first.
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Ui
Imports QuabeTor.Server.Ui.Sheet

Namespace Services.Management.Ui
Friend Class SynchronizeUserDirectoryActionSheet
    Inherits ActionSheet (Of SynchronizeUserDirectoryAction)

    ''' <summary>
    ''' One field instance is shared by the page layout, the list filling and the load and write
    ''' steps.
    ''' </summary>
    Private ReadOnly Property GeneralPage_UserDirectoryField As New DropDownField("[@ManagementService.Ui.SynchronizeUserDirectoryActionSheet.GeneralPage.UserDirectoryField.Title@]")

    Friend Sub New(ByVal pSynchronizeUserDirectoryAction As SynchronizeUserDirectoryAction)
        MyBase.New(Symbol.UserDirectory, pSynchronizeUserDirectoryAction)

        Initialize()
    End Sub

    Friend Sub New()
        Me.New(Nothing)
    End Sub

    Protected Overrides Sub InitializeUi()
        MyBase.InitializeUi

        Dim lGeneralPage As SheetPage = Pages.AddItem(New SheetPage("[@ManagementService.Ui.SynchronizeUserDirectoryActionSheet.GeneralPage.Title@]"))

        With lGeneralPage.Components.AddItem(New Group).CastAs (Of Group)
            .Components.Add (GeneralPage_UserDirectoryField)
        End With

        InitializeAppearancePage()
    End Sub

    Friend Overrides Function GetWindowWidth() As ComponentLength
        Return ComponentLength.FromAbsolute(775)
    End Function

    Friend Overrides Function GetWindowHeight() As ComponentLength
        Return ComponentLength.FromAbsolute(280)
    End Function

    Protected Overrides Sub LoadSupportingData()
        MyBase.LoadSupportingData

        With GeneralPage_UserDirectoryField
            ' Clearing first keeps repeated loads from duplicating entries.
            .Items.Clear

            For Each lUserDirectory In RuntimeContext.Repository.QueryEntities (Of UserDirectory)().Select (Function(qUserDirectory) qUserDirectory).OrderBy (Function(qUserDirectory) qUserDirectory.Name)
                ' The key is the id as text, the label is the name, and the tag is the entity
                ' itself, which the selection steps match and read.
                .Items.Add (New DropDownInput.DropDownItem (lUserDirectory.Id.ToString, lUserDirectory.Name, lUserDirectory))
            Next

            ' With no directories in the repository, nothing ends up selected.
            .SelectFirstOrNone

        End With
    End Sub

    Protected Overrides Sub LoadEntityIntoUserInterface()
        MyBase.LoadEntityIntoUserInterface

        With Entity
            GeneralPage_UserDirectoryField.SelectItemByTag (.UserDirectory)
        End With
    End Sub

    Protected Overrides Sub WriteEntityFromUserInterface()
        MyBase.WriteEntityFromUserInterface

        With Entity
            .UserDirectory = GeneralPage_UserDirectoryField.GetSelectedTag (Of UserDirectory)
        End With
    End Sub

End Class
End Namespace
