' Defines the abstract base for a connection to one datasource, bound at construction to that
' datasource, its cache and a user identity. Subclasses supply the connection-specific work:
' filtering, objects, reports, variables, bookmarks and extraction. The base adds shared logic on
' top. It resolves which extractor class handles an object by checking the cache and then scanning
' the assembly by reflection. It also keeps a stack of saved filter states, built from native
' filtered values, that can later be reapplied. Disposing the connector calls the subclass's
' CloseConnection.
Imports QuabeTor.Server.Data

Namespace Connectors
  Friend MustInherit Class DatasourceConnector
    Implements IDisposable

#Region "Classes"

    ''' <summary>
    ''' Each failure value names the lookup step in QueryExtractorTypeInformation that stopped the
    ''' search: object, then facility, then extractor class.
    ''' </summary>
    Friend Enum ExtractorTypeQueryResultType As Byte
      Success = 0
      ObjectNotFound = 1
      FacilityNotFound = 2
      ExtractorNotFound = 3
    End Enum

    ''' <summary>
    ''' A Success result carries type information, while the failure kinds carry only the kind and
    ''' leave TypeInformation as Nothing.
    ''' </summary>
    Friend Class ExtractorTypeQueryResult

#Region "Constructors"

      Friend Sub New(pTypeInformation As ExtractorTypeInformation)
        ResultType = ExtractorTypeQueryResultType.Success
        TypeInformation = pTypeInformation
      End Sub

      Friend Sub New(pResultType As ExtractorTypeQueryResultType)
        ' A Success result can only come from the other constructor, so this guard stops a success
        ' from being built without type information.
        If pResultType = ExtractorTypeQueryResultType.Success Then Throw New Exception("An extractor query result of type '" & NameOf(ExtractorTypeQueryResultType.Success) & "' can only be created by supplying the type of extractor.")
        ResultType = pResultType
        TypeInformation = Nothing
      End Sub

#End Region

#Region "Properties"

      Friend ReadOnly Property ResultType As ExtractorTypeQueryResultType

      Friend ReadOnly Property TypeInformation As ExtractorTypeInformation

#End Region

    End Class

    ''' <summary>
    ''' Pairs the resolved extractor class with the settings read from the cached extraction
    ''' facility.
    ''' </summary>
    Friend Class ExtractorTypeInformation

#Region "Constructors"

      Friend Sub New(pType As Type, pSettings As NamedValueCollection)
        Type = pType
        Settings = pSettings
      End Sub

#End Region

#Region "Properties"

      Friend ReadOnly Property Type As Type

      Friend ReadOnly Property Settings As NamedValueCollection

#End Region

    End Class

#End Region

#Region "Methods"

