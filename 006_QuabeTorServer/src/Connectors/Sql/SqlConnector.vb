Imports System.Reflection
Imports System.Text
Imports QuabeTor.Server.Collections
Imports QuabeTor.Server.Connectors.Sql.Extractors
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Extensions
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Services.Metrics
Imports QuabeTor.Server.Styling

Namespace Connectors.Sql
	''' <summary>
	''' This is the base for SQL connectors. Subclasses supply name quoting, the path separator, the
	''' parameter prefix and QueryDataTable. Filters are kept per instance and turned into WHERE
	''' clauses with numbered parameters.
	''' </summary>
	Friend MustInherit Class SqlConnector
		Inherits DatasourceConnector

#Region "Property declarations"

		''' <summary>
		''' This class presents a query using Sql, consisting of both the Sql
		''' statement and the parameters used by the statement.
		''' </summary>
		Protected Class SqlQuery
			Friend ReadOnly Property CommandText As String = String.Empty
			Friend ReadOnly Property Parameters As List(Of SqlCommandParameter) = New List(Of SqlCommandParameter)

			Friend Sub New(pCommandText As String, ParamArray pParameters As SqlCommandParameter())
				CommandText = pCommandText

				' When no parameters are passed, the ParamArray is an empty array and the list
				' stays empty.
				Parameters.AddRange(pParameters)
			End Sub
		End Class

		''' <summary>
		''' This class presents a SQL command parameter. A parameter is
		''' used during the SQL execution preparation.
		''' </summary>
		Friend Class SqlCommandParameter
			Friend ReadOnly Property Name As String = String.Empty
			Friend ReadOnly Property Value As Object = Nothing

			Friend Sub New(pName As String, pValue As Object)
				Name = pName
				Value = pValue
			End Sub
		End Class

		''' <summary>
		''' This class presents a filter to be applied. The filter can be
		''' applied either per IN applies (non-like) or LIKE applies. In
		''' case several values are provided, the class supports an OR
		''' between these values. Separated IN clauses can be achieved
		''' by calling FilterField multiple times.
		''' </summary>
		Protected Class SqlFilter
			Friend ReadOnly Property FieldName As String = String.Empty
			''' <summary>
			''' Values must not be Nothing once a WHERE clause is built, because its Count is read.
			''' </summary>
			Friend ReadOnly Property Values As ObjectList = Nothing
			Friend ReadOnly Property LikeFilter As Boolean = False
			Friend ReadOnly Property NotFilter As Boolean = False

			Friend Sub New(pFieldName As String, pValues As ObjectList, pLikeFilter As Boolean, pNotFilter As Boolean)
				FieldName = pFieldName
				Values = pValues
				LikeFilter = pLikeFilter
				NotFilter = pNotFilter
			End Sub
		End Class

		''' <summary>
		''' Filters field or values pertaining to the provided field.
		'''
		''' Simple field filters are currently supported for the field VALUES
		''' function. In line herewith, a filter may only be set for a specific
		''' field.
		''' </summary>
		Private _Filters As New List(Of SqlFilter)

		''' <summary>
		''' The prefix position of the appropiate table or field Sql name.
		''' </summary>
		Protected MustOverride ReadOnly Property NamePrefix As String

		''' <summary>
		''' The postfix position of the appropiate table or field Sql name.
		''' </summary>
		Protected MustOverride ReadOnly Property NameSuffix As String

		''' <summary>
		''' Returns the Sql path separator that is used to navigate between
		''' multiple levels/hierarchies.
		''' </summary>
		Protected MustOverride ReadOnly Property PathSeparator As String

		''' <summary>
		''' Returns the Sql parameter prefix.
		''' </summary>
		Protected MustOverride ReadOnly Property ParameterPrefix As String

		''' <summary>
		''' Runs the Sql statement with the provided parameters against the datasource.
		''' </summary>
		Protected MustOverride Function QueryDataTable(pSql As String, ParamArray pParameters As SqlCommandParameter()) As System.Data.DataTable

#End Region

