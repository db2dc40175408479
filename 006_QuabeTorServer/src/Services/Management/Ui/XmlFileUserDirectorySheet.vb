' Edit sheet for an XML-file user directory, with one general page holding name and file-path text
' fields whose values the load and write overrides copy to and from the entity. The layout and the
' 650 by 220 size match the CSV-file directory sheet.
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Ui

Namespace Services.Management.Ui
  Friend Class XmlFileUserDirectorySheet : Inherits EntitySheet(Of XmlFileUserDirectory)
    Friend Sub New(pXmlFileUserDirectory As XmlFileUserDirectory)
      MyBase.New(Symbol.UserDirectory, pXmlFileUserDirectory)

      ' Called once the field initializers have run after MyBase.New, so both fields are ready.
      Initialize()
    End Sub

    Friend Sub New()
      ' Chains to the entity constructor, so initialization still happens without an entity.
      Me.New(Nothing)
    End Sub

#Region "General Page"
    Private ReadOnly _GeneralPage_NameField As New TextField("[@ManagementService.Ui.XmlFileUserDirectorySheet.GeneralPage.NameField.Title@]")
    Private ReadOnly _GeneralPage_FilePathField As New TextField("[@ManagementService.Ui.XmlFileUserDirectorySheet.GeneralPage.FilePathField.Title@]")

    Private ReadOnly Property GeneralPage_NameField As TextField
      Get
        Return _GeneralPage_NameField
      End Get
    End Property

    Private ReadOnly Property GeneralPage_FilePathField As TextField
      Get
        Return _GeneralPage_FilePathField
      End Get
    End Property

#End Region

    Protected Overrides Sub InitializeUi()
      Dim lGroupComponents As ComponentCollection(Of Component)

      MyBase.InitializeUi()

      ' General page
      With Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.XmlFileUserDirectorySheet.GeneralPage.Title@]")).Components.AddItem(New Group).CastAs(Of Group)
        lGroupComponents = .Components

        lGroupComponents.Add(GeneralPage_NameField)
        lGroupComponents.Add(GeneralPage_FilePathField)
      End With
    End Sub

    Friend Overrides Function GetWindowWidth() As ComponentLength
      Return ComponentLength.FromAbsolute(650)
    End Function

    Friend Overrides Function GetWindowHeight() As ComponentLength
      Return ComponentLength.FromAbsolute(220)
    End Function

    Protected Overrides Sub LoadEntityIntoUserInterface()
      GeneralPage_NameField.Text = Entity.Name
      GeneralPage_FilePathField.Text = Entity.FilePath
    End Sub

    Protected Overrides Sub WriteEntityFromUserInterface()
      ' Text is written back as typed, with no trimming or validation at this point.
      Entity.Name = GeneralPage_NameField.Text
      Entity.FilePath = GeneralPage_FilePathField.Text
    End Sub
  End Class
End Namespace