#Region "Public Methods"

    Friend MustOverride Sub CloseConnection()

    Friend MustOverride Sub Save()
    Friend MustOverride Sub SaveToFile(pFilePath As String)
    Friend MustOverride Sub SaveReducedAs(pFilePath As String)

    Friend MustOverride Function Reload() As Boolean

    Friend MustOverride Function GetFieldNames() As IEnumerable(Of String)
    Friend MustOverride Function GetFieldValues(pName As String, pSelector As DatasourceFieldValueSelector) As Collections.ObjectList
    ''' <summary>
    ''' The base class reads these native filtered lists to test filters, take snapshots and compare
    ''' states; FilterFieldToNativeValues later takes the same lists back when a state is restored.
    ''' </summary>
    Protected MustOverride Function GetNativeFieldValues(pName As String, pSelector As DatasourceFieldValueSelector) As Collections.ObjectList
    Friend MustOverride Sub RemoveFieldFilterRestrictions(pName As String)
    Friend MustOverride Sub FilterField(pName As String, pValues As Collections.ObjectList, pPerformMatchFilter As Boolean, pInvert As Boolean)
    Friend MustOverride Sub FilterField(pName As String, pAlternateStateName As String, pValues As Collections.ObjectList)
    Protected MustOverride Sub FilterFieldToNativeValues(pName As String, pValues As Collections.ObjectList)
    Friend MustOverride Sub RemoveFieldFilter(pName As String)
    Friend MustOverride Sub RemoveAllFieldFilters()
    Friend MustOverride Function GetFilteredFieldNames() As IEnumerable(Of String)

    Friend MustOverride Function GetObjects() As IEnumerable(Of Persistency.Entities.DatasourceObject)
    Friend MustOverride Function GetObjectTitle(pObjectId As String) As String
    Friend MustOverride Function GetObjectDataCellCount(pObjectId As String, pIncludeNullValues As Boolean) As Integer

    Friend MustOverride Sub ClickButton(pObjectId As String)

    Friend MustOverride Function GetReports() As IEnumerable(Of Persistency.Entities.DatasourceReport)
    Friend MustOverride Function CreateReport(pReportId As String, pFileType As Io.FileType) As Byte()

    Friend MustOverride Function GetVariableNames() As IEnumerable(Of String)
    Friend MustOverride Function GetVariableValue(pName As String) As Object
    Friend MustOverride Sub SetVariableValue(pName As String, pValue As Object)

    Friend MustOverride Function GetBookmarkNames() As IEnumerable(Of String)
    Friend MustOverride Sub ActivateBookmark(pName As String)

    Friend MustOverride Function EvaluateExpression(pCode As String) As Object

    Friend MustOverride Function ExtractTableDump(pObjectId As String, pFileType As Io.FileType) As Byte()
    Friend MustOverride Function ExtractGraphic(pObjectId As String, pIntendedWidth As Integer, pIntendedHeight As Integer, pZoomFactor As Decimal, pTitleExtractionMode As DatasourceObjectGraphicExtractor.DatasourceObjectTitleExtractionMode, pParameters As NamedValueCollection) As Graphic
    Friend MustOverride Function ExtractDataTable(pObjectId As String, Optional pParameters As NamedValueCollection = Nothing) As DataTable

    Friend MustOverride Function RequiresKeepAlive() As Boolean
    Friend MustOverride Sub KeepAlive()

    ''' <summary>
    ''' Does nothing by default; a subclass overrides it only where reconnecting makes sense.
    ''' </summary>
    Friend Overridable Sub ConsiderReconnect()
    End Sub

    ''' <summary>
    ''' A field counts as filtered when its native filtered value list is not empty, so a count of 0
    ''' gives False and any count of 1 or more gives True.
    ''' </summary>
    Friend Function IsFieldFiltered(pName As String) As Boolean
      If GetNativeFieldValues(pName, DatasourceFieldValueSelector.Filtered).Count = 0 Then
        Return False
      Else
        Return True
      End If
    End Function

#Region "Language-specific property setters"

    ''' <summary>
    ''' The defaults in this region throw NotImplementedException, so these setters work only on
    ''' subclasses that override them.
    ''' </summary>
    Friend Overridable Sub SetObjectStates(pStates As Json.JsonObject)
      Throw New NotImplementedException
    End Sub

    Friend Overridable Sub SortObject(pObjectId As String, pSpecifications As Object())
      Throw New NotImplementedException
    End Sub

    ''' <summary>
    ''' Unlike its neighbours, this default throws a plain Exception that names the datasource.
    ''' </summary>
    Friend Overridable Sub ActivateTheme(pThemeId As String)
      Throw New Exception("The datasource '" & Datasource.Name & "' does not support themes.")
    End Sub

    Friend Overridable Sub SetVariableDefinition(pName As String, pDefinition As String)
      Throw New NotImplementedException
    End Sub

#End Region

#Region "Language-specific native datasource expression parsers"

    Friend Overridable Function EvaluateSqlDatasourceExpression(pSql As String, Optional pReturnValueType As Integer = 0) As Object
      Throw New NotImplementedException
    End Function

    Friend Overridable Function EvaluateDaxOrDmvDatasourceExpression(pDaxOrDmv As String, Optional pReturnValueType As Integer = 0) As Object
      Throw New NotImplementedException
    End Function

#End Region

#Region "DatasourceObject extractors"

    Friend Overridable Function ExtractText(pObjectId As String) As String
      Throw New NotImplementedException
    End Function