#Region "External interface implementation"

		''' <summary>
		''' Returns the filters that are currently applied.
		''' </summary>
		Protected ReadOnly Property Filters As List(Of SqlFilter)
			Get
				' This returns the live list, so changes made by callers affect every later query.
				Return _Filters
			End Get
		End Property


		''' <summary>
		''' Creates a adhoc-style parameter placeholder, which is subsequently used
		''' in the Sql query by placing "@XXX" where XXX represents the provided index.
		'''
		''' This below implementation represents a parameter placeholder for
		''' Oracle or any other Sql style that name adhoc-style parameter placeholders by
		''' ":XXX". By default "@XXX" is used.
		''' </summary>
		Protected Overridable Function CreateParameterPlaceholder(pIndex As String)
			' For example, with a ParameterPrefix of "@" and index 0, this gives "@Parameter0".
			Return String.Format("{0}Parameter{1}", ParameterPrefix, pIndex)
		End Function


		''' <summary>
		''' Creates a parameter name, but does not place it in the actual command.
		''' The below implementation is defaulting to the common enumarated parameter
		''' name.
		''' </summary>
		Protected Overridable Function CreateParameterName(pIndex As String)
			' The number must be the same one passed to CreateParameterPlaceholder for this value,
			' so that the placeholder and the parameter name pair up. Callers read
			' pParameters.Count for both before calling Add.
			Return String.Format("Parameter{0}", pIndex)
		End Function

		Friend Sub New(pDatasource As Datasource)
			MyBase.New(pDatasource, Nothing)
		End Sub

		''' <summary>
		''' Save changes to the datasource.
		''' </summary>
		Friend Overrides Sub Save()
			Throw New NotImplementedException
		End Sub

		''' <summary>
		''' Save changes to the datasource to a specific file.
		''' </summary>
		Friend Overrides Sub SaveToFile(pFilePath As String)
			Throw New NotImplementedException
		End Sub

		''' <summary>
		''' Save to a SQL file a reduced version of the datasource with uses only the specified (argument) dimensions.
		''' </summary>
		Friend Overrides Sub SaveReducedAs(pFilePath As String)
			Throw New NotImplementedException
		End Sub

		''' <summary>
		''' Reload the datasource.
		''' </summary>
		Friend Overrides Function Reload() As Boolean
			Throw New NotImplementedException
		End Function

		''' <summary>
		''' Requests the connector to return a list of values for
		''' the specfied field name. The specified field name is
		''' commonly defined in its unambigous form, i.e. fully
		''' qualified with dimension.field, folder/table.folder.field
		''' etc as retrieved from another function in the connector,
		''' i.e. GetFieldNames or GetDimensionFieldNames.
		'''
		''' Determined by the pSelector argument, the values will be
		''' 1. The calculated set of values taking the filters applied
		'''    to other field's into account (Filtered)
		'''
		''' 2. The calculated set of values taking the filters applied
		'''    to the field itself into account (All)
		''' </summary>
		Friend Overrides Function GetFieldValues(pName As String, pSelector As DatasourceFieldValueSelector) As ObjectList
			Return GetNativeFieldValues(pName, pSelector)
		End Function

		''' <summary>
		''' Clear any filter restrictions applied on the specificed field.
		''' </summary>
		Friend Overrides Sub RemoveFieldFilterRestrictions(pName As String)
		End Sub

		''' <summary>
		''' Filters the provided field with the provided filter values.
		''' The field is provided in its native (unambigous) representation
		'''
		''' For any field name normalization, subclasses should in most
		''' cases override the FilterFieldToNativeValue function.
		''' </summary>
		Friend Overrides Sub FilterField(pName As String, pValues As ObjectList, pPerformMatchFilter As Boolean, pInvert As Boolean)
			' Sql execution makes sense per field, i.e. return only the
			' for the specified field
			RemoveFieldFilter(pName)

			' Add the field filter
			Filters.Add(New SqlFilter(pName, pValues, pPerformMatchFilter, pInvert))
		End Sub
		''' <summary>
		''' Filters the provided field with the provided filter values.
		''' The field is provided in its native (unambigous) representation
		'''
		''' For any field name normalization, subclasses should in most
		''' cases override the FilterFieldToNativeValue function.
		''' </summary>
		Friend Overrides Sub FilterField(pName As String, pAlternateStateName As String, pValues As ObjectList)
			Throw New NotImplementedException()
		End Sub

		''' <summary>
		''' Filters the provided field with the provided filter values.
		'''
		''' Any field name normalization has happened at this level.
		''' </summary>
		Protected Overrides Sub FilterFieldToNativeValues(pName As String, pValues As ObjectList)
			' Sql execution makes sense per field, i.e. return only the
			' for the specified field
			RemoveFieldFilter(pName)

			' Add the field filter
			Filters.Add(New SqlFilter(pName, pValues, False, False))
		End Sub

		''' <summary>
		''' Remove any filter setting from the specified field.
		''' </summary>
		Friend Overrides Sub RemoveFieldFilter(pName As String)
			' Remove any simple matching filter
			For Each Filter In Filters.ToList
				' FilterField removes the old filter before adding a new one, so each field name
				' appears at most once in Filters.
				If Filter.FieldName = pName Then
					' The loop runs over a ToList copy, so removing from Filters does not
					' invalidate the enumerator.
					Filters.Remove(Filter)
				End If
			Next
		End Sub

		''' <summary>
		''' Remove all filters.
		''' </summary>
		Friend Overrides Sub RemoveAllFieldFilters()
			Filters.Clear()
		End Sub

		''' <summary>
		''' Returns a list of field names that has applied filters.
		''' </summary>
		Friend Overrides Function GetFilteredFieldNames() As IEnumerable(Of String)
			Dim FilteredFieldNames = New List(Of String)

			For Each Filter In Filters
				' Names are unique here, because FilterField replaces any existing filter for the
				' same field.
				FilteredFieldNames.Add(Filter.FieldName)
			Next

			Return FilteredFieldNames
		End Function

		''' <summary>
		''' Simple implementation returning the object ID
		''' </summary>
		Friend Overrides Function GetObjectTitle(pObjectId As String) As String
			Return pObjectId
		End Function

		Friend Overrides Function GetObjectDataCellCount(pObjectId As String, pIncludeNullValues As Boolean) As Integer
			Throw New NotImplementedException()
		End Function

		''' <summary>
		''' Sql datasources do not support clicking buttons
		''' </summary>
		Friend Overrides Sub ClickButton(pObjectId As String)
			Throw New NotImplementedException
		End Sub

		''' <summary>
		''' Returns an empty list as we do not support linking to reports in Sql datasources.
		''' </summary>
		Friend Overrides Function GetReports() As IEnumerable(Of DatasourceReport)
			' This returns an empty array, never Nothing.
			Return New DatasourceReport() {}
		End Function

		''' <summary>
		''' Creates a report using the specified file type and returns its data stream
		''' </summary>
		Friend Overrides Function CreateReport(pReportId As String, pFileType As Io.FileType) As Byte()
			Throw New NotImplementedException()
		End Function

		''' <summary>
		''' Has no variables
		''' </summary>
		Friend Overrides Function GetVariableNames() As IEnumerable(Of String)
			' This returns an empty array, never Nothing.
			Return New String() {}
		End Function

		''' <summary>
		''' Does not support reading the value of a variable
		''' </summary>
		Friend Overrides Function GetVariableValue(pName As String) As Object
			Throw New NotImplementedException
		End Function

		''' <summary>
		''' Does not support writing to a variable as we can never lookup the value
		''' </summary>
		Friend Overrides Sub SetVariableValue(pName As String, pValue As Object)
			Throw New NotImplementedException
		End Sub

		''' <summary>
		''' Has no bookmark
		''' </summary>
		Friend Overrides Function GetBookmarkNames() As IEnumerable(Of String)
			' This returns an empty array, never Nothing.
			Return New String() {}
		End Function

		''' <summary>
		''' Sql datasources do not support selecting bookmarks
		''' </summary>
		Friend Overrides Sub ActivateBookmark(pName As String)
			Throw New NotImplementedException
		End Sub

		''' <summary>
		''' Evaluates an expression serverside
		''' </summary>
		Friend Overrides Function EvaluateExpression(pCode As String) As Object
			' Run the Sql statement
			Dim Result As System.Data.DataTable = QueryDataTable(pCode)

			' The counters run before the empty checks, so a query with no rows still counts as
			' one table built.
			Monitoring.Instance.IncrementMadBuildDataTableRows(Datasource.GetType.Name, "EvaluateExpression", Result.Rows.Count)
			Monitoring.Instance.IncrementMadBuildDataTables(Datasource.GetType.Name, "EvaluateExpression")

			' Fetch the first value
			If (Result.Rows.Count = 0) Then
				' An empty result and a table with no columns both give Nothing. A NULL in the
				' first cell comes back as DBNull.Value instead.
				Return Nothing
			ElseIf (Result.Columns.Count = 0) Then
				Return Nothing
			Else
				' Only the first cell is read. Any further rows or columns are ignored.
				Return Result.Rows(0).Item(0)
			End If
		End Function

		''' <summary>
		''' Implements the execution of an SQL query.
		'''
		''' If a single cell is returned from the datasource, this value is returned
		''' If a table is returned from the datasource, a list of SimpleDataRow's are returned
		''' </summary>
		Friend Overrides Function EvaluateSqlDatasourceExpression(pSql As String, Optional pReturnValueType As Int32 = 0) As Object
			' Any value without a matching branch below reaches the final Else and throws.
			Dim ReturnValueType As EvaluateSqlDatasourceExpressionReturnValueType = pReturnValueType

			' Make sure to execute the SqlStatement as a function, i.e. [SELECT FUNCTION ...]
			Dim Table As System.Data.DataTable = QueryDataTable(pSql)
			Monitoring.Instance.IncrementMadBuildDataTableRows(Datasource.GetType.Name, "EvaluateSqlDatasourceExpression", Table.Rows.Count)
			Monitoring.Instance.IncrementMadBuildDataTables(Datasource.GetType.Name, "EvaluateSqlDatasourceExpression")

			If ReturnValueType = EvaluateSqlDatasourceExpressionReturnValueType.Scalar Then
				If (Table.Rows.Count = 0) Then
					Return Nothing
				ElseIf (Table.Columns.Count = 0) Then
					Return Nothing
				Else
					' Return the first value of the first row
					Return Table.Rows(0).Item(0)
				End If
			ElseIf pReturnValueType = EvaluateSqlDatasourceExpressionReturnValueType.ListOfSimpleRows Then
				' We expect to have as many return values as input rows. Each value
				' represent the individual calculations for each input value
				Dim Result As New List(Of Object)
				For Each Row As System.Data.DataRow In Table.Rows
					' One entry is made per row, so an empty table gives an empty list.
					Result.Add(New SimpleDataRow(Row))
				Next

				Return Result
			ElseIf pReturnValueType = EvaluateSqlDatasourceExpressionReturnValueType.ListFromSingleColumn Then
				' We are returning a single column, but we cannot expect to return multiple values if
				' single value return is true
				If Table.Columns.Count <> 1 Then
					Throw New Exception(String.Format("Expected table with single column when return value type is {0} ({1})", pReturnValueType, ReturnValueType))
				End If

				Dim Result As New List(Of Object)
				For Each Row As System.Data.DataRow In Table.Rows
					' NULL cells are kept as DBNull.Value in the list.
					Result.Add(Row.Item(0))
				Next

				Return Result
			Else
				Throw New Exception(String.Format("Unsupported return value type '{0}", pReturnValueType))
			End If
		End Function

		''' <summary>
		''' Extracts the complete object returning its data stream.
		'''
		''' If the selected Sql connector does not implement the extraction, the function
		''' will throw an exception
		''' </summary>
		Friend Overrides Function ExtractTableDump(pObjectId As String, pFileType As Io.FileType) As Byte()
			Throw New NotImplementedException
		End Function

		''' <summary>
		''' Not implemetned as we decided to implement this on the client side
		''' </summary>
		Friend Overrides Function ExtractGraphic(pObjectId As String, pIntendedWidth As Integer, pIntendedHeight As Integer, pZoomFactor As Decimal, pTitleExtractionMode As DatasourceObjectGraphicExtractor.DatasourceObjectTitleExtractionMode, pParameters As NamedValueCollection) As Graphic
			Throw New NotImplementedException
		End Function

		''' <summary>
		''' Extract the datatable representing the object identified by the argument.
		'''
		''' If the connector does not implement datatable extraction, the function will
		''' throw an exception.
		''' </summary>
		Friend Overrides Function ExtractDataTable(pObjectId As String, Optional pParameters As NamedValueCollection = Nothing) As DataTable
			' The extractor type must derive from SqlDataTableExtractor, because the new instance
			' is cast to it.
			Dim ExtractorTypeInformation = GetExtractorTypeInformation(pObjectId, GetType(DataTable), GetType(SqlDataTableExtractor))

			' Create an instance of the extractor
			Dim Extractor = CType(Activator.CreateInstance(ExtractorTypeInformation.Type,
				BindingFlags.NonPublic Or BindingFlags.Instance,
				Nothing,
				New Object() {Me,
				DatasourceCache.GetDatasourceObjectByObjectId(pObjectId),
				pParameters,
				ExtractorTypeInformation.Settings},
				Nothing), SqlDataTableExtractor)

			' We really don't need settings anymore, so lets release them
			ExtractorTypeInformation = Nothing

			' Extract the actual datatable
			Return Extractor.Extract
		End Function

		Protected Function EncapsulateName(pName As String) As String
			' Without a suffix there is no closing delimiter to double, so the name is wrapped as
			' is. A Nothing name concatenates as an empty string.
			If String.IsNullOrEmpty(NameSuffix) OrElse pName Is Nothing Then
				Return NamePrefix & pName & NameSuffix
			End If

			' Double any embedded closing delimiter so the name stays a single identifier
			Return NamePrefix & pName.Replace(NameSuffix, NameSuffix & NameSuffix) & NameSuffix
		End Function

		''' <summary>
		''' Parses the pPath argument into an array with at least one member. Spliced
		''' members relates to the pPath member hierarchy.
		''' </summary>
		Protected Function ParsePath(pPath As String) As String()
			' A name without the separator yields a one-element array, so First and Last are then
			' the same string. For example, "Sales.Amount" with "." gives {"Sales", "Amount"}.
			' Callers use only the first and last parts, so any middle parts are dropped.
			Return pPath.Split(PathSeparator)
		End Function

		Friend Overrides Function ExecuteSqlQuery(pSql As String) As DataTable
			Return ExecuteSqlQueryWithParameters(pSql)
		End Function

		''' <summary>
		''' Executes a SQL datasource query returning the result table as a QuabeTor datatable.
		''' </summary>
		Friend Function ExecuteSqlQueryWithParameters(pSql As String, ParamArray pParameters As SqlCommandParameter()) As DataTable
			Dim ResultTable As System.Data.DataTable = Nothing

			' The parameters are passed on unchanged. When the ParamArray is omitted, the array is
			' empty.
			ResultTable = QueryDataTable(pSql, pParameters)

			If ResultTable IsNot Nothing Then
				Monitoring.Instance.IncrementMadBuildDataTableRows(Datasource.GetType.Name, "ExecuteSqlQueryWithParameters", ResultTable.Rows.Count)
				Monitoring.Instance.IncrementMadBuildDataTables(Datasource.GetType.Name, "ExecuteSqlQueryWithParameters")
			End If

			Return ConvertToMadDataTable(ResultTable)
		End Function

		''' <summary>
		''' Convert from datatable to QuabeTor datatable
		''' </summary>
		Friend Shared Function ConvertToMadDataTable(pInputTable As System.Data.DataTable) As DataTable
			' Create the output table
			Dim Table As New DataTable


			' Fetch column names
			Dim HeadersRow = Table.AppendRow

			' Setup columns based on the output fields
			For Each Field As System.Data.DataColumn In pInputTable.Columns
				With HeadersRow.AppendCell
					.Value = Field.ColumnName
					.ValueType = DataTableCellValueType.Raw
					.Type = DataTableCellType.DataTopHeader
				End With
			Next
			HeadersRow = Nothing


			' Populate datasource
			For Each DatabaseRow As System.Data.DataRow In pInputTable.Rows
				Dim Row As DataTableRow = Table.AppendRow
				' ItemArray is in column order, so each data cell lines up under its header cell.
				Dim RowItems() As Object = DatabaseRow.ItemArray

				For Each Value As Object In RowItems
					' Get the display text
					With Row.AppendCell
						.Value = Value
						.ValueType = DataTableCellValueType.Raw
						.Type = DataTableCellType.Data
					End With
				Next

				Row = Nothing
			Next

			' Set the colum widths
			For Each Column As Object In pInputTable.Columns
				' One auto-width column is added per input column, matching the cell count of
				' every row.
				Table.Columns.Add(New DataTableColumn(DataTableColumnWidthType.Automatic))
			Next

			' Setup style for output table
			For Each Row As DataTableRow In Table.Rows
				For Each Cell As DataTableCell In Row.Cells
					' This loop must run before the bold and alignment steps, which call SetValue
					' on Style. Each cell gets its own style object, so setting a value affects
					' that cell only.
					Cell.Style = New EffectiveDataTableCellStyle
				Next
			Next

			' Bold headers
			For Each Row As DataTableRow In Table.Rows
				If Row.GetRowArea = DataTableArea.Header Then
					For Each Cell As DataTableCell In Row.Cells
						Cell.Style.FontBold.SetValue(True)
					Next
				End If
			Next

			' Set the alignment of the fields according to the
			' types. Text = left, numbers = right etc
			For Column As Int32 = 0 To pInputTable.Columns.Count - 1
				For Each Row As DataTableRow In Table.Rows
					' Only String and Guid columns align left. Numbers, dates, booleans and every
					' other type align right. Header cells follow their column's alignment too.
					Select Case pInputTable.Columns.Item(Column).DataType
						Case GetType(String), GetType(Guid)
							' Cells(Column) is valid because every row holds exactly one cell per
							' input column.
							Row.Cells(Column).Style.HorizontalContentAlignment.SetValue(HorizontalContentAlignment.Left)
						Case Else
							Row.Cells(Column).Style.HorizontalContentAlignment.SetValue(HorizontalContentAlignment.Right)
					End Select
				Next
			Next

			Return Table
		End Function

		''' <summary>
		''' Extracts the table or view by retrieving all columns and
		''' all rows.
		'''
		''' Does not honor validity dates at this moment.
		'''
		''' Column names are retrieved in their native (connector) format.
		''' </summary>
		Friend Function ExecuteTableOrViewQuery(pTableOrViewName As String) As DataTable
			Dim CommandText As String = String.Empty
			Dim Parameters As New List(Of SqlCommandParameter)

			' Create the command text
			CommandText = "SELECT *" &
			" FROM " & EncapsulateName(pTableOrViewName) &
			BuildWhereQueryComponent(pTableOrViewName, Parameters)

			' Execute the command and return the result
			Return ExecuteSqlQueryWithParameters(CommandText, Parameters.ToArray)
		End Function

		''' <summary>
		''' Build the query for the fieldvalues function.
		'''
		''' Does not honor validity dates at this moment.
		''' </summary>
		Protected Function BuildFieldValuesQuery(pFieldName As String, pSelector As DatasourceFieldValueSelector) As SqlQuery
			Dim CommandText As String = String.Empty
			Dim Parameters As New List(Of SqlCommandParameter)

			Dim Schema As String = String.Empty
			Dim FieldName As String = String.Empty

			Dim ActiveFilters As New List(Of SqlFilter)

			' Parse the path into different parts
			Dim PathList() As String = ParsePath(pFieldName)
			' With a single-part name, Schema and FieldName are the same string.
			Schema = PathList.First
			FieldName = PathList.Last

			' Create the command text
			CommandText = "SELECT DISTINCT " & EncapsulateName(FieldName) & " FROM " & EncapsulateName(Schema)

			Select Case pSelector
				Case DatasourceFieldValueSelector.Filtered
					' Add any filter components affecting the current field
					For Each Filter In Filters
						' The filter name must equal the full path given here, not just its last
						' part.
						If Filter.FieldName = pFieldName Then
							ActiveFilters.Add(Filter)
						End If
					Next

					' Use a dimension restriction value to prohibit members from being returned
					' if no filters are set.
					If ActiveFilters.Count = 0 Then
						' "1=2" is never true. The query therefore returns no rows but keeps the
						' same column shape when the field has no filter of its own.
						Return New SqlQuery(CommandText & " WHERE 1=2", Parameters.ToArray)
					End If

					' Add the WHERE query component
					CommandText &= BuildWhereQueryComponent(Schema, Parameters)

					' Once the field has a filter, every filter on the same table narrows the
					' result, not only the ones on this field.
					Return New SqlQuery(CommandText, Parameters.ToArray)

				Case DatasourceFieldValueSelector.Applicable
					' Add the WHERE query component
					CommandText &= BuildWhereQueryComponent(Schema, Parameters)

					Return New SqlQuery(CommandText, Parameters.ToArray)

				' No WHERE clause is added, so every distinct value of the column is returned.
				Case DatasourceFieldValueSelector.All
					' Do no further attempt to fetch values than the field itself
					Return New SqlQuery(CommandText, Parameters.ToArray)

				Case Else
					Throw New Exception("The datasource field value selector '" & pSelector.ToString & "' is unknown.")
			End Select
		End Function

		''' <summary>
		''' Returns the WHERE query component.
		''' The function manipulates the pParameters argument by adding any parameter added in the
		''' WHERE query component.
		''' </summary>
		Private Function BuildWhereQueryComponent(pTableOrViewName As String, pParameters As List(Of SqlCommandParameter)) As String
			Dim FilterSql As String = String.Empty
			Dim FieldName As String = String.Empty
			Dim TableOrViewName As String = String.Empty
			Dim FullyQualifiedName As String = String.Empty

			Dim WhereQueryComponentBuilder As New StringBuilder

			' Build the SqlFilter condition(s)
			For Each Filter As SqlFilter In Filters
				' Normalize the field name
				Dim FieldPathList() As String = ParsePath(Filter.FieldName)
				TableOrViewName = FieldPathList.First
				FieldName = FieldPathList.Last

				' Build the encapsulated field name
				FullyQualifiedName = EncapsulateName(TableOrViewName) & PathSeparator & EncapsulateName(FieldName)

				' Only filters whose first path part equals the table name exactly are applied.
				' Filters on other tables are skipped, so each filter contributes at most once.
				If TableOrViewName = pTableOrViewName Then
					' Any length other than zero means an earlier condition exists. In that case
					' this filter is joined to it with AND.
					If WhereQueryComponentBuilder.Length Then
						WhereQueryComponentBuilder.Append(" AND ")
					End If

					' NOT goes in front of the parenthesised condition, so the whole group is
					' negated, e.g. " NOT ([T].[F] = @Parameter0)".
					If Filter.NotFilter Then
						WhereQueryComponentBuilder.Append(" NOT ")
					End If

					WhereQueryComponentBuilder.Append("(")

					' Add the different parameters
					If Filter.LikeFilter Then
						If Filter.Values.Count = 1 Then
							WhereQueryComponentBuilder.Append(FullyQualifiedName & " LIKE " & CreateParameterPlaceholder(pParameters.Count))
							pParameters.Add(New SqlCommandParameter(CreateParameterName(pParameters.Count), Filter.Values.First))
						Else
							Dim OrStringBuilder As New StringBuilder
							For Each Value In Filter.Values
								If OrStringBuilder.Length Then
									OrStringBuilder.Append(" OR ")
								End If

								OrStringBuilder.Append(FullyQualifiedName & " LIKE " & CreateParameterPlaceholder(pParameters.Count))
								pParameters.Add(New SqlCommandParameter(CreateParameterName(pParameters.Count), Value))
							Next

							WhereQueryComponentBuilder.Append(OrStringBuilder.ToString)
							OrStringBuilder = Nothing
						End If
					Else
						If Filter.Values.Count = 1 Then
							' For example, suppose this is the first filter, the prefix is "[",
							' the suffix is "]", the separator is "." and the parameter prefix is
							' "@". A filter on "Sales.Region" then appends "[Sales].[Region] =
							' @Parameter0" and adds a parameter named "Parameter0".
							WhereQueryComponentBuilder.Append(FullyQualifiedName & " = " & CreateParameterPlaceholder(pParameters.Count))
							pParameters.Add(New SqlCommandParameter(CreateParameterName(pParameters.Count), Filter.Values.First))
						Else
							Dim OrQueryComponentBuilder As New StringBuilder
							For Each Value In Filter.Values
								If OrQueryComponentBuilder.Length Then
									OrQueryComponentBuilder.Append(" OR ")
								End If

								OrQueryComponentBuilder.Append(FullyQualifiedName & " = " & CreateParameterPlaceholder(pParameters.Count))
								pParameters.Add(New SqlCommandParameter(CreateParameterName(pParameters.Count), Value))
							Next

							FilterSql = "(" & OrQueryComponentBuilder.ToString & ")"
							OrQueryComponentBuilder = Nothing
							WhereQueryComponentBuilder.Append(FilterSql)
						End If
					End If

					WhereQueryComponentBuilder.Append(")")
				End If
			Next

			' Create the WHERE restriction
			If WhereQueryComponentBuilder.Length Then
				' The leading space lets callers append the result straight after the FROM clause.
				Return " WHERE " & WhereQueryComponentBuilder.ToString
			End If

			' No WHERE restriction at all
			Return WhereQueryComponentBuilder.ToString
		End Function
#End Region

#Region "Disposable support"
		Friend Overrides Function RequiresKeepAlive() As Boolean
			' This connector reports that it does not need keep-alive calls.
			Return False
		End Function

		''' <summary>
		''' Function to implement to make sure that the object is
		''' alive and no call has be made to the Dispose or Finalize
		''' functions.
		''' </summary>
		Friend Overrides Sub KeepAlive()
			Throw New NotImplementedException()
		End Sub
#End Region
	End Class
End Namespace
