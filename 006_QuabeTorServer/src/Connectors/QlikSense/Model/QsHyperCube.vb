Imports QuabeTor.Server.Json
Imports QuabeTor.Server.Json.Rpc
Imports QuabeTor.Server.Services.Metrics
Imports QuabeTor.Server.Connectors.QlikSense.Rpc

Namespace Connectors.QlikSense.Model
	''' <summary>
	''' Models a Qlik Sense Hyper Cube.
	''' </summary>
	''' <remarks>For more info: http://help.qlikview.com/en-US/developer/Content/Introduction.htm.</remarks>
	Friend Class QsHyperCube

#Region "Types"
		''' <summary>
		''' Describes the different types of cells in a Qlik Sense Pivot Table.
		''' </summary>
		Friend Enum PivotHeaderCellType As Byte
			''' <summary>
			''' Member names appear in cache keys and dump output.
			''' </summary>
			Empty = &H1
			Normal = &H2
			Pseudo = &H3
			Total = &H4
			[Null] = &H5
		End Enum

		''' <summary>
		''' Describes the different positions of header cells in a Qlik Sense Pivot Table.
		''' </summary>
		Private Enum PivotPosition As Byte
			''' <summary>
			''' ToString of these members goes into cell Ids and cache keys, so renaming one changes
			''' every key.
			''' </summary>
			Top = &H0
			Left = &H1
			Irrelevant = &H2
		End Enum

		''' <summary>
		''' A helper class for modeling a Qlik Sense Pivot Table.
		''' </summary>
		''' <remarks>In Qlik Sense, all cells of a pivot table are organized in a matrix structure. Left dimensions
		''' define the rows of the pivot table and the top dimensions define its columns. Hence, in the hypercube
		''' left dimensions automatically get the left dimension role and top dimensions the top dimension role.
		''' However, because the Qlik Sense desktop application allows users to switch top and left dimensions and
		''' measures in the UI, measures might be put either as top dimensions or as left dimensions, assuming a
		''' left dimension role. This, however, rather adds to the confusion for a Qlik Sense hypercube. As a result,
		''' a hypercube has no obvious clue about which dimension is acting as a top dimension and which one as a left
		''' dimension. Does it even have both? Is it only left or only top? Can it have multiple top or left
		''' dimensions? In what order do they have to be considered?
		'''
		''' This class tries to resolve all that and should only be applied for hypercubes modelling pivot tables.</remarks>
		Private Class PivotStructure

#Region "Fields - Construction - Destruction"
			''' <summary>
			''' Holds the hypercube for which this structure has been built.
			''' </summary>
			Private _HyperCube As QsHyperCube = Nothing

			''' <summary>
			''' Holds the collection of top header columns.
			''' </summary>
			''' <remarks>Each column in the collection is an enumeration of top header cells. These top header cells
			''' are still in tree form because pivot tables allow a column to be collapsed and it must be clear onto
			''' which cell a column has been collapsed or must be expanded. For each column, the header cells of its
			''' node leafs are using the full column path of all parent cells. For an example is given in the public
			''' property.</remarks>
			Private _TopHeaderColumns As IEnumerable(Of IEnumerable(Of PivotHeaderCell)) = Nothing

			''' <summary>
			''' Holds the row indices at which the top dimensions get rendered.
			''' </summary>
			Private _TopDimensionRowIndices As Integer() = Nothing

			''' <summary>
			''' Holds the collection of left header rows.
			''' </summary>
			''' <remarks>Each row in the collection is an enumeration of left header cells. These left header cells
			''' are still in tree form because pivot tables allow a row to be collapsed and it must be clear onto
			''' which cell a row has been collapsed or must be expanded. For each row, the header cells of its node
			''' leafs are using the full row path of all parent cells. For an example is given in the public property.</remarks>
			Private _LeftHeaderRows As IEnumerable(Of IEnumerable(Of PivotHeaderCell)) = Nothing

			''' <summary>
			''' Holds the column indices at which the left dimensions get rendered.
			''' </summary>
			Private _LeftDimensionColumnIndices As Integer() = Nothing

			''' <summary>
			''' Holds the position of the measures in the pivot table.
			''' </summary>
			Private _MeasurePosition As PivotPosition = PivotPosition.Top

			''' <summary>
			''' Holds the column or row index at which the measures will be rendered.
			''' </summary>
			Private _MeasureRowOrColumnIndex As Integer = Integer.MinValue

			''' <summary>
			''' Holds the matrix of measure values.
			''' </summary>
			Private _Data As IEnumerable(Of IEnumerable(Of QsNxCell)) = Nothing

			''' <summary>
			''' Constructs the Qlik Sense hypercube pivot structure.
			''' </summary>
			''' <param name="pHyperCube">HyperCube.</param>
			''' <param name="pTopHeaderColumns">Holds the collection of top header columns.</param>
			''' <param name="pLeftHeaderRows">Holds the collection of left header rows.</param>
			''' <param name="pData">Holds the matrix or measures values.</param>
			Private Sub New(pHyperCube As QsHyperCube, _
							pTopHeaderColumns As IEnumerable(Of IEnumerable(Of PivotHeaderCell)), _
							pLeftHeaderRows As IEnumerable(Of IEnumerable(Of PivotHeaderCell)), _
							pData As IEnumerable(Of IEnumerable(Of QsNxCell)))

				Dim tMeasurePositionInfo As Tuple(Of PivotPosition, Integer)
				Dim tIndent As Integer = Integer.MinValue
				Dim tRowIndexCounter As Integer = Integer.MinValue
				Dim tTopDimensionRowIndices As New List(Of Integer)
				Dim tLeftDimensionColumnIndices As New List(Of Integer)()

#Region "Preconditions"
#End Region

#Region "Processing"
				' These fields must be set before EvaluateMeasurePosition runs, since it reads
				' TopHeaderColumns and LeftHeaderRows.
				_HyperCube = pHyperCube
				_TopHeaderColumns = pTopHeaderColumns
				_LeftHeaderRows = pLeftHeaderRows
				_Data = pData

				' The measure position must be stored before the loops below, because
				' EffectiveLeftDimensionCount, and with it EffectiveTopDimensionCount, depends on
				' it.
				tMeasurePositionInfo = EvaluateMeasurePosition
				_MeasurePosition = tMeasurePositionInfo.Item1
				_MeasureRowOrColumnIndex = tMeasurePositionInfo.Item2
				tMeasurePositionInfo = Nothing

				tRowIndexCounter = 0

				' One header row per effective top dimension, stepping over the measure row.
				' Example: 3 effective top dimensions with the measure at row 1 give 0, 2, 3.
				' Without a pseudo cell they give 0, 1, 2.
				For tIndentCounter As Integer = 0 To EffectiveTopDimensionCount - 1
					If MeasurePosition = PivotPosition.Top AndAlso _
					   tRowIndexCounter = MeasureRowOrColumnIndex Then
						tRowIndexCounter = tRowIndexCounter + 1
					End If
					tTopDimensionRowIndices.Add(tRowIndexCounter)
					tRowIndexCounter = tRowIndexCounter + 1
				Next

				_TopDimensionRowIndices = tTopDimensionRowIndices.ToArray

				tIndent = 0
				' Same for left dimensions over header columns. Example: 2 effective left
				' dimensions with the measure at column 0 give 1, 2.
				For tDimensionCounter As Integer = 0 To EffectiveLeftDimensionCount - 1
					If MeasurePosition = PivotPosition.Left AndAlso _
					   tIndent = MeasureRowOrColumnIndex Then
						tIndent = tIndent + 1
					End If
					tLeftDimensionColumnIndices.Add(tIndent)
					tIndent = tIndent + 1
				Next

				_LeftDimensionColumnIndices = tLeftDimensionColumnIndices.ToArray
#End Region

			End Sub
#End Region

#Region "Constructor"
			''' <summary>
			''' Creates and returns an instance of the PivotStructure class starting from a generic Qlik Sense
			''' hypercube.
			''' </summary>
			''' <param name="pHyperCube">Hypercube.</param>
			''' <remarks></remarks>
			Friend Shared Function FromHyperCube(pHyperCube As QsHyperCube) As PivotStructure
				Dim tTopHeaderColumns As New List(Of PivotHeaderCell)
				Dim tNormalizedTopHeaderColumns As New List(Of List(Of PivotHeaderCell))
				Dim tTopHeaderColumnsReadOnlyCollection As New List(Of IEnumerable(Of PivotHeaderCell))
				Dim tLeftHeaderRows As New List(Of PivotHeaderCell)
				Dim tNormalizedLeftHeaderRows As New List(Of List(Of PivotHeaderCell))
				Dim tLeftHeaderRowsReadOnlyCollection As New List(Of IEnumerable(Of PivotHeaderCell))
				Dim tParentCells As New Stack(Of PivotHeaderCell)
				Dim tData As New List(Of IEnumerable(Of QsNxCell))
				Dim tRow As List(Of QsNxCell) = Nothing
				Dim tHasPotentialData As Boolean = False
				Dim tCache As PivotHeaderCellCache = Nothing
				Dim tRowCache As New PivotHeaderCellCache()

#Region "Preconditions"
				' Straight and Dynamic cubes are rejected before any request is sent.
				If pHyperCube.Mode <> QsHyperCubeMode.Pivot AndAlso _
				   pHyperCube.Mode <> QsHyperCubeMode.PivotStack AndAlso _
				   pHyperCube.Mode <> QsHyperCubeMode.Tree Then
					Throw New Exception("A hypercube pivot Structure can only be created from hypercubes With mode '" & _
										QsHyperCubeMode.Pivot.ToString & "', '" & _
										QsHyperCubeMode.PivotStack.ToString & "', or '" & _
										QsHyperCubeMode.Tree.ToString & "'.")
				End If
#End Region

#Region "Processing"

#Region "Retrieving Data Cell Values"
				' One GetHyperCubePivotData request is sent per distributed page, and the
				' qDataPages of each answer are read in order.
				For Each tPage As QsNxPage In pHyperCube.GetDistributedPages
					For Each tPageMatrixRow As JsonNode In pHyperCube.Visualization.App.SendRpcRequest( _
						New JsonRpcRequest(pHyperCube.Visualization.Handle, _
										   "GetHyperCubePivotData", _
										   New JsonRpcParameter("qPath", "/" & pHyperCube.DefinitionPath), _
										   New JsonRpcParameter("qPages", New JsonArray(tPage.ToJsonObject)) _
									   )).Result.GetArray("qDataPages", Nothing)

						' tCache doubles as a first-page flag: qTop is read from the first data
						' page only, while qLeft and qData are appended from every page.
						' LeftHeaderRows(i) lines up with Data(i) only when pages arrive in row
						' order.
						If tCache Is Nothing Then
							tCache = New PivotHeaderCellCache
							For Each tTopHeaderNode As JsonNode In tPageMatrixRow.GetArray("qTop", Nothing)
								tTopHeaderColumns.Add(QsHyperCube.PivotHeaderCell.FromJsonObject(tTopHeaderNode, PivotPosition.Top, 0, tCache))
							Next
						End If

						For Each tLeftHeaderNode As JsonNode In tPageMatrixRow.GetArray("qLeft", Nothing)
							' tRowCache is shared across all pages. A left cell first seen on an
							' earlier page supplies text and number for the same key on later
							' pages.
							tLeftHeaderRows.Add(QsHyperCube.PivotHeaderCell.FromJsonObject(tLeftHeaderNode, PivotPosition.Left, 0, tRowCache))
						Next

						For Each tRowJsonNode As JsonNode In tPageMatrixRow.GetArray("qData", Nothing)
							tRow = New List(Of QsNxCell)

							For Each tCell As JsonNode In tRowJsonNode.AsArray
								' Pivot value points are parsed by
								' FromNxPivotValuePointJsonObject, not by the FromNxCellJsonObject
								' used for straight tables.
								tRow.Add(QsNxCell.FromNxPivotValuePointJsonObject(tCell))
							Next

							tData.Add(New ObjectModel.ReadOnlyCollection(Of QsNxCell)(tRow))
						Next
					Next
				Next
#End Region

#Region "Normalizing the top header cell trees"
				tHasPotentialData = False
				tParentCells.Clear()
				For Each tRootHeaderCell As PivotHeaderCell In tTopHeaderColumns
					' Each top tree becomes one column per leaf, holding the path from root to
					' leaf. Example: a root A with children x and y gives columns [A, x] and [A,
					' y]; a root without children gives [A].
					BuildColumns(tRootHeaderCell, tParentCells, tNormalizedTopHeaderColumns)
				Next

				' When every column ends in an Empty cell, the last header row is dropped from all
				' columns. A single non-empty last cell keeps every row.
				For Each tNormalizedTopHeaderColumn As List(Of PivotHeaderCell) In tNormalizedTopHeaderColumns
					If tNormalizedTopHeaderColumn.Last.Type <> PivotHeaderCellType.Empty Then
						tHasPotentialData = True
						Exit For
					End If
				Next

				'Remove the trailing empty value rows some pivot tables do have in the QS schema.
				If Not tHasPotentialData Then
					For Each tNormalizedTopHeaderColumn As List(Of PivotHeaderCell) In tNormalizedTopHeaderColumns
						' Count is used as a Boolean, so any non-zero count removes the last cell.
						If tNormalizedTopHeaderColumn.Count Then
							tNormalizedTopHeaderColumn.Remove(tNormalizedTopHeaderColumn.Last)
						End If
					Next
				End If

				For Each tNormalizedTopHeaderColumn As List(Of PivotHeaderCell) In tNormalizedTopHeaderColumns
					tTopHeaderColumnsReadOnlyCollection.Add(New ObjectModel.ReadOnlyCollection(Of PivotHeaderCell)(tNormalizedTopHeaderColumn))
				Next
#End Region

#Region "Normalizing the left header cell trees"
				tHasPotentialData = False
				tParentCells.Clear()
				For Each tRootHeaderCell As PivotHeaderCell In tLeftHeaderRows
					BuildRows(tRootHeaderCell, tParentCells, tNormalizedLeftHeaderRows)
				Next

				'Cater for the fact that, in some pivot tables in the QS schema,
				'there is a trailing column with empty values. Should be ignored
				'for the total calculations.
				For Each tNormalizedLeftHeaderRow As List(Of PivotHeaderCell) In tNormalizedLeftHeaderRows
					If tNormalizedLeftHeaderRow.Last.Type <> PivotHeaderCellType.Empty Then
						tHasPotentialData = True
						Exit For
					End If
				Next

				'Remove the trailing empty value columns some pivot tables do have in the QS schema.
				If Not tHasPotentialData Then
					For Each tNormalizedLeftHeaderRow As List(Of PivotHeaderCell) In tNormalizedLeftHeaderRows
						If tNormalizedLeftHeaderRow.Count Then
							tNormalizedLeftHeaderRow.Remove(tNormalizedLeftHeaderRow.Last)
						End If
					Next
				End If

				For Each tNormalizedLeftHeaderRow As List(Of PivotHeaderCell) In tNormalizedLeftHeaderRows
					tLeftHeaderRowsReadOnlyCollection.Add(New ObjectModel.ReadOnlyCollection(Of PivotHeaderCell)(tNormalizedLeftHeaderRow))
				Next
#End Region

#Region "Back-filling missing cells if needed"
				' With no left headers, one empty header row is added per data row, so
				' LeftHeaderRows(i) exists for every Data(i). The Do loop runs at least once,
				' which is why tData.Count > 0 guards it.
				If tLeftHeaderRowsReadOnlyCollection.Count = 0 AndAlso _
				   tData.Count > 0 Then
					Do
						tLeftHeaderRowsReadOnlyCollection.Add(New ObjectModel.ReadOnlyCollection(Of PivotHeaderCell)(New List(Of PivotHeaderCell)))
					Loop While tLeftHeaderRowsReadOnlyCollection.Count <> tData.Count
				End If

				' Likewise one empty column per cell of the first data row. A first data row with
				' no cells skips this.
				If tTopHeaderColumnsReadOnlyCollection.Count = 0 AndAlso _
				   tData.Count > 0 AndAlso _
				   tData.First.Count > 0 Then
					Do
						tTopHeaderColumnsReadOnlyCollection.Add(New ObjectModel.ReadOnlyCollection(Of PivotHeaderCell)(New List(Of PivotHeaderCell)))
					Loop While tTopHeaderColumnsReadOnlyCollection.Count <> tData.First.Count
				End If
#End Region

#End Region

#Region "Postconditions"
#End Region

#Region "Return value"
				' All collections are handed out read-only.
				Return New PivotStructure(pHyperCube, _
										  New ObjectModel.ReadOnlyCollection(Of IEnumerable(Of PivotHeaderCell))(tTopHeaderColumnsReadOnlyCollection), _
										  New ObjectModel.ReadOnlyCollection(Of IEnumerable(Of PivotHeaderCell))(tLeftHeaderRowsReadOnlyCollection), _
										  New ObjectModel.ReadOnlyCollection(Of IEnumerable(Of QsNxCell))(tData))
#End Region

			End Function

			''' <summary>
			''' Is being used to check if the hyper cubes' measure is a top dimension, left dimension, or neither.
			''' </summary>
			''' <remarks></remarks>
			Private Function EvaluateMeasurePosition() As Tuple(Of PivotPosition, Integer)

				' The first Pseudo cell found marks the measure slot. Top columns are searched
				' before left rows, so top wins if both hold one. The returned index is the depth
				' in the path, which is the header row on top or the header column on the left.
				For Each tColumn As IEnumerable(Of PivotHeaderCell) In TopHeaderColumns
					For tRowCounter As Integer = 0 To tColumn.Count - 1
						If tColumn(tRowCounter).Type = PivotHeaderCellType.Pseudo Then
							Return New Tuple(Of PivotPosition, Integer)(PivotPosition.Top, tRowCounter)
						End If
					Next
				Next

				For Each tRow As IEnumerable(Of PivotHeaderCell) In LeftHeaderRows
					For tColumnCounter As Integer = 0 To tRow.Count - 1
						If tRow(tColumnCounter).Type = PivotHeaderCellType.Pseudo Then
							Return New Tuple(Of PivotPosition, Integer)(PivotPosition.Left, tColumnCounter)
						End If
					Next
				Next

				' Without any Pseudo cell, the index Integer.MinValue never matches a real row or
				' column.
				Return New Tuple(Of PivotPosition, Integer)(PivotPosition.Irrelevant, Integer.MinValue)

			End Function

			''' <summary>
			''' Normalizes the top header columns.
			''' </summary>
			''' <param name="pCell">.</param>
			''' <param name="pParentCells">.</param>
			''' <param name="pColumns">.</param>
			''' <remarks></remarks>
