' Edits one e-mail recipients reference through four child fields: type and selector drop-downs,
' an expression field and a user containers field. Initialize adds the fields, LoadSupportingData
' fills the drop-downs from their enums, LoadEntityIntoUserInterface copies the entity into the
' fields, and WriteEntityFromUserInterface copies them back. The selector decides which of
' expression or user containers is shown and stored, so UpdateUserInterface and
' WriteEntityFromUserInterface list the same four selector values.
Imports QuabeTor.Server.Ui
Imports QuabeTor.Server.Persistency.Entities.EMailMessageRecipientsReference
Imports QuabeTor.Server.Collections

Namespace Services.Management.Ui
  Friend Class EMailMessageRecipientsReferenceEditor : Inherits EntityEditor(Of QuabeTor.Server.Persistency.Entities.EMailMessageRecipientsReference)

#Region "Fields"

    Private _TypeField As New DropDownField("[@ManagementService.Ui.EMailMessageRecipientsReferenceEditor.TypeField.Title@]")
    Private _SelectorField As New DropDownField("[@ManagementService.Ui.EMailMessageRecipientsReferenceEditor.SelectorField.Title@]")
    Private _ExpressionField As New ExpressionField("[@ManagementService.Ui.EMailMessageRecipientsReferenceEditor.ExpressionField.Title@]", ExpressionField.ExpressionType.DefaultDynamic)
    Private _UserContainersField As New UserContainersField("[@ManagementService.Ui.EMailMessageRecipientsReferenceEditor.UserContainersField.Title@]")

#End Region

#Region "Properties"

    Protected ReadOnly Property TypeField As DropDownField
      Get
        Return _TypeField
      End Get
    End Property

    Protected ReadOnly Property SelectorField As DropDownField
      Get
        Return _SelectorField
      End Get
    End Property

    Protected ReadOnly Property ExpressionField As ExpressionField
      Get
        Return _ExpressionField
      End Get
    End Property

    Protected ReadOnly Property UserContainersField As UserContainersField
      Get
        Return _UserContainersField
      End Get
    End Property

#End Region

#Region "Constructors"

    Friend Sub New()
      Me.Initialize()
      Me.VerticalScrollingType = ControlScrollingType.Never ' When nested in the content reference editor we want scrollbar on the scroller within that control, not on the main form.
    End Sub

#End Region

#Region "Methods"

    Protected Overrides Sub Initialize()
      MyBase.Initialize()
      With Me.ChildComponents
        .Add(Me.TypeField)
        .Add(Me.SelectorField)
        ' Any selector change re-runs UpdateUserInterface, switching which of the expression and
        ' user containers fields is visible.
        AddHandler Me.SelectorField.SelectionChanged, Sub() Me.UpdateUserInterface()
        .Add(Me.ExpressionField)
        ' Hidden at start so only the expression field shows, matching UpdateUserInterface's
        ' fallback to ExpressionReturningEMailAddresses, until a selection change runs that
        ' method.
        Me.UserContainersField.Visible = False
        .Add(Me.UserContainersField)
      End With
    End Sub

    ''' <summary>
    ''' Fills the drop-downs with the values of both enums; LoadEntityIntoUserInterface then selects
    ''' among these items by tag.
    ''' </summary>
    Protected Overrides Sub LoadSupportingData()
      MyBase.LoadSupportingData()
      Me.TypeField.PopulateEnumValues(Of EMailMessageRecipientsReferenceType)()
      Me.SelectorField.PopulateEnumValues(Of EMailMessageRecipientsReferenceSelector)()
    End Sub

    Protected Overrides Sub LoadEntityIntoUserInterface()
      Me.TypeField.SelectItemByTag(Me.Entity.Type)
      Me.SelectorField.SelectItemByTag(Me.Entity.Selector)
      Me.ExpressionField.Expression = Me.Entity.Expression
      Me.UserContainersField.UserContainers = Me.Entity.UserContainers.ToArray
    End Sub

    Protected Overrides Sub WriteEntityFromUserInterface()
      ' With nothing selected, Type falls back to ToRecipients and Selector to
      ' ExpressionReturningEMailAddresses.
      Me.Entity.Type = Me.TypeField.GetSelectedTag(Of EMailMessageRecipientsReferenceType)(EMailMessageRecipientsReferenceType.ToRecipients)
      Me.Entity.Selector = Me.SelectorField.GetSelectedTag(Of EMailMessageRecipientsReferenceSelector)(EMailMessageRecipientsReferenceSelector.ExpressionReturningEMailAddresses)
      ' Only the data for the chosen selector is kept: for example, ExpressionReturningUserNames
      ' stores the expression and empties UserContainers, while any other selector sets Expression
      ' to Nothing and replaces UserContainers with the field's list.
      Select Case Me.Entity.Selector
        Case EMailMessageRecipientsReferenceSelector.ExpressionReturningEMailAddresses, EMailMessageRecipientsReferenceSelector.ExpressionReturningUserNames, EMailMessageRecipientsReferenceSelector.ExpressionReturningUserMatchCodes, EMailMessageRecipientsReferenceSelector.ExpressionReturningUserGroupNames
          Me.Entity.Expression = Me.ExpressionField.Expression
          Me.Entity.UserContainers.Clear()
        Case Else
          Me.Entity.Expression = Nothing
          Me.Entity.UserContainers.ReplaceAll(Me.UserContainersField.UserContainers)
      End Select
    End Sub

    ''' <summary>
    ''' Exactly one of the two fields ends up visible; a missing selection counts as
    ''' ExpressionReturningEMailAddresses and shows the expression field.
    ''' </summary>
    Protected Sub UpdateUserInterface()
      Select Case Me.SelectorField.GetSelectedTag(Of EMailMessageRecipientsReferenceSelector)(EMailMessageRecipientsReferenceSelector.ExpressionReturningEMailAddresses)
        Case EMailMessageRecipientsReferenceSelector.ExpressionReturningEMailAddresses, EMailMessageRecipientsReferenceSelector.ExpressionReturningUserNames, EMailMessageRecipientsReferenceSelector.ExpressionReturningUserMatchCodes, EMailMessageRecipientsReferenceSelector.ExpressionReturningUserGroupNames
          Me.ExpressionField.Visible = True
          Me.UserContainersField.Visible = False
        Case Else
          Me.ExpressionField.Visible = False
          Me.UserContainersField.Visible = True
      End Select
    End Sub

#End Region

  End Class
End Namespace
