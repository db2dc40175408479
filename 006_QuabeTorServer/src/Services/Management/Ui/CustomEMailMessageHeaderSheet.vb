' Edits a CustomEMailMessageHeader entity on one sheet page with two expression fields, one for
' the header's name and one for its value. The constructor hands the entity and the e-mail symbol
' to EntitySheet and then calls Initialize. InitializeUi puts both fields into an untitled group.
' LoadEntityIntoUserInterface and WriteEntityFromUserInterface copy Name and Value in opposite
' directions, so a field added to one of them must also be added to the other.
Imports QuabeTor.Server.Ui
Imports QuabeTor.Server.Persistency.Entities

Namespace Services.Management.Ui

  Friend Class CustomEMailMessageHeaderSheet
    Inherits EntitySheet(Of CustomEMailMessageHeader)

    ''' <summary>
    ''' Built by a field initializer, which in Visual Basic runs after MyBase.New returns and before
    ''' the rest of the constructor, so the field already exists when Initialize is called.
    ''' </summary>
    Private _GeneralPage_NameField As ExpressionField = New ExpressionField("[@ManagementService.Ui.CustomEMailMessageHeaderSheet.GeneralPage.NameField.Title@]", ExpressionField.ExpressionType.DefaultDynamic)
    Private ReadOnly Property GeneralPage_NameField As ExpressionField
      Get
        Return _GeneralPage_NameField
      End Get
    End Property

    Private _GeneralPage_ValueField As ExpressionField = New ExpressionField("[@ManagementService.Ui.CustomEMailMessageHeaderSheet.GeneralPage.ValueField.Title@]", ExpressionField.ExpressionType.DefaultDynamic)
    Private ReadOnly Property GeneralPage_ValueField As ExpressionField
      Get
        Return _GeneralPage_ValueField
      End Get
    End Property



    Friend Sub New(pCustomEMailMessageHeader As CustomEMailMessageHeader)
      MyBase.New(Symbol.EMail, pCustomEMailMessageHeader)

      Initialize()
    End Sub

    Friend Sub New()
      Me.New(Nothing)
    End Sub

    Protected Overrides Sub InitializeUi()
      MyBase.InitializeUi()

      Dim lGeneralPage_Components As ComponentCollection(Of Component) = Pages.AddItem(New SheetPage("[@ManagementService.Ui.CustomEMailMessageHeaderSheet.GeneralPage.Title@]")).Components
      ' The group has no title; it only holds the two fields on the general page.
      Dim lDummyGroup As Group = lGeneralPage_Components.AddItem(New Group()).CastAs(Of Group)()
      Dim lDummyGroup_Components As ComponentCollection(Of Component) = lDummyGroup.Components

      lDummyGroup_Components.Add(GeneralPage_NameField)
      lDummyGroup_Components.Add(GeneralPage_ValueField)
    End Sub

    Friend Overrides Function GetWindowWidth() As ComponentLength
      Return ComponentLength.FromAbsolute(700)
    End Function

    Friend Overrides Function GetWindowHeight() As ComponentLength
      Return ComponentLength.FromAbsolute(220)
    End Function

    Protected Overrides Sub LoadEntityIntoUserInterface()
      GeneralPage_NameField.Expression = Entity.Name
      GeneralPage_ValueField.Expression = Entity.Value
    End Sub

    ''' <summary>
    ''' Both expressions go back to the entity exactly as typed, with no checks in this method.
    ''' </summary>
    Protected Overrides Sub WriteEntityFromUserInterface()
      Entity.Name = GeneralPage_NameField.Expression
      Entity.Value = GeneralPage_ValueField.Expression
    End Sub
  End Class

End Namespace
