Imports QuabeTor.Server.Json
Imports QuabeTor.Server.Json.Rpc

Namespace Connectors.QlikSense.Model

    Friend Class QsListObject : Inherits QsGenericObject(Of QsListObjectLayout)

#Region "Construction"

        Protected Sub New(
            pApp As QsApp, 
            pHandle As Integer, 
            pInstantiationRequest As JsonRpcRequest, 
            pInstantiationResponse As JsonRpcResponse)
            MyBase.New(pApp, pHandle, pInstantiationRequest, pInstantiationResponse)
        End Sub

#End Region 'Construction

#Region "Methods"

        ''' <summary>
        ''' Builds the definition for a single-field list object. Each call creates a new Guid qId,
        ''' so two calls never produce the same object id. The field name is used as both definition
        ''' and label.
        ''' </summary>
        Friend Shared Function BuildDefinition(pFieldName As String) As JsonObject

            Dim vDefinition As JsonObject = New JsonObject()

            'Add the Info block
            vDefinition("qInfo") = New JsonObject()
            vDefinition.GetObject("qInfo").SetPropertyValue("qId", Guid.NewGuid.ToString())
            vDefinition.GetObject("qInfo").SetPropertyValue("qType", "ListObject")

            'Add the qListObjectDef block
            vDefinition("qListObjectDef") = New JsonObject()
            ' "$" is the engine's default selection state.
            vDefinition.GetObject("qListObjectDef").SetPropertyValue("qStateName", "$")

            vDefinition.GetObject("qListObjectDef")("qDef") = New JsonObject()
            vDefinition.GetObject("qListObjectDef").GetObject("qDef")("qFieldDefs") = New JsonArray()
            vDefinition.GetObject("qListObjectDef").GetObject("qDef").GetArray("qFieldDefs").Add(pFieldName)

            vDefinition.GetObject("qListObjectDef").GetObject("qDef")("qFieldLabels") = New JsonArray()
            vDefinition.GetObject("qListObjectDef").GetObject("qDef").GetArray("qFieldLabels").Add(pFieldName)

            'The very first time we execute this ListBox object, we want to set a StateCount. Setting Top to 0 and Height to 1 does this
            vDefinition.GetObject("qListObjectDef").GetObject("qDef")("qSortCriterias") = New JsonArray()
            vDefinition.GetObject("qListObjectDef").GetObject("qDef").GetArray("qSortCriterias").Add(New JsonObject())
            ' Values are sorted by state first. GetData reads locked, selected and optional values
            ' as consecutive row ranges, so it depends on this ordering.
            vDefinition("qListObjectDef").GetObject("qDef")("qSortCriterias")(0)("qSortByState") = 1
            vDefinition("qListObjectDef").GetObject("qDef")("qSortCriterias")(0)("qSortByLoadOrder") = 1

            vDefinition.GetObject("qListObjectDef")("qInitialDataFetch") = New JsonArray()
            vDefinition.GetObject("qListObjectDef").GetArray("qInitialDataFetch").Add(New JsonObject())
            vDefinition.GetObject("qListObjectDef")("qInitialDataFetch")(0)("qTop") = 0
            vDefinition.GetObject("qListObjectDef")("qInitialDataFetch")(0)("qHeight") = 1
            vDefinition.GetObject("qListObjectDef")("qInitialDataFetch")(0)("qLeft") = 0
            vDefinition.GetObject("qListObjectDef")("qInitialDataFetch")(0)("qWidth") = 1
            Return vDefinition

        End Function

        Friend Function GetData() As IEnumerable(Of QsNxCell)
            ' Defaults to Applicable, which returns locked, selected and optional values.
            Return GetData(DatasourceFieldValueSelector.Applicable)
        End Function

        ''' <summary>
        ''' Pages are laid out from the state counts. With Locked 2, Selected 3 and Optional 5, the
        ''' pages cover rows 0-1, 2-4 and 5-9. Selected stops after row 4, and All reads every row
        ''' in one page.
        ''' </summary>
        Friend Function GetData(pSelector As DatasourceFieldValueSelector) As IEnumerable(Of QsNxCell)
            Dim vPages As New List(Of QsNxPage)
            Dim vValues As New List(Of QsNxCell)
            Dim vDimensionOffset As Integer = Integer.MinValue

            'Add pages starting at the highest precedence
            vDimensionOffset = 0
            Select Case pSelector
                Case DatasourceFieldValueSelector.All, DatasourceFieldValueSelector.AllValues
                    vPages.Add(New QsNxPage(0, 0, Me.Layout.Size.Columns, Me.Layout.Size.Rows))

                Case DatasourceFieldValueSelector.Applicable, DatasourceFieldValueSelector.Selected, DatasourceFieldValueSelector.Filtered, DatasourceFieldValueSelector.AllSelectedValues
                    vPages.Add(New QsNxPage(0, 0, Me.Layout.Size.Columns, Me.Layout.LockedValueCount))
                    ' Each offset depends on the page before it, so the order locked, then
                    ' selected, then optional must stay in step with the sort criteria in
                    ' BuildDefinition.
                    vDimensionOffset += Me.Layout.LockedValueCount
                    vPages.Add(New QsNxPage(vDimensionOffset, 0, Me.Layout.Size.Columns, Me.Layout.SelectedValueCount))
                    vDimensionOffset += Me.Layout.SelectedValueCount

                    If pSelector = DatasourceFieldValueSelector.Applicable Then
                        vPages.Add(New QsNxPage(vDimensionOffset, 0, Me.Layout.Size.Columns, Me.Layout.OptionalValueCount))
                        vDimensionOffset += Me.Layout.OptionalValueCount
                    ElseIf pSelector <> DatasourceFieldValueSelector.Selected Then
                        ' Selected and locked values that another field's selection excludes sort
                        ' last, after the optional, deselected, alternative and excluded values.
                        vDimensionOffset += Me.Layout.OptionalValueCount + Me.Layout.DeselectedValueCount + Me.Layout.AlternativeValueCount + Me.Layout.ExcludedValueCount
                        vPages.Add(New QsNxPage(vDimensionOffset, 0, Me.Layout.Size.Columns, Me.Layout.SelectedExcludedValueCount + Me.Layout.LockedExcludedValueCount))
                    End If

                Case Else
                    ' Any selector not listed above throws rather than returning an empty list.
                    Throw New Exception($"The field value selector '{pSelector.ToString()}' is not supported.")
            End Select

            'As the ListBox control contains only one column, this is the one which never varies
            '!!Important!! This method returns the whole contents of one column, not just a single page that is read
            For Each vDimensionValues In Me.GetData(vPages)
                'Because it will only one column, there is always only one row, so the distinction between rows and columns doesn't matter much
                vValues.Add(vDimensionValues.First())
            Next

            ' Callers get a read-only view over the collected cells.
            Return New ObjectModel.ReadOnlyCollection(Of QsNxCell)(vValues)

        End Function

        ''' <summary>
        ''' One GetListObjectData request is sent per chunk produced by QsNxPage.Distribute. All
        ''' rows from all chunks are collected before returning, so the whole result is held in
        ''' memory.
        ''' </summary>
        Private Function GetData(pPages As IEnumerable(Of QsNxPage)) As IEnumerable(Of IEnumerable(Of QsNxCell))
            Dim vValues As New List(Of QsNxCell)
            Dim vResultChunk As New List(Of System.Collections.ObjectModel.ReadOnlyCollection(Of QsNxCell))

            'Handle the pages in chunks. Each chunk is as large as possible, but returns less than
            'the maximum amount of data allowed.
            For Each vChunk As QsNxPage In QsNxPage.Distribute(pPages.ToArray)

                'A chunk may consist of contigious rows, even though its dimensions do not allow for the page to be fitted in
                For Each vDimensionValues In SendRpcRequest(New JsonRpcRequest(Me.Handle, "GetListObjectData", New JsonRpcParameter() {
                        New JsonRpcParameter("qPath", "/qListObjectDef"),
                            New JsonRpcParameter("qPages", New JsonArray(New JsonNode() {
                                    vChunk.ToJsonObject()
                        }))
                    })).Result.GetArray("qDataPages")

                    For Each vRow As JsonNode In vDimensionValues.GetArray("qMatrix")
                        ' Each row gets its own list, because ReadOnlyCollection wraps the list
                        ' rather than copying it. Reusing one list would make every row show the
                        ' last row's cells.
                        vValues = New List(Of QsNxCell)
                        For Each vColumn As JsonNode In vRow.AsArray
                            vValues.Add(QsNxCell.FromNxCellJsonObject(DirectCast(vColumn, JsonObject), Integer.MaxValue))
                        Next 'Every dimension value in a row

                        vResultChunk.Add(
                            New System.Collections.ObjectModel.ReadOnlyCollection(Of QsNxCell)(vValues)
                        )
                    Next 'Every row
                Next 'Every page in chunk of pages

            Next '!!! Every chunk: We don't 'yield' a chunk directly, but accumulate data within a chunk to be returned altogether

            Return New System.Collections.ObjectModel.ReadOnlyCollection(Of System.Collections.ObjectModel.ReadOnlyCollection(Of QsNxCell))(vResultChunk)

        End Function

#End Region 'Methods

    End Class

End Namespace