#Disable Warning S3887 ' Mutable, non-private fields should not be "readonly"
			Private Shared Sub BuildColumns(ByVal pCell As PivotHeaderCell, _
											ByVal pParentCells As Stack(Of PivotHeaderCell), _
											ByVal pColumns As List(Of List(Of PivotHeaderCell)))
#Enable Warning S3887 ' Mutable, non-private fields should not be "readonly"

				Dim tColumn As List(Of PivotHeaderCell) = Nothing

				' A leaf closes a path. The stack holds the ancestors innermost-first, so Reverse
				' gives root-to-leaf order.
				If pCell.Children.Count = 0 Then
					tColumn = New List(Of PivotHeaderCell)
					tColumn.AddRange(pParentCells.Reverse)
					tColumn.Add(pCell)
					pColumns.Add(tColumn)
					Exit Sub
				End If

				' Push and Pop around the children keep the stack equal to the ancestor path of
				' every sibling.
				pParentCells.Push(pCell)
				For Each tChild As PivotHeaderCell In pCell.Children
					BuildColumns(tChild, pParentCells, pColumns)
				Next
				pParentCells.Pop()

			End Sub

			''' <summary>
			''' Normalizes the left header rows.
			''' </summary>
			''' <param name="pCell">.</param>
			''' <param name="pParentCells">.</param>
			''' <param name="pRows">.</param>
			''' <remarks></remarks>
#Disable Warning S3887 ' Mutable, non-private fields should not be "readonly"
			Private Shared Sub BuildRows(ByVal pCell As PivotHeaderCell, _
										 ByVal pParentCells As Stack(Of PivotHeaderCell), _
										 ByVal pRows As List(Of List(Of PivotHeaderCell)))
#Enable Warning S3887 ' Mutable, non-private fields should not be "readonly"

				Dim tRow As List(Of PivotHeaderCell) = Nothing

				If pCell.Children.Count = 0 Then
					tRow = New List(Of PivotHeaderCell)
					tRow.AddRange(pParentCells.Reverse)
					tRow.Add(pCell)
					pRows.Add(tRow)
					Exit Sub
				End If

				pParentCells.Push(pCell)
				For Each tChild As PivotHeaderCell In pCell.Children
					BuildRows(tChild, pParentCells, pRows)
				Next
				pParentCells.Pop()

			End Sub

			''' <summary>
			''' Does nothing; kept for debugging the PivotStructure only.
			''' </summary>
			''' <remarks>Do not re-use this in the production code.</remarks>
			Public Sub DUMPLEFT()
			End Sub

			Public Sub DUMP(ByVal pNodes As IEnumerable(Of PivotHeaderCell), ByVal pIndent As Integer)

				Dim tIndentStr As String = New String(" "c, pIndent * 3)

				For Each tChild As PivotHeaderCell In pNodes
					Console.WriteLine(tIndentStr &
									  tChild.Type.ToString.ToUpper &
									  ": " & tChild.Text)
					DUMP(tChild.Children, pIndent + 1)
				Next

			End Sub

			''' <summary>
			''' Rendering the left rows to a file on disk.
			''' </summary>
			''' <param name="pPostfix"></param>
			''' <remarks>This method has been implemented for debugging the PivotStructure only.
			''' Do not re-use this in the production code.</remarks>
			Public Sub DUMPLEFTROWS(pPostfix As String)

				Dim tSb As New System.Text.StringBuilder
				Dim tColumn As System.Text.StringBuilder

				For Each tHeaderRow In LeftHeaderRows
					tColumn = New System.Text.StringBuilder
					For Each tHeaderColumn In tHeaderRow
						tColumn.Append((tHeaderColumn.Id & ": '" & tHeaderColumn.Text & "' #" & tHeaderColumn.Number.ToString & "# (" & tHeaderColumn.Type.ToString & ")").PadRight(70))
					Next
					tSb.AppendLine(tColumn.ToString)
					tColumn = Nothing
				Next

				System.IO.File.WriteAllText("C:\Temp\_pivotleftdump" & pPostfix & ".txt", tSb.ToString)

			End Sub

			''' <summary>
			''' Rendering the top columns for debugging purposes to the console.
			''' </summary>
			''' <remarks>This method has been implemented for debugging the PivotStructure only.
			''' Do not re-use this in the production code.</remarks>
			Public Sub DUMPTOPCOLUMNS()
				Dim tRow As System.Text.StringBuilder

				If TopHeaderColumns.Count = 0 Then
					Exit Sub
				End If

				For tColumnCounter As Integer = 0 To TopHeaderColumns.First.Count - 1
					tRow = New System.Text.StringBuilder
					For Each tColumn In TopHeaderColumns
						tRow.Append((tColumn(tColumnCounter).Text & " (" & tColumn(tColumnCounter).Type.ToString & ")").PadRight(25))
					Next
					Console.WriteLine(tRow.ToString)
					tRow = Nothing
				Next

				Console.ReadKey()

			End Sub
#End Region

#Region "Properties"
			''' <summary>
			''' Gives access to the hypercube for which this structure has been built.
			''' </summary>
			Private ReadOnly Property HyperCube As QsHyperCube
				Get
					Return _HyperCube
				End Get
			End Property

			''' <summary>
			''' Gives access to the collection of top header columns.
			''' </summary>
			''' <remarks>Each column in the collection is an enumeration of top header cells. These top header cells
			''' are still in tree form because pivot tables allow a column to be collapsed and it must be clear onto
			''' which cell a column has been collapsed or must be expanded. For each column, the header cells of its
			''' node leafs are using the full column path of all parent cells. For an example is given in the public
			''' property.</remarks>
			Friend ReadOnly Property TopHeaderColumns As IEnumerable(Of IEnumerable(Of PivotHeaderCell))
				Get
					Return _TopHeaderColumns
				End Get
			End Property

			''' <summary>
			''' Gives access to the row indices at which the top dimensions get rendered.
			''' </summary>
			Friend ReadOnly Property TopDimensionRowIndices As Integer()
				Get
					Return _TopDimensionRowIndices
				End Get
			End Property

			''' <summary>
			''' Gives access to the collection of left header rows.
			''' </summary>
			''' <remarks>Each row in the collection is an enumeration of left header cells. These left header cells
			''' are still in tree form because pivot tables allow a row to be collapsed and it must be clear onto which
			''' cell a row has been collapsed or must be expanded. For each row, the header cells of its node leafs
			''' are using the full row path of all parent cells. For an example is given in the public property.</remarks>
			Friend ReadOnly Property LeftHeaderRows As IEnumerable(Of IEnumerable(Of PivotHeaderCell))
				Get
					Return _LeftHeaderRows
				End Get
			End Property

			''' <summary>
			''' Gives access to the column indices at which the left dimensions get rendered.
			''' </summary>
			Friend ReadOnly Property LeftDimensionColumnIndices As Integer()
				Get
					Return _LeftDimensionColumnIndices
				End Get
			End Property

			''' <summary>
			''' Gives access to the effective top dimension count, taking into account whether measures are 
			''' rendered as a top dimension or not.
			''' </summary>
			''' <remarks>In other words, it tells you how many Qlik Sense top dimensions make it into the
			''' output table or pivot table.</remarks>
			Friend ReadOnly Property EffectiveTopDimensionCount As Integer
				Get
					' Counts from Dimensions, which includes hidden dimensions. Example: 4
					' dimensions and qNoOfLeftDims 3 with measures on the left give 2 left and 2
					' top.
					Return HyperCube.Dimensions.Count - EffectiveLeftDimensionCount
				End Get
			End Property

			''' <summary>
			''' Gives access to the effective left dimension count, taking into account whether measures are
			''' rendered as a left dimension or not.
			''' </summary>
			''' <remarks>In other words, it tells you how many Qlik Sense left dimensions make it into the 
			''' output table or pivot table.</remarks>
			Friend ReadOnly Property EffectiveLeftDimensionCount As Integer
				Get
					' The measure slot is taken off the left count when measures sit on the left.
					Return HyperCube.NumberOfLeftDimensions - If(MeasurePosition = PivotPosition.Left, 1, 0)
				End Get
			End Property

			''' <summary>
			''' Gives access to the position of the measures in the pivot table, taking into account whether
			''' measures are rendered on top, on the left or not at all.
			''' </summary>
			Friend ReadOnly Property MeasurePosition As PivotPosition
				Get
					Return _MeasurePosition
				End Get
			End Property

			''' <summary>
			''' Gives access to the column or row index (depending on whether measures are top or left oriented)
			''' at which the measures will be rendered.
			''' </summary>
			Friend ReadOnly Property MeasureRowOrColumnIndex As Integer
				Get
					Return _MeasureRowOrColumnIndex
				End Get
			End Property

			''' <summary>
			''' Gives access to the matrix of measure values to be organized in a pivot table with given
			''' top dimensions, left dimensions and measure position.
			''' </summary>
			Friend ReadOnly Property Data As IEnumerable(Of IEnumerable(Of QsNxCell))
				Get
					Return _Data
				End Get
			End Property

