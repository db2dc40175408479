' Binds one report definition to a property grid and copies its settings both ways.
' LoadSupportingData fills three dropdowns: datasources that have reports, page orientations and
' text encodings. LoadEntity copies the report's properties into the editors, and SaveEntity
' writes the editor values back to the same properties. Template and culture settings are handled
' only when DataContext reports support for them, and the other settings only when the report's
' runtime type matches. UpdateUi applies the same support checks and type tests to decide which
' editors and categories are visible.
Imports QuabeTor.Designer.Data
Imports QuabeTor.Designer.Runtime
Imports QuabeTor.Interop

Imports System.Text

Namespace Ui
Partial Friend Class ReportPropertyGrid
    Inherits PropertyGrid

    ''' <summary>
    ''' Every other report view here is derived from this one, so all of them read through Entity.
    ''' </summary>
    Private ReadOnly Property Report As ReportStructure
        Get
            Return Entity.CastAs(Of ReportStructure)
        End Get
    End Property
    ''' <summary>
    ''' Read only behind DataContext.SupportsTemplates() in LoadEntity and SaveEntity.
    ''' </summary>
    Private ReadOnly Property TemplateBasedReport As TemplateBasedReportStructure
        Get
            Return Report.CastAs(Of TemplateBasedReportStructure)
        End Get
    End Property
    Private ReadOnly Property DatasourceEmbeddedReport As DatasourceEmbeddedReportStructure
        Get
            Return Report.CastAs(Of DatasourceEmbeddedReportStructure)
        End Get
    End Property
    ''' <summary>
    ''' Unlike the other views this uses CType, which throws InvalidCastException for a report
    ''' lacking the interface, so it is reached only behind SupportsCultureAwareness().
    ''' </summary>
    Private ReadOnly Property CultureAwareReport As ICultureAwareReportStructure
        Get
            Return CType(Report, ICultureAwareReportStructure)
        End Get
    End Property

    Protected Overrides Function GetTitle() As String
        ' The report name is passed as the argument of the localized title text.
        Return RuntimeContext.Localize("[@Designer.Ui.ReportPropertyGrid.Title@]", Report.Name)
    End Function

    Friend Overrides Sub LoadSupportingData()
        Dim listContentReportTypes = New List(Of DropDownItem)

        ' Base data loads first; each dropdown is then cleared before refilling, so calling this
        ' again does not duplicate items.
        MyBase.LoadSupportingData()

        ContentCtg_DatasourceFld.ClearItems()
        For Each qDatasourceCache In DataContext.DatasourceCaches.OrderBy(Function(iDatasourceCache) iDatasourceCache.Datasource.Name)
            ' The Count is converted to Boolean, so only caches with at least one report are
            ' listed. Items are sorted by datasource name, and each item carries the Datasource
            ' object itself, which LoadEntity and SaveEntity assign directly.
            If qDatasourceCache.Reports.Count
                ContentCtg_DatasourceFld.AddItems(New DropDownItem(qDatasourceCache.Datasource.Name, qDatasourceCache.Datasource))
            End If
        Next

        PageLayoutCtg_PageOrientationFld.ClearItems()
        PageLayoutCtg_PageOrientationFld.AddItems(
            New DropDownItem(RuntimeContext.Localize("[@Designer.Enum.PageOrientation.Portrait@]"), PageOrientation.Portrait),
            New DropDownItem(RuntimeContext.Localize("[@Designer.Enum.PageOrientation.Landscape@]"), PageOrientation.Landscape))

        FormatCtg_EncodingFld.ClearItems()
        ' Each item is labelled with the encoding's display name and holds its integer code page,
        ' which SaveEntity converts back with CType to Integer.
        For Each qEncoding In Encoding.GetEncodings().Select(Function(iEncoding) iEncoding).OrderBy(Function(iEncoding) iEncoding.DisplayName)
            FormatCtg_EncodingFld.AddItems(New DropDownItem(qEncoding.DisplayName, qEncoding.CodePage))
        Next
    End Sub

    Protected Overrides Sub LoadEntity()
        GeneralCtg_NameFld.Value = Report.Name
        GeneralCtg_DocumentTitleFld.Value = Report.DocumentTitle
        ' These checks are the same ones UpdateUi uses to show the template and culture editors,
        ' so hidden editors are neither filled nor saved.
        If DataContext.SupportsTemplates()
            GeneralCtg_TemplateNamesFld.Value = TemplateBasedReport.TemplateNames
        End If
        GeneralCtg_ConditionFld.Value = Report.Condition
        If DataContext.SupportsCultureAwareness()
            GeneralCtg_CultureNameFld.Value = CultureAwareReport.CultureName
        End If
        PreparationActionsCtg_PreparationActionsEdt.Value = Report.PreparationActions
        DocumentTagsCtg_DocumentTagsEdt.Value = Report.DocumentTags

        ' Each type-specific block is guarded by TypeOf, so a report reads only the editors of the
        ' categories that UpdateUi shows for its type.
        If TypeOf Report Is DatasourceEmbeddedReportStructure
            ContentCtg_DatasourceFld.Value = DatasourceEmbeddedReport.Datasource
            ContentCtg_ReportIdFld.Value = DatasourceEmbeddedReport.ReportId
        End If

        If TypeOf Report Is HtmlReportStructure
            PageLayoutCtg_PageSizeFld.Value = Report.CastAs(Of HtmlReportStructure).PageSize
            PageLayoutCtg_PageOrientationFld.Value = Report.CastAs(Of HtmlReportStructure).PageOrientation
        End If
        
        If TypeOf Report Is CsvReportStructure
            FormatCtg_SeparatorFld.Value = Report.CastAs(Of CsvReportStructure).Separator
            FormatCtg_EncodingFld.Value = Report.CastAs(Of CsvReportStructure).CodePage
            FormatCtg_EnforceRfc4180Fld.Value = Report.CastAs(Of CsvReportStructure).EnforceRfc4180
        End If
        
        If TypeOf Report Is ImageReportStructure
            ImageSettingsCtg_DatasourceObjectFld.Value = Report.CastAs(Of ImageReportStructure).DatasourceObject
            ImageSettingsCtg_WidthFld.Value = Report.CastAs(Of ImageReportStructure).Width
            ImageSettingsCtg_HeightFld.Value = Report.CastAs(Of ImageReportStructure).Height
            ' ScaleFactor is stored as a factor but shown as a percentage, so 1.25 appears as 125.
            ImageSettingsCtg_ScaleFld.Value = Report.CastAs(Of ImageReportStructure).ScaleFactor * 100
        End If
    End Sub

    Friend Overrides Sub SaveEntity()
        Report.Name = GeneralCtg_NameFld.Value
        Report.DocumentTitle = GeneralCtg_DocumentTitleFld.Value
        If DataContext.SupportsTemplates()
            TemplateBasedReport.TemplateNames = GeneralCtg_TemplateNamesFld.Value
        End If
        Report.Condition = GeneralCtg_ConditionFld.Value
        If DataContext.SupportsCultureAwareness()
            CultureAwareReport.CultureName = GeneralCtg_CultureNameFld.Value
        End If

        If TypeOf Report Is DatasourceEmbeddedReportStructure
            DatasourceEmbeddedReport.Datasource = ContentCtg_DatasourceFld.Value
            DatasourceEmbeddedReport.ReportId = ContentCtg_ReportIdFld.Value
        End If

        If TypeOf Report Is HtmlReportStructure
            Report.CastAs(Of HtmlReportStructure).PageSize = PageLayoutCtg_PageSizeFld.Value
            ' The dropdown holds PageOrientation values as objects, so the value is cast back to
            ' the enum.
            Report.CastAs(Of HtmlReportStructure).PageOrientation = CType(PageLayoutCtg_PageOrientationFld.Value, PageOrientation)
        End If

        If TypeOf Report Is CsvReportStructure
            Report.CastAs(Of CsvReportStructure).Separator = FormatCtg_SeparatorFld.Value
            Report.CastAs(Of CsvReportStructure).CodePage = CType(FormatCtg_EncodingFld.Value, Integer)
            Report.CastAs(Of CsvReportStructure).EnforceRfc4180 = FormatCtg_EnforceRfc4180Fld.Value
        End If

        If TypeOf Report Is ImageReportStructure
            Report.CastAs(Of ImageReportStructure).DatasourceObject = ImageSettingsCtg_DatasourceObjectFld.Value
            Report.CastAs(Of ImageReportStructure).Width = ImageSettingsCtg_WidthFld.Value
            Report.CastAs(Of ImageReportStructure).Height = ImageSettingsCtg_HeightFld.Value            
            ' CDec is applied before dividing, so the result is a Decimal, and an entered 80 is
            ' saved as 0.8, the inverse of LoadEntity.
            Report.CastAs(Of ImageReportStructure).ScaleFactor = CDec(ImageSettingsCtg_ScaleFld.Value) / 100
        End If
    End Sub

    Protected Overrides Function GetNameEditor() As TextPropertyGridEditor
        Return GeneralCtg_NameFld
    End Function

    Friend Overrides Sub UpdateUi()
        ' Visibility changes are made inside the update context, which is nested in the data
        ' context lock; Using disposes both even if an assignment throws.
        Using DataContext.CreateLock()
            Using CreateUpdateContext()
                GeneralCtg_TemplateNamesFld.Visible = DataContext.SupportsTemplates()
                GeneralCtg_CultureNameFld.Visible = DataContext.SupportsCultureAwareness()
                
                ' These four visibility tests mirror the TypeOf guards in LoadEntity and
                ' SaveEntity, so adding a report type needs matching changes in all three methods.
                If TypeOf Report Is DatasourceEmbeddedReportStructure
                    ContentCtg.Visible = True
                Else
                    ContentCtg.Visible = False
                End If
                
                If TypeOf Report Is HtmlReportStructure
                    PageLayoutCtg.Visible = True
                Else
                    PageLayoutCtg.Visible = False
                End If
                
                If TypeOf Report Is CsvReportStructure
                    FormatCtg.Visible = True
                Else
                    FormatCtg.Visible = False
                End If
                
                If TypeOf Report Is ImageReportStructure
                    ImageSettingsCtg.Visible = True
                Else
                    ImageSettingsCtg.Visible = False
                End If
            End Using
        End Using
    End Sub
End Class
End Namespace