#Region "Helpers"

    ''' <summary>
    ''' Turns each failure kind into a descriptive exception. Case Else covers any other value the
    ''' Byte-backed enum could hold.
    ''' </summary>
    Protected Function GetExtractorTypeInformation(pObjectId As String, pExtractedType As Type, pRequiredBaseType As Type) As ExtractorTypeInformation
      Dim lResult = QueryExtractorTypeInformation(pObjectId, pExtractedType, pRequiredBaseType)

      Select Case lResult.ResultType

        Case ExtractorTypeQueryResultType.Success
          Return lResult.TypeInformation

        Case ExtractorTypeQueryResultType.ObjectNotFound
          Throw New Exception("The object '" & pObjectId & "' could not be found in datasource '" & Datasource.Name & ". This could have occurred due to an outdated cache or when the object type is not supported.")

        Case ExtractorTypeQueryResultType.FacilityNotFound
          Throw New Exception("The object '" & pObjectId & "' does not provide a visualization extraction facility for type '" & pExtractedType.Name & "'. This could have occurred due to an outdated cache.")

        Case ExtractorTypeQueryResultType.ExtractorNotFound
          Throw New Exception("A datasource visualization extractor could not be found. This could have occurred due to an outdated cache or a corrupt datasource object type configuration in the repository.")

        Case Else
          Throw New Exception("An exception occurred when querying an extractor type.")

      End Select
    End Function

    ''' <summary>
    ''' The lookup runs in order and returns at the first step that fails. First it finds the object
    ''' by id in the cache. Next it gets the object type's facility for the extracted type. Last it
    ''' looks for a loaded type whose simple name equals ExtractorTypeName and that can be assigned
    ''' to pRequiredBaseType.
    ''' </summary>
    Friend Function QueryExtractorTypeInformation(pObjectId As String, pExtractedType As Type, pRequiredBaseType As Type) As ExtractorTypeQueryResult
      Dim lDatasourceObject As Persistency.Entities.DatasourceObject = Nothing
      Dim lExtractionFacility As Persistency.Entities.DatasourceObjectTypeExtractionFacility = Nothing

      lDatasourceObject = DatasourceCache.GetDatasourceObjectByObjectId(pObjectId)
      If lDatasourceObject Is Nothing Then Return New ExtractorTypeQueryResult(ExtractorTypeQueryResultType.ObjectNotFound)

      lExtractionFacility = lDatasourceObject.Type.GetExtractionFacility(pExtractedType)
      If lExtractionFacility Is Nothing Then Return New ExtractorTypeQueryResult(ExtractorTypeQueryResultType.FacilityNotFound)

      ' The types are rescanned on every call. Because only Name is compared, namespaces are
      ' ignored, and the first type that GetTypes yields and that passes the base-type check is
      ' the one used.
      For Each lRelevantType As Type In System.Reflection.Assembly.GetExecutingAssembly().GetTypes
        If lRelevantType.Name = lExtractionFacility.ExtractorTypeName AndAlso pRequiredBaseType.IsAssignableFrom(lRelevantType) Then Return New ExtractorTypeQueryResult(New ExtractorTypeInformation(lRelevantType, lExtractionFacility.GetExtractorSettingsAsNamedValueCollection))
      Next

      Return New ExtractorTypeQueryResult(ExtractorTypeQueryResultType.ExtractorNotFound)
    End Function

    ''' <summary>
    ''' Uses the same lookup as GetExtractorTypeInformation but reports failure as False instead of
    ''' throwing. The Has…Extractor probes differ only in the extracted type and required base class
    ''' they pass.
    ''' </summary>
    Friend Function HasGraphicExtractor(pObjectId As String) As Boolean
      If QueryExtractorTypeInformation(pObjectId, GetType(Graphic), GetType(DatasourceObjectGraphicExtractor)).ResultType = ExtractorTypeQueryResultType.Success Then
        Return True
      Else
        Return False
      End If
    End Function

    Friend Function HasDataTableExtractor(pObjectId As String) As Boolean
      If QueryExtractorTypeInformation(pObjectId, GetType(DataTable), GetType(DatasourceObjectDataTableExtractor)).ResultType = ExtractorTypeQueryResultType.Success Then
        Return True
      Else
        Return False
      End If
    End Function

#End Region

#End Region

#Region "Datasource state"

    ''' <summary>
    ''' The snapshot holds only the fields that are filtered right now, each mapped to its native
    ''' filtered values. Unfiltered fields are left out, and RestoreDatasourceState relies on that
    ''' when it decides which filters to clear.
    ''' </summary>
    Protected Function CreateDatasourceState() As Execution.DatasourceState
      Dim lResult As New Execution.DatasourceState

      For Each lFieldName As String In GetFilteredFieldNames()
        lResult.ValuesByFieldName.Add(lFieldName, GetNativeFieldValues(lFieldName, DatasourceFieldValueSelector.Filtered))
      Next

      Return lResult
    End Function