#End Region

		End Class

		''' <summary>
		''' Models a header cell of a Qlik Sense Pivot Table.
		''' </summary>
		Private Class PivotHeaderCell

#Region "Fields - Construction - Destruction"
			''' <summary>
			''' Holds the ID of the cell.
			''' </summary>
			Private _Id As String = String.Empty

			''' <summary>
			''' Holds the cell type.
			''' </summary>
			Private _Type As PivotHeaderCellType = PivotHeaderCellType.Null

			''' <summary>
			''' Holds the cell textual value.
			''' </summary>
			Private _Text As String = String.Empty

			''' <summary>
			''' Holds the cell numerical value.
			''' </summary>
			Private _Number As Double = Double.NaN

			''' <summary>
			''' Holds the cell dual value.
			''' </summary>
			Private _Value As QsDual = Nothing

			''' <summary>
			''' Holds the cell position in the pivot table.
			''' </summary>
			Private _Position As PivotPosition = PivotPosition.Top

			''' <summary>
			''' Holds the row or column index of the cell.
			''' </summary>
			''' <remarks>For a top cell, returns the row index. For a left cell,
			''' returns the column index.</remarks>
			Private _RowOrColumnIndex As Integer = Integer.MinValue

			''' <summary>
			''' Holds the value index of this cell.
			''' </summary>
			Private _ElementNumber As Integer = Integer.MinValue

			''' <summary>
			''' Holds the cell attributes.
			''' </summary>
			Private _Attributes As QsAttributeExpressionCollection = Nothing

			''' <summary>
			''' Holds the collection of child cells.
			''' </summary>
			Private _Children As IEnumerable(Of PivotHeaderCell) = Nothing

			''' <summary>
			''' Constructs a new pivot header cell..
			''' </summary>
			''' <param name="pType">Cell type.</param>
			''' <param name="pText">Cell text.</param>
			''' <param name="pNumber">Cell number.</param>
			''' <param name="pElementNumber">Cell element number.</param>
			''' <param name="pPosition">Cell position in the pivot table.</param>
			''' <param name="pRowOrColumnIndex">Cell row or column index.</param>
			''' <param name="pAttributes">Collection of cell attributes.</param>
			''' <param name="pChildren">Collection of child cells.</param>
			Private Sub New(ByVal pType As PivotHeaderCellType,
							ByVal pText As String,
							ByVal pNumber As Double,
							ByVal pElementNumber As Integer,
							ByVal pPosition As PivotPosition,
							ByVal pRowOrColumnIndex As Integer,
							ByVal pAttributes As QsAttributeExpressionCollection,
							ByVal pChildren As IEnumerable(Of PivotHeaderCell))

#Region "Preconditions"
#End Region

#Region "Processing"
				_Type = pType
				_Text = pText
				_Number = pNumber
				' Value pairs the number with the text; the expansion evaluators receive this
				' pair.
				_Value = New QsDual(pNumber, pText)
				_ElementNumber = pElementNumber
				_Position = pPosition
				_RowOrColumnIndex = pRowOrColumnIndex
				_Attributes = pAttributes
				_Children = pChildren

				' The Id joins position, depth and element number with "☼". Unlike the cache key,
				' it leaves out type and text. The expansion passes compare cells by Id.
				_Id = pPosition.ToString & "☼" &
					  pRowOrColumnIndex.ToString & "☼" &
					  pElementNumber.ToString
#End Region

#Region "Postconditions"
#End Region

			End Sub

			''' <summary>
			''' Starting from a JSON object representing a pivot header cell, builds up a pivot header cell.
			''' </summary>
			''' <param name="pObject">JSON object to create a pivot header cell from.</param>
			''' <param name="pCache">Cache that holds the created pivot header cells so they can be reused by multiple
			''' other pivot header cells.</param>
			''' <returns>Pivot header cell instance.</returns>
			''' <remarks></remarks>
#Disable Warning S3887 ' Mutable, non-private fields should not be "readonly"
			Friend Shared Function FromJsonObject(ByVal pObject As JsonObject,
												  ByVal pPosition As PivotPosition,
												  ByVal pRowOrColumnIndex As Integer,
												  ByVal pCache As PivotHeaderCellCache) As PivotHeaderCell
#Enable Warning S3887 ' Mutable, non-private fields should not be "readonly"
				Dim tType As PivotHeaderCellType = PivotHeaderCellType.Normal
				Dim tChildren As New List(Of PivotHeaderCell)
				Dim tCell As PivotHeaderCell = Nothing
				Dim tAttributes As New List(Of QsDual)
				Dim tExpressions As JsonArray = Nothing

#Region "Preconditions"
#End Region

#Region "Processing"
				' qType is matched regardless of case. Both "n" and "o" map to Normal, and a
				' missing or unknown qType throws.
				Select Case pObject.GetString("qType", "").ToLower
					Case "e"
						tType = PivotHeaderCellType.Empty

					Case "n", "o"
						tType = PivotHeaderCellType.Normal

					Case "p"
						tType = PivotHeaderCellType.Pseudo

					Case "t"
						tType = PivotHeaderCellType.Total

					Case "u"
						tType = PivotHeaderCellType.Null

					Case Else
						Throw New Exception("The pivot header cell type '" & pObject.GetString("qType", "") & "' is not supported.")

				End Select

				' Children are built first, one level deeper, so the cell can take its finished
				' read-only child list.
				For Each tChild As JsonNode In pObject.GetArray("qSubNodes", Nothing)
					tChildren.Add(FromJsonObject(tChild, pPosition, pRowOrColumnIndex + 1, pCache))
				Next

				' Attribute expressions are optional; without them the cell gets an empty
				' collection. A missing qNum or qText becomes 0 or "".
				tExpressions = pObject.GetArray("qAttrExps/qValues", Nothing)
				If (tExpressions IsNot Nothing) Then
					For Each tAttr As JsonNode In tExpressions
						tAttributes.Add(New QsDual(tAttr.GetDouble("qNum", 0), tAttr.GetString("qText", "")))
					Next
				End If

				' A missing qElemNo counts as 0 both in the lookup and in the new cell.
				tCell = pCache.GetCell(pPosition, pRowOrColumnIndex, tType, pObject.GetInt32("qElemNo", 0))

				If tCell Is Nothing Then
					' First occurrence of this key: the cell is stored as built.
					tCell = New PivotHeaderCell(tType, pObject.GetString("qText", ""), pObject.GetDouble("qValue", 0), pObject.GetInt32("qElemNo", 0), pPosition, pRowOrColumnIndex, New QsAttributeExpressionCollection(tAttributes.ToArray), New ObjectModel.ReadOnlyCollection(Of PivotHeaderCell)(tChildren))
					pCache.AddCell(tCell)
				Else
					' On a cache hit, text, number and element number come from the first cell
					' with this key. Attributes and children always come from the current JSON,
					' and a new instance is returned, so cached cells never share children.
					tCell = New PivotHeaderCell(tType, tCell.Text, tCell.Number, tCell.ElementNumber, pPosition, pRowOrColumnIndex, New QsAttributeExpressionCollection(tAttributes.ToArray), New ObjectModel.ReadOnlyCollection(Of PivotHeaderCell)(tChildren))
				End If
#End Region

#Region "Postconditions"
#End Region

#Region "Return value"
				Return tCell

#End Region

			End Function

			''' <summary>
			''' Gets the count of current total childeren value indirectly or directly.
			''' </summary>
			''' <returns>The greatest total number of child row or column.</returns>
			''' <remarks></remarks>
			Friend Function GetExpandedRowOrColumnCount() As Integer
				Return GetTotalLeafChildrenCount()
			End Function

			Private Function GetTotalLeafChildrenCount() As Integer
				Dim tTotal As Integer = Integer.MinValue

				' A leaf counts as one row or column, and a node counts the leaves below it.
				' Example: children a (2 leaves) and b (a leaf) give 3. This is the node's span
				' when fully expanded.
				If Children.Count = 0 Then
					Return 1
				End If

				tTotal = 0
				For Each tChild As PivotHeaderCell In Children
					tTotal = tTotal + tChild.GetTotalLeafChildrenCount()
				Next

				Return tTotal
			End Function

			Friend Function CanBeCollapsed() As Boolean

#Region "Processing"
				' Only Normal or Null cells qualify, and only if at least one child is Normal or
				' Null. A cell whose children are all totals, empty or pseudo cells returns False.
				If Type <> PivotHeaderCellType.Null AndAlso Type <> PivotHeaderCellType.Normal Then
					Return False
				End If

				For Each tChild In Children
					If tChild.Type = PivotHeaderCellType.Null OrElse tChild.Type = PivotHeaderCellType.Normal Then
						Return True
					End If
				Next

				Return False
#End Region

#Region "Postconditions"
#End Region

			End Function
#End Region

#Region "Properties"
			''' <summary>
			''' Gives access to the ID of the cell.
			''' </summary>
			Friend ReadOnly Property Id As String
				Get
					Return _Id
				End Get
			End Property

			''' <summary>
			''' Gives access to the type of the cell.
			''' </summary>
			Friend ReadOnly Property Type As PivotHeaderCellType
				Get
					Return _Type
				End Get
			End Property

			''' <summary>
			''' Gives access to the textual value of the cell.
			''' </summary>
			Friend ReadOnly Property Text As String
				Get
					Return _Text
				End Get
			End Property

			''' <summary>
			''' Gives access to the numerical value of the cell.
			''' </summary>
			Friend ReadOnly Property Number As Double
				Get
					Return _Number
				End Get
			End Property

			''' <summary>
			''' Gives access to the dual value of the cell.
			''' </summary>
			Friend ReadOnly Property Value As QsDual
				Get
					Return _Value
				End Get
			End Property

			''' <summary>
			''' Gives access to the position of the cell in the pivot table.
			''' </summary>
			Friend ReadOnly Property Position As PivotPosition
				Get
					Return _Position
				End Get
			End Property

			''' <summary>
			''' Gives access to the row or column index of the cell.
			''' </summary>
			''' <remarks>For a top cell, returns the row index. For a left cell,
			''' returns the column index.</remarks>
			Friend ReadOnly Property RowOrColumnIndex As Integer
				Get
					Return _RowOrColumnIndex
				End Get
			End Property

			''' <summary>
			''' Gives access to the element number of the cell.
			''' </summary>
			Friend ReadOnly Property ElementNumber As Integer
				Get
					Return _ElementNumber
				End Get
			End Property

			''' <summary>
			''' Gives access to the attributes of the cell.
			''' </summary>
			Friend ReadOnly Property Attributes As QsAttributeExpressionCollection
				Get
					Return _Attributes
				End Get
			End Property

			''' <summary>
			''' Gives access to the collection of child cells.
			''' </summary>
			Friend ReadOnly Property Children As IEnumerable(Of PivotHeaderCell)
				Get
					Return _Children
				End Get
			End Property
#End Region

		End Class

		''' <summary>
		''' Caches pivot table header cells by a combination of their type and element number.
		''' </summary>
		Private Class PivotHeaderCellCache

#Region "Fields - Construction - Destruction"
			''' <summary>
			''' Holds the cache content.
			''' </summary>
			Private _Content As New Dictionary(Of String, PivotHeaderCell)
#End Region

#Region "Properties"
			''' <summary>
			''' Gives access to the cache content.
			''' </summary>
			Private ReadOnly Property Content As Dictionary(Of String, PivotHeaderCell)
				Get
					Return _Content
				End Get
			End Property
#End Region

