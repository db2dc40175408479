' Maps HTML report element exclusion settings onto a behavior drop-down and a replacement-text
' field of a property grid, and back again. LoadSupportingData fills the drop-down through
' SetAvailableBehaviors, which rebuilds the list while keeping the current choice where possible.
Option Strict On
Option Explicit On
Option Infer On

Imports ExclusionSettingsStructure = QuabeTor.Interop.HtmlReportVisualizationReportElementExclusionSettingsStructure
Imports InteropEnum = QuabeTor.Interop.HtmlReportVisualizationReportElementExclusionBehavior
Imports System.Linq
Imports QuabeTor.Designer.Runtime

Namespace Ui
  Partial Class HtmlReportVisualizationReportElementExclusionSettingsPropertyGridEditor

    Friend Property Value() As ExclusionSettingsStructure
      Get
        ' Always builds a new object from the fields; the drop-down value is converted through
        ' CByte before the enum cast.
        Return New ExclusionSettingsStructure() With { _
          .ExclusionBehavior = CType(CByte(ExclusionBehaviorFld.Value), InteropEnum), _
          .ReplacementText = ReplacementTextFld.Value _
        }
      End Get
      Set(ByVal pValue As ExclusionSettingsStructure)
        ' A Nothing input resets both fields to default values.
        If pValue Is Nothing Then
          pValue = New ExclusionSettingsStructure()
        End If

        ExclusionBehaviorFld.Value = pValue.ExclusionBehavior
        ReplacementTextFld.Value = pValue.ReplacementText
      End Set
    End Property

    Friend Overrides Sub LoadSupportingData()

      ' Hide "Replace, preserve format" entry
      MyBase.LoadSupportingData()
      SetAvailableBehaviors(InteropEnum.ExcludeElement)

    End Sub

    Friend Sub SetAvailableBehaviors(ByVal ParamArray pBehaviors() As InteropEnum)

      ' Sets the available report element exclusion behavior

      Using Grid.CreateDataLoadingContext()

        With ExclusionBehaviorFld
          .RememberSelection()
          .ClearItems()
          ' Items come out in ascending enum order whatever order the arguments have, each
          ' labelled by a localization key built from the member name.
          For Each lBehavior As InteropEnum In _
            From qBehavior As InteropEnum In pBehaviors Order By qBehavior

            .AddItems( _
              New DropDownItem( _
                RuntimeContext.Localize( _
                  String.Concat("[@Designer.Enum.HtmlReportVisualizationReportElementExclusionBehavior.", _
                                lBehavior.ToString(), _
                                "@]")), _
                lBehavior))
          Next
        End With
      End Using
      ' Reselects the remembered behavior if it is still listed, otherwise the first item.
      ExclusionBehaviorFld.RestoreSelectionOrFirst()

    End Sub

  End Class
End Namespace
