' Binds an image report element to property-grid editors. LoadEntity copies the element's values
' into the editors, SaveEntity writes them back, and UpdateUi shows only the editors that fit the
' chosen image source and the report type. The element is reached through the inherited Entity
' each time ImageElement is read. Exclusion settings go through one of four editors, picked by the
' runtime type of DataContext.Report. Committing a new source value re-runs UpdateUi inside an
' update context.
Imports System.ComponentModel
Imports QuabeTor.Designer.Data
Imports QuabeTor.Designer.Runtime
Imports QuabeTor.Interop

Namespace Ui
Friend Class ImageReportElementPropertyGrid
 Inherits PropertyGrid

#Region " Private Properties "

    Private ReadOnly Property ImageElement As ImageReportElementStructure
        Get
            ' Casts on every read with nothing cached, so it always reflects the current Entity.
            Return Entity.CastAs(Of ImageReportElementStructure)()
        End Get
    End Property

#End Region

#Region " Public Methods "

    Protected Overrides Function GetTitle() As String
        ' The element name is passed as an argument to the localized title template, so the title
        ' follows renames once the entity is saved.
        Return RuntimeContext.Localize("[@Designer.Ui.ImageReportElementPropertyGrid.Title@]", ImageElement.Name)
    End Function

#End Region