#Region "Methods"
			''' <summary>
			''' Returns Nothing on a miss; callers test for that before building a new cell.
			''' </summary>
			Friend Function GetCell(ByVal pPosition As PivotPosition, ByVal pRowOrColumnIndex As Integer, ByVal pType As PivotHeaderCellType, ByVal pElementNumber As Integer) As Object
				Dim tKey As String = String.Empty
				Dim tCell As PivotHeaderCell = Nothing

#Region "Processing"
				tKey = BuildKey(pPosition, pRowOrColumnIndex, pType, pElementNumber)

				If Not Content.TryGetValue(tKey, tCell) Then
					Return Nothing
				End If

				Return tCell
#End Region

			End Function

			''' <summary>
			''' Adds the given pivot header cell to the cache.
			''' </summary>
			''' <param name="pCell">Pivot header cell to be added.</param>
			''' <remarks></remarks>
			Friend Sub AddCell(ByVal pCell As PivotHeaderCell)
				' Dictionary.Add throws on a duplicate key. AddCell is only reached after GetCell
				' missed the same key.
				Content.Add(BuildKey(pCell.Position,
									 pCell.RowOrColumnIndex,
									 pCell.Type,
									 pCell.ElementNumber),
							pCell)
			End Sub

			''' <summary>
			''' Builds a key starting from the position of a pivot header cell in the pivot table, the row
			''' or column index, its type, and its element number.
			''' </summary>
			''' <param name="pPosition">Position of pivot header cell in the pivot table.</param>
			''' <param name="pRowOrColumnIndex">Row or column index.</param>
			''' <param name="pType">Pivot header cell type.</param>
			''' <param name="pElementNumber">Pivot header cell element number.</param>
			''' <returns>Built key.</returns>
			Private Shared Function BuildKey(ByVal pPosition As PivotPosition,
											 ByVal pRowOrColumnIndex As Integer,
											 ByVal pType As PivotHeaderCellType,
											 ByVal pElementNumber As Integer) As Object
				' The key includes the type, so a Total and a Normal cell at the same spot are
				' cached separately. The trailing separator is part of every key.
				Return pPosition.ToString &
					   "☼" &
					   pRowOrColumnIndex.ToString &
					   "☼" &
					   pType.ToString &
					   "☼" &
					   pElementNumber.ToString &
						"☼"

			End Function
#End Region

		End Class
#End Region

#Region "Fields - Construction - Destruction"
		''' <summary>
		''' Holds the visualization owning this hypercube.
		''' </summary>
		Private _Visualization As QsVisualization = Nothing

		''' <summary>
		''' Holds the layout path of this hypercube.
		''' </summary>
		Private _LayoutPath As String = String.Empty

		''' <summary>
		''' Holds the column order layout path of this hypercube.
		''' </summary>
		Private _LayoutColumnOrderPath As String = String.Empty

		''' <summary>
		''' Holds the definition path of this hypercube.
		''' </summary>
		Private _DefinitionPath As String = String.Empty

		''' <summary>
		''' Creates a new Qlik Sense Hyper Cube.
		''' </summary>
		''' <param name="pVisualization">Visualization owning this hypercube.</param>
		''' <param name="pLayoutPath">Layout path of this hypercube.</param>
		''' <param name="pLayoutColumnOrderPath">Column order path of this hypercube.</param>
		''' <param name="pPropertiesPath">Property path of this hypercube.</param>
		''' <remarks></remarks>
		Friend Sub New(pVisualization As QsVisualization, pLayoutPath As String, pLayoutColumnOrderPath As String, pPropertiesPath As String)

			_Visualization = pVisualization
			_LayoutPath = pLayoutPath
			_LayoutColumnOrderPath = pLayoutColumnOrderPath
			_DefinitionPath = pPropertiesPath

		End Sub
#End Region

#Region "Properties"
		''' <summary>
		''' Gives access to the visualization owning this hypercube.
		''' </summary>
		Private ReadOnly Property Visualization As QsVisualization
			Get
				Return _Visualization
			End Get
		End Property

		''' <summary>
		''' Gives access to the layout path of this hypercube.
		''' </summary>
		Private ReadOnly Property LayoutPath As String
			Get
				Return _LayoutPath
			End Get
		End Property

		''' <summary>
		''' Gives access to the column order layout path.
		''' </summary>
		Private ReadOnly Property LayoutColumnOrderPath As String
			Get
				Return _LayoutColumnOrderPath
			End Get
		End Property

		''' <summary>
		''' Gives access to the definition path of this hypercube.
		''' </summary>
		Private ReadOnly Property DefinitionPath As String
			Get
				Return _DefinitionPath
			End Get
		End Property

		''' <summary>
		''' Gives access to the mode in which this hypercube renders the data.
		''' </summary>
		Friend ReadOnly Property Mode As QsHyperCubeMode
			Get
				Const cStraight As String = "s"
				Const cSequential As String = "p"
				Const cKPI As String = "k"
				Const cTree As String = "t"
				Const cDynamic As String = "d"

				' qMode is compared regardless of case, and each letter maps to the mode in its
				' branch. A missing or unknown value throws. Every read of Mode parses the layout
				' again.
				Select Case Visualization.Layout.GetString(LayoutPath & "/qMode", "").ToLower
					Case cStraight
						Return QsHyperCubeMode.Straight

					Case cSequential
						Return QsHyperCubeMode.Pivot

					Case cKPI
						Return QsHyperCubeMode.PivotStack

					Case cTree
						Return QsHyperCubeMode.Tree

					Case cDynamic
						Return QsHyperCubeMode.Dynamic

					Case Else
						Throw New Exception("The hypercube mode '" & Visualization.Layout.GetString(LayoutPath & "/qMode", "") & "' is not supported.")

				End Select

			End Get
		End Property

		''' <summary>
		''' Gives access to the size of the current data page.
		''' </summary>
		Friend ReadOnly Property Size As QsDataSize
			Get
				' A missing qSize gives a size of 0 by 0.
				Return New QsDataSize(Visualization.Layout.GetInt32(LayoutPath & "/qSize/qcy", 0),
									  Visualization.Layout.GetInt32(LayoutPath & "/qSize/qcx", 0))

			End Get
		End Property

		''' <summary>
		''' Gives access to whether to start with a fully expanded branch of the left table. Vertical scroll
		''' does not go down progressively as new rows are added below.
		''' </summary>
		Friend Property AlwaysFullyExpanded As Boolean
			Get
				Return Visualization.Layout.GetBoolean(LayoutPath & "/qAlwaysFullyExpanded", False)
			End Get
			Set(value As Boolean)
				' The setter patches the definition path while the getter reads the layout path.
				Visualization.ApplySoftPatches(New QsNxPatch() {QsNxPatch.FromReplace("/" & DefinitionPath & "/qAlwaysFullyExpanded", JsonValue.FromValue(value).ToJsonString)})
			End Set
		End Property

		''' <summary>
		''' Gives access to the state of whether indent mode is enabled or not.
		''' </summary>
		Friend Property IndentMode As Boolean
			Get
				Return Visualization.Layout.GetBoolean(LayoutPath & "/qIndentMode", False)
			End Get
			Set(value As Boolean)
				Visualization.ApplySoftPatches(New QsNxPatch() {QsNxPatch.FromReplace("/" & DefinitionPath & "/qIndentMode", JsonValue.FromValue(value).ToJsonString)})
			End Set
		End Property

		''' <summary>
		''' Gives access to the dimensions of this Qlik Sense Hyper Cube.
		''' </summary>
		Friend ReadOnly Property Dimensions As IEnumerable(Of QsDimension)
			Get
				Dim tDimensions As New List(Of QsDimension)

#Region "Processing"
				' Hidden dimensions are included, in qDimensionInfo order. GetDimensionIndex and
				' the effective dimension counts rely on this order.
				For Each tDimension As QsDimension In ValueProviders.OfType(Of QsDimension)()
					tDimensions.Add(tDimension)
				Next

				Return New ObjectModel.ReadOnlyCollection(Of QsDimension)(tDimensions)
#End Region

			End Get
		End Property

		''' <summary>
		''' Gives access to the dimensions of this Qlik Sense Hyper Cube sorted by their dimension order.
		''' </summary>
		Friend ReadOnly Property OrderedDimensions As IEnumerable(Of QsDimension)
			Get
				Dim tDimensions As New List(Of QsDimension)

#Region "Processing"
				' Only visible dimensions, in OrderedIndex order.
				For Each tDimension As QsDimension In ValueProviders.Select(Function(qValueProvider As QsValueProvider) qValueProvider). _
																	 Where(Function(qValueProvider As QsValueProvider) TypeOf qValueProvider Is QsDimension AndAlso Not qValueProvider.Hidden). _
																	 OrderBy(Function(qValueProvider As QsValueProvider) qValueProvider.OrderedIndex)
					tDimensions.Add(tDimension)
				Next

				Return New ObjectModel.ReadOnlyCollection(Of QsDimension)(tDimensions)
#End Region

			End Get
		End Property

		''' <summary>
		''' Gives access to the number of leftmost dimensions defined in the Qlik Sense application.
		''' </summary>
		Friend ReadOnly Property NumberOfLeftDimensions As Integer
			Get
				Return Visualization.Layout.GetInt32(LayoutPath & "/qNoOfLeftDims", 0)
			End Get
		End Property

		''' <summary>
		''' Gives access to the measures in the measure list of this Qlik Sense Hyper Cube.
		''' </summary>
		Friend ReadOnly Property Measures As IEnumerable(Of QsMeasure)
			Get
				Dim tMeasures As New List(Of QsMeasure)

#Region "Processing"
				For Each tMeasure As QsMeasure In ValueProviders.OfType(Of QsMeasure)()
					tMeasures.Add(tMeasure)
				Next

				Return New ObjectModel.ReadOnlyCollection(Of QsMeasure)(tMeasures)
#End Region

			End Get
		End Property

		''' <summary>
		''' Gives access to the measures in the measure list of this Qlik Sense Hyper Cube sorted by their measure order.
		''' </summary>
		Friend ReadOnly Property OrderedMeasures As IEnumerable(Of QsMeasure)
			Get
				Dim tMeasures As New List(Of QsMeasure)

#Region "Processing"
				For Each tMeasure As QsMeasure In ValueProviders.Select(Function(qValueProvider As QsValueProvider) qValueProvider). _
																 Where(Function(qValueProvider As QsValueProvider) TypeOf qValueProvider Is QsMeasure AndAlso Not qValueProvider.Hidden). _
																 OrderBy(Function(qValueProvider As QsValueProvider) qValueProvider.OrderedIndex)
					tMeasures.Add(tMeasure)
				Next

				Return New ObjectModel.ReadOnlyCollection(Of QsMeasure)(tMeasures)
#End Region

			End Get
		End Property

		''' <summary>
		''' Gives access to the value provides of this Qlik Sense Hyper Cube.
		''' </summary>
		''' <remarks>If dimensions and measures are being used in this hyper cube, they will be sorted
		''' in the same order as is appearing in the column order array of the pivot table.</remarks>
		Friend ReadOnly Property ValueProviders As IEnumerable(Of QsValueProvider)
			Get
				Dim tDimensionIndex As Integer = Integer.MinValue
				Dim tValueProviders As New List(Of QsValueProvider)
				Dim tDimensionCollection As New List(Of JsonObject)
				Dim tDecoratedDimensionCollection As New List(Of JsonObject)
				Dim tDecoratedMeasureCollection As New List(Of JsonObject)
				Dim tDimensionIndexTable As New Dictionary(Of JsonObject, Integer)
				Dim tVisibleIndexTable As New Dictionary(Of JsonObject, Integer)

#Region "Weighting the dimensions"
				' Dimensions and then measures go into one list, and a provider's index is its
				' position there. Example: 2 dimensions and 3 measures give the measures indices
				' 2, 3 and 4.
				For Each tDimension As JsonNode In Visualization.Layout.GetArray(LayoutPath & "/qDimensionInfo", Nothing)
					tDecoratedDimensionCollection.Add(tDimension)
					tDimensionCollection.Add(tDimension)
				Next

				For Each tMeasure As JsonNode In Visualization.Layout.GetArray(LayoutPath & "/qMeasureInfo", Nothing)
					tDecoratedMeasureCollection.Add(tMeasure)
					tDimensionCollection.Add(tMeasure)
				Next

				For tIndex As Integer = 0 To tDimensionCollection.Count - 1
					tDimensionIndexTable.Item(tDimensionCollection(tIndex)) = tIndex
				Next
#End Region

#Region "Weighting the dimensions in column order"
				tDimensionIndex = 0

				Select Case Mode
					' For straight tables the visible index follows ColumnOrder. Hidden providers
					' get Integer.MinValue and do not advance the counter. Example: ColumnOrder
					' [2, 0, 1] with none hidden gives provider 2 index 0, provider 0 index 1 and
					' provider 1 index 2. Every provider must appear in ColumnOrder, or its lookup
					' during compiling throws.
					Case QsHyperCubeMode.Straight
						For Each tColumnOrder As Integer In ColumnOrder
							If QsValueProvider.IsHidden(tDimensionCollection(tColumnOrder)) Then
								tVisibleIndexTable.Item(tDimensionCollection(tColumnOrder)) = Integer.MinValue
							Else
								tVisibleIndexTable.Item(tDimensionCollection(tColumnOrder)) = tDimensionIndex
								tDimensionIndex = tDimensionIndex + 1
							End If
						Next
					Case Else
						' Other modes number visible providers in list order: dimensions first,
						' then measures.
						For Each tDimension As JsonObject In tDimensionCollection
							If QsValueProvider.IsHidden(tDimension) Then
								tVisibleIndexTable.Item(tDimension) = Integer.MinValue
							Else
								tVisibleIndexTable.Item(tDimension) = tDimensionIndex
								tDimensionIndex = tDimensionIndex + 1
							End If
						Next
				End Select
#End Region

#Region "Compiling"
				' Each access rebuilds every provider from the layout and reads Mode again.
				For Each tDimension As JsonObject In tDimensionCollection
					If tDecoratedDimensionCollection.Contains(tDimension) Then
						tValueProviders.Add(New QsDimension(tDimension, tDimensionIndexTable(tDimension), tVisibleIndexTable(tDimension)))
					End If
					If tDecoratedMeasureCollection.Contains(tDimension) Then
						tValueProviders.Add(New QsMeasure(tDimension, tDimensionIndexTable(tDimension), tVisibleIndexTable(tDimension)))
					End If
				Next
#End Region

				Return New ObjectModel.ReadOnlyCollection(Of QsValueProvider)(tValueProviders)

			End Get
		End Property

		''' <summary>
		''' Gives access to the value provides of this Qlik Sense Hyper Cube sorted by their value provider
		''' order.
		''' </summary>
		''' <remarks>If dimensions and measures are being used in this hyper cube, they will be sorted
		''' in the same order as is appearing in the column order array of the pivot table.</remarks>
		Friend ReadOnly Property OrderedValueProviders As IEnumerable(Of QsValueProvider)
			Get
				Dim tValueProviders As New List(Of QsValueProvider)

#Region "Processing"
				For Each tValueProvider As QsValueProvider In ValueProviders.Select(Function(qValueProvider As QsValueProvider) qValueProvider). _
																			 Where(Function(qValueProvider As QsValueProvider) Not qValueProvider.Hidden). _
																			 OrderBy(Function(qValueProvider As QsValueProvider) qValueProvider.OrderedIndex)
					tValueProviders.Add(tValueProvider)
				Next

				Return New ObjectModel.ReadOnlyCollection(Of QsValueProvider)(tValueProviders)
