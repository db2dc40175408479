' Edits an action that empties a file collection chosen by name. The dropdown is filled from the
' file collection names of the current action hierarchy in the management service context, so only
' names known there can be picked. Each item uses the name as its key, its caption and its tag.
' Loading selects by the stored name, and writing reads the selected tag back as a string.
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Ui


Namespace Services.Management.Ui
  Friend Class RemoveAllContentFromFileCollectionActionSheet
    Inherits ActionSheet(Of RemoveAllContentFromFileCollectionAction)


#Region "Construction"

    Friend Sub New(pRemoveAllContentFromFileCollectionAction As RemoveAllContentFromFileCollectionAction)
      MyBase.New(Symbol.Folder, pRemoveAllContentFromFileCollectionAction)


      Initialize()
    End Sub

    Friend Sub New()
      Me.New(Nothing)
    End Sub

#End Region

#Region "UI"

#Region "Components"

#Region "Page: General"

    Private ReadOnly Property GeneralPage_FileCollectionNameField As New DropDownField("[@ManagementService.Ui.RemoveAllContentFromFileCollectionActionSheet.GeneralPage.FileCollectionNameField.Title@]")

#End Region


#End Region


    Protected Overrides Sub InitializeUi()
      MyBase.InitializeUi()

      With Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.RemoveAllContentFromFileCollectionActionSheet.GeneralPage.Title@]")).Components.AddItem(New Group).CastAs(Of Group).Components
        .Add(GeneralPage_FileCollectionNameField)
      End With

      InitializeAppearancePage()
    End Sub

    Friend Overrides Function GetWindowWidth() As ComponentLength
      Return ComponentLength.FromAbsolute(600)
    End Function

    Friend Overrides Function GetWindowHeight() As ComponentLength
      Return ComponentLength.FromAbsolute(280)
    End Function

#End Region

#Region "Control"

    Protected Overrides Sub LoadSupportingData()
      MyBase.LoadSupportingData()


      With GeneralPage_FileCollectionNameField.Items
        .Clear()

        ' Names are listed in the order the hierarchy returns them; unlike the datasource list,
        ' they are not sorted here.
        For Each lFileCollectionName In ManagementServiceContext.GetCurrentActionHierarchy.GetFileCollectionNames
          .Add(New DropDownInput.DropDownItem(lFileCollectionName, lFileCollectionName, lFileCollectionName))
        Next
      End With


      ' Gives a default selection: the first name, or nothing when the hierarchy has no file
      ' collections.
      GeneralPage_FileCollectionNameField.SelectFirstOrNone()
    End Sub

    Protected Overrides Sub LoadEntityIntoUserInterface()
      MyBase.LoadEntityIntoUserInterface()


      GeneralPage_FileCollectionNameField.SelectItemByTag(Entity.FileCollectionName)
    End Sub

    Protected Overrides Sub WriteEntityFromUserInterface()
      MyBase.WriteEntityFromUserInterface()


      ' With no names or no selection, the fallback stores Nothing as FileCollectionName.
      Entity.FileCollectionName = GeneralPage_FileCollectionNameField.GetSelectedTag(Of String)(Nothing)
    End Sub

#End Region

  End Class
End Namespace
