' Edits a condition report element in a property grid. LoadEntity copies the element's values into
' the grid's fields, and SaveEntity writes the name, code, condition and fail-on-filter-exception
' flag back to it.
Imports System.ComponentModel
Imports QuabeTor.Designer.Runtime
Imports QuabeTor.Interop

Namespace Ui
	Friend Partial Class ConditionReportElementPropertyGrid
		Inherits PropertyGrid

#Region "Constructor"
		Public Sub New()
			InitializeComponent()
		End Sub
#End Region

#Region "Private properties"
		Private ReadOnly Property ConditionElement As ConditionReportElementStructure
			Get
				' Evaluated again on every access, so it follows whatever Entity currently holds.
				Return Entity.CastAs(Of ConditionReportElementStructure)()
			End Get
		End Property
#End Region

#Region "Protected methods"
		Protected Overrides Function GetTitle() As String
			' The element's name is passed into the localized title template, so the title changes
			' along with the name.
			Return RuntimeContext.Localize("[@Designer.Ui.ConditionReportElementPropertyGrid.Title@]", ConditionElement.Name)
		End Function

		Protected Overrides Sub LoadEntity()
			GeneralCtg_NameFld.Value = ConditionElement.Name
			GeneralCtg_CodeFld.Value = ConditionElement.Code
			GeneralCtg_ConditionFld.Value = ConditionElement.Condition
			PreparationActionsCtg_PreparationActionsEdt.Value = ConditionElement.PreparationActions
			PreparationActionsCtg_FailOnFilterExceptionFld.Value = ConditionElement.FailOnFilterException
		End Sub

		Friend Overrides Sub SaveEntity()
			ConditionElement.Name = GeneralCtg_NameFld.Value
			ConditionElement.Code = GeneralCtg_CodeFld.Value
			ConditionElement.Condition = GeneralCtg_ConditionFld.Value
			ConditionElement.FailOnFilterException = PreparationActionsCtg_FailOnFilterExceptionFld.Value
		End Sub

		''' <summary>
		''' Gives the base class the field that holds the element's name.
		''' </summary>
		Protected Overrides Function GetNameEditor() As TextPropertyGridEditor
			Return GeneralCtg_NameFld
		End Function
#End Region

	End Class
End Namespace