#End Region

			End Get
		End Property

		''' <summary>
		''' Evaluates and gives access to the column order in which the value providers in the pivot table should
		''' be rendered.
		''' </summary>
		Private ReadOnly Property ColumnOrder As Integer()
			Get
				Dim tColumnOrderHolder As JsonArray = Nothing
				Dim tColumnOrder As New List(Of Integer)

#Region "Processing"
				tColumnOrderHolder = Visualization.Layout.GetArray(LayoutPath & "/" & LayoutColumnOrderPath, Nothing)

				' Without a stored column order, the identity order over dimensions and then
				' measures is used. Example: 2 dimensions and 2 measures give [0, 1, 2, 3].
				If tColumnOrderHolder Is Nothing OrElse tColumnOrderHolder.Count = 0 Then
					tColumnOrderHolder = New JsonArray
					For Each tColumn As JsonNode In Visualization.Layout.GetArray(LayoutPath & "/qDimensionInfo", Nothing)
						tColumnOrderHolder.Add(tColumnOrderHolder.Count)
					Next

					For Each tColumn As JsonNode In Visualization.Layout.GetArray(LayoutPath & "/qMeasureInfo", Nothing)
						tColumnOrderHolder.Add(tColumnOrderHolder.Count)
					Next
				End If

				For Each tColumnOrderIndex As JsonNode In tColumnOrderHolder
					tColumnOrder.Add(tColumnOrderIndex.GetInt32)
				Next

				Return tColumnOrder.ToArray
#End Region

			End Get
		End Property

		''' <summary>
		''' Gives access to the grand total row values.
		''' </summary>
		Friend ReadOnly Property GrandTotalRow As IEnumerable(Of QsNxCell)
			Get
				Const cGrandTotalRowId As String = "qGrandTotalRow"
				Dim tGrandTotalRowHolder As JsonArray = Nothing
				Dim tMeasures As QsMeasure() = Measures.ToArray
				Dim tCellJsonObject As QsMeasure = Nothing
				Dim tGrandTotalCellCollection As New Dictionary(Of QsMeasure, QsNxCell)

#Region "Processing"
				' The layout must contain qGrandTotalRow with no more cells than there are
				' measures. Cells are matched to Measures by position (layout order, hidden
				' included) and then returned sorted by OrderedIndex.
				tGrandTotalRowHolder = Visualization.Layout.GetArray(LayoutPath & "/" & cGrandTotalRowId, Nothing)

				For tMeasureCounter As Integer = 0 To tGrandTotalRowHolder.Count - 1
					tCellJsonObject = tMeasures(tMeasureCounter)
					tGrandTotalCellCollection.Item(tCellJsonObject) = QsNxCell.FromNxCellJsonObject(tGrandTotalRowHolder(tMeasureCounter), _
																									Visualization.GetMaximumAttributeExpressionIndex)
				Next

				Return (From tItem As KeyValuePair(Of QsMeasure, QsNxCell) In tGrandTotalCellCollection
						Order By tItem.Key.OrderedIndex
						Select tItem.Value).ToList.AsReadOnly
#End Region

			End Get
		End Property
#End Region

#Region "Methods - Private"
		''' <summary>
		''' Gets a collection of data pages space - optimized to render the whole data set currently available from a
		''' page space given by the total number of dimensions and measures multiplied with the total number of rows
		''' and transformed to a two-dimensional page.
		''' </summary>
		''' <returns>Sequence of distributed pages to get the matrix data.</returns>
		''' <remarks></remarks>
		Private Function GetDistributedPages() As IEnumerable(Of QsNxPage)
#Disable Warning S3887 ' Mutable, non-private fields should not be "readonly"
			' One page spans the whole cube and is handed to Distribute.
			Return QsNxPage.Distribute(New QsNxPage() {New QsNxPage(0, 0, Size.Columns, Size.Rows)})
#Enable Warning S3887 ' Mutable, non-private fields should not be "readonly"
		End Function
#End Region

#Region "Methods - Friend"
		''' <summary>
		''' Gives access to the data table that is a projection of the data in this Qlik Sense Hyper Cube.
		''' </summary>
		Friend Function BuildDataTable() As QsDataTable
			Dim tDataTable As QsDataTable = Nothing
			Dim tFailOnErrorCode As String = String.Empty

#Region "Fail On Error"
			' The hypercube error is checked only when the feature flag is on. The path is the
			' fixed qHyperCube node, not LayoutPath. An empty or absent code counts as no error.
			If (FeatureFlags.FeatureFlagService.Instance.FailOnHyperCubeError) Then
				tFailOnErrorCode = Visualization.Layout.GetString("qHyperCube/qError/qErrorCode", "")

				If (String.IsNullOrEmpty(tFailOnErrorCode) = False) Then

					' Code 19 gets its own message; every other code gets the generic one.
					If (tFailOnErrorCode = "19") Then
						Throw New Exception($"The hypercube returned error code '{tFailOnErrorCode}' which indicates an out of memory error on the server.")
					Else
						Throw New Exception($"The hypercube returned error code '{tFailOnErrorCode}'. This page may contain more info on the error code: https://qlik.dev/apis/json-rpc/qix/errors/")
					End If
				End If
			End If
#End Region

#Region "Processing"
#Disable Warning BC42016
			' PivotStack and Tree also go through the pivot builder. Dynamic has no builder and
			' throws.
			Select Case Mode
				Case QsHyperCubeMode.Straight
					tDataTable = BuildStraightDataTable()
				Case QsHyperCubeMode.Pivot, QsHyperCubeMode.PivotStack, QsHyperCubeMode.Tree
					tDataTable = BuildPivotDataTable()
				Case Else
					Throw New Exception("The hypercube mode '" & Mode.ToString & "' is not supported.")
			End Select
#Enable Warning BC42016

			' Metrics are counted only after a table was built, tagged with "Qs" plus the mode
			' name.
			Monitoring.Instance.IncrementMadBuildDataTableRows("QlikSense",
															   $"Qs{Mode}",
															   tDataTable.Rows.Count)
			Monitoring.Instance.IncrementMadBuildDataTables("QlikSense",
															$"Qs{Mode}")

			Return tDataTable
#End Region

		End Function

		''' <summary>
		''' Gives access to the data table that is a projection of the data in a straight Qlik Sense Hyper Cube.
		''' </summary>
		Private Function BuildStraightDataTable() As QsDataTable
			Dim tDataTableRows As New List(Of QsDataTableRow)
			Dim tDataTableCells As List(Of QsDataTableCell)
			Dim tRowCollection As New List(Of QsNxCell)
			Dim tCurrentRow As QsNxCell
			Dim tValueProviders As IEnumerable(Of QsValueProvider) = Nothing

#Region "Processing"
			' The header row lists the titles of visible providers in OrderedIndex order. Each
			' data cell pairs with the provider at the same position, so the matrix columns must
			' match this order and count.
			tValueProviders = OrderedValueProviders
			tDataTableCells = New List(Of QsDataTableCell)
			For Each tValueProvider As QsValueProvider In tValueProviders
				tDataTableCells.Add(New QsDataTableCell(QsDataTableCellType.DataTopHeader, New QsDual(Double.NaN, tValueProvider.Title), False, New QsAttributeExpressionCollection, tValueProvider))
			Next
			tDataTableRows.Add(New QsDataTableRow(New ObjectModel.ReadOnlyCollection(Of QsDataTableCell)(tDataTableCells)))

			' The grand total row goes first or last according to TotalsPosition; any other value
			' adds none.
			If Visualization.TotalsPosition = QsTotalsPosition.Top Then
				tDataTableRows.Add(BuildGrandTotalsDataTableRow)
			End If

			For Each tPage As QsNxPage In QsNxPage.Distribute(New QsNxPage() {New QsNxPage(0,
																							0,
																							Size.Columns,
																							Size.Rows)})

				' Each request asks for one page, so only qDataPages(0) is read, and each qMatrix
				' entry becomes one table row.
				For Each tPageMatrixRow As JsonNode In Visualization.App.SendRpcRequest( _
					New JsonRpcRequest(Visualization.Handle, _
									   "GetHyperCubeData", _
									   New JsonRpcParameter("qPath", "/" & DefinitionPath), _
									   New JsonRpcParameter("qPages", New JsonArray(tPage.ToJsonObject)) _
									   )).Result.GetArray("qDataPages", Nothing)(0)("qMatrix").AsArray

					' tRowCollection is reused for every row; its values are copied into new
					' QsDataTableCells before the next Clear.
					tRowCollection.Clear()
					tDataTableCells = New List(Of QsDataTableCell)

					For Each tRowItem As JsonNode In tPageMatrixRow.AsArray
						tRowCollection.Add(QsNxCell.FromNxCellJsonObject(tRowItem, Visualization.GetMaximumAttributeExpressionIndex))
					Next

					For tRowCounter As Integer = 0 To tRowCollection.Count - 1
						tCurrentRow = tRowCollection(tRowCounter)
						tDataTableCells.Add(New QsDataTableCell(QsDataTableCellType.Data,
																New QsDual(tCurrentRow.Number, tCurrentRow.Text),
																tCurrentRow.IsNull,
																tCurrentRow.Attributes,
																tValueProviders(tRowCounter)))

						tCurrentRow = Nothing
					Next

					tDataTableRows.Add(New QsDataTableRow(New ObjectModel.ReadOnlyCollection(Of QsDataTableCell)(tDataTableCells)))

				Next
			Next

			If Visualization.TotalsPosition = QsTotalsPosition.Bottom Then
				tDataTableRows.Add(BuildGrandTotalsDataTableRow)
			End If

			Return New QsDataTable(tDataTableRows)
