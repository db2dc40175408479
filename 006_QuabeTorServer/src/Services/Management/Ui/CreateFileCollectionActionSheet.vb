' Edits an action that creates a file collection and holds only the collection's name. The dialog
' has one general page with a text field, followed by the appearance page, in a 600 by 280 window.
' Loading copies Entity.Name into the field and writing copies it back, each after the base class
' has handled its own part.
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Ui


Namespace Services.Management.Ui
  Friend Class CreateFileCollectionActionSheet
    Inherits ActionSheet(Of CreateFileCollectionAction)


#Region "Construction"

    Friend Sub New(pCreateFileCollectionAction As CreateFileCollectionAction)
      MyBase.New(Symbol.Folder, pCreateFileCollectionAction)


      Initialize()
    End Sub

    Friend Sub New()
      Me.New(Nothing)
    End Sub

#End Region

#Region "UI"

#Region "Components"

#Region "Page: General"

    Private ReadOnly Property GeneralPage_NameField As New TextField("[@ManagementService.Ui.CreateFileCollectionActionSheet.GeneralPage.NameField.Title@]")

#End Region


#End Region


    Protected Overrides Sub InitializeUi()
      MyBase.InitializeUi()

      With Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.CreateFileCollectionActionSheet.GeneralPage.Title@]")).Components.AddItem(New Group).CastAs(Of Group).Components
        .Add(GeneralPage_NameField)
      End With

      ' Added after the general page, so the appearance page comes second in the page order.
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

    Protected Overrides Sub LoadEntityIntoUserInterface()
      MyBase.LoadEntityIntoUserInterface()


      GeneralPage_NameField.Text = Entity.Name
    End Sub

    Protected Overrides Sub WriteEntityFromUserInterface()
      MyBase.WriteEntityFromUserInterface()


      ' The text is stored exactly as typed; this sheet does no trimming and no empty check.
      Entity.Name = GeneralPage_NameField.Text
    End Sub

#End Region

  End Class
End Namespace
