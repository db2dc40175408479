' Edits a report element's exclusion settings in a property grid through a behavior drop-down and
' a replacement-text field. Value reads and writes both controls, and replacement text is kept
' only for ExcludeElement. LoadSupportingData offers two behaviors, and each committed behavior
' change reruns UpdateUi so the text field is enabled only for ExcludeElement.
Imports QuabeTor.Designer.Runtime

Namespace Ui
Friend Class XmlReportVisualizationReportElementExclusionSettingsPropertyGridEditor

    Friend Property Value As QuabeTor.Interop.XmlReportVisualizationReportElementExclusionSettingsStructure
        Get
            ' A new structure is built on every read, and CByte requires the drop-down value to
            ' fit in a byte.
            Dim myStructure = New QuabeTor.Interop.XmlReportVisualizationReportElementExclusionSettingsStructure
            myStructure.ExclusionBehavior = CByte(Me.ExclusionBehaviorFld.Value)
            ' For any behavior other than ExcludeElement the result carries Nothing, even if the
            ' text field still holds text.
            Select Case myStructure.ExclusionBehavior
                Case QuabeTor.Interop.XmlReportVisualizationReportElementExclusionBehavior.ExcludeElement
                    myStructure.ReplacementText = Me.ReplacementTextFld.Value
                Case Else
                    myStructure.ReplacementText = Nothing
            End Select
            Return myStructure
        End Get
        Set(value As QuabeTor.Interop.XmlReportVisualizationReportElementExclusionSettingsStructure)
            ' A Nothing value is replaced by a default structure, so both controls are still
            ' reset.
            If (value Is Nothing) Then
                value = New QuabeTor.Interop.XmlReportVisualizationReportElementExclusionSettingsStructure
            End If

            Me.ExclusionBehaviorFld.Value = value.ExclusionBehavior
            Me.ReplacementTextFld.Value = value.ReplacementText
        End Set
    End Property

    Friend Overrides Sub LoadSupportingData()
        MyBase.LoadSupportingData()
        Me.SetAvailableBehaviors(QuabeTor.Interop.XmlReportVisualizationReportElementExclusionBehavior.ExcludeElement, QuabeTor.Interop.XmlReportVisualizationReportElementExclusionBehavior.ExcludeParentXmlElement)
    End Sub

    Friend Sub SetAvailableBehaviors(ParamArray pBehaviors As QuabeTor.Interop.XmlReportVisualizationReportElementExclusionBehavior())
        Using Grid.CreateDataLoadingContext()
            With Me.ExclusionBehaviorFld
                ' The current choice is remembered before clearing so that it can be reselected
                ' after the rebuild, or the first item is chosen if it is no longer offered.
                .RememberSelection()
                .ClearItems()
                ' Items are sorted by enum value, so argument order is irrelevant, and each label
                ' is localized from a key built from the enum name.
                For Each myBehavior In (From qBehavior In pBehaviors Order By qBehavior)
                    .AddItems(New DropDownItem(RuntimeContext.Localize("[@Designer.Enum.XmlReportVisualizationReportElementExclusionBehavior." & myBehavior.ToString & "@]"), myBehavior))
                Next
            End With
        End Using
        Me.ExclusionBehaviorFld.RestoreSelectionOrFirst()
    End Sub

    Friend Overrides Sub UpdateUi()
        MyBase.UpdateUi()

        ' This matches the Value getter: the text field is editable exactly when its text would be
        ' kept.
        Select Case Me.ExclusionBehaviorFld.GetValueAs(Of QuabeTor.Interop.XmlReportVisualizationReportElementExclusionBehavior)
            Case QuabeTor.Interop.XmlReportVisualizationReportElementExclusionBehavior.ExcludeElement
                Me.ReplacementTextFld.Enabled = True
            Case Else
                Me.ReplacementTextFld.Enabled = False
        End Select
    End Sub

    Private Sub ExclusionBehaviorFld_ValueCommitted(pEditor As PropertyGridEditor) Handles ExclusionBehaviorFld.ValueCommitted
        Me.UpdateUi()
    End Sub
End Class
End Namespace