#End Region

		End Function

		''' <summary>
		''' Gives access to the data table that is a projection of the data in a pivoted Qlik Sense Hyper Cube.
		''' </summary>
		Private Function BuildPivotDataTable() As QsDataTable
			Dim tTopHeader As IEnumerable(Of PivotHeaderCell) = Nothing
			Dim tLeftHeader As IEnumerable(Of PivotHeaderCell) = Nothing
			Dim tCellType As QsDataTableCellType = QsDataTableCellType.Data
			Dim tNewRow As List(Of QsDataTableCell) = Nothing
			Dim tNewData As New List(Of List(Of QsDataTableCell))
			Dim tHyperCube As PivotStructure = Nothing
			Dim tDataTableRows As New List(Of QsDataTableRow)
			Dim tTopDimensionColumnIndices As New List(Of Integer)
			Dim tTopSubTotalColumnIndices As New List(Of Integer)
			Dim tIsTop As Boolean = False
			Dim tIsLeft As Boolean = False
			Dim tIsTopTotal As Boolean = False
			Dim tIsTopSubTotal As Boolean = False
			Dim tCurrentTopDimension As QsDimension = Nothing
			Dim tDimensions As IEnumerable(Of QsDimension) = Nothing
			Dim tTopDimensionRowIndexCounter As Integer = Integer.MinValue
			Dim tTopDimensionRowIndexArrayData As New Dictionary(Of Integer, QsDimension)
			Dim tLeftDimensionColumnIndexArrayData As New Dictionary(Of Integer, QsDimension)
			Dim tTopDimensions As New List(Of QsDimension)
			Dim tLeftDimensionColumns As New List(Of QsDimension)
			Dim tMeasures As IEnumerable(Of QsMeasure) = Nothing
			Dim tTopMeasureColumnIndexCounter As Integer = Integer.MinValue
			Dim tTopMeasureColumnIndexArrayData As New Dictionary(Of Integer, QsMeasure)
			Dim tLeftDimensionColumnFillers As New List(Of QsDataTableCell)

#Region "Processing"
			tHyperCube = PivotStructure.FromHyperCube(Me)

#Region "Processing - Ordering the measures for usage in building the pivot data table"
			tMeasures = OrderedMeasures
#End Region

#Region "Processing - Ordering the dimensions correctly as top and left dimensions and their columns"
			tDimensions = OrderedDimensions

			' The first EffectiveLeftDimensionCount visible dimensions become left dimensions and
			' the rest top dimensions. This relies on OrderedDimensions listing left dimensions
			' first.
			For tLeftDimIndex As Integer = 0 To tHyperCube.EffectiveLeftDimensionCount - 1
				tLeftDimensionColumns.Add(tDimensions(tLeftDimIndex))
			Next

			For tTopDimIndex As Integer = tHyperCube.EffectiveLeftDimensionCount To tDimensions.Count - 1
				tTopDimensions.Add(tDimensions(tTopDimIndex))
			Next
#End Region

#Region "Processing - Backward compatibility"
			' Every top column (measures on top) or left row (measures on the left) gets a measure
			' by cycling through OrderedMeasures. Example: 2 measures over 5 columns give m0, m1,
			' m0, m1, m0. At least one measure is needed once there are rows or columns.
			Select Case tHyperCube.MeasurePosition
				Case PivotPosition.Top
					tTopMeasureColumnIndexCounter = 0

					For tColumnIndex As Integer = 0 To tHyperCube.TopHeaderColumns.Count - 1
						tTopMeasureColumnIndexArrayData.Add(tColumnIndex, tMeasures(tTopMeasureColumnIndexCounter))
						tTopMeasureColumnIndexCounter = tTopMeasureColumnIndexCounter + 1
						If tTopMeasureColumnIndexCounter >= tMeasures.Count Then
							tTopMeasureColumnIndexCounter = 0
						End If
					Next
				Case PivotPosition.Left
					tTopMeasureColumnIndexCounter = 0

					For tRowIndex As Integer = 0 To tHyperCube.LeftHeaderRows.Count - 1
						tTopMeasureColumnIndexArrayData.Add(tRowIndex, tMeasures(tTopMeasureColumnIndexCounter))
						tTopMeasureColumnIndexCounter = tTopMeasureColumnIndexCounter + 1
						If tTopMeasureColumnIndexCounter >= tMeasures.Count Then
							tTopMeasureColumnIndexCounter = 0
						End If
					Next
				' Without a measure slot, every left row maps to the first measure.
				Case PivotPosition.Irrelevant
					tTopMeasureColumnIndexCounter = 0

					For tRowIndex As Integer = 0 To tHyperCube.LeftHeaderRows.Count - 1
						tTopMeasureColumnIndexArrayData.Add(tRowIndex, tMeasures.First)
					Next
				Case Else
					Throw New Exception("Measure position '" & tHyperCube.MeasurePosition.ToString & "' is not supported.")
			End Select
#End Region

#Region "Processing - Creating the data table structure"
#Region "Processing - Building the data table for the left header"
			If tHyperCube.LeftHeaderRows.Count > 0 Then

#Region "Processing - Top dimensions"
				tTopDimensionRowIndexCounter = 0

				' Each left header column maps to its dimension, and the measure column maps to
				' Nothing. After the measure column the offset -1 makes later columns take the
				' previous dimension. Example: 3 left header columns with the measure at column 1
				' give dim0, Nothing, dim1.
				For tTopHeaderRowIndex As Integer = 0 To tHyperCube.LeftHeaderRows.First.Count - 1

					If tHyperCube.MeasurePosition = PivotPosition.Left AndAlso _
					   tHyperCube.MeasureRowOrColumnIndex = tTopHeaderRowIndex Then
						tLeftDimensionColumnIndexArrayData.Add(tTopHeaderRowIndex, Nothing)
						tTopDimensionRowIndexCounter = -1
					Else
						tLeftDimensionColumnIndexArrayData.Add(tTopHeaderRowIndex, tLeftDimensionColumns(tTopHeaderRowIndex + tTopDimensionRowIndexCounter))
					End If
				Next
#End Region

			End If
#End Region

#Region "Processing - Building the data table for the top header"
			If tHyperCube.TopHeaderColumns.Count > 0 Then

#Region "Processing - Top dimensions"
				tTopDimensionRowIndexCounter = 0

				' Same mapping for top header rows.
				For tTopHeaderColumnIndex As Integer = 0 To tHyperCube.TopHeaderColumns.First.Count - 1

					If tHyperCube.MeasurePosition = PivotPosition.Top AndAlso _
					   tHyperCube.MeasureRowOrColumnIndex = tTopHeaderColumnIndex Then
						tTopDimensionRowIndexArrayData.Add(tTopHeaderColumnIndex, Nothing)
						tTopDimensionRowIndexCounter = -1
					Else
						tTopDimensionRowIndexArrayData.Add(tTopHeaderColumnIndex, tTopDimensions(tTopHeaderColumnIndex + tTopDimensionRowIndexCounter))
					End If
				Next
#End Region

			End If
#End Region

#Region "Processing - Data"
			For tCurrentTopHeaderColumnIndex As Integer = 0 To tHyperCube.TopHeaderColumns.Count - 1
				tTopHeader = tHyperCube.TopHeaderColumns(tCurrentTopHeaderColumnIndex)

#Region "Processing - Creating the correct columns first before adding the data"
				' The first column's path length fixes the number of header rows. Every top column
				' then adds one cell to each header row, so all columns must have the same depth.
				If tNewData.Count = 0 Then
					For Each tHeaderCell As PivotHeaderCell In tTopHeader
						tNewData.Add(New List(Of QsDataTableCell))
					Next
				End If
#End Region

#Region "Processing - Adding the data"
				tIsTopTotal = False
				tIsTopSubTotal = False

				For tCurrentTopHeaderRowIndex As Integer = 0 To tTopHeader.Count - 1

					' An Empty cell stays EmptyTopHeader even below a total; the left side checks
					' in a different order.
					If tTopHeader(tCurrentTopHeaderRowIndex).Type = PivotHeaderCellType.Empty Then
						tCellType = QsDataTableCellType.EmptyTopHeader
					Else
						If tIsTopTotal OrElse tIsTopSubTotal Then
							If tIsTopTotal Then
								tCellType = QsDataTableCellType.TotalsTopHeader
							End If
							If tIsTopSubTotal Then
								tCellType = QsDataTableCellType.SubTotalsTopHeader
							End If
						Else
							Select Case tTopHeader(tCurrentTopHeaderRowIndex).Type
								Case PivotHeaderCellType.Empty, PivotHeaderCellType.Normal, PivotHeaderCellType.Pseudo, PivotHeaderCellType.Null
									tCellType = QsDataTableCellType.DataTopHeader
								' A Total at row 0 marks a grand total column, and a deeper one a
								' subtotal column. The flag keeps the rest of this column's cells
								' as total headers, and the column index is recorded to type its
								' data cells later.
								Case PivotHeaderCellType.Total
									If tCurrentTopHeaderRowIndex = 0 Then
										tIsTopTotal = True
										tCellType = QsDataTableCellType.TotalsTopHeader
										tTopDimensionColumnIndices.Add(tCurrentTopHeaderColumnIndex)
									Else
										tIsTopSubTotal = True
										tCellType = QsDataTableCellType.SubTotalsTopHeader
										tTopSubTotalColumnIndices.Add(tCurrentTopHeaderColumnIndex)
									End If
									tCurrentTopDimension = tTopDimensionRowIndexArrayData(tCurrentTopHeaderRowIndex)
							End Select
						End If
					End If

					' Outside totals a cell takes the dimension of its own row. Inside a total it
					' keeps the dimension of the row where the total began.
					If Not tIsTopTotal AndAlso Not tIsTopSubTotal Then
						tCurrentTopDimension = tTopDimensionRowIndexArrayData(tCurrentTopHeaderRowIndex)
					End If

					' Null cells carry NaN and an empty string and are flagged null. Cells in the
					' measure row get that column's measure as provider.
					tNewData(tCurrentTopHeaderRowIndex).Add(New QsDataTableCell(tCellType,
																				If(tTopHeader(tCurrentTopHeaderRowIndex).Type = PivotHeaderCellType.Null,
																				   New QsDual(Double.NaN, String.Empty),
																				   New QsDual(tTopHeader(tCurrentTopHeaderRowIndex).Number, tTopHeader(tCurrentTopHeaderRowIndex).Text)),
																				If(tTopHeader(tCurrentTopHeaderRowIndex).Type = PivotHeaderCellType.Null,
																				   True,
																				   False),
																				tTopHeader(tCurrentTopHeaderRowIndex).Attributes,
																				If(tHyperCube.MeasurePosition = PivotPosition.Top AndAlso
																				   tHyperCube.MeasureRowOrColumnIndex = tCurrentTopHeaderRowIndex,
																				   tTopMeasureColumnIndexArrayData(tCurrentTopHeaderColumnIndex),
																				   tCurrentTopDimension)))
				Next
#End Region

			Next
#End Region

#Region "Processing - Left header"
			' This runs before any data row is appended, so only the header rows in tNewData get
			' left-side cells.
			If tHyperCube.LeftHeaderRows.Count > 0 Then
				For tCurrentLeftHeaderRowIndex As Integer = 0 To tNewData.Count - 1

#Region "Processing - Left header"
					' Header rows get one Filler per left header column. The last header row is
					' the exception when IndentMode is off: it carries the left dimension titles.
					If IndentMode OrElse
					   tCurrentLeftHeaderRowIndex <> tNewData.Count - 1 Then
						For tLeftHeaderColumnCounter As Integer = 0 To tHyperCube.LeftHeaderRows.First.Count - 1
							tNewData(tCurrentLeftHeaderRowIndex).Insert(0, New QsDataTableCell(QsDataTableCellType.Filler, _
																							   New QsDual(Double.NaN, Nothing), _
																							   True, _
																							   New QsAttributeExpressionCollection, _
																							   Nothing))
						Next
					Else
						tLeftDimensionColumnFillers.Clear()
						tTopDimensionRowIndexCounter = 0

						For tLeftHeaderColumnCounter As Integer = 0 To tHyperCube.LeftHeaderRows.First.Count - 1
							' The measure column gets a blank title cell, and the decrement makes
							' later columns take the previous dimension. Example: left columns 0
							' to 2 with the measure at 1 give dim0's title, a blank, then dim1's
							' title.
							If Not tHyperCube.LeftDimensionColumnIndices.Contains(tLeftHeaderColumnCounter) Then
								tLeftDimensionColumnFillers.Add(New QsDataTableCell(QsDataTableCellType.DataTopHeader, _
																					New QsDual(Double.NaN, Nothing), _
																					True, _
																					New QsAttributeExpressionCollection, _
																					Nothing))
								tTopDimensionRowIndexCounter = tTopDimensionRowIndexCounter - 1
							Else
								tLeftDimensionColumnFillers.Add(New QsDataTableCell(QsDataTableCellType.DataTopHeader, _
																					New QsDual(Double.NaN, tDimensions(tLeftHeaderColumnCounter + tTopDimensionRowIndexCounter).Title), _
																					False, _
																					New QsAttributeExpressionCollection, _
																					tDimensions(tLeftHeaderColumnCounter + tTopDimensionRowIndexCounter)))
							End If
						Next
						' Inserting at 0 from the last cell backwards keeps the titles in
						' left-to-right order.
						For ReverseCounter As Integer = tLeftDimensionColumnFillers.Count - 1 To 0 Step -1
							tNewData(tCurrentLeftHeaderRowIndex).Insert(0, tLeftDimensionColumnFillers(ReverseCounter))
						Next
					End If
#End Region

				Next
			End If
#End Region
#End Region

#Region "Processing - Data"
			' Data(i) pairs with LeftHeaderRows(i). The back-fill in FromHyperCube provides such a
			' row when the cube has no left headers.
			For tCurrentLeftHeaderColumnIndex As Integer = 0 To tHyperCube.Data.Count - 1
				tNewRow = New List(Of QsDataTableCell)
				tIsTop = False
				tIsLeft = False

#Region "Processing - Left header"
				tLeftHeader = tHyperCube.LeftHeaderRows(tCurrentLeftHeaderColumnIndex)
				For tCurrentLeftHeaderRowIndex As Integer = 0 To tLeftHeader.Count - 1
					' Once a Total is met, every later cell of the row, Empty cells included,
					' becomes a total header. A Total at column 0 marks a grand total row, and a
					' deeper one a subtotal row.
					If tLeftHeader(tCurrentLeftHeaderRowIndex).Type = PivotHeaderCellType.Empty Then
						If tIsTop OrElse tIsLeft Then
							If tIsTop Then
								tCellType = QsDataTableCellType.TotalsLeftHeader
							End If
							If tIsLeft Then
								tCellType = QsDataTableCellType.SubTotalsLeftHeader
							End If
						Else
							tCellType = QsDataTableCellType.EmptyLeftHeader
						End If
					Else
						If tIsTop OrElse tIsLeft Then
							If tIsTop Then
								tCellType = QsDataTableCellType.TotalsLeftHeader
							End If
							If tIsLeft Then
								tCellType = QsDataTableCellType.SubTotalsLeftHeader
							End If
						Else
							Select Case tLeftHeader(tCurrentLeftHeaderRowIndex).Type
								Case PivotHeaderCellType.Empty, PivotHeaderCellType.Normal, PivotHeaderCellType.Pseudo, PivotHeaderCellType.Null
									tCellType = QsDataTableCellType.DataLeftHeader
								Case PivotHeaderCellType.Total
									If tCurrentLeftHeaderRowIndex = 0 Then
										tIsTop = True
										tCellType = QsDataTableCellType.TotalsLeftHeader
									Else
										tIsLeft = True
										tCellType = QsDataTableCellType.SubTotalsLeftHeader
									End If
									tCurrentTopDimension = tLeftDimensionColumnIndexArrayData(tCurrentLeftHeaderRowIndex)
							End Select
						End If
					End If

					If Not tIsTop AndAlso Not tIsLeft Then
						tCurrentTopDimension = tLeftDimensionColumnIndexArrayData(tCurrentLeftHeaderRowIndex)
					End If

					tNewRow.Add(New QsDataTableCell(
						tCellType,
						If(tLeftHeader(tCurrentLeftHeaderRowIndex).Type = PivotHeaderCellType.Null,
						   New QsDual(Double.NaN, String.Empty),
						   New QsDual(tLeftHeader(tCurrentLeftHeaderRowIndex).Number, tLeftHeader(tCurrentLeftHeaderRowIndex).Text)),
						If(tLeftHeader(tCurrentLeftHeaderRowIndex).Type = PivotHeaderCellType.Null,
						   True,
						   False),
						tLeftHeader(tCurrentLeftHeaderRowIndex).Attributes,
						If(tHyperCube.MeasurePosition = PivotPosition.Left AndAlso
						   tHyperCube.MeasureRowOrColumnIndex = tCurrentLeftHeaderRowIndex,
						   tTopMeasureColumnIndexArrayData(tCurrentLeftHeaderColumnIndex),
						   tCurrentTopDimension)))

				Next
#End Region

#Region "Processing - Appending the data"
				For tColumnCounter As Integer = 0 To tHyperCube.Data(tCurrentLeftHeaderColumnIndex).Count - 1
					With tHyperCube.Data(tCurrentLeftHeaderColumnIndex)(tColumnCounter)
						tCellType = QsDataTableCellType.Data

						' Total wins over SubTotal: a grand total row or column makes the cell
						' Total even inside a subtotal row or column.
						If tIsTop OrElse tTopDimensionColumnIndices.Contains(tColumnCounter) Then
							tCellType = QsDataTableCellType.Total
						ElseIf tIsLeft OrElse
							   tTopSubTotalColumnIndices.Contains(tColumnCounter) Then
							tCellType = QsDataTableCellType.SubTotal
						End If

						tNewRow.Add(New QsDataTableCell(tCellType,
														New QsDual(.Number, .Text),
														.IsNull,
														.Attributes,
														tTopMeasureColumnIndexArrayData(If(tHyperCube.MeasurePosition = PivotPosition.Left OrElse _
																						   tHyperCube.MeasurePosition = PivotPosition.Irrelevant,
																						   tCurrentLeftHeaderColumnIndex,
																						   tColumnCounter))))
					End With
				Next
				tNewData.Add(tNewRow)
#End Region

			Next
#End Region

#Region "Processing - Composing the rows"
			' Header rows come first, then data rows.
			For Each tNewTable As List(Of QsDataTableCell) In tNewData
				tDataTableRows.Add(New QsDataTableRow(New ObjectModel.ReadOnlyCollection(Of QsDataTableCell)(tNewTable)))
			Next
#End Region

#Region "Return value"
			Return New QsDataTable(tDataTableRows)
#End Region

#End Region

		End Function

		''' <summary>
		''' Creates a grand total row that is give either at the top or at the bottom of a data table that gets built up.
		''' </summary>
		''' <returns></returns>
		Private Function BuildGrandTotalsDataTableRow() As QsDataTableRow
			Dim tRow As New List(Of QsNxCell)
			Dim tGrandTotalMeasureRow As IEnumerable(Of QsNxCell) = Nothing
			Dim tMeasureIndex As Integer = Integer.MinValue
			Dim tNewTable As New List(Of QsDataTableCell)
			Dim tValueProviders As IEnumerable(Of QsValueProvider) = Nothing

#Region "Processing"
			'Totals Row
			tMeasureIndex = 0
			tGrandTotalMeasureRow = GrandTotalRow

			' The totals label goes only into a dimension cell met while the row is still empty,
			' so it appears only when the first visible provider is a dimension. Measures take
			' grand total cells in order; once those run out, blank cells follow.
			For Each tValueProviderItem As QsValueProvider In OrderedValueProviders
#Disable Warning BC42016
				' Exact runtime types are matched. A provider of any other type adds no cell,
				' which would shift the index pairing below.
				Select Case tValueProviderItem.[GetType]
#Enable Warning BC42016
					Case GetType(QsDimension)
						If tRow.Count = 0 Then
							tRow.Add(New QsNxCell(Visualization.TotalsLabel,
												  Double.NaN,
												  False,
												  New QsAttributeExpressionCollection))
						Else
							tRow.Add(New QsNxCell(String.Empty,
												  Double.NaN,
												  False,
												  New QsAttributeExpressionCollection))
						End If

					Case GetType(QsMeasure)
						If tGrandTotalMeasureRow.Count - 1 >= tMeasureIndex Then
							tRow.Add(tGrandTotalMeasureRow(tMeasureIndex))
							tMeasureIndex = tMeasureIndex + 1
						Else
							tRow.Add(New QsNxCell(String.Empty,
												  Double.NaN,
												  False,
												  New QsAttributeExpressionCollection))
						End If

				End Select
			Next

			' Cells pair with OrderedValueProviders by index, which holds as long as every
			' provider added exactly one cell.
			tValueProviders = OrderedValueProviders
			For tCellIndex As Integer = 0 To tRow.Count - 1
				With tRow(tCellIndex)
					tNewTable.Add(New QsDataTableCell(QsDataTableCellType.Total,
													  New QsDual(.Number, .Text),
													  .IsNull,
													  .Attributes,
													  tValueProviders(tCellIndex)))
				End With
			Next

#Region "Return Value"
			Return New QsDataTableRow(New ObjectModel.ReadOnlyCollection(Of QsDataTableCell)(tNewTable))

#End Region

#End Region

		End Function

		''' <summary>
		''' Sorts this hyper cube according to the given specifications.
		''' </summary>
		''' <param name="pSpecifications">Specifications to sort this hyper cube.
		''' It must be an array and contain the following sequence of elements for each sort specification to be applied:
		''' - column number summing up dimensions and measures: this is the order in which the dimensions and measures are listed, read out from left to right. Must be an integer value with the special case of -1 which denotes sorting by dimensions. Column numbers are 1-based.
		''' - sort type: must be either "alpha" or "numeric".
		''' - sort direction: must be either "asc" or "desc".
		''' </param>
		''' <remarks>Specifications are being used in the order in which they appear in the parameter array. So anything in position 0
		''' is a column number of any kind, anything in position 1 is a sort type and anything in position 2 is a sort direction.
		''' Anything in position 3 is a column number, anything in position 4 is a sort type and anything in position 5 is a sort direction.
		''' It is required is to check whether new sort specifications are being used. If not, then the previous ones have to be
		''' removed and the new ones have to be added in the order in which they appear in this parameter array.</remarks>
		Friend Sub Sort(ByVal pSpecifications As Object())
			Dim tSpecificationIndex As Integer = 0
			Dim tSortSpecifications As New List(Of QsNxPatch)
			Dim tColumnOrder As New List(Of Integer)
			Dim tJsonArray As New JsonArray
			Dim tJsonObject As JsonObject = Nothing
			Dim tSortDirection As Integer = 1
			Dim tColumnNumber As Integer = 0

#Region "Precondition"
			' An empty array passes and only sets qInterColumnSortOrder to an empty array.
			If pSpecifications.Length Mod 3 <> 0 Then
				Throw New Exception("Sort specifications must have three entries per sort specification in the format '<columnnumber>, <sorttype>, <sortdirection>'.")
			End If
#End Region

#Region "Processing"
			While tSpecificationIndex <= pSpecifications.Length - 1
				' -1 sorts on the position of the first measure: the number of providers before it
				' in ValueProviders, hidden included, plus one. Example: 2 dimensions before the
				' first measure give column number 3, and qInterColumnSortOrder receives 0, 1, -1.
				If Convert.ToInt32(pSpecifications(tSpecificationIndex)) = -1 Then
					tColumnNumber = 0
					For Each tValueProvider As QsValueProvider In ValueProviders
						If TypeOf tValueProvider Is QsMeasure AndAlso
						   tValueProvider.Id = Measures.First.Id Then
							Exit For
						End If
						tColumnNumber = tColumnNumber + 1
					Next

					tColumnOrder.Add(tColumnNumber + 1)
					For tOrderIndex As Integer = 0 To tColumnOrder.Last - 2
						tJsonArray.Add(tOrderIndex)
					Next
					tJsonArray.Add(-1)
				Else
					tColumnOrder.Add(Convert.ToInt32(pSpecifications(tSpecificationIndex)))
					' Column numbers arrive 1-based and are stored minus one.
					tJsonArray.Add(JsonValue.FromValue(pSpecifications(tSpecificationIndex) - 1))
				End If

				' Only "desc", in any case, sorts descending; any other value sorts ascending.
				If pSpecifications(tSpecificationIndex + 2).ToString.ToLower = "desc" Then
					tSortDirection = -1
				Else
					tSortDirection = 1
				End If

				tJsonObject = New JsonObject
				' Only "alpha", in any case, sorts by ASCII; any other type sorts numerically.
				' Every other criterion is set to 0, so only the chosen one applies.
				If pSpecifications(tSpecificationIndex + 1).ToString.ToLower = "alpha" Then
					tJsonObject("qSortByState") = 0
					tJsonObject("qSortByFrequency") = 0
					tJsonObject("qSortByNumeric") = 0
					tJsonObject("qSortByAscii") = tSortDirection
					tJsonObject("qSortByLoadOrder") = 0
					tJsonObject("qSortByExpression") = 0
					tJsonObject("qSortByGreyness") = 0
				Else
					tJsonObject("qSortByState") = 0
					tJsonObject("qSortByFrequency") = 0
					tJsonObject("qSortByNumeric") = tSortDirection
					tJsonObject("qSortByAscii") = 0
					tJsonObject("qSortByLoadOrder") = 0
					tJsonObject("qSortByExpression") = 0
					tJsonObject("qSortByGreyness") = 0
				End If

				' The target provider is found in OrderedValueProviders by the 1-based number. The
				' index in the patch path is its position in Dimensions or Measures, which follow
				' layout order with hidden ones included.
				If TypeOf OrderedValueProviders(tColumnOrder.Last - 1) Is QsDimension Then
					tSortSpecifications.Add(QsNxPatch.FromReplace("/" & DefinitionPath & "/qDimensions/" & GetDimensionIndex(CType(OrderedValueProviders(tColumnOrder.Last - 1), QsDimension)) & "/qDef/autoSort", "false"))
					tSortSpecifications.Add(QsNxPatch.FromReplace("/" & DefinitionPath & "/qDimensions/" & GetDimensionIndex(CType(OrderedValueProviders(tColumnOrder.Last - 1), QsDimension)) & "/qDef/qSortCriterias/0", tJsonObject.ToJsonString))
				End If

				If TypeOf OrderedValueProviders(tColumnOrder.Last - 1) Is QsMeasure Then
					tSortSpecifications.Add(QsNxPatch.FromReplace("/" & DefinitionPath & "/qMeasures/" & GetMeasureIndex(CType(OrderedValueProviders(tColumnOrder.Last - 1), QsMeasure)) & "/qDef/autoSort", "false"))
					tSortSpecifications.Add(QsNxPatch.FromReplace("/" & DefinitionPath & "/qMeasures/" & GetMeasureIndex(CType(OrderedValueProviders(tColumnOrder.Last - 1), QsMeasure)) & "/qSortBy", tJsonObject.ToJsonString))
				End If

				tSpecificationIndex = tSpecificationIndex + 3
			End While

			' qInterColumnSortOrder is replaced as a whole, so columns not named in this call drop
			' out of it.
			tSortSpecifications.Add(QsNxPatch.FromReplace("/" & DefinitionPath & "/qInterColumnSortOrder", tJsonArray.ToJsonString))

			' All patches go out in one call after every specification was read, so an exception
			' while reading sends nothing.
			Visualization.ApplySoftPatches(tSortSpecifications.ToArray)
#End Region

		End Sub

		''' <summary>
		''' Gets index of the given measure inside of a consequently ordered measure list as being offered by this hyper cube.
		''' </summary>
		''' <param name="pMeasure">Measure to find the index for.</param>
		''' <returns>Array index of the measure in the ordered measure list of this hyper cube, or -1 if not found.</returns>
		''' <remarks></remarks>
		Private Function GetMeasureIndex(pMeasure As QsMeasure) As Integer
			Dim tIndex As Integer = 0

#Region "Processing"
			' Matches by Id over Measures in layout order, hidden ones included; returns -1 when
			' the measure is absent.
			For Each tMeasure As QsMeasure In Measures
				If tMeasure.Id = pMeasure.Id Then
					Return tIndex
				End If
				tIndex = tIndex + 1
			Next

			Return -1
#End Region

		End Function

		''' <summary>
		''' Gets index of the given dimension inside of a consequently ordered dimension list as being offered by this hyper cube.
		''' </summary>
		''' <param name="pDimension">Dimension to find the index for.</param>
		''' <returns>Array index of the measure in the ordered dimension list of this hyper cube, or -1 if not found.</returns>
		''' <remarks></remarks>
		Private Function GetDimensionIndex(pDimension As QsDimension) As Integer
			Dim tIndex As Integer = 0

#Region "Processing"
			For Each tDimension As QsDimension In Dimensions
				If tDimension.Id = pDimension.Id Then
					Return tIndex
				End If
				tIndex = tIndex + 1
			Next

			Return -1
#End Region

		End Function

		''' <summary>
		''' Applies the chart configuration to this hyper cube.
		''' </summary>
		''' <param name="pConfiguration">Configuration to be applied.</param>
		''' <remarks></remarks>
		Friend Sub ApplyConfiguration(pConfiguration As QsHyperCubeConfiguration)

