' Edits a reference to e-mail recipients by handing everything to one embedded editor that fills
' its page. On load the editor is given the sheet's Entity. On write, the entity copies its state
' from the editor's GetEntity result instead of being replaced, so the sheet keeps the instance it
' was built with. Neither override calls its base method, and no appearance page is added, unlike
' the action sheets.
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Ui


Namespace Services.Management.Ui
  Friend Class EMailMessageRecipientsReferenceSheet
    Inherits EntitySheet(Of EMailMessageRecipientsReference)


#Region "Construction"

    Friend Sub New(pEMailMessageRecipientsReference As EMailMessageRecipientsReference)
      MyBase.New(Symbol.EMailAddress, pEMailMessageRecipientsReference)


      Initialize()
    End Sub

    Friend Sub New()
      Me.New(Nothing)
    End Sub

#End Region

#Region "UI"

#Region "Components"

#Region "Page: General"

    Private ReadOnly Property GeneralPage_EMailMessageRecipientsReferenceEditor As New EMailMessageRecipientsReferenceEditor

#End Region


#End Region


    Protected Overrides Sub InitializeUi()
      MyBase.InitializeUi()


      With Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.EMailMessageRecipientsReferenceSheet.GeneralPage.Title@]")).Components.AddItem(New Group).CastAs(Of Group).Components
        With GeneralPage_EMailMessageRecipientsReferenceEditor
          ' Sizing the editor at 100% width and height lets it occupy the whole group.
          .Width = ComponentLength.FromPercentage(100)
          .Height = ComponentLength.FromPercentage(100)
        End With

        .Add(GeneralPage_EMailMessageRecipientsReferenceEditor)
      End With
    End Sub

    Friend Overrides Function GetWindowWidth() As ComponentLength
      Return ComponentLength.FromAbsolute(650)
    End Function

    Friend Overrides Function GetWindowHeight() As ComponentLength
      Return ComponentLength.FromAbsolute(450)
    End Function

#End Region

#Region "Control"

    Protected Overrides Sub LoadEntityIntoUserInterface()
      GeneralPage_EMailMessageRecipientsReferenceEditor.Entity = Entity
    End Sub

    Protected Overrides Sub WriteEntityFromUserInterface()
      Entity.CopyFrom(GeneralPage_EMailMessageRecipientsReferenceEditor.GetEntity)
    End Sub

#End Region

  End Class
End Namespace