#Region " Protected Methods "

    Protected Overrides Sub LoadEntity()
        GeneralCtg_NameFld.Value = ImageElement.Name
        GeneralCtg_CodeFld.Value = ImageElement.Code
        GeneralCtg_ConditionFld.Value = ImageElement.Condition

        PreparationActionsCtg_PreparationActionsEdt.Value = ImageElement.PreparationActions
        PreparationActionsCtg_FailOnFilterExceptionFld.Value = ImageElement.FailOnFilterException

        ' All three source-specific fields are loaded whatever the source is. Switching source in
        ' the grid then shows the stored values instead of empty editors.
        ContentCtg_SourceFld.Value = ImageElement.Source
        ContentCtg_SourceUriFld.Value = ImageElement.SourceUri
        ContentCtg_AwsS3BucketConnectionFld.Value = ImageElement.AwsS3BucketConnection
        ContentCtg_AwsS3RemotePathFld.Value = ImageElement.AwsS3RemotePath
        ContentCtg_KeepOriginalSizeFld.Value = ImageElement.KeepOriginalSize

        ' Select Case compares Type objects for equality, so only the exact report type matches. A
        ' derived report type matches no case and loads no exclusion editor.
        Select Case DataContext.Report.GetType()
            Case GetType(HtmlReportStructure)
                ExclusionSettingsCtg_HtmlReportVisualizationReportElementExclusionSettingsFld.Value = ImageElement.ExclusionSettings
            Case GetType(MicrosoftExcelReportStructure)
                ExclusionSettingsCtg_MicrosoftExcelReportVisualizationReportElementExclusionSettingsFld.Value = ImageElement.ExclusionSettings
            Case GetType(MicrosoftPowerPointReportStructure)
                ExclusionSettingsCtg_MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsFld.Value = ImageElement.ExclusionSettings
            Case GetType(MicrosoftWordReportStructure)
                ExclusionSettingsCtg_MicrosoftWordReportVisualizationReportElementExclusionSettingsFld.Value = ImageElement.ExclusionSettings
        End Select
    End Sub

    Friend Overrides Sub SaveEntity()
        ImageElement.Name = GeneralCtg_NameFld.Value
        ImageElement.Code = GeneralCtg_CodeFld.Value
        ImageElement.Condition = GeneralCtg_ConditionFld.Value

        ImageElement.FailOnFilterException = PreparationActionsCtg_FailOnFilterExceptionFld.Value

        ImageElement.Source = ContentCtg_SourceFld.Value
        ' A Uri source clears the S3 connection and path, and an AwsS3 source clears SourceUri.
        ' Any other source value leaves all three untouched.
        Select Case ImageElement.Source
            Case ImageSource.Uri
                ImageElement.SourceUri = ContentCtg_SourceUriFld.Value
                ImageElement.AwsS3BucketConnection = Nothing
                ImageElement.AwsS3RemotePath = Nothing
            Case ImageSource.AwsS3
                ImageElement.SourceUri = Nothing
                ImageElement.AwsS3BucketConnection = ContentCtg_AwsS3BucketConnectionFld.Value
                ImageElement.AwsS3RemotePath = ContentCtg_AwsS3RemotePathFld.Value
        End Select
        ImageElement.KeepOriginalSize = ContentCtg_KeepOriginalSizeFld.Value

        ' Uses the same exact-type dispatch as LoadEntity, so the settings are read from the same
        ' editor they were loaded into.
        Select Case DataContext.Report.GetType()
            Case GetType(HtmlReportStructure)
                ImageElement.ExclusionSettings = ExclusionSettingsCtg_HtmlReportVisualizationReportElementExclusionSettingsFld.Value
            Case GetType(MicrosoftExcelReportStructure)
                ImageElement.ExclusionSettings = ExclusionSettingsCtg_MicrosoftExcelReportVisualizationReportElementExclusionSettingsFld.Value
            Case GetType(MicrosoftPowerPointReportStructure)
                ImageElement.ExclusionSettings = ExclusionSettingsCtg_MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsFld.Value
            Case GetType(MicrosoftWordReportStructure)
                ImageElement.ExclusionSettings = ExclusionSettingsCtg_MicrosoftWordReportVisualizationReportElementExclusionSettingsFld.Value
        End Select
    End Sub

    ''' <summary>
    ''' Returns the field that holds the element name.
    ''' </summary>
    Protected Overrides Function GetNameEditor() As TextPropertyGridEditor
        Return GeneralCtg_NameFld
    End Function

    Friend Overrides Sub UpdateUi()
        ' The base update runs first, then the visibility rules below are applied on top of it.
        MyBase.UpdateUi()

        ' Reads the editor's pending value, not the element, so visibility follows the grid before
        ' saving. Choosing AwsS3 shows the bucket connection and remote path and hides the URI
        ' field.
        ContentCtg_SourceUriFld.Visible = (ContentCtg_SourceFld.GetValueAs(Of ImageSource)() = ImageSource.Uri)
        ContentCtg_AwsS3BucketConnectionFld.Visible = (ContentCtg_SourceFld.GetValueAs(Of ImageSource)() = ImageSource.AwsS3)
        ContentCtg_AwsS3RemotePathFld.Visible = (ContentCtg_SourceFld.GetValueAs(Of ImageSource)() = ImageSource.AwsS3)

        ' TypeOf...Is also matches subclasses, unlike the exact Select Case in LoadEntity and
        ' SaveEntity. Exactly one editor is visible for these four report types.
        ExclusionSettingsCtg_HtmlReportVisualizationReportElementExclusionSettingsFld.Visible = (TypeOf DataContext.Report Is HtmlReportStructure)
        ExclusionSettingsCtg_MicrosoftExcelReportVisualizationReportElementExclusionSettingsFld.Visible = (TypeOf DataContext.Report Is MicrosoftExcelReportStructure)
        ExclusionSettingsCtg_MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsFld.Visible = (TypeOf DataContext.Report Is MicrosoftPowerPointReportStructure)
        ExclusionSettingsCtg_MicrosoftWordReportVisualizationReportElementExclusionSettingsFld.Visible = (TypeOf DataContext.Report Is MicrosoftWordReportStructure)
    End Sub

#End Region

#Region " Events "

    Private Sub ContentCtg_SourceFld_ValueCommitted(pEditor As PropertyGridEditor) Handles ContentCtg_SourceFld.ValueCommitted
        ' UpdateUi runs within the update context, which is disposed when the Using block ends.
        Using CreateUpdateContext()
            UpdateUi()
        End Using
    End Sub

#End Region

End Class
End Namespace