#Region "Processing"
			' Only Pivot mode is configured; PivotStack and Tree cubes are left unchanged.
			If Mode = QsHyperCubeMode.Pivot Then
				IndentMode = pConfiguration.IndentMode
			End If

			If Mode = QsHyperCubeMode.Pivot Then
				ApplyExpansionConfiguration(pConfiguration)
			End If

#End Region

		End Sub

		''' <summary>
		''' Applies the expansion configuration to this hyper cube.
		''' </summary>
		''' <param name="pConfiguration">Chart configuration.</param>
		''' <remarks></remarks>
		Private Sub ApplyExpansionConfiguration(pConfiguration As QsHyperCubeConfiguration)
			' AlwaysFullyExpanded is switched off before any expand or collapse request, and left
			' is configured before top.
			AlwaysFullyExpanded = False
			ApplyLeftExpansionConfiguration(pConfiguration)

			ApplyTopExpansionConfiguration(pConfiguration)
		End Sub

		Private Sub ApplyTopExpansionConfiguration(pConfiguration As QsHyperCubeConfiguration)
			Dim tStructure As PivotStructure = Nothing
			Dim tCell As PivotHeaderCell = Nothing
			Dim tIndexIncrement As Integer = Integer.MinValue
			Dim tVisitedNodes As New HashSet(Of String)
			Dim tCollapseIndex As Integer = Integer.MinValue
			Dim VRowIndex As Integer = Integer.MinValue

			If pConfiguration.ExpandAllTopDimensions = True AndAlso pConfiguration.ExpansionEvaluator Is Nothing Then
				ExpandAllTop()
				Return
			End If

			If pConfiguration.ExpandAllTopDimensions = False AndAlso pConfiguration.NumberOfTopDimensionsToExpand = 0 Then
				CollapseAllTop()
				Return
			End If

			' Per-cell decisions start from a fully expanded tree, so every column is present in
			' the structure read next.
			ExpandAllTop()
			tStructure = PivotStructure.FromHyperCube(Me)
			' Innermost top level first. The structure is read again at the end of each level,
			' because collapses move later columns.
			For tTopDimensionIndex As Integer = tStructure.EffectiveTopDimensionCount - 1 To 0 Step -1
				tCollapseIndex = 0
				tVisitedNodes.Clear()

				' Header row of this level; it skips the measure row when measures sit on top.
				VRowIndex = tStructure.TopDimensionRowIndices(tTopDimensionIndex)

				' A parent cell repeats in every column below it, so tVisitedNodes limits each Id
				' to one decision per level.
				For tTopHeaderColumnCounter As Integer = 0 To tStructure.TopHeaderColumns.Count - 1

					tCell = tStructure.TopHeaderColumns(tTopHeaderColumnCounter)(VRowIndex)

					' Only Normal cells are considered here, whereas the left pass also takes Null
					' cells.
					If tCell.Type <> PivotHeaderCellType.Normal Then
						Continue For
					ElseIf tVisitedNodes.Contains(tCell.Id) Then
						Continue For
					End If

					tVisitedNodes.Add(tCell.Id)

					' Same keep-expanded rule as on the left, except that the evaluator receives
					' the header row index rather than a column index.
					If Not tCell.CanBeCollapsed Then
						Continue For
					ElseIf tTopDimensionIndex < pConfiguration.NumberOfTopDimensionsToExpand AndAlso
					   pConfiguration.ExpansionEvaluator Is Nothing Then
						Continue For
					ElseIf tTopDimensionIndex < pConfiguration.NumberOfTopDimensionsToExpand AndAlso
					   pConfiguration.ExpansionEvaluator IsNot Nothing AndAlso
						pConfiguration.ExpansionEvaluator(QsPivotTableDimensionPosition.Top, VRowIndex, tCell.Value) Then
						Continue For
					End If

					' The structure column is shifted back by tCollapseIndex, which counts the
					' columns taken out by earlier collapses in this level.
					CollapseTop(VRowIndex,
								tTopHeaderColumnCounter - tCollapseIndex)

					tIndexIncrement = tCell.GetExpandedRowOrColumnCount - 1
					tCollapseIndex = tCollapseIndex + tIndexIncrement
					tVisitedNodes.Add(tCell.Id)
					tTopHeaderColumnCounter = tTopHeaderColumnCounter + tIndexIncrement

				Next

				tStructure = PivotStructure.FromHyperCube(Me)
			Next
		End Sub

		''' <summary>
		''' Applies the left expansion configuration to this hyper cube.
		''' </summary>
		''' <param name="pConfiguration">Chart configuration.</param>
		''' <remarks></remarks>
		Private Sub ApplyLeftExpansionConfiguration(pConfiguration As QsHyperCubeConfiguration)
			Dim tStructure As PivotStructure = Nothing
			Dim tCell As PivotHeaderCell = Nothing
			Dim tIndexIncrement As Integer = Integer.MinValue
			Dim tVisitedNodes As New HashSet(Of String)
			Dim tCollapseIndex As Integer = Integer.MinValue
			Dim tLeftDimensionIndexCounter As Integer = Integer.MinValue

			' Expand-all without an evaluator needs no walk; one qAll request covers every row.
			If pConfiguration.ExpandAllLeftDimensions = True AndAlso pConfiguration.ExpansionEvaluator Is Nothing Then
				ExpandAllLeft()
				Return
			End If

			' With no expand-all and no level to expand, one qAll collapse covers everything.
			If pConfiguration.ExpandAllLeftDimensions = False AndAlso pConfiguration.NumberOfLeftDimensionsToExpand = 0 Then
				CollapseAllLeft()
				Return
			End If

			' Per-cell decisions start from a fully expanded tree, so every node is present in the
			' structure read next.
			ExpandAllLeft()
			tStructure = PivotStructure.FromHyperCube(Me)
			' Levels run from innermost to outermost. The structure is read again after each
			' level, so the next level sees row positions that include the collapses just sent.
			For tLeftDimensionIndex As Integer = tStructure.EffectiveLeftDimensionCount - 1 To 0 Step -1
				tCollapseIndex = 0
				tVisitedNodes.Clear()

				tLeftDimensionIndexCounter = tStructure.LeftDimensionColumnIndices(tLeftDimensionIndex)

				For tLeftHeaderRowCounter As Integer = 0 To tStructure.LeftHeaderRows.Count - 1

					tCell = tStructure.LeftHeaderRows(tLeftHeaderRowCounter)(tLeftDimensionIndexCounter)

					' Only Normal and Null cells can be collapsed. Totals, empty and pseudo cells
					' are passed over and do not change tCollapseIndex.
					If tCell.Type <> PivotHeaderCellType.Normal AndAlso
					   tCell.Type <> PivotHeaderCellType.Null Then
						Continue For
					ElseIf tVisitedNodes.Contains(tCell.Id) Then
						' A node already collapsed in this level: its remaining child rows are
						' skipped and the offset grows by the same amount. This step uses the
						' direct child count, not the leaf count used after a collapse.
						tIndexIncrement = tCell.Children.Count - 1
						tCollapseIndex = tCollapseIndex + tIndexIncrement
						tLeftHeaderRowCounter = tLeftHeaderRowCounter + tIndexIncrement
						Continue For
					End If

					' The cell stays expanded when it has no collapsible child. It also stays when
					' its level is below NumberOfLeftDimensionsToExpand and either no evaluator is
					' set or the evaluator returns True for its header column and value.
					If Not tCell.CanBeCollapsed Then
						Continue For
					ElseIf tLeftDimensionIndex < pConfiguration.NumberOfLeftDimensionsToExpand AndAlso
					   pConfiguration.ExpansionEvaluator Is Nothing Then
						Continue For
					ElseIf tLeftDimensionIndex < pConfiguration.NumberOfLeftDimensionsToExpand AndAlso
					   pConfiguration.ExpansionEvaluator IsNot Nothing AndAlso
					   pConfiguration.ExpansionEvaluator(QsPivotTableDimensionPosition.Left, tLeftDimensionIndexCounter, tCell.Value) Then
						Continue For
					End If

					' Rows taken out by earlier collapses in this level are gone from the engine's
					' layout, so the structure row is shifted back by tCollapseIndex. Example: a
					' node at structure row 2 spanning 3 leaf rows is collapsed. The next
					' candidate is structure row 5, sent as row 5 - 2 = 3.
					CollapseLeft(tLeftHeaderRowCounter - tCollapseIndex,
								 tLeftDimensionIndexCounter)

					' A collapsed node takes one row instead of its leaf count. The loop counter
					' jumps past the node's remaining leaf rows, so none of them is checked
					' against the now stale structure.
					tIndexIncrement = tCell.GetExpandedRowOrColumnCount - 1
					tCollapseIndex = tCollapseIndex + tIndexIncrement
					tVisitedNodes.Add(tCell.Id)
					tLeftHeaderRowCounter = tLeftHeaderRowCounter + tIndexIncrement

				Next

				' The row indices of the previous structure no longer hold once any collapse was
				' sent in this level.
				tStructure = PivotStructure.FromHyperCube(Me)
			Next
		End Sub

		''' <summary>
		''' Expands the left dimension, recursively.
		''' </summary>
		''' <param name="pRow">Row index.</param>
		''' <param name="pColumn">Column index.</param>
		''' <remarks></remarks>
		Private Sub ExpandLeft(pRow As Integer, pColumn As Integer)
			Dim tRequest As JsonRpcRequest = Nothing

			tRequest = New JsonRpcRequest(Visualization.Handle,
										  "ExpandLeft",
										  New JsonRpcParameter("qPath", "/" & DefinitionPath),
										  New JsonRpcParameter("qRow", pRow),
										  New JsonRpcParameter("qCol", pColumn),
										  New JsonRpcParameter("qAll", False))

			' The action is registered only after the request was sent; if sending throws, nothing
			' is registered.
			Visualization.App.SendRpcRequest(tRequest)
			Visualization.App.RpcReconnectActionManager.RegisterAction(New ConfigureHyperCubeRpcReconnectAction(tRequest))

		End Sub

		''' <summary>
		''' Expands all left dimensions.
		''' </summary>
		Private Sub ExpandAllLeft()
			Dim tRequest As JsonRpcRequest = Nothing

			' qAll True with row and column 0 applies to every left node.
			tRequest = New JsonRpcRequest(Visualization.Handle,
										  "ExpandLeft",
										  New JsonRpcParameter("qPath", "/" & DefinitionPath),
										  New JsonRpcParameter("qRow", 0),
										  New JsonRpcParameter("qCol", 0),
										  New JsonRpcParameter("qAll", True))

			Visualization.App.SendRpcRequest(tRequest)
			Visualization.App.RpcReconnectActionManager.RegisterAction(New ConfigureHyperCubeRpcReconnectAction(tRequest))
		End Sub

		''' <summary>
		''' Collapse the left dimension, recursively.
		''' </summary>
		''' <param name="pRow">Row index.</param>
		''' <param name="pColumn">Column index.</param>
		''' <remarks></remarks>
		Private Sub CollapseLeft(pRow As Integer, pColumn As Integer)
			Dim tRequest As JsonRpcRequest = Nothing

			tRequest = New JsonRpcRequest(Visualization.Handle,
										  "CollapseLeft",
										  New JsonRpcParameter("qPath", "/" & DefinitionPath),
										  New JsonRpcParameter("qRow", pRow),
										  New JsonRpcParameter("qCol", pColumn),
										  New JsonRpcParameter("qAll", False))

			Visualization.App.SendRpcRequest(tRequest)
			Visualization.App.RpcReconnectActionManager.RegisterAction(New ConfigureHyperCubeRpcReconnectAction(tRequest))

		End Sub

		''' <summary>
		''' Collapse all of the left dimensions.
		''' </summary>
		Private Sub CollapseAllLeft()
			Dim tRequest As JsonRpcRequest = Nothing

			tRequest = New JsonRpcRequest(Visualization.Handle,
										  "CollapseLeft",
										  New JsonRpcParameter("qPath", "/" & DefinitionPath),
										  New JsonRpcParameter("qRow", 0),
										  New JsonRpcParameter("qCol", 0),
										  New JsonRpcParameter("qAll", True))

			Visualization.App.SendRpcRequest(tRequest)
			Visualization.App.RpcReconnectActionManager.RegisterAction(New ConfigureHyperCubeRpcReconnectAction(tRequest))

		End Sub

		''' <summary>
		''' Expand the top dimension, recursively.
		''' </summary>
		''' <param name="pRow">Row index.</param>
		''' <param name="pColumn">Column index.</param>
		''' <remarks></remarks>
		Private Sub ExpandTop(pRow As Integer, pColumn As Integer)
			Dim tRequest As JsonRpcRequest = Nothing

			tRequest = New JsonRpcRequest(Visualization.Handle,
										  "ExpandTop",
										  New JsonRpcParameter("qPath", "/" & DefinitionPath),
										  New JsonRpcParameter("qRow", pRow),
										  New JsonRpcParameter("qCol", pColumn),
										  New JsonRpcParameter("qAll", False))

			Visualization.App.SendRpcRequest(tRequest)
			Visualization.App.RpcReconnectActionManager.RegisterAction(New ConfigureHyperCubeRpcReconnectAction(tRequest))

		End Sub

		''' <summary>
		''' Expand all of the top dimensions.
		''' </summary>
		''' <remarks></remarks>
		Private Sub ExpandAllTop()
			Dim tRequest As JsonRpcRequest = Nothing

			tRequest = New JsonRpcRequest(Visualization.Handle,
										  "ExpandTop",
										  New JsonRpcParameter("qPath", "/" & DefinitionPath),
										  New JsonRpcParameter("qRow", 0),
										  New JsonRpcParameter("qCol", 0),
										  New JsonRpcParameter("qAll", True))

			Visualization.App.SendRpcRequest(tRequest)
			Visualization.App.RpcReconnectActionManager.RegisterAction(New ConfigureHyperCubeRpcReconnectAction(tRequest))

		End Sub

		''' <summary>
		''' Collapse the top dimension, recursively.
		''' </summary>
		''' <param name="pRow">Row index.</param>
		''' <param name="pColumn">Column index.</param>
		''' <remarks></remarks>
		Private Sub CollapseTop(pRow As Integer, pColumn As Integer)
			Dim tRequest As JsonRpcRequest = Nothing

			tRequest = New JsonRpcRequest(Visualization.Handle,
										  "CollapseTop",
										  New JsonRpcParameter("qPath", "/" & DefinitionPath),
										  New JsonRpcParameter("qRow", pRow),
										  New JsonRpcParameter("qCol", pColumn),
										  New JsonRpcParameter("qAll", False))

			Visualization.App.SendRpcRequest(tRequest)
			Visualization.App.RpcReconnectActionManager.RegisterAction(New ConfigureHyperCubeRpcReconnectAction(tRequest))

		End Sub

		''' <summary>
		''' Collapse all the top dimensions.
		''' </summary>
		Private Sub CollapseAllTop()
			Dim tRequest As JsonRpcRequest = Nothing

			tRequest = New JsonRpcRequest(Visualization.Handle,
										  "CollapseTop",
										  New JsonRpcParameter("qPath", "/" & DefinitionPath),
										  New JsonRpcParameter("qRow", 0),
										  New JsonRpcParameter("qCol", 0),
										  New JsonRpcParameter("qAll", True))

			Visualization.App.SendRpcRequest(tRequest)
			Visualization.App.RpcReconnectActionManager.RegisterAction(New ConfigureHyperCubeRpcReconnectAction(tRequest))

		End Sub
#End Region

	End Class

End Namespace
