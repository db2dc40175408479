' Edits a single filter value through one text field, copying the entity's Value into it on load
' and the text back on write.
Namespace Ui
  Friend Class FilterValueSheet
    Inherits EntitySheet(Of Persistency.Entities.FilterValue)

#Region "Controls"

    Private WithEvents GeneralPage_ValueField As New TextField("[@Core.Ui.FilterValueSheet.GeneralPage.ValueField.Title@]")

#End Region

#Region "Construction"

    Friend Sub New(ByVal pFilterValue As Persistency.Entities.FilterValue)
      MyBase.New(Symbol.Filter, pFilterValue)
      ' Initialize is called once the base constructor has received the entity; the parameterless
      ' constructor below passes Nothing for it.
      Me.Initialize()

    End Sub

    Friend Sub New()
      Me.New(Nothing)
    End Sub

#End Region

#Region "Methods"

    Protected Overrides Sub InitializeUi()
      MyBase.InitializeUi()
      ' Builds the single page, with one group containing only the value field.
      Me.Pages.AddItem(New Sheet.SheetPage("[@Core.Ui.FilterValueSheet.GeneralPage.Title@]")).Components.AddItem(New Group).CastAs(Of Group).Components.Add(Me.GeneralPage_ValueField)

    End Sub

    ''' <summary>
    ''' A fixed window of 500 by 180, sized for the single field.
    ''' </summary>
    Friend Overrides Function GetWindowWidth() As QuabeTor.Server.Ui.ComponentLength
      Return QuabeTor.Server.Ui.ComponentLength.FromAbsolute(500)
    End Function

    Friend Overrides Function GetWindowHeight() As QuabeTor.Server.Ui.ComponentLength
      Return QuabeTor.Server.Ui.ComponentLength.FromAbsolute(180)
    End Function

    Protected Overrides Sub LoadEntityIntoUserInterface()
      Me.GeneralPage_ValueField.Text = MyBase.Entity.Value

    End Sub

    Protected Overrides Sub WriteEntityFromUserInterface()
      MyBase.Entity.Value = Me.GeneralPage_ValueField.Text

    End Sub

#End Region

  End Class
End Namespace
