' Models one cell of a rendered data table: its kind, value, value type, style, hyperlink,
' indentation and merge settings. The Category property folds the nine cell types into four
' groups: top header, left header, body and filler. GetDisplayValue turns the value into text,
' formatting raw values with the cell's effective style and the current task culture.
' ApplyStyleApplicationSettings changes that effective style from persisted settings. GetCopy
' clones a cell and gives the copy its own style object.
Namespace Data

  Friend Class DataTableCell

    Friend Property Type As DataTableCellType = DataTableCellType.Data
    Friend ReadOnly Property Category As DataTableCellCategory
      Get
        ' A type not listed here, such as a newly added enum member, makes the getter throw
        ' instead of falling into a default category.
        Select Case Me.Type
          Case DataTableCellType.DataTopHeader, DataTableCellType.SubTotalsTopHeader, DataTableCellType.TotalsTopHeader
            Return DataTableCellCategory.TopHeader
          Case DataTableCellType.DataLeftHeader, DataTableCellType.TotalsLeftHeader, DataTableCellType.SubTotalsLeftHeader
            Return DataTableCellCategory.LeftHeader
          Case DataTableCellType.Data, DataTableCellType.Total, DataTableCellType.SubTotal
            Return DataTableCellCategory.Body
          Case DataTableCellType.Filler
            Return DataTableCellCategory.Filler
          Case Else
            Throw New Exception("The data table cell category for data table cell type '" & Me.Type.ToString & "' could not be determined.")
        End Select
      End Get
    End Property
    Friend Property Value As Object = Nothing
    Friend Property ValueType As DataTableCellValueType = DataTableCellValueType.Raw
    Friend Property HyperlinkUrl As String = String.Empty
    Friend Property IndentLevel As Integer = 0
    ''' <summary>
    ''' Each cell starts with its own style instance. ApplyStyleApplicationSettings uses it without
    ''' a null check, while GetDisplayValue tolerates Nothing.
    ''' </summary>
    Friend Property Style As New Styling.EffectiveDataTableCellStyle
    Friend Property IndentationBehavior As DataTableCellIndentationBehavior = DataTableCellIndentationBehavior.GetRightBorderFromLastLeftHeaderCell
    Public Property MergeHorizontally As Boolean = False
    Public Property MergeVertically As Boolean = False
    Public Property MergedCellCount As Integer = Integer.MinValue
    Public Property HorizontallyMergedCellsContentAlignment As HorizontalContentAlignment = HorizontalContentAlignment.Centered
    Public Property VerticallyMergedCellsContentAlignment As VerticalContentAlignment = VerticalContentAlignment.Middle

    Friend Function GetCopy() As DataTableCell
      Dim lCopy As New DataTableCell
      With lCopy
        .Type = Me.Type
        .HorizontallyMergedCellsContentAlignment = Me.HorizontallyMergedCellsContentAlignment
        .HyperlinkUrl = Me.HyperlinkUrl
        .IndentationBehavior = Me.IndentationBehavior
        .IndentLevel = Me.IndentLevel
        .MergedCellCount = Me.MergedCellCount
        .MergeHorizontally = Me.MergeHorizontally
        .MergeVertically = Me.MergeVertically
        ' The style is duplicated through its own GetCopy, so later style changes on one cell do
        ' not affect the other. The value object is assigned as is.
        .Style = Me.Style.GetCopy
        .Type = Me.Type
        .Value = Me.Value
        .ValueType = Me.ValueType
        .VerticallyMergedCellsContentAlignment = Me.VerticallyMergedCellsContentAlignment
      End With
      Return lCopy
    End Function
    Friend Function GetDisplayValue() As String
      ' A missing value yields an empty string for every value type, before the value type is
      ' inspected.
      If Me.Value Is Nothing Then
        Return String.Empty
      End If
      Select Case Me.ValueType
        Case DataTableCellValueType.Raw
          ' Formatting applies only when the style's format is marked applicable. Otherwise the
          ' value's own ToString is used, so a Double 1.5 is rendered under the thread's culture
          ' rather than the task culture.
          If (Me.Style IsNot Nothing) AndAlso (Me.Style.Format.IsApplicable) Then
            Return FormattingSupporter.Format(Me.Value, Me.Style.Format.Value, Execution.TaskExecutionContext.Current.Culture)
          Else
            Return Me.Value.ToString
          End If
        Case DataTableCellValueType.Html
          Return Me.Value.ToString
        Case DataTableCellValueType.Hyperlink
          Return Me.Value.ToString
        ' Image and graphic cells have no textual form here, so they return empty text even when a
        ' value is set.
        Case DataTableCellValueType.Image
          Return String.Empty
        Case DataTableCellValueType.Graphic
          Return String.Empty
        Case Else
          Throw New Exception("This data table cell has a value type of '" & Me.ValueType.ToString & "' which is unknown.")
      End Select
    End Function

    Friend Sub ApplyStyleApplicationSettings(ByVal pSettings As Persistency.Entities.DataTableCellStyleApplicationSettings, ByVal ParamArray pExpressionParameterValues() As Persistency.Entities.Expression.ExpressionParameterValue)
      ' DoNotSet marks every style property not applicable. Custom and GlobalStyle write their
      ' settings onto the existing effective style, using the given expression parameters.
      ' KeepOriginal leaves the style untouched, and any other mode throws.
      Select Case pSettings.ApplicationMode
        Case Persistency.Entities.DataTableCellStyleApplicationSettings.StyleApplicationMode.DoNotSet
          Me.Style.SetAllPropertiesToNotApplicable()
        Case Persistency.Entities.DataTableCellStyleApplicationSettings.StyleApplicationMode.Custom
          pSettings.CustomStyle.ApplyToEffectiveStyle(Me.Style, pExpressionParameterValues)
        Case Persistency.Entities.DataTableCellStyleApplicationSettings.StyleApplicationMode.GlobalStyle
          pSettings.GlobalStyle.Style.ApplyToEffectiveStyle(Me.Style, pExpressionParameterValues)
        Case Persistency.Entities.DataTableCellStyleApplicationSettings.StyleApplicationMode.KeepOriginal
          'Nothing to do.
        Case Else
          Throw New Exception("The style application mode '" & pSettings.ApplicationMode.ToString & "' is not supported.")
      End Select
    End Sub

  End Class

End Namespace
