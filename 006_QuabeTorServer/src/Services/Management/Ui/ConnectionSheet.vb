' Serves as the shared base for connection edit sheets. It owns the name field, builds the general
' page with one group holding that field, and maps the entity's Name to and from the field.
' Subclasses call these overrides first and then append their own fields to the same group.
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Ui

Namespace Services.Management.Ui
Friend MustInherit Class ConnectionSheet(Of T As Connection)
  Inherits EntitySheet(Of T)

#Region "GeneralPage"

  Private _GeneralPage_NameField As TextField

#End Region

#Region "GeneralPage"

  Protected ReadOnly Property GeneralPage_NameField As TextField
    Get
      Return Me._GeneralPage_NameField
    End Get
  End Property

#End Region

  Friend Sub New()
    Me.New(Nothing)
  End Sub

  Friend Sub New(pConnection As T)
    MyBase.New(Symbol.Connection, pConnection)

    Me._GeneralPage_NameField = New TextField("[@ManagementService.Ui.ConnectionSheet.GeneralPage.NameField.Title@]")

    ' The name field is also placed in a group on ChildComponents here at construction, apart from
    ' the page group built in InitializeUi.
    Me.ChildComponents.Add(New Group)

    Me.ChildComponents.Last.CastAs(Of Group).Components.Add(Me.GeneralPage_NameField)
  End Sub

  Protected Overrides Sub InitializeUi()
    ' The general page is added before MyBase.InitializeUi runs, which keeps it first among the
    ' pages that subclasses reach through Pages.First.
    Dim vGeneralPage As Sheet.SheetPage = Me.Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.ConnectionSheet.GeneralPage.Title@]"))
    Dim vGeneralPage_GeneralGroup As Group = vGeneralPage.Components.AddItem(New Group).CastAs(Of Group)

    vGeneralPage_GeneralGroup.Components.Add(Me.GeneralPage_NameField)

    MyBase.InitializeUi()
  End Sub

  ''' <summary>
  ''' No base call is made here. Subclasses call this method to get the name loaded.
  ''' </summary>
  Protected Overrides Sub LoadEntityIntoUserInterface()
    Me.GeneralPage_NameField.Text = MyBase.Entity.Name
  End Sub

  Protected Overrides Sub WriteEntityFromUserInterface()
    MyBase.Entity.Name = Me.GeneralPage_NameField.Text
  End Sub

End Class
End Namespace
