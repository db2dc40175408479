' Edits one recipients reference, where a drop-down of selector enum values decides where
' recipients come from. Four selectors take recipients from an expression; every other selector
' takes them from a list of user containers. A change of selection runs UpdateUserInterface, which
' shows only the field for the chosen mode. On write, the half that the mode does not use is
' cleared, so the entity keeps data for one mode only. LoadSupportingData fills the drop-down, and
' loading then selects the item whose tag matches the entity's selector.
Imports QuabeTor.Server.Extensions
Imports QuabeTor.Server.Ui
Imports QuabeTor.Server.Persistency.Entities

Namespace Services.Management.Ui
  Friend Class LibraryReportDocumentRecipientsReferenceEditor
    Inherits EntityEditor(Of LibraryReportDocumentRecipientsReference)

#Region "Visual Components"

    Protected ReadOnly Property SelectorField As New DropDownField("[@ManagementService.Ui.LibraryReportDocumentRecipientsReferenceEditor.SelectorField.Title@]")

    Protected ReadOnly Property ExpressionField As New ExpressionField("[@ManagementService.Ui.LibraryReportDocumentRecipientsReferenceEditor.ExpressionField.Title@]", Global.QuabeTor.Server.Ui.ExpressionField.ExpressionType.DefaultDynamic)

    Protected ReadOnly Property UserContainersField As New UserContainersField("[@ManagementService.Ui.LibraryReportDocumentRecipientsReferenceEditor.UserContainersField.Title@]")

#End Region

#Region "Constructor"

    Friend Sub New()
      MyBase.New()

      Me.Initialize()

      ' Set after Initialize, so the editor never shows a vertical scrollbar and relies on its
      ' container for sizing.
      Me.VerticalScrollingType = ControlScrollingType.Never
    End Sub

#End Region

#Region "Base Members"

    Protected Overrides Sub Initialize()
      MyBase.Initialize()

      Dim lComponents = Me.ChildComponents

      lComponents.Add(Me.SelectorField)
      ' The lambda re-runs the visibility switch on every selection change, keeping the shown
      ' field in step with the drop-down.
      AddHandler Me.SelectorField.SelectionChanged, Sub() Me.UpdateUserInterface()

      lComponents.Add(Me.ExpressionField)

      ' Starts hidden, while the expression field starts visible, until a selection change calls
      ' UpdateUserInterface.
      Me.UserContainersField.Visible = False
      lComponents.Add(Me.UserContainersField)
    End Sub

    Protected Overrides Sub LoadSupportingData()
      MyBase.LoadSupportingData()

      Me.SelectorField.PopulateEnumValues(Of LibraryReportDocumentRecipientsReference.LibraryReportDocumentRecipientsReferenceSelector)()
    End Sub

    Protected Overrides Sub LoadEntityIntoUserInterface()
      Me.SelectorField.SelectItemByTag(Me.Entity.Selector)

      Me.ExpressionField.Expression = Me.Entity.Expression

      ' ToArray hands the field a separate array rather than the entity's own collection, so edits
      ' reach the entity only through WriteEntityFromUserInterface.
      Me.UserContainersField.UserContainers = Me.Entity.UserContainers.ToArray
    End Sub

    Protected Overrides Sub WriteEntityFromUserInterface()
      ' With no selection, the default Nothing becomes the enum's zero value.
      Me.Entity.Selector = Me.SelectorField.GetSelectedTag(Of LibraryReportDocumentRecipientsReference.LibraryReportDocumentRecipientsReferenceSelector)(Nothing)

      ' For example, ExpressionReturningUserGroupNames keeps the expression and empties
      ' UserContainers. Any non-expression selector sets Expression to Nothing and replaces the
      ' containers with the field's list.
      Select Case Me.Entity.Selector
        Case LibraryReportDocumentRecipientsReference.LibraryReportDocumentRecipientsReferenceSelector.ExpressionReturningUserNames, LibraryReportDocumentRecipientsReference.LibraryReportDocumentRecipientsReferenceSelector.ExpressionReturningUserMatchCodes, LibraryReportDocumentRecipientsReference.LibraryReportDocumentRecipientsReferenceSelector.ExpressionReturningUserEMailAddresses, LibraryReportDocumentRecipientsReference.LibraryReportDocumentRecipientsReferenceSelector.ExpressionReturningUserGroupNames
          Me.Entity.Expression = Me.ExpressionField.Expression
          Me.Entity.UserContainers.Clear()

        Case Else
          Me.Entity.Expression = Nothing
          Me.Entity.UserContainers.ReplaceAll(Me.UserContainersField.UserContainers)
      End Select
    End Sub

#End Region

#Region "LibraryReportDocumentRecipientsReferenceEditor Members"

    ''' <summary>
    ''' Uses the same four-case split as WriteEntityFromUserInterface. The two must stay in sync so
    ''' the field the user sees is the one that gets saved.
    ''' </summary>
    Protected Sub UpdateUserInterface()
      Select Case Me.SelectorField.GetSelectedTag(Of LibraryReportDocumentRecipientsReference.LibraryReportDocumentRecipientsReferenceSelector)(Nothing)
        Case LibraryReportDocumentRecipientsReference.LibraryReportDocumentRecipientsReferenceSelector.ExpressionReturningUserNames, LibraryReportDocumentRecipientsReference.LibraryReportDocumentRecipientsReferenceSelector.ExpressionReturningUserMatchCodes, LibraryReportDocumentRecipientsReference.LibraryReportDocumentRecipientsReferenceSelector.ExpressionReturningUserEMailAddresses, LibraryReportDocumentRecipientsReference.LibraryReportDocumentRecipientsReferenceSelector.ExpressionReturningUserGroupNames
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
