' Collects problems in the designer's report data as a list of messages, each pairing an image,
' the object concerned and a localized text. PerformValidation runs the report-level checks and
' then the element checks while holding a DataContext lock, and both append to the same list.
' Element checks run only when DataContext.SupportsTemplates() is true. They flatten loose and
' grouped elements into one list, count element codes, apply the common checks, and then dispatch
' on each element's runtime type to its type-specific check. Problems are reported as messages
' rather than exceptions, so an empty result means no check failed.
Imports QuabeTor.Designer.Runtime
Imports QuabeTor.Interop

Namespace Data
''' <summary>
''' Validate the user defined content
''' </summary>
Friend Class DataValidator
#Region "Methods"
  ''' <summary>
  ''' Validate the user defined content
  ''' </summary>
  ''' <returns>
  ''' A list with the validation result
  ''' </returns>
  Friend Shared Function PerformValidation() As IEnumerable(Of ValidationMessage)
    ' The list is created once here and filled in place by each validator in turn.
    Dim Result As New List(Of ValidationMessage)

    ' Both passes run while the lock from DataContext.CreateLock is held; End Using disposes it
    ' even if a check throws.
    Using DataContext.CreateLock()
      'Validate the content
      Call ValidateReport(Result)
      ' Runs after ValidateReport, so element messages always follow report messages in the
      ' result.
      Call ValidateReportElements(Result)
    End Using

    Return Result
  End Function

  ''' <summary>
  ''' Validate the report properties (general)
  ''' </summary>
  Private Shared Sub ValidateReport(ByVal pMessages As List(Of ValidationMessage))
    'Check the report name
    If DataContext.Report.Name = String.Empty Then
      ' Report-level messages use DataContext.Report as their target, so they point at the report
      ' rather than at an element.
      pMessages.Add(New ValidationMessage(My.Resources.Image_Exception_016, DataContext.Report, RuntimeContext.Localize("[@Designer.Phrase.Validator.Message.NameCannotBeEmpty@]")))
    End If

    'E-QuabeTor (controllerless) specific validations
    If DataContext.SupportsTemplates() Then
      'Check the templates of the report
      If DataContext.TemplateBasedReport.Templates.Count = 0 Then
        ' A report with zero templates gets only this message, because the next check needs a
        ' count above one.
        pMessages.Add(New ValidationMessage(My.Resources.Image_Exception_016, DataContext.Report, RuntimeContext.Localize("[@Designer.Phrase.Validator.Message.ReportNeedsAtLeastOneTemplate@]")))
      End If

      'Check if the TemplateNames attribute is set in case more than one template is set
      If DataContext.TemplateBasedReport.Templates.Count > 1 AndAlso DataContext.TemplateBasedReport.TemplateNames Is Nothing Then
        ' With exactly one template a missing TemplateNames is accepted; it is required only for
        ' two or more templates.
        pMessages.Add(New ValidationMessage(My.Resources.Image_Exception_016, DataContext.Report, RuntimeContext.Localize("[@Designer.Phrase.Validator.Message.ReportHasMoreThanOneTemplateButNoTemplateNameExpression@]")))
      End If
    End If
  End Sub

  ''' <summary>
  ''' Validate the elements
  ''' </summary>
  Private Shared Sub ValidateReportElements(ByVal pMessages As List(Of ValidationMessage))
    ' Holds loose elements first, then the elements of each group in group order; messages for
    ' elements follow this order.
    Dim ReportElements As New List(Of ReportElementStructure)()
    ' Maps each non-empty code to the number of elements using it, e.g. codes A, B, A give A=2 and
    ' B=1.
    Dim ElementCode As New Dictionary(Of String, Integer)()

    'Get a single list with all elements
    If DataContext.SupportsTemplates() Then
      For Each ReportElement As ReportElementStructure In DataContext.TemplateBasedReport.Elements
        ReportElements.Add(ReportElement)
      Next
      ' Only one level of grouping is walked: the elements directly inside each group.
      For Each ReportElementGroup As ReportElementGroupStructure In DataContext.TemplateBasedReport.ElementGroups
        For Each ReportElement As ReportElementStructure In ReportElementGroup.Elements
          ReportElements.Add(ReportElement)
        Next
      Next

      'Get a list with the elementcodes
      For Each ReportElement As ReportElementStructure In ReportElements
        ' Elements without a code are left out of the count, so they are not reported as
        ' duplicates of each other; they get the empty-code message instead.
        If ReportElement.Code <> String.Empty Then
          If Not ElementCode.ContainsKey(ReportElement.Code) Then
            ElementCode.Add(ReportElement.Code, 1)
          Else
            ' A second occurrence raises the count to 2, which marks every element with that code
            ' as a duplicate.
            ElementCode(ReportElement.Code) += 1
          End If
        End If
      Next

      ' This second pass starts only after all codes are counted, so the first element with a
      ' repeated code is flagged as well, not just the later ones.
      For Each ReportElement As ReportElementStructure In ReportElements
        'Check if a code was provided
        If ReportElement.Code = String.Empty Then
          pMessages.Add(New ValidationMessage(My.Resources.Image_Exception_016, ReportElement, RuntimeContext.Localize("[@Designer.Phrase.Validator.Message.CodeCannotBeEmpty@]")))
        End If

        'Check if a name was provided
        If ReportElement.Name = String.Empty Then
          pMessages.Add(New ValidationMessage(My.Resources.Image_Exception_016, ReportElement, RuntimeContext.Localize("[@Designer.Phrase.Validator.Message.NameCannotBeEmpty@]")))
        End If

        'Check if the code is unique
        If ReportElement.Code <> String.Empty AndAlso ElementCode(ReportElement.Code) > 1 Then
          ' With codes A, B, A, both A elements get this message and B does not; the non-empty
          ' guard keeps the dictionary lookup from missing.
          pMessages.Add(New ValidationMessage(My.Resources.Image_Exception_016, ReportElement, RuntimeContext.Localize("[@Designer.Phrase.Validator.Message.CodeNeedsToBeUnique@]")))
        End If

        'Validate element specific properties
        Select Case ReportElement.GetType()
          ' Select Case compares the exact runtime type, so a subclass of one of these types
          ' matches no Case and gets only the common checks.
          Case GetType(ChartReportElementStructure)
            Call ValidateChartReportElement(ReportElement.CastAs(Of ChartReportElementStructure)(), pMessages)
          Case GetType(ImageReportElementStructure)
            Call ValidateImageReportElement(ReportElement.CastAs(Of ImageReportElementStructure)(), pMessages)
          Case GetType(ExpressionReportElementStructure)
            Call ValidateExpressionReportElement(ReportElement.CastAs(Of ExpressionReportElementStructure)(), pMessages)
          Case GetType(TableReportElementStructure)
            Call ValidateTableReportElement(ReportElement.CastAs(Of TableReportElementStructure)(), pMessages)
        End Select
      Next
    End If
  End Sub

  ''' <summary>
  ''' Validate Table specific properties
  ''' </summary>
  Private Shared Sub ValidateTableReportElement(ByVal pElement As TableReportElementStructure, ByVal pMessages As List(Of ValidationMessage))
    ' Only the datasource and query belonging to the selected source are required; a source value
    ' with no Case adds nothing.
    Select Case pElement.Source
      Case TableReportElementStructure.TableReportElementSource.SqlQuery
        If pElement.SqlQueryDatasource Is Nothing Then
          pMessages.Add(New ValidationMessage(My.Resources.Image_Exception_016, pElement, RuntimeContext.Localize("[@Designer.Phrase.Validator.Message.TableReportElement.SqlDatasourceCannotBeEmpty@]")))
        End If
        If pElement.SqlQuery Is Nothing Then
          pMessages.Add(New ValidationMessage(My.Resources.Image_Exception_016, pElement, RuntimeContext.Localize("[@Designer.Phrase.Validator.Message.TableReportElement.SqlQueryCannotBeEmpty@]")))
        End If
      Case TableReportElementStructure.TableReportElementSource.DaxOrDmvQuery
        If pElement.DaxOrDmvQueryDatasource Is Nothing Then
          pMessages.Add(New ValidationMessage(My.Resources.Image_Exception_016, pElement, RuntimeContext.Localize("[@Designer.Phrase.Validator.Message.TableReportElement.DaxOrDmvQueryDatasourceCannotBeEmpty@]")))
        End If
        If pElement.DaxOrDmvQuery Is Nothing Then
          pMessages.Add(New ValidationMessage(My.Resources.Image_Exception_016, pElement, RuntimeContext.Localize("[@Designer.Phrase.Validator.Message.TableReportElement.DaxOrDmvQueryCannotBeEmpty@]")))
        End If
      Case TableReportElementStructure.TableReportElementSource.DatasourceObject
        If pElement.DatasourceObject Is Nothing Then
          pMessages.Add(New ValidationMessage(My.Resources.Image_Exception_016, pElement, RuntimeContext.Localize("[@Designer.Phrase.Validator.Message.TableReportElement.DatasourceObjectCannotBeEmpty@]")))
        End If
    End Select
    Select Case pElement.ColumnSelector
      ' Column numbers are required only when columns are included or excluded by list; other
      ' selector values skip this check.
      Case TableReportElementStructure.TableReportElementColumnSelector.IncludeSpecified, TableReportElementStructure.TableReportElementColumnSelector.ExcludeSpecified
        If pElement.ColumnNumbers Is Nothing Then
          pMessages.Add(New ValidationMessage(My.Resources.Image_Exception_016, pElement, RuntimeContext.Localize("[@Designer.Phrase.Validator.Message.TableReportElement.ColumnNumbersCannotBeEmpty@]")))
        End If
    End Select
    ' Both Pixels and Percentage widths need a ColumnWidth value.
    Select Case pElement.ColumnWidthType
      Case TableReportElementStructure.TableReportElementColumnWidthType.Pixels, TableReportElementStructure.TableReportElementColumnWidthType.Percentage
        If pElement.ColumnWidth Is Nothing Then
          pMessages.Add(New ValidationMessage(My.Resources.Image_Exception_016, pElement, RuntimeContext.Localize("[@Designer.Phrase.Validator.Message.TableReportElement.ColumnWidthsCannotBeEmpty@]")))
        End If
    End Select
    ' Only Pixels row heights need a RowHeight value.
    Select Case pElement.RowHeightType
      Case TableReportElementStructure.TableReportElementRowHeightType.Pixels
        If pElement.RowHeight Is Nothing Then
          pMessages.Add(New ValidationMessage(My.Resources.Image_Exception_016, pElement, RuntimeContext.Localize("[@Designer.Phrase.Validator.Message.TableReportElement.RowHeightsCannotBeEmpty@]")))
        End If
    End Select
  End Sub

  ''' <summary>
  ''' Validate Chart specific properties
  ''' </summary>
  Private Shared Sub ValidateChartReportElement(ByVal pElement As ChartReportElementStructure, ByVal pMessages As List(Of ValidationMessage))
    ' A chart's only type-specific requirement is a datasource object.
    If pElement.DatasourceObject Is Nothing Then
      pMessages.Add(New ValidationMessage(My.Resources.Image_Exception_016, pElement, RuntimeContext.Localize("[@Designer.Phrase.Validator.Message.ChartReportElement.DatasourceObjectCannotBeEmpty@]")))
    End If
  End Sub

  ''' <summary>
  ''' Validate Image specific properties
  ''' </summary>
  Private Shared Sub ValidateImageReportElement(ByVal pElement As ImageReportElementStructure, ByVal pMessages As List(Of ValidationMessage))
    ' A source URI is required only for URI-based images; other image sources are not checked
    ' here.
    If pElement.Source = ImageSource.Uri Then
      If pElement.SourceUri Is Nothing Then
        pMessages.Add(New ValidationMessage(My.Resources.Image_Exception_016, pElement, RuntimeContext.Localize("[@Designer.Phrase.Validator.Message.ImageReportElement.SourceUriCannotBeEmpty@]")))
      End If
    End If
  End Sub

  ''' <summary>
  ''' Validate Expression specific properties
  ''' </summary>
  Private Shared Sub ValidateExpressionReportElement(ByVal pElement As ExpressionReportElementStructure, ByVal pMessages As List(Of ValidationMessage))
    ' Only a missing Content object is reported; the content itself is not inspected.
    If pElement.Content Is Nothing Then
      pMessages.Add(New ValidationMessage(My.Resources.Image_Exception_016, pElement, RuntimeContext.Localize("[@Designer.Phrase.Validator.Message.ExpressionReportElement.ContentCannotBeEmpty@]")))
    End If
  End Sub
#End Region

End Class
End Namespace
