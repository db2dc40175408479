' Maps Excel report element exclusion settings onto a behavior drop-down and a replacement-text
' field of a property grid, and back again, offering four behaviors. Replacement text is kept and
' editable only for ExcludeElement and ExcludeChart. For other behaviors the Value getter drops
' it, and UpdateUi, rerun whenever a behavior is committed, enables the field only for these same
' two cases.
Option Strict On
Option Explicit On
Option Infer On

Imports System.Linq
Imports QuabeTor.Designer.Runtime
Imports QuabeTor.Designer.Data

Imports ExclusionSettingsStructure = QuabeTor.Interop.MicrosoftExcelReportVisualizationReportElementExclusionSettingsStructure
Imports InteropEnum = QuabeTor.Interop.MicrosoftExcelReportVisualizationReportElementExclusionBehavior

Namespace Ui
  Partial Class MicrosoftExcelReportVisualizationReportElementExclusionSettingsPropertyGridEditor

    Friend Property Value() As ExclusionSettingsStructure
      Get

        Dim lSettings As New ExclusionSettingsStructure
        lSettings.ExclusionBehavior = CType(CByte(ExclusionBehaviorFld.Value), InteropEnum)

        ' Replacement text only supported if content is either removed or replaced
        Select Case lSettings.ExclusionBehavior
          ' Example: with ExcludeRows selected and text typed in the field, Value returns
          ' ReplacementText Nothing. This case list must match the one in UpdateUi.
          Case InteropEnum.ExcludeElement, _
               InteropEnum.ExcludeChart
            lSettings.ReplacementText = ReplacementTextFld.Value
          Case Else
            lSettings.ReplacementText = Nothing
        End Select

        Return lSettings
      End Get
      Set(ByVal pValue As ExclusionSettingsStructure)
        If pValue Is Nothing Then
          pValue = New ExclusionSettingsStructure()
        End If

        ' A Nothing input is replaced by a default object above. The text is written even for
        ' behaviors whose getter discards it.
        ExclusionBehaviorFld.Value = pValue.ExclusionBehavior
        ReplacementTextFld.Value = pValue.ReplacementText
      End Set
    End Property

    Friend Overrides Sub LoadSupportingData()

      MyBase.LoadSupportingData()
      SetAvailableBehaviors(InteropEnum.ExcludeElement, InteropEnum.ExcludeRows, InteropEnum.ExcludeChart, InteropEnum.ExcludeWorksheet)

    End Sub

    Friend Sub SetAvailableBehaviors(ByVal ParamArray pBehaviors() As InteropEnum)

      ' Sets the available report element exclusion behavior

      Using Grid.CreateDataLoadingContext()

        With ExclusionBehaviorFld
          .RememberSelection()
          .ClearItems()
          For Each lBehavior As InteropEnum In _
            From qBehavior As InteropEnum In pBehaviors Order By qBehavior
            ' Items are sorted ascending by enum value and labelled by a localization key built
            ' from the member name. Duplicates in the arguments are not removed.
            .AddItems( _
              New DropDownItem( _
                RuntimeContext.Localize( _
                  String.Concat("[@Designer.Enum.MicrosoftExcelReportVisualizationReportElementExclusionBehavior.", _
                                lBehavior.ToString(), _
                                "@]")), _
                lBehavior))
          Next
        End With
      End Using
      ' After the loading context closes, the prior choice is reselected if it is still offered,
      ' otherwise the first item.
      ExclusionBehaviorFld.RestoreSelectionOrFirst()

    End Sub

    Friend Overrides Sub UpdateUi()

      ' Update UI
      MyBase.UpdateUi()

      Select Case ExclusionBehaviorFld.GetValueAs(Of InteropEnum)()
        Case InteropEnum.ExcludeElement, InteropEnum.ExcludeChart
          ReplacementTextFld.Enabled = True
        Case Else
          ReplacementTextFld.Enabled = False
      End Select

    End Sub

    Private Sub ExclusionBehaviorFld_ValueCommitted(ByVal pEditor As PropertyGridEditor) _
      Handles ExclusionBehaviorFld.ValueCommitted

      UpdateUi()

    End Sub

  End Class
End Namespace
