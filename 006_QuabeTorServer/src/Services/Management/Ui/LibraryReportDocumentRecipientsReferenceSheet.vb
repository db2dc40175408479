' Wraps a LibraryReportDocumentRecipientsReferenceEditor in a sheet window, with the editor
' filling the general page. Loading hands the sheet's entity to the editor. Writing copies the
' editor's GetEntity result into the sheet's entity with CopyFrom, so the sheet's entity object is
' updated in place rather than replaced. Neither load nor write calls its base implementation.
Imports QuabeTor.Server.Extensions
Imports QuabeTor.Server.Ui
Imports QuabeTor.Server.Persistency.Entities

Namespace Services.Management.Ui
  Friend Class LibraryReportDocumentRecipientsReferenceSheet
    Inherits EntitySheet(Of LibraryReportDocumentRecipientsReference)

#Region "GeneralPage"

    ''' <summary>
    ''' This single editor instance does all the field work. The sheet only places it and moves the
    ''' entity in and out.
    ''' </summary>
    Private ReadOnly Property GeneralPage_LibraryReportDocumentRecipientsReferenceEditor As New LibraryReportDocumentRecipientsReferenceEditor

#End Region

#Region "Constructor"

    Friend Sub New(pLibraryReportDocumentRecipientsReference As LibraryReportDocumentRecipientsReference)
      MyBase.New(Symbol.User, pLibraryReportDocumentRecipientsReference)

      Initialize()
    End Sub

    Friend Sub New()
      Me.New(Nothing)
    End Sub

#End Region

#Region "Sheet Members"

    Protected Overrides Sub InitializeUi()
      MyBase.InitializeUi()

      Dim lGeneralComponents = Me.Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.LibraryReportDocumentRecipientsReferenceSheet.GeneralPage.Title@]")).Components.AddItem(New Group).CastAs(Of Group)().Components

      Dim lLibraryReportDocumentRecipientsReferenceEditor = Me.GeneralPage_LibraryReportDocumentRecipientsReferenceEditor
      ' Percentage sizing makes the editor stretch to the group's full width and height instead of
      ' taking its own size.
      lLibraryReportDocumentRecipientsReferenceEditor.Width = ComponentLength.FromPercentage(100)
      lLibraryReportDocumentRecipientsReferenceEditor.Height = ComponentLength.FromPercentage(100)

      lGeneralComponents.Add(Me.GeneralPage_LibraryReportDocumentRecipientsReferenceEditor)
    End Sub

    Friend Overrides Function GetWindowWidth() As ComponentLength
      Return ComponentLength.FromAbsolute(650)
    End Function

    Friend Overrides Function GetWindowHeight() As ComponentLength
      Return ComponentLength.FromAbsolute(450)
    End Function

    Protected Overrides Sub LoadEntityIntoUserInterface()
      ' Passes the entity object itself to the editor rather than copying its values field by
      ' field.
      Me.GeneralPage_LibraryReportDocumentRecipientsReferenceEditor.Entity = Me.Entity
    End Sub

    Protected Overrides Sub WriteEntityFromUserInterface()
      ' CopyFrom writes the editor's result onto the existing entity, so holders of the sheet's
      ' Entity reference see the changes.
      Me.Entity.CopyFrom(Me.GeneralPage_LibraryReportDocumentRecipientsReferenceEditor.GetEntity())
    End Sub

#End Region

  End Class
End Namespace