#Region "State stack"

    ''' <summary>
    ''' The stack records the order in which states were saved, and the dictionary holds each
    ''' snapshot by id. The id at the top of the stack marks the current state.
    ''' </summary>
    Private ReadOnly Property DatasourceStateIds As New Stack(Of String)
    Private ReadOnly Property DatasourceStatesById As New Dictionary(Of String, Execution.DatasourceState)

#Region "Getters"

    ''' <summary>
    ''' An empty stack falls back to InitialDatasourceState, which stays Nothing unless a subclass
    ''' assigns it.
    ''' </summary>
    Protected Function GetDatasourceState() As Execution.DatasourceState
      If DatasourceStateIds.Count = 0 Then
        Return InitialDatasourceState
      Else
        Return DatasourceStatesById.Item(DatasourceStateIds.Peek)
      End If
    End Function

#End Region

#Region "Action"

    Friend Sub SaveDatasourceState(pId As String)
      ' Dictionary.Add throws on a duplicate id before Push runs, so a rejected save leaves the
      ' stack and dictionary unchanged.
      DatasourceStatesById.Add(pId, CreateDatasourceState)
      DatasourceStateIds.Push(pId)
    End Sub

    ''' <summary>
    ''' A known id is reapplied and then removed. Pop drops the most recent id, which matches pId
    ''' when states are restored in reverse order of saving.
    ''' </summary>
    Friend Sub RestoreDatasourceState(pId As String)
      Dim lState As Execution.DatasourceState

      If DatasourceStatesById.ContainsKey(pId) Then
        lState = DatasourceStatesById.Item(pId)
        RestoreDatasourceState(lState)
        DatasourceStatesById.Remove(pId)
        DatasourceStateIds.Pop()
      Else
        ' An unknown id resets to the initial state and leaves the stack untouched.
        RestoreDatasourceState(InitialDatasourceState)
      End If
    End Sub

    ''' <summary>
    ''' Brings the live filters in line with pState while changing as little as possible. First it
    ''' clears filters on fields the snapshot does not contain. Then it marks a snapshot field as
    ''' conflicting when its current native values differ from the saved ones. Only the conflicting
    ''' fields are unfiltered and filtered again, and after that the variable values are written
    ''' back.
    ''' </summary>
    Private Sub RestoreDatasourceState(pState As Execution.DatasourceState)
      Dim lNativeFieldValues As Collections.ObjectList = Nothing
      Dim lConflictingFieldNames As New List(Of String)

      With pState

        For Each lFilteredFieldName As String In GetFilteredFieldNames()
          If Not .ValuesByFieldName.ContainsKey(lFilteredFieldName) Then RemoveFieldFilter(lFilteredFieldName)
        Next

        For Each lEntry In .ValuesByFieldName
          lNativeFieldValues = GetNativeFieldValues(lEntry.Key, DatasourceFieldValueSelector.Filtered)
          ' A field matches when the counts are equal and every current value is in the saved
          ' list. For example, saved {A,B} and current {A,C} have equal counts, but C is missing
          ' from the saved list, so the field conflicts. Saved {A} and current {} differ in count
          ' and also conflict.
          If lNativeFieldValues.Count = lEntry.Value.Count Then
            For Each lNativeFieldValue In lNativeFieldValues
              If Not lEntry.Value.Contains(lNativeFieldValue) Then
                lConflictingFieldNames.Add(lEntry.Key)
                Exit For
              End If
            Next
          Else
            lConflictingFieldNames.Add(lEntry.Key)
          End If
        Next

        ' Every conflicting filter is removed before any of them is reapplied, so each
        ' reapplication starts from an unfiltered field.
        For Each lAbsentFieldName As String In lConflictingFieldNames
          RemoveFieldFilter(lAbsentFieldName)
        Next

        For Each lPresentFieldName As String In lConflictingFieldNames
          FilterFieldToNativeValues(lPresentFieldName, .ValuesByFieldName.Item(lPresentFieldName))
        Next

        ' The variable values come from pState itself, not from the live datasource.
        For Each lVariableValue In pState.GetOriginalVariableValues
          SetVariableValue(lVariableValue.Key, lVariableValue.Value)
        Next

      End With
    End Sub

#End Region

#End Region

#End Region

#Region "Query"

    ''' <summary>
    ''' The query defaults throw an exception naming the runtime connector type, so unsupported
    ''' operations fail with a readable message.
    ''' </summary>
    Friend Overridable Function ExecuteSqlQuery(pSql As String) As Data.DataTable
      Throw New Exception("Datasources of type '" & Me.GetType.Name & "' do not support SQL queries.")
    End Function

    Friend Overridable Function ExecuteDaxOrDmvQuery(pDaxOrDmv As String) As Data.DataTable
      Throw New Exception("Datasources of type '" & Me.GetType.Name & "' do not support DAX/DMV queries.")
    End Function

    Friend Overridable Function GetVisitorUrl(pObjectId As String, pApplyCurrentFilters As Boolean) As String
      Throw New Exception("Datasources of type '" & Me.GetType.Name & "' do not support visitor URLs.")
    End Function

#End Region

#Region "Truth queries"

    Friend Function HasIdentity(pIdentity As Persistency.Entities.UserIdentity) As Boolean
      ' Two Nothing identities count as equal and exactly one Nothing counts as unequal. Otherwise
      ' the Id values decide.
      If pIdentity Is Nothing AndAlso Identity Is Nothing Then Return True
      If pIdentity Is Nothing AndAlso Identity IsNot Nothing Then Return False
      If pIdentity IsNot Nothing AndAlso Identity Is Nothing Then Return False

      If Identity.Id = pIdentity.Id Then Return True
      Return False
    End Function

#End Region

    ''' <summary>
    ''' Serves as the fallback state for GetDatasourceState and for restoring an unknown id; it is
    ''' Nothing until a subclass sets it.
    ''' </summary>
    Protected Property InitialDatasourceState As Execution.DatasourceState = Nothing

    Friend ReadOnly Property Datasource As Persistency.Entities.Datasource = Nothing
    Friend ReadOnly Property DatasourceCache As Persistency.Entities.DatasourceCache = Nothing
    Friend ReadOnly Property Identity As Persistency.Entities.UserIdentity = Nothing

#Region "Constructors"

    ''' <summary>
    ''' The cache is fetched once here and kept for the connector's lifetime. pDatasource must not
    ''' be Nothing, because GetOrCreateCache is called on it.
    ''' </summary>
    Friend Sub New(pDatasource As Persistency.Entities.Datasource, pIdentity As Persistency.Entities.UserIdentity)
      Datasource = pDatasource
      DatasourceCache = pDatasource.GetOrCreateCache
      Identity = pIdentity
    End Sub

#End Region

#End Region

#End Region

#Region "IDisposable implementation"

    ''' <summary>
    ''' Because the method is Private, it can be reached only through IDisposable, such as from a
    ''' Using block. It hands all cleanup to the subclass's CloseConnection.
    ''' </summary>
    Private Overloads Sub Dispose() Implements IDisposable.Dispose
      CloseConnection()
    End Sub

#End Region

  End Class
End Namespace
