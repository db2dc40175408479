' Adapts a single Qlik Sense app, reached through a QsApp object, to the generic datasource
' connector. Field filters, variables, bookmarks, expressions, object listing and object states
' are forwarded to that app, and text, graphic and data-table extraction to extractor types
' resolved per object. The constructor stores the app, activates the datasource's default theme,
' and then captures the initial datasource state; the theme fixes the theme id added to
' single-object URLs and the font exposed as CurrentThemeFont. Filters set through FilterField and
' FilterFieldToNativeValues are locked via a nested lock manager, and ExtractGraphic lifts those
' locks for the extraction and restores them afterwards, counting nested calls. Shared helpers
' turn Qlik duals (a number plus its display text) into typed values by matching the text against
' generated number and date format strings, and translate Qlik colors and format strings into
' their .NET forms.
Imports System.Threading
Imports System.Collections.ObjectModel
Imports System.Drawing

Imports System.Reflection
Imports System.Globalization

Imports System.Net.Http
Imports System.Net.Http.Headers

Imports QuabeTor.Server.Collections
Imports QuabeTor.Server.Connectors.QlikSense.Model
Imports QuabeTor.Server.Compilers.ExpressionCompilerTypeProvider
Imports QuabeTor.Server.Connectors.QlikSense.Extractors
Imports QuabeTor.Server.Connectors.QlikSense.Rpc
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.FeatureFlags
Imports QuabeTor.Server.Json
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Web

Namespace Connectors.QlikSense
  Friend Class QsAppConnector
    Inherits DatasourceConnector
    ''' <summary>
    ''' Backing store for CurrentThemeFont; it stays empty only until the constructor's
    ''' ActivateTheme call replaces it with the theme font or "QlikView Sans".
    ''' </summary>
    Private m_CurrentThemeFont As String = String.Empty

#Region "Properties"

    ''' <summary>
    ''' One shared writer for all connector instances; it records duplicate object identifiers in
    ''' GetObjects, failed title lookups, and each attempt of ExtractGraphic.
    ''' </summary>
    Private Shared ReadOnly Property LogWriter As Logging.RawLogWriter = New Logging.RawLogWriter("QsAppConnector")
    ''' <summary>
    ''' Set once by the constructor through its backing field and used by nearly every member;
    ''' CloseConnection disposes it, so members that reach the app cannot be used after the
    ''' connection is closed.
    ''' </summary>
    Private ReadOnly Property App As QsApp = Nothing
    ''' <summary>
    ''' Holds the id exactly as passed to ActivateTheme, so an empty id stays empty here even though
    ''' the "sense" theme is read for the font; GetSingleObjectUrl appends a theme parameter only
    ''' when this is non-empty.
    ''' </summary>
    Private Property CurrentThemeId As String = String.Empty
    ''' <summary>
    ''' Only ActivateTheme writes this value: the first family of the theme's fontFamily list, or
    ''' "QlikView Sans" when no family could be read.
    ''' </summary>
    Friend Property CurrentThemeFont As String
      Get
        Return Me.m_CurrentThemeFont
      End Get
      Private Set(value As String)
        Me.m_CurrentThemeFont = value
      End Set
    End Property

    ''' <summary>
    ''' Created per connector with a reference back to it, so locks are tracked per app; every lock
    ''' set by FilterField or FilterFieldToNativeValues goes through this manager.
    ''' </summary>
    Private ReadOnly Property FieldLockManager As QsFieldLockManager = New QsFieldLockManager(Me)
    ''' <summary>
    ''' Exposes the app's own browser; ReadServerThemeContent loads theme files through the same
    ''' instance.
    ''' </summary>
    Friend ReadOnly Property WebBrowser As WebBrowser
      Get
        Return Me.App.WebBrowser
      End Get
    End Property

#Region "Temporary code to dodge lifetime limit - Look for 'arqasdgf876f264b56' to find code fragments"

    ''' <summary>
    ''' Starts at construction and is reset after each reconnect, so ConsiderReconnect measures the
    ''' time since the last connection rather than since creation.
    ''' </summary>
    Private Property StartOfLifetimeUtc As DateTime = DateTime.UtcNow

#End Region

#End Region

    ''' <summary>
    ''' App must be assigned before ActivateTheme, because reading a server theme goes through
    ''' App.WebBrowser, and the datasource must cast to QlikSenseAppDatasource to supply the default
    ''' theme id. The initial datasource state is captured last, after the theme is active.
    ''' </summary>
    Friend Sub New(pDatasource As Datasource, pApp As QsApp, pIdentity As UserIdentity)
      MyBase.New(pDatasource, pIdentity)

      Me._App = pApp
      Me.ActivateTheme(pDatasource.CastAs(Of QlikSenseAppDatasource).DefaultThemeId)
      Me.InitialDatasourceState = Me.CreateDatasourceState()
    End Sub
    ''' <summary>
    ''' Disposing the app is the only cleanup this connector performs.
    ''' </summary>
    Friend Overrides Sub CloseConnection()
      Me.App.Dispose()
    End Sub

    ''' <summary>
    ''' Does nothing unless the feature flag enables automatic reconnects. Otherwise it compares the
    ''' minutes since the last (re)connection with the configured interval: with an interval of 30,
    ''' a call 31 minutes after the start re-establishes the RPC connection and restarts the clock,
    ''' while a call after 20 minutes does nothing. The check happens only when this method is
    ''' called.
    ''' </summary>
    Friend Overrides Sub ConsiderReconnect()
#Region "Code to dodge lifetime limit - Look for 'arqasdgf876f264b56' to find code fragments"

      Dim lCurrentTimeUtc As DateTime = DateTime.UtcNow
      Dim lLifetimeMinutes As Double

      If (FeatureFlagService.Instance.EnableAutomaticQlikSenseReconnects = True) Then
        lLifetimeMinutes = DateTime.UtcNow.Subtract(Me.StartOfLifetimeUtc).TotalMinutes
        If (lLifetimeMinutes >= FeatureFlagService.Instance.AutomaticQlikSenseReconnectIntervalMinutes) Then
          Me.App.ReEstablishRpcConnection(Nothing)
          Me.StartOfLifetimeUtc = DateTime.UtcNow
        End If
      End If

#End Region
    End Sub

    Friend Overrides Sub Save()
      Me.App.Save()
    End Sub

    Friend Overrides Sub SaveToFile(pFilePath As String)
      Throw New NotImplementedException()
    End Sub
    Friend Overrides Sub SaveReducedAs(pFilePath As String)
      Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' Returns the app's reload result unchanged.
    ''' </summary>
    Friend Overrides Function Reload() As Boolean
      Return Me.App.Reload()
    End Function

#Region "Fields"

#Region "Field Retrieval"

    Friend Overrides Function GetFieldNames() As IEnumerable(Of String)
      Return Me.App.GetFieldNames()
    End Function

    ''' <summary>
    ''' Returns each field value as a typed .NET value. ConvertFromQlikSenseValue gets no suggested
    ''' format strings, so only the generated number formats and the fixed date formats are tried,
    ''' and values whose text fits neither come back as strings. The cache only ever holds text
    ''' outcomes, so it spares repeating the full format search for number/text pairs that already
    ''' failed once in this call.
    ''' </summary>
    Friend Overrides Function GetFieldValues(pName As String, pSelector As DatasourceFieldValueSelector) As ObjectList
      Dim lValues As New ObjectList()
      Dim lDefaultNumberFormattingInfo As NumberFormattingInfo = Nothing
      Dim lSuggestedFormatStrings As New List(Of String)
      Dim lResultCache As New ConversionResultCache()

      ' Computed once per call because each separator lookup lists the app's variables and may
      ' evaluate an expression.
      lDefaultNumberFormattingInfo = Me.GetDefaultNumberFormattingInfo()
      For Each lQsFieldValue In Me.App.GetFieldValues(pName, pSelector)
        ' The null flag is passed as False, so the null branch of the conversion is never taken
        ' here.
        lValues.Add(ConvertFromQlikSenseValue(False, lQsFieldValue.Value.Number, lQsFieldValue.Value.Text, lDefaultNumberFormattingInfo, lSuggestedFormatStrings, lResultCache).Value)
      Next

      Return lValues
    End Function
    ''' <summary>
    ''' Unlike GetFieldValues, no format matching happens: numeric duals yield their Double and all
    ''' others their text, which are exactly the two types FilterFieldToNativeValues accepts back.
    ''' </summary>
    Protected Overrides Function GetNativeFieldValues(pName As String, pSelector As DatasourceFieldValueSelector) As ObjectList
      Dim lValues As New ObjectList()

      For Each lFieldValue In Me.App.GetFieldValues(pName, pSelector)
        If (lFieldValue.Value.IsNumeric = True) Then
          lValues.Add(lFieldValue.Value.Number)
        Else
          lValues.Add(lFieldValue.Value.Text)
        End If
      Next

      Return lValues
    End Function

    ''' <summary>
    ''' Called before filter changes on a single field, so a field with the always-one-selected
    ''' option fails early with a message that names the action that lifts the restriction.
    ''' </summary>
    Private Sub CheckFieldFilterRestrictions(pName As String)
      If (Me.App.GetFieldAlwaysOneSelectedValue(pName) = True) Then
        Throw New Exception("The field '" & pName & "' of datasource '" & Me.Datasource.Name & "' has the option 'Always One Selected Value' enabled. Mail & Deploy cannot perform filter operations on such a field; you can use a 'Remove Datasource Field Filter Restrictions Action' to remove the restriction.")
      End If
    End Sub
    ''' <summary>
    ''' The name "*" clears the option on every field where it is set, skipping fields whose lookup
    ''' raises CreateEngineObjectException. Any other name clears the option on that field directly,
    ''' without reading it first.
    ''' </summary>
    Friend Overrides Sub RemoveFieldFilterRestrictions(pName As String)
      Dim lAlwaysOneSelectedValues As Boolean = False

      If (pName = "*") Then
        For Each lFieldName In Me.GetFieldNames()
          lAlwaysOneSelectedValues = False
          Try
            lAlwaysOneSelectedValues = Me.App.GetFieldAlwaysOneSelectedValue(lFieldName)
          Catch lEx As CreateEngineObjectException
            ' This may happen in a mashup based app if a field listed within the data is not found within the app.
            Continue For
          End Try
          If (lAlwaysOneSelectedValues = True) Then Me.App.SetFieldAlwaysOneSelectedValue(lFieldName, False)
        Next
      Else
        Me.App.SetFieldAlwaysOneSelectedValue(pName, False)
      End If
    End Sub
    ''' <summary>
    ''' Order matters: the restriction check comes first, then the existing filter is removed (which
    ''' also unlocks the field) so the new selection starts from nothing. Match filters send each
    ''' value's string in a separate call; otherwise all values are converted to duals and sent in
    ''' one call, and a Nothing or unsupported value throws before anything is sent.
    ''' </summary>
    Friend Overrides Sub FilterField(pName As String, pValues As ObjectList, pPerformMatchFilter As Boolean, pInvert As Boolean)
      Dim lValues As ObjectList = Nothing
      Dim lOtherValues As ObjectList = Nothing
      Dim lNewValues As ObjectList = Nothing

      Me.CheckFieldFilterRestrictions(pName)

      Me.RemoveFieldFilter(pName)

      If (pPerformMatchFilter) Then
        For Each lValue In pValues
          Me.App.FilterField(pName, lValue.ToString())
        Next
      Else
        Me.App.FilterField(pName, ConvertToDuals(pValues).ToArray())
      End If

      ' Inversion selects the complement. If all values are {A, B, C} and the engine reports {B}
      ' as selected, the filter is cleared, all values are read, and FilterField is called again
      ' with {A, C}, non-inverted and non-match, which also locks the field. If every value was
      ' selected, the complement is empty and the field is left unfiltered and unlocked.
      If (pInvert = True) Then
        lNewValues = New ObjectList()
        lOtherValues = Me.GetFieldValues(pName, DatasourceFieldValueSelector.AllSelectedValues)
        Me.RemoveFieldFilter(pName)
        lValues = Me.GetFieldValues(pName, DatasourceFieldValueSelector.AllValues)

        ' Both lists hold values converted by GetFieldValues, so Contains compares like with like,
        ' and the resulting Double, DateTime or String entries are all accepted by ConvertToDual
        ' in the recursive call.
        For Each lValue In lValues
          If (lOtherValues.Contains(lValue) = False) Then lNewValues.Add(lValue)
        Next

        If (lNewValues.Count = 0) Then
          Me.RemoveFieldFilter(pName)
        Else
          Me.FilterField(pName, lNewValues, False, False)
        End If
      Else
        ' A normal filter is locked so it persists; the inverted path gets its lock from the
        ' recursive call instead.
        Me.FieldLockManager.LockField(pName)
      End If
    End Sub
    ''' <summary>
    ''' This alternate-state overload sends the duals directly: no restriction check, no prior
    ''' clearing and no lock.
    ''' </summary>
    Friend Overrides Sub FilterField(pName As String, pAlternateStateName As String, pValues As ObjectList)
      Me.App.FilterField(pName, pAlternateStateName, ConvertToDuals(pValues).ToArray())
    End Sub
    ''' <summary>
    ''' Round-trips values from GetNativeFieldValues: the field is unlocked, the values are sent as
    ''' duals and the field is locked again. Only exact Double and String types are accepted, so an
    ''' Integer or a DateTime throws; a Double becomes a dual with empty text and a String a dual
    ''' with a NaN number. No restriction check or prior clearing happens here.
    ''' </summary>
    Protected Overrides Sub FilterFieldToNativeValues(pName As String, pValues As ObjectList)
      Dim lDuals As New List(Of QsDual)
      Dim lValueType As Type = Nothing

      Me.FieldLockManager.UnlockField(pName)

      For Each lValue In pValues
        lValueType = lValue.GetType
        If (lValueType = GetType(Double)) Then
          lDuals.Add(New QsDual(DirectCast(lValue, Double), String.Empty))
        ElseIf (lValueType = GetType(String)) Then
          lDuals.Add(New QsDual(Double.NaN, DirectCast(lValue, String)))
        Else
          Throw New Exception("The value '" & lValue.ToString & "' is of type '" & lValue.GetType.Name & "' which is not a native data type for Qlik Sense apps.")
        End If
      Next

      Me.App.FilterField(pName, lDuals.ToArray)
      Me.FieldLockManager.LockField(pName)
    End Sub
    ''' <summary>
    ''' The field is unlocked, and dropped from the lock manager's list, before its selections are
    ''' cleared. While field locks are temporarily lifted, UnlockField throws, so this method fails
    ''' during that time.
    ''' </summary>
    Friend Overrides Sub RemoveFieldFilter(pName As String)
      Me.CheckFieldFilterRestrictions(pName)

      Me.FieldLockManager.UnlockField(pName)
      Me.App.RemoveFieldFilters(pName)
    End Sub
    Friend Overrides Sub RemoveAllFieldFilters()
      Me.App.RemoveFieldFilters()
    End Sub
    Friend Overrides Function GetFilteredFieldNames() As IEnumerable(Of String)
      Return Me.App.GetFilteredFieldNames()
    End Function

#End Region

#End Region

#Region "Objects"
    ''' <summary>
    ''' Produces one flat list: first every sheet whose type the configuration recognises, with no
    ''' parent, then every master object and sheet object, each tagged with its parent. Types come
    ''' from QlikSenseConfiguration.FindObjectType, and objects for which it returns Nothing are
    ''' left out. Each object is fetched from the app once for its type and, when its type has a
    ''' title, once more by GetObjectTitle.
    ''' </summary>
    Friend Overrides Function GetObjects() As IEnumerable(Of DatasourceObject)
      Dim lNewObject As DatasourceObject = Nothing
      Dim lObjects As New List(Of DatasourceObject)
      Dim lFoundObjectType As QlikSenseDatasourceObjectType = Nothing
      Dim lQlikSenseConfiguration As QlikSenseConfiguration = Nothing
      Dim lQsSheets As New List(Of QsSheet)
      Dim lQsObjectIdentifiers As New List(Of QsGenericObjectIdentifier)
      Dim lParentContainer As Object = Nothing
      ' Maps each identifier to its parent: the marker string "master_visualizations_folder" for
      ' master objects or the owning QsSheet. Dictionary.Add throws on a key already present; that
      ' exception is logged and the first parent stays.
      Dim lQsObjectIdentifierParentContainers As New Dictionary(Of QsGenericObjectIdentifier, Object)
      Dim lObjectIdentifierCollection As QsGenericObjectIdentifierCollection = Nothing
      Dim lObjectIdentifiersBySheet As KeyValuePair(Of QsSheet, IEnumerable(Of QsGenericObjectIdentifier)) = Nothing

      ' Read once per call and used for every type lookup below.
      lQlikSenseConfiguration = QlikSenseConfiguration.Read()

      lObjectIdentifierCollection = Me.App.GetAllGenericObjectIdentifiers()

      For Each lQsGenericObjectIdentifier In lObjectIdentifierCollection.MasterObjectIdentifiers
        lQsObjectIdentifiers.Add(lQsGenericObjectIdentifier)
        Try
          lQsObjectIdentifierParentContainers.Add(lQsGenericObjectIdentifier, "master_visualizations_folder")
        Catch lEx As Exception
          Me.LogWriter.WriteException(New Exception("The master visualizations folder object ID '" & lQsGenericObjectIdentifier.Id & "' was found twice. One of the duplicate instances will be removed prior to further processing.", lEx), String.Empty)
        End Try
      Next

      ' Each entry pairs a sheet with the identifiers of the objects on it; the sheet itself is
      ' kept for the sheet pass below.
      For Each lObjectIdentifiersBySheet In lObjectIdentifierCollection.ObjectIdentifiersBySheet
        lQsSheets.Add(lObjectIdentifiersBySheet.Key)

        For Each lQsGenericObjectIdentifierBySheet In lObjectIdentifiersBySheet.Value
          lQsObjectIdentifiers.Add(lQsGenericObjectIdentifierBySheet)
          Try
            lQsObjectIdentifierParentContainers.Add(lQsGenericObjectIdentifierBySheet, lObjectIdentifiersBySheet.Key)
          Catch lEx As Exception
            Me.LogWriter.WriteException(New Exception("The sheet object ID '" & lQsGenericObjectIdentifierBySheet.Id & "' was found twice. One of the duplicate instances will be removed prior to further processing.", lEx), String.Empty)
          End Try
        Next
      Next

      lObjectIdentifierCollection = Nothing

      ' Sheets become objects of container type Sheet with no parent container.
      For Each lQsSheet In lQsSheets
        lFoundObjectType = lQlikSenseConfiguration.FindObjectType(lQsSheet)
        If (lFoundObjectType IsNot Nothing) Then
          lNewObject = New DatasourceObject()
          lNewObject.ObjectId = lQsSheet.Id
          lNewObject.Name = lQsSheet.Title
          lNewObject.Type = lFoundObjectType.GetCopy
          lNewObject.ContainerType = DatasourceObject.DatasourceObjectContainerType.Sheet
          lNewObject.ParentContainerType = DatasourceObject.DatasourceObjectParentContainerType.None
          lNewObject.ParentContainerName = String.Empty
          lNewObject.ParentContainerId = String.Empty
          lObjects.Add(lNewObject)
        End If
      Next

      For Each lQsGenericObjectIdentifier In lQsObjectIdentifiers
        lFoundObjectType = lQlikSenseConfiguration.FindObjectType(Me.GetGenericObject(lQsGenericObjectIdentifier.Id))
        If (lFoundObjectType IsNot Nothing) Then
          lNewObject = New DatasourceObject()
          With lNewObject
            .ObjectId = lQsGenericObjectIdentifier.Id
            ' The title is looked up only for types with the HasTitle feature; GetObjectTitle
            ' returns an empty string on failure instead of throwing, so one bad object does not
            ' abort the listing.
            .Name = If(lFoundObjectType.SupportsFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasTitle) = True, Me.GetObjectTitle(lQsGenericObjectIdentifier.Id), String.Empty)
            .Type = lFoundObjectType.GetCopy

            ' The parent is either the master-folder marker string or a QsSheet; master objects
            ' are listed under a custom folder named "Master Visualizations".
            lParentContainer = lQsObjectIdentifierParentContainers(lQsGenericObjectIdentifier)
            If (TypeOf (lParentContainer) Is String) Then
              If (CStr(lParentContainer) = "master_visualizations_folder") Then
                .ContainerType = DatasourceObject.DatasourceObjectContainerType.None
                .ParentContainerType = DatasourceObject.DatasourceObjectParentContainerType.CustomFolder
                .ParentContainerName = "Master Visualizations"
                .ParentContainerId = "master_visualizations_folder"
              End If
            End If

            If (TypeOf (lParentContainer) Is QsSheet) Then
              .ContainerType = DatasourceObject.DatasourceObjectContainerType.None
              .ParentContainerType = DatasourceObject.DatasourceObjectParentContainerType.Sheet
              .ParentContainerName = DirectCast(lParentContainer, QsSheet).Title
              .ParentContainerId = DirectCast(lParentContainer, QsSheet).Id
            End If
          End With

          lObjects.Add(lNewObject)
        End If
      Next

      ' Wrapped read-only so callers cannot alter the list.
      Return New ReadOnlyCollection(Of DatasourceObject)(lObjects)
    End Function
    Friend Function GetGenericObject(pId As String) As IQsGenericObject
      Return Me.App.GetGenericObject(pId)
    End Function

    Friend Function GetGenericObject(Of T As IQsGenericObject)(pId As String) As T
      Return Me.App.GetGenericObject(Of T)(pId)
    End Function
    ''' <summary>
    ''' Only sheets and visualizations have titles here; any other object type yields an empty
    ''' string. Failures other than a thread abort are logged and also give an empty string.
    ''' </summary>
    Friend Overrides Function GetObjectTitle(pObjectId As String) As String
      Dim lObject As IQsGenericObject = Nothing

      Try
        lObject = Me.GetGenericObject(pObjectId)
        If (TypeOf (lObject) Is QsSheet) Then Return DirectCast(lObject, QsSheet).Title
        If (TypeOf (lObject) Is QsVisualization) Then Return DirectCast(lObject, QsVisualization).Title
      Catch lEx As Exception When TypeOf lEx IsNot ThreadAbortException
        Me.LogWriter.WriteException(New Exception("The title for object ID '" & pObjectId & "' lead to an exception.", lEx), String.Empty)
        Return String.Empty
      End Try

      Return String.Empty
    End Function
    ''' <summary>
    ''' The theme parameter is joined with "&amp;", so it extends the query of the app's
    ''' visualization URL; with theme id "t1" the URL ends in "&amp;theme=t1". When the active theme
    ''' id is empty, the URL is returned unchanged.
    ''' </summary>
    Friend Function GetSingleObjectUrl(pObjectId As String) As String
      Dim lSingleObjectUrl As String = String.Empty

      lSingleObjectUrl = Me.App.GetVisualizationUrl(pObjectId)

      If (Me.CurrentThemeId <> String.Empty) Then
        lSingleObjectUrl = lSingleObjectUrl & "&theme=" & Me.CurrentThemeId
      End If

      Return lSingleObjectUrl
    End Function

    ''' <summary>
    ''' Returns columns × rows of the visualization's hypercube, or 0 for objects that are not
    ''' visualizations. A single-row cube is checked cell by cell: data cells (type Data or
    ''' DataLeftHeader, with a dimension, neither null nor empty) are counted, and if none qualify
    ''' and nulls are excluded, 0 is returned. For a 1×3 cube whose cells are all null that gives 0,
    ''' or 3 when pIncludeNullValues is True; cubes with more rows always give the product.
    ''' </summary>
    Friend Overrides Function GetObjectDataCellCount(pObjectId As String, pIncludeNullValues As Boolean) As Integer
      Dim lNonNullCellValueCount As Integer = 0
      Dim lObject As IQsGenericObject = Nothing
      Dim lHyperCube As QsHyperCube = Nothing
      Dim lDataTable As QsDataTable = Nothing

      lObject = Me.GetGenericObject(pObjectId)
      If (TypeOf (lObject) IsNot QsVisualization) Then Return 0

      lHyperCube = DirectCast(lObject, QsVisualization).HyperCube

      If (lHyperCube.Size.Rows = 1) Then
        lDataTable = lHyperCube.BuildDataTable()
        For Each lDataTableRow In lDataTable.Rows
          For Each lCell In lDataTableRow.Cells
            If (lCell.IsNull = False) AndAlso (lCell.IsEmpty = False) AndAlso (lCell.Dimension IsNot Nothing) Then
              If (lCell.Type = QsDataTableCellType.DataLeftHeader) OrElse (lCell.Type = QsDataTableCellType.Data) Then
                lNonNullCellValueCount += 1
              End If
            End If
          Next
        Next
        lDataTable = Nothing

        If (lNonNullCellValueCount = 0) AndAlso (pIncludeNullValues = False) Then Return 0
      End If

      Return lHyperCube.Size.Columns * lHyperCube.Size.Rows
    End Function

#End Region

#Region "Object States"

    ''' <summary>
    ''' Expects {"Items": [{"ObjectId": ..., "Patches": [{"qOp", "qPath", "qValue"}]}]}. Items
    ''' without patches are skipped and patch operations other than add, replace and remove are
    ''' ignored; each object's patches are applied as soft patches in one call.
    ''' </summary>
    Friend Overrides Sub SetObjectStates(pStates As JsonObject)
      Dim lPatches As New List(Of QsNxPatch)

      For Each lItem In pStates.GetArray("Items", Nothing).Cast(Of JsonNode)
        If (lItem.GetArray("Patches", Nothing).Count = 0) Then Continue For

        ' The list is reused across items; ToArray below copies it, so clearing it here cannot
        ' affect patches already applied.
        lPatches.Clear()
        For Each lPatch In lItem.GetArray("Patches", Nothing).Cast(Of JsonNode)
          Select Case lPatch.GetString("qOp", "")
            Case "add"
              lPatches.Add(QsNxPatch.FromAdd(lPatch.GetString("qPath", ""), lPatch.GetString("qValue", "")))

            Case "replace"
              lPatches.Add(QsNxPatch.FromReplace(lPatch.GetString("qPath", ""), lPatch.GetString("qValue", "")))

            Case "remove"
              lPatches.Add(QsNxPatch.FromRemove(lPatch.GetString("qPath", "")))
          End Select
        Next

        Me.GetGenericObject(lItem.GetString("ObjectId", "")).ApplySoftPatches(lPatches.ToArray())
      Next
    End Sub

#End Region

#Region "Object Actions"

    ''' <summary>
    ''' The object must be a visualization; the specifications go unchanged to its hypercube.
    ''' </summary>
    Friend Overrides Sub SortObject(pObjectId As String, pSpecifications As Object())
      Me.GetGenericObject(Of QsVisualization)(pObjectId).HyperCube.Sort(pSpecifications)
    End Sub

    Friend Overrides Sub ClickButton(pObjectId As String)
      Throw New NotImplementedException()
    End Sub

#End Region

#Region "Reports"

    ''' <summary>
    ''' No reports are offered for this datasource type, so an empty array is returned.
    ''' </summary>
    Friend Overrides Function GetReports() As IEnumerable(Of DatasourceReport)
      Return {}
    End Function

    Friend Overrides Function CreateReport(pReportId As String, pFileType As Io.FileType) As Byte()
      Throw New NotImplementedException()
    End Function

#End Region

#Region "Style"
    ''' <summary>
    ''' The raw id is stored for URLs, while an empty id falls back to "sense" for reading. The
    ''' content is cut to the span from the first "{" to the last "}", so
    ''' "&lt;pre&gt;{…}&lt;/pre&gt;" becomes "{…}". The font defaults to "QlikView Sans" and is
    ''' replaced by the first entry of fontFamily, untrimmed: "Arial, sans-serif" gives "Arial",
    ''' while a missing or empty fontFamily keeps the default. Unparseable content also keeps the
    ''' default; thread aborts are rethrown.
    ''' </summary>
    Friend Overrides Sub ActivateTheme(pThemeId As String)
      Dim lThemeId As String = String.Empty
      Dim lThemeContent As String = String.Empty
      Dim lThemeFont As String = String.Empty

      Me.CurrentThemeId = pThemeId
      lThemeId = pThemeId

      If (lThemeId = String.Empty) Then
        lThemeId = "sense"
      End If

      lThemeContent = Me.ReadThemeContent(lThemeId)
      If (lThemeContent.Contains("{") = True) Then lThemeContent = lThemeContent.Substring(lThemeContent.IndexOf("{"))
      If (lThemeContent.Contains("}") = True) Then lThemeContent = lThemeContent.Substring(0, lThemeContent.LastIndexOf("}") + 1)

      Me.CurrentThemeFont = "QlikView Sans"

      Try
        lThemeFont = JsonObject.FromJsonString(lThemeContent).GetString("fontFamily", "").Split(","c).First
        If (lThemeFont <> String.Empty) Then Me.CurrentThemeFont = lThemeFont
      Catch lEx As ThreadAbortException
        Throw
      Catch lEx As Exception
      End Try
    End Sub
    ''' <summary>
    ''' Chooses the reader by the exact runtime type of the datasource (GetType equality, so derived
    ''' types match no case) and returns an empty string for any other type or when the reader
    ''' throws; thread aborts are rethrown.
    ''' </summary>
    Private Function ReadThemeContent(pThemeId As String) As String
      Try
        Select Case Me.Datasource.GetType
          Case GetType(QlikSenseDesktopAppDatasource)
            Return ReadDesktopThemeContent(pThemeId)

          Case GetType(QlikSenseServerAppDatasource)
            Return ReadServerThemeContent(pThemeId)

          Case GetType(QlikSenseSaasAppDatasource)
            Return ReadSaasThemeContent(pThemeId)
        End Select
      Catch lEx As ThreadAbortException
        Throw

      Catch lEx As Exception
      End Try

      Return String.Empty
    End Function

    ''' <summary>
    ''' Looks in two places. First the list of built-in default themes is fetched from a fixed CDN
    ''' address; if the id is one of them, that theme's file is downloaded from the same CDN.
    ''' Otherwise the tenant's theme list under the datasource URL is read, mapping each id to its
    ''' qextFilename, and the file is fetched from
    ''' &lt;themes&gt;/&lt;qextFilename&gt;/file/theme.json; an id absent from that list gives an
    ''' empty string. Every call blocks on its task.
    ''' </summary>
    Private Function ReadSaasThemeContent(pThemeId As String) As String
      Dim lThemesUrl As String = String.Empty
      Dim lHttpClient As HttpClient = Nothing
      Dim lHttpResponseMessage As HttpResponseMessage = Nothing
      Dim lHttpStringContentTask As Task(Of String) = Nothing
      Dim lQlikSenseSaasAppDatasource As Persistency.Entities.QlikSenseSaasAppDatasource = Nothing
      Dim lDefaultThemes As New Dictionary(Of String, String)
      Dim lStrippedShortThemes As New Dictionary(Of String, String)
      Dim lCoreThemes As New Dictionary(Of String, String)
      Dim lJsonObject As JsonObject = Nothing

      lQlikSenseSaasAppDatasource = Me.Datasource

      ' Retrieve default themes
      lHttpClient = New HttpClient()
      ' The header is set once on the client so every request below carries the API key; the
      ' Finally disposes the client on every path, including the early returns.
      lHttpClient.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", lQlikSenseSaasAppDatasource.ApiKey)
      Try

      lHttpResponseMessage = lHttpClient.GetAsync("https://cdn.qlikcloud.com/sense-client/7.853.0/assets/external/sense-themes-default/default-themes.json").Result
      lHttpStringContentTask = lHttpResponseMessage.Content.ReadAsStringAsync()
      lHttpStringContentTask.Wait()
      lJsonObject = JsonObject.FromJsonString(lHttpStringContentTask.Result)
      For Each lJsonNode In lJsonObject.GetArray("default", Nothing).Cast(Of JsonNode)
        ' Dictionary.Add throws on a repeated id; that exception leaves through the Finally, and
        ' ReadThemeContent turns it into an empty result.
        lDefaultThemes.Add(lJsonNode.GetString("id", ""), lJsonNode.GetString("name", "").Split("."c).Last)
      Next

      If (lDefaultThemes.ContainsKey(pThemeId) = True) Then
        lHttpResponseMessage = lHttpClient.GetAsync("https://cdn.qlikcloud.com/sense-client/7.853.0/assets/external/sense-themes-default/" & pThemeId & "/theme.json").Result
        lHttpStringContentTask = lHttpResponseMessage.Content.ReadAsStringAsync()
        lHttpStringContentTask.Wait()
        Return lHttpStringContentTask.Result
      End If

      ' A trailing slash is ensured, so a datasource URL with or without one yields the same
      ' "<url>/api/v1/themes" endpoint.
      lThemesUrl = lQlikSenseSaasAppDatasource.Url

      If (lThemesUrl.EndsWith("/") = False) Then
        lThemesUrl = lThemesUrl & "/"
      End If

      lThemesUrl = lThemesUrl & "api/v1/themes"

      lHttpResponseMessage = lHttpClient.GetAsync(lThemesUrl).Result
      lHttpStringContentTask = lHttpResponseMessage.Content.ReadAsStringAsync()
      lHttpStringContentTask.Wait()
      lJsonObject = JsonObject.FromJsonString(lHttpStringContentTask.Result)
      For Each lJsonNode In lJsonObject.GetArray("data", Nothing).Cast(Of JsonNode)
        ' Indexer assignment lets a later entry with the same id overwrite an earlier one instead
        ' of throwing.
        lStrippedShortThemes.Item(lJsonNode.GetString("id", "")) = lJsonNode.GetString("name", "")
        lCoreThemes.Item(lJsonNode.GetString("id", "")) = lJsonNode.GetString("qextFilename", "")
      Next

      If (lCoreThemes.ContainsKey(pThemeId) = False) Then
        Return String.Empty
      End If

      lHttpResponseMessage = lHttpClient.GetAsync(lThemesUrl & "/" & lCoreThemes.Item(pThemeId) & "/file/theme.json").Result
      lHttpStringContentTask = lHttpResponseMessage.Content.ReadAsStringAsync()
      lHttpStringContentTask.Wait()
      Return lHttpStringContentTask.Result
      Finally
        lHttpClient.Dispose()
      End Try
    End Function

    ''' <summary>
    ''' Builds "&lt;scheme&gt;://host:port", plus "/&lt;virtual proxy path&gt;" when one is set. It
    ''' first tries the custom theme under /extensions/&lt;id&gt;/theme.json through the app's web
    ''' browser. If no node's text starts with "{", or the parse fails, it falls back to the
    ''' built-in default themes path and returns that page's content unparsed, leaving the trimming
    ''' to ActivateTheme.
    ''' </summary>
    Private Function ReadServerThemeContent(pThemeId As String) As String
      Dim lSenseProtocolAndHost As String = String.Empty
      Dim lQlikSenseServerAppDatasource As Persistency.Entities.QlikSenseServerAppDatasource = Nothing

      lQlikSenseServerAppDatasource = Me.Datasource

      lSenseProtocolAndHost = WebSupporter.GetUriScheme(lQlikSenseServerAppDatasource.Protocol)
      lSenseProtocolAndHost = lSenseProtocolAndHost & "://" & lQlikSenseServerAppDatasource.Host
      lSenseProtocolAndHost = lSenseProtocolAndHost & ":" & lQlikSenseServerAppDatasource.Port.ToString
      If (lQlikSenseServerAppDatasource.VirtualProxyPath <> String.Empty) Then
        lSenseProtocolAndHost = lSenseProtocolAndHost & "/" & lQlikSenseServerAppDatasource.VirtualProxyPath
      End If

      Dim lThemeUrl = lSenseProtocolAndHost & "/extensions/" & pThemeId & "/theme.json"
      Dim lWebBrowserContentExtractionOptions As QuabeTor.Server.Web.WebBrowserContentExtractionOptions = New QuabeTor.Server.Web.WebBrowserContentExtractionOptions(lThemeUrl, 100, 100, 0, 1D, TimeSpan.FromMinutes(2), String.Empty, String.Empty)

      Dim lThemeContent As String = Me.App.WebBrowser.GetContent(lWebBrowserContentExtractionOptions, New ThemeExtractor(), Nothing).HtmlCode

      Dim lHtmlDocument As HtmlAgilityPack.HtmlDocument = Nothing
      Try
        lHtmlDocument = New HtmlAgilityPack.HtmlDocument()
        lHtmlDocument.LoadHtml(lThemeContent)

        ' Nodes are walked in document order starting with the document node itself, so when the
        ' whole page text is the JSON it is returned at once; otherwise the first element whose
        ' trimmed text starts with "{" wins.
        For Each lHtmlNode In lHtmlDocument.DocumentNode.DescendantsAndSelf()
          If (lHtmlNode.InnerText.Trim.StartsWith("{") = True) Then Return lHtmlNode.InnerText.Trim
        Next
      Catch lEx As ThreadAbortException
        Throw
      Catch lEx As Exception
      End Try

      Dim lThemeUrl2 = lSenseProtocolAndHost & "/resources/assets/external/sense-themes-default/" & pThemeId & "/theme.json"

      Return Me.App.WebBrowser.GetContent(New QuabeTor.Server.Web.WebBrowserContentExtractionOptions(lThemeUrl2, 100, 100, 0, 1D, TimeSpan.FromMinutes(2), String.Empty, String.Empty), New ThemeExtractor(), Nothing).HtmlCode
    End Function
    ''' <summary>
    ''' Reads a built-in default theme from the local desktop engine over plain HTTP. The response
    ''' body is returned as is; if it is not theme JSON, ActivateTheme's parse fails and the default
    ''' font stays.
    ''' </summary>
    Private Function ReadDesktopThemeContent(pThemeId As String) As String
      Dim lHttpResponseMessage As HttpResponseMessage = Nothing
      Dim lHttpStringContentTask As Task(Of String) = Nothing

      Using lHttpClient As New HttpClient()
        lHttpResponseMessage = lHttpClient.GetAsync("http://127.0.0.1:4848/resources/assets/external/sense-themes-default/" & pThemeId & "/theme.json").Result
        lHttpStringContentTask = lHttpResponseMessage.Content.ReadAsStringAsync()
        lHttpStringContentTask.Wait()
        Return lHttpStringContentTask.Result
      End Using
    End Function

#End Region

#Region "Variables"

    Friend Overrides Function GetVariableNames() As IEnumerable(Of String)
      Return Me.App.GetVariableNames()
    End Function
    ''' <summary>
    ''' A NaN number marks a text-only dual, so the text is returned; otherwise the number is
    ''' returned even if the dual also carries display text.
    ''' </summary>
    Friend Overrides Function GetVariableValue(pName As String) As Object
      Dim lValue As QsDual = Me.App.GetVariableValue(pName)

      If (Double.IsNaN(lValue.Number) = True) Then
        Return lValue.Text
      Else
        Return lValue.Number
      End If
    End Function
    ''' <summary>
    ''' The current value is read and registered with the datasource state before anything changes.
    ''' Nothing becomes a dual with a NaN number; the listed integral and floating types become
    ''' doubles; a DateTime becomes its OLE automation date (1 January 2020 gives 43831); a Dual
    ''' keeps both parts. Types are compared exactly, so others such as UInteger or Boolean throw.
    ''' </summary>
    Friend Overrides Sub SetVariableValue(pName As String, pValue As Object)
      Dim lType As Type = Nothing

      Me.GetDatasourceState().RegisterVariableValueChanged(pName, Me.GetVariableValue(pName))

      If (pValue Is Nothing) Then
        Me.App.SetVariableValue(pName, New QsDual(Double.NaN))

      Else
        lType = pValue.GetType

        If (lType Is GetType(String)) Then
          Me.App.SetVariableValue(pName, New QsDual(DirectCast(pValue, String)))
        ElseIf (lType Is GetType(Byte)) OrElse (lType Is GetType(Short)) OrElse (lType Is GetType(Integer)) OrElse (lType Is GetType(Long)) OrElse (lType Is GetType(Single)) OrElse (lType Is GetType(Double)) OrElse (lType Is GetType(Decimal)) Then
          Me.App.SetVariableValue(pName, New QsDual(Convert.ToDouble(pValue)))
        ElseIf (lType Is GetType(DateTime)) Then
          Me.App.SetVariableValue(pName, New QsDual(DirectCast(pValue, DateTime).ToOADate))
        ElseIf (lType Is GetType(Dual)) Then
          Me.App.SetVariableValue(pName, New QsDual(DirectCast(pValue, Dual).Number, DirectCast(pValue, Dual).Text))
        Else
          Throw New Exception("Unknown data type '" & pValue.GetType.ToString & "'!")
        End If
      End If
    End Sub
    Friend Overrides Sub SetVariableDefinition(pName As String, pDefinition As String)
      Me.App.SetVariableDefinition(pName, pDefinition)
    End Sub

#End Region

#Region "Bookmarks"

    ''' <summary>
    ''' Only titles are returned; ActivateBookmark passes such a name on to the app.
    ''' </summary>
    Friend Overrides Function GetBookmarkNames() As IEnumerable(Of String)
      Dim lNames As New List(Of String)
      For Each lBookmarkIdentifier In Me.App.GetBookmarkIdentifiers
        lNames.Add(lBookmarkIdentifier.Title)
      Next

      Return New ReadOnlyCollection(Of String)(lNames)
    End Function
    Friend Overrides Sub ActivateBookmark(pName As String)
      Me.App.ApplyBookmark(pName)
    End Sub

#End Region

#Region "Expressions"

    ''' <summary>
    ''' An "=" is prepended unless the code, ignoring leading blanks, already starts with one:
    ''' "sum(Sales)" becomes "=sum(Sales)", while " =1" is sent unchanged. Numeric duals return
    ''' their Double and others their text. The separator lookups, the dynamic culture and KeepAlive
    ''' all evaluate through here.
    ''' </summary>
    Friend Overrides Function EvaluateExpression(pCode As String) As Object
      Dim lResult As QsDual = Nothing

      lResult = Me.App.EvaluateExpression(If(pCode.TrimStart.StartsWith("="), pCode, "=" & pCode))

      If (lResult.IsNumeric = True) Then
        Return lResult.Number
      Else
        Return lResult.Text
      End If
    End Function

#End Region

#Region "Extractors"

    ''' <summary>
    ''' The extractor class is resolved per object by GetExtractorTypeInformation, given String as
    ''' result type and QlikSenseTextExtractor as base. It is created by reflection through a
    ''' non-public instance constructor taking (connector, datasource object, visualization,
    ''' settings), so any extractor type must offer exactly that signature or
    ''' Activator.CreateInstance throws.
    ''' </summary>
    Friend Overrides Function ExtractText(pObjectId As String) As String
      Dim lVisualization As QsVisualization = Nothing
      Dim lDatasourceObject As DatasourceObject = Nothing
      Dim lExtractorTypeInformation As ExtractorTypeInformation = Nothing
      Dim lExtractor As QlikSenseTextExtractor = Nothing

      lVisualization = Me.GetGenericObject(Of QsVisualization)(pObjectId)
      lDatasourceObject = DatasourceCache.GetRequiredDatasourceObjectByObjectId(pObjectId)
      lExtractorTypeInformation = Me.GetExtractorTypeInformation(pObjectId, GetType(String), GetType(QlikSenseTextExtractor))

      lExtractor = Activator.CreateInstance(lExtractorTypeInformation.Type, BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, New Object() {Me, lDatasourceObject, lVisualization, lExtractorTypeInformation.Settings}, Nothing)
      lExtractorTypeInformation = Nothing

      Return lExtractor.Extract().ToString
    End Function
    Friend Overrides Function ExtractTableDump(pObjectId As String, pFileType As Io.FileType) As Byte()
      Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Runs in a fixed order: log the start, lift all field locks, switch title visibility if
    ''' requested, copy the parameters and add the title mode, create the extractor, then call
    ''' Extract up to eight times. Title visibility is switched only for objects whose type has a
    ''' hideable title and that are not sheets; Show turns it on and any other mode except
    ''' KeepOriginal turns it off. The Finally restores the locks whether extraction succeeded or
    ''' not.
    ''' </summary>
    Friend Overrides Function ExtractGraphic(pObjectId As String, pIntendedWidth As Integer, pIntendedHeight As Integer, pZoomFactor As Decimal, pTitleExtractionMode As DatasourceObjectGraphicExtractor.DatasourceObjectTitleExtractionMode, pParameters As NamedValueCollection) As Graphic
      Dim lQsVisualization As QsVisualization = Nothing
      Dim lGraphic As Graphic = Nothing
      Dim lQlikSenseGraphicExtractor As QlikSenseGraphicExtractor = Nothing
      Dim lPreviousShowTiteState As Boolean = False
      Dim lTitleSwitched As Boolean = False
      Dim lDatasourceObject As DatasourceObject = Nothing
      Dim lNamedValueCollection As New NamedValueCollection()
      Dim lExtractorTypeInformation As ExtractorTypeInformation = Nothing

#Region "Temporary code to Remove Field Locks - Look for 'WJFSYDIWDFGH528364TGU' to find code fragments"

      Dim lTotalAttempts As Integer = 0
      Dim lMaxAttempts As Integer = 8
      Dim lStartUtc As DateTime = DateTime.Now

      Const TaskCategory As String = "QsAppConnector" 'This technically belongs under the common method but it would be extremely time-consuming to find out which method called it so we just add a class-specific tag.
      Const TaskName As String = "ExtractGraphic"
      Dim lAttemptDescription As String

      Logging.EnhancedTaskExecutionLogger.Instance.Write(String.Format("{0}.{1}", TaskCategory, TaskName), lStartUtc, Function() New With {.Stage = "Started", .ObjectId = pObjectId})

      ' Until RestoreTemporarilyRemovedFieldLocks runs, LockField and UnlockField throw, so
      ' FilterField and RemoveFieldFilter on this connector fail during the extraction. This call
      ' stands before the Try, so the Finally covers only what follows it.
      Me.FieldLockManager.TemporarilyRemoveFieldLocks()

      Try

#End Region

        lQsVisualization = Me.GetGenericObject(Of QsVisualization)(pObjectId)
        lDatasourceObject = DatasourceCache.GetRequiredDatasourceObjectByObjectId(pObjectId)

        If (pTitleExtractionMode <> DatasourceObjectGraphicExtractor.DatasourceObjectTitleExtractionMode.KeepOriginal) Then
          If (lDatasourceObject.Type.SupportsFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasHideableTitle) = True) Then
            If (lDatasourceObject.ContainerType <> DatasourceObject.DatasourceObjectContainerType.Sheet) Then
              lPreviousShowTiteState = lQsVisualization.ShowTitle
              lQsVisualization.ShowTitle = (pTitleExtractionMode = DatasourceObjectGraphicExtractor.DatasourceObjectTitleExtractionMode.Show)
              lTitleSwitched = True
            End If
          End If
        End If

        ' Copied so that the caller's collection is left without the added TitleExtractionMode
        ' entry.
        For Each lParameter In pParameters
          lNamedValueCollection.Add(New NamedValue(lParameter.Name, lParameter.Value))
        Next

        lNamedValueCollection.Add(New NamedValue("TitleExtractionMode", New ObjectList(pTitleExtractionMode)))

        lExtractorTypeInformation = Me.GetExtractorTypeInformation(pObjectId, GetType(Graphic), GetType(QlikSenseGraphicExtractor))

        ' Same reflection rule as in ExtractText, but the constructor takes (connector, datasource
        ' object, visualization, width, height, zoom, parameters, settings).
        lQlikSenseGraphicExtractor = Activator.CreateInstance(lExtractorTypeInformation.Type, BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, New Object() {Me, lDatasourceObject, lQsVisualization, pIntendedWidth, pIntendedHeight, pZoomFactor, lNamedValueCollection, lExtractorTypeInformation.Settings}, Nothing)
        lExtractorTypeInformation = Nothing

#Region "Temporary code to Remove Field Locks - Look for 'WJFSYDIWDFGH528364TGU' to find code fragments"

        lAttemptDescription = String.Format("{0}/{1}", lDatasourceObject.ParentContainerName, lDatasourceObject.ObjectId)

        ' Retries immediately, with no delay. lTotalAttempts counts failures, so the logged number
        ' is one higher: two failures and then a success log "Attempt 3 … succeeded". The eighth
        ' failure is rethrown; a thread abort is rethrown at once without being counted.
        While True

          Try
            LogWriter.WriteDebug(String.Format("Attempt {0} to extract {1} starting", lTotalAttempts + 1, lAttemptDescription))
            lGraphic = lQlikSenseGraphicExtractor.Extract()
            Exit While
          Catch pThreadAbortException As ThreadAbortException
            LogWriter.WriteDebug(String.Format("Attempt {0} to extract {1} failed with ThreadAbortException {2}", lTotalAttempts + 1, lAttemptDescription, pThreadAbortException.Message))
            Throw
          Catch pException As Exception
            LogWriter.WriteDebug(String.Format("Attempt {0} to extract {1} failed with {2}", lTotalAttempts + 1, lAttemptDescription, pException.Message))

            lTotalAttempts += 1
            If (lTotalAttempts >= lMaxAttempts) Then
              Throw
            End If
          End Try

        End While

        LogWriter.WriteDebug(String.Format("Attempt {0} to extract {1} succeeded", lTotalAttempts + 1, lAttemptDescription))

        Logging.EnhancedTaskExecutionLogger.Instance.Write(String.Format("{0}.{1}", TaskCategory, TaskName), lStartUtc, Function() New With {.Stage = "Completed", .Attempt = lTotalAttempts + 1, .ObjectId = pObjectId})

#End Region

        Return lGraphic
#Region "Temporary code to Remove Field Locks - Look for 'WJFSYDIWDFGH528364TGU' to find code fragments"

      Finally
        ' Only a title that was switched above is put back, also when the extraction failed.
        If lTitleSwitched Then lQsVisualization.ShowTitle = lPreviousShowTiteState
        ' Each lift is paired with one restore here, so nested extractions relock only when the
        ' outermost one finishes.
        Me.FieldLockManager.RestoreTemporarilyRemovedFieldLocks()
      End Try

#End Region
    End Function

    ''' <summary>
    ''' Same reflection rule, with a constructor taking (connector, datasource object,
    ''' visualization, parameters, settings), and pParameters is passed on even when Nothing.
    ''' Afterwards, on success or failure, every ConfigureHyperCubeRpcReconnectAction is removed
    ''' from the app's reconnect action manager, so none of them outlives this extraction.
    ''' </summary>
    Friend Overrides Function ExtractDataTable(pObjectId As String, Optional pParameters As NamedValueCollection = Nothing) As DataTable
      Dim lQsVisualization As QsVisualization = Nothing
      Dim lQlikSenseDataTableExtractor As QlikSenseDataTableExtractor = Nothing
      Dim lExtractorTypeInformation As ExtractorTypeInformation = Nothing

      lQsVisualization = Me.GetGenericObject(Of QsVisualization)(pObjectId)

      lExtractorTypeInformation = Me.GetExtractorTypeInformation(pObjectId, GetType(DataTable), GetType(QlikSenseDataTableExtractor))

      lQlikSenseDataTableExtractor = Activator.CreateInstance(lExtractorTypeInformation.Type, BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, New Object() {Me, DatasourceCache.GetRequiredDatasourceObjectByObjectId(pObjectId), lQsVisualization, pParameters, lExtractorTypeInformation.Settings}, Nothing)
      lExtractorTypeInformation = Nothing

      Try
        Return lQlikSenseDataTableExtractor.Extract()
      Finally
        Me.App.RpcReconnectActionManager.RemoveActions(Of ConfigureHyperCubeRpcReconnectAction)()
      End Try
    End Function

#End Region

#Region "Shared utility functions"

    ''' <summary>
    ''' Immutable outcome of a conversion: the value (Nothing, String, Double or DateTime), the
    ''' detected data type, and the matching format string or an empty one.
    ''' </summary>
    Friend Class ConversionResult
      Friend ReadOnly Property Value As Object = Nothing
      Friend ReadOnly Property DataType As QsDataType = QsDataType.Unknown
      Friend ReadOnly Property GuessedFormatString As String = String.Empty

      Friend Sub New(pValue As Object, pDataType As QsDataType, pGuessedFormatString As String)
        Me._Value = pValue
        Me._DataType = pDataType
        Me._GuessedFormatString = pGuessedFormatString
      End Sub
    End Class
    ''' <summary>
    ''' Cell overload with one suggested format and no cache.
    ''' </summary>
    Friend Shared Function ConvertFromQlikSenseValue(pCell As QsNxCell, pNumberFormattingInfo As NumberFormattingInfo, pSuggestedFormatString As String) As ConversionResult
      Return ConvertFromQlikSenseValue(pCell.IsNull, pCell.Number, pCell.Text, pNumberFormattingInfo, {pSuggestedFormatString}, Nothing)
    End Function
    ''' <summary>
    ''' Table-cell overload with several suggested formats and no cache.
    ''' </summary>
    Friend Shared Function ConvertFromQlikSenseValue(pCell As QsDataTableCell, pNumberFormattingInfo As NumberFormattingInfo, pSuggestedFormatStrings As IEnumerable(Of String)) As ConversionResult
      Return ConvertFromQlikSenseValue(pCell.IsNull, pCell.Value.Number, pCell.Value.Text, pNumberFormattingInfo, pSuggestedFormatStrings, Nothing)
    End Function
    ''' <summary>
    ''' Tries, in order: null gives Nothing of type Unknown; numbers beyond the Decimal range keep
    ''' their raw text; a NaN number gives the text, with Nothing turned into an empty string; a
    ''' cached result is returned; each suggested format is tested as a number format, then as a
    ''' date format; then the number formats generated from the text; then the fixed date formats.
    ''' Anything left is text, and only this last outcome is cached. pSuggestedFormatStrings must
    ''' not be Nothing; an empty one skips the suggestion step.
    ''' </summary>
    Friend Shared Function ConvertFromQlikSenseValue(pIsNull As Boolean, pNumber As Double, pText As String, pNumberFormattingInfo As NumberFormattingInfo, pSuggestedFormatStrings As IEnumerable(Of String), pResultCache As ConversionResultCache) As ConversionResult
      Dim lText As String = String.Empty
      Dim lDateTime As DateTime = Nothing
      Dim lResult As ConversionResult = Nothing

      If (pIsNull = True) Then
        Return New ConversionResult(Nothing, QsDataType.Unknown, String.Empty)
      End If

      If Not Double.IsNaN(pNumber) Then
        ' Look for REALLY big numbers and treat them as text
        If (pNumber < Convert.ToDouble(Decimal.MinValue) OrElse pNumber > Convert.ToDouble(Decimal.MaxValue)) Then
          Return New ConversionResult(pText, QsDataType.Text, String.Empty)
        End If
      End If

      lText = If(pText Is Nothing, String.Empty, pText)

      If (Double.IsNaN(pNumber) = True) Then Return New ConversionResult(lText, QsDataType.Text, String.Empty)

      If (pResultCache IsNot Nothing) Then
        If (pResultCache.TryGetResult(pNumber, pText, lResult) = True) Then
          Return lResult
        End If
      End If

      ' If a any suggested format string matches the original input string, then that will be taken as 
      ' the format.
      If (pSuggestedFormatStrings.Count > 0) Then
        For Each lSuggestedFormatString In pSuggestedFormatStrings
          If (pNumberFormattingInfo.MatchesFormattedText(pNumber, lSuggestedFormatString, lText) = True) Then
            Return New ConversionResult(pNumber, QsDataType.Number, lSuggestedFormatString)
          End If
        Next

        ' Check the given format string for a date/time pattern match.
        If (DateTimeSupporter.IsValidOleDate(pNumber) = True) Then
          Try
            lDateTime = DateTime.FromOADate(pNumber)
            For Each lSuggestedFormatString In pSuggestedFormatStrings
              If (lDateTime.ToString(lSuggestedFormatString, TaskExecutionContext.ApplicableCulture) = lText) Then
                Return New ConversionResult(lDateTime, QsDataType.DateTime, lSuggestedFormatString)
              End If
            Next
          Catch lEx As System.FormatException
          End Try
        End If
      End If

      ' Find a format string that matches the original input string.
      For Each lFormatString In QsAppConnector.FormatStringProvider.GetApplicableNumberFormatStrings(lText)
        If (pNumberFormattingInfo.MatchesFormattedText(pNumber, lFormatString, lText) = True) Then
          Return New ConversionResult(pNumber, QsDataType.Number, lFormatString)
        End If
      Next

      ' Check the given format string for a date/time pattern match.
      If (DateTimeSupporter.IsValidOleDate(pNumber) = True) Then
        Try
          lDateTime = DateTime.FromOADate(pNumber)
          ' The comparison is exact string equality in the task's culture, so "1.1.2020" matches
          ' none of these patterns.
          For Each lFormatString In QsAppConnector.FormatStringProvider.DateTimeFormatStrings
            If (lDateTime.ToString(lFormatString, TaskExecutionContext.ApplicableCulture) = lText) Then
              Return New ConversionResult(lDateTime, QsDataType.DateTime, lFormatString)
            End If
          Next
        Catch lEx As System.FormatException
        End Try
      End If

      lResult = New ConversionResult(lText, QsDataType.Text, String.Empty)
      If (pResultCache IsNot Nothing) Then
        pResultCache.CacheResult(pNumber, pText, lResult)
      End If

      Return lResult
    End Function
    ''' <summary>
    ''' A String gives a text-only dual with a NaN number, a DateTime its OLE automation date, and
    ''' any numeric type a Double; Nothing and every other type throw. FilterField uses this for all
    ''' non-match filters.
    ''' </summary>
    Protected Shared Function ConvertToDual(pValue As Object) As QsDual
      Dim lType As Type = Nothing

      If (pValue Is Nothing) Then Throw New Exception("The given value is null and cannot be converted into a dual.")

      lType = pValue.GetType()

      If (lType Is GetType(String)) Then
        Return New QsDual(Double.NaN, DirectCast(pValue, String))
      ElseIf (lType Is GetType(DateTime)) Then
        Return New QsDual(DirectCast(pValue, DateTime).ToOADate(), String.Empty)
      ElseIf (TypeSupporter.IsOfNumericType(pValue) = True) Then
        Return New QsDual(Convert.ToDouble(pValue), String.Empty)
      Else
        Throw New Exception("The type '" & pValue.GetType.Name & "' cannot be converted into a dual.")
      End If
    End Function
    ''' <summary>
    ''' Converts all values first, so one bad value throws before the app receives any.
    ''' </summary>
    Private Shared Function ConvertToDuals(pValues As IEnumerable) As IEnumerable(Of QsDual)
      Dim lDuals As New List(Of QsDual)

      For Each lValue In pValues
        lDuals.Add(ConvertToDual(lValue))
      Next

      Return New ReadOnlyCollection(Of QsDual)(lDuals)
    End Function

    ''' <summary>
    ''' Numeric duals are read as an ARGB integer (Convert.ToInt64 rounds the Double), text duals as
    ''' a color string.
    ''' </summary>
    Friend Shared Function ConvertToColor(pValue As QsDual) As Color
      If (pValue.IsNumeric = True) Then
        Return ConvertToColor(Convert.ToInt64(pValue.Number))
      Else
        Return ConvertToColor(pValue.Text)
      End If
    End Function
    ''' <summary>
    ''' The value is written as hex padded to eight digits; the two digits before the last six are
    ''' alpha and the last six are RGB. 4294901760 is "FFFF0000", giving alpha FF and "#FF0000", an
    ''' opaque red; 16711680 is "00FF0000", whose alpha 00 gives Color.Empty. Longer hex strings,
    ''' such as those from negative values, use only their last eight digits.
    ''' </summary>
    Friend Shared Function ConvertToColor(pValue As Long) As Color
      Dim lHex As String = String.Empty
      Dim lAlphaHex As String = String.Empty
      Dim lRgbHex As String = String.Empty
      Dim lRgb As Color = Nothing

      lHex = pValue.ToString("X").PadLeft(8, "0"c)
      lAlphaHex = lHex.Substring(lHex.Length - 8, 2)
      If (lAlphaHex = "00") Then
        Return Color.Empty
      Else
        lHex = lHex.Substring(lHex.Length - 6, 6)
        lRgbHex = "#" & lHex

        lRgb = ColorSupporter.FromCssColorValue(lRgbHex)
        Return Color.FromArgb(Integer.Parse(lAlphaHex, NumberStyles.HexNumber), lRgb.R, lRgb.G, lRgb.B)
      End If
    End Function
    ''' <summary>
    ''' Nothing, an empty string, "-", and "none" or "#none" in any case give Color.Empty; these
    ''' tests run before trimming. "argb(a,r,g,b)" is reordered to "rgba(r,g,b,a)", so
    ''' "argb(255,10,20,30)" becomes "rgba(10,20,30,255)" with the alpha passed on as given; every
    ''' other form goes straight to ColorSupporter.FromCssColorValue.
    ''' </summary>
    Friend Shared Function ConvertToColor(pValue As String) As Color
      Dim lColorValue As String = String.Empty
      Dim lMembers As String() = Nothing

      If (pValue Is Nothing OrElse pValue = String.Empty OrElse pValue.ToLower = "none" OrElse pValue = "-" OrElse pValue.ToLower = "#none") Then Return Color.Empty

      lColorValue = pValue.Trim()

      ' If the color value is rgb(...) or argb(...) then convert it to a CSS color value in the form rgba(...)
      If (lColorValue.ToLower.StartsWith("argb") = True) Then
        lColorValue = lColorValue.Substring(lColorValue.IndexOf("(") + 1)
        lColorValue = lColorValue.Substring(0, lColorValue.LastIndexOf(")"))
        lMembers = lColorValue.Split(","c)
        lColorValue = "rgba(" & lMembers(1) & "," & lMembers(2) & "," & lMembers(3) & "," & lMembers(0) & ")"
      End If

      Return ColorSupporter.FromCssColorValue(lColorValue)
    End Function

#Region "Default format and style"

    ''' <summary>
    ''' Numbers, dates and unknown values align right, text aligns left; any other enum value
    ''' throws.
    ''' </summary>
    Friend Shared Function GetDefaultHorizontalContentAlignment(pDataType As QsDataType) As HorizontalContentAlignment
      Select Case pDataType
        Case QsDataType.Number, QsDataType.DateTime
          Return HorizontalContentAlignment.Right

        Case QsDataType.Text
          Return HorizontalContentAlignment.Left

        Case QsDataType.Unknown
          Return HorizontalContentAlignment.Right
      End Select

      Throw New Exception("The default horizontal content alignment for Qlik Sense data type '" & pDataType.ToString & "' could not be found.")
    End Function
    ''' <summary>
    ''' No background gives black text; otherwise a luminance below 0.49 gives white text, and
    ''' anything else black.
    ''' </summary>
    Friend Shared Function GetDefaultTextColor(pBackgroundColor As Color) As Color
      If (pBackgroundColor.IsEmpty = True) Then Return Color.Black

      If (pBackgroundColor.GetLuminance < 0.49) Then
        Return Color.White
      Else
        Return Color.Black
      End If
    End Function
    ''' <summary>
    ''' Uses the static separators unless the datasource has a dynamic culture; in that case the
    ''' configured thousands and decimal separator expressions are evaluated in the app and passed
    ''' to the two-argument NumberFormattingInfo constructor.
    ''' </summary>
    Friend Function GetEffectiveNumberFormattingInfo() As NumberFormattingInfo
      Dim lQlikSenseAppDatasource As QlikSenseAppDatasource = Nothing

      lQlikSenseAppDatasource = Me.Datasource.CastAs(Of QlikSenseAppDatasource)
      If (lQlikSenseAppDatasource.HasDynamicCulture = False) Then
        Return Me.GetDefaultNumberFormattingInfo()
      Else
        Return New NumberFormattingInfo(Me.EvaluateExpression(lQlikSenseAppDatasource.DynamicThousandsSeparator).ToString(), Me.EvaluateExpression(lQlikSenseAppDatasource.DynamicDecimalSeparator).ToString())
      End If
    End Function
    ''' <summary>
    ''' Each of the four separators comes from the app variable of that name when it exists, else
    ''' "." for decimals and "," for thousands. Every lookup lists the app's variables again, so one
    ''' call costs four listings and up to four evaluations.
    ''' </summary>
    Friend Function GetDefaultNumberFormattingInfo() As NumberFormattingInfo
      Return New NumberFormattingInfo(Me.GetDefaultNumberThousandsSeparator(), Me.GetDefaultNumberDecimalSeparator(), Me.GetDefaultMoneyThousandsSeparator(), Me.GetDefaultMoneyDecimalSeparator())
    End Function
    Private Function GetDefaultNumberDecimalSeparator() As String
      If (Me.GetVariableNames.Contains("DecimalSep") = False) Then Return "."
      Return Me.EvaluateExpression("=DecimalSep").ToString()
    End Function
    Private Function GetDefaultNumberThousandsSeparator() As String
      If (Me.GetVariableNames.Contains("ThousandSep") = False) Then Return ","
      Return Me.EvaluateExpression("=ThousandSep").ToString()
    End Function
    Private Function GetDefaultMoneyDecimalSeparator() As String
      If (Me.GetVariableNames.Contains("MoneyDecimalSep") = False) Then Return "."
      Return Me.EvaluateExpression("=MoneyDecimalSep").ToString()
    End Function
    Private Function GetDefaultMoneyThousandsSeparator() As String
      If (Me.GetVariableNames.Contains("MoneyThousandSep") = False) Then Return ","
      Return Me.EvaluateExpression("=MoneyThousandSep").ToString()
    End Function

#End Region

    ''' <summary>
    ''' Rewrites a Qlik Sense format string for .NET: d and D swap, Y becomes y, T becomes t, h
    ''' becomes H unless the string contains tt or TT, the app's decimal separator becomes "." and
    ''' its thousands separator ",". With decimal "," and thousands ".", "#.##0,00" becomes
    ''' "#,##0.00"; "hh:mm TT" becomes "hh:mm tt", while "hh:mm" becomes "HH:mm".
    ''' </summary>
    Friend Shared Function ConvertFromSenseFormatString(pFormatString As String, pDecimalSeparator As String, pThousandsSeparator As String) As String
      Dim lQmvFormatString As String = String.Empty
      Dim lFormatStringBuilder As New System.Text.StringBuilder()
      Dim lImplicit12HourRepresentationsFound As Boolean = False
      Dim lIsLiteralText As Boolean = False

      lQmvFormatString = If(pFormatString Is Nothing, String.Empty, pFormatString)

      lImplicit12HourRepresentationsFound = lQmvFormatString.Contains("tt") OrElse lQmvFormatString.Contains("TT")

      With lFormatStringBuilder
        For Each lChar In lQmvFormatString
          ' "[" turns on literal mode and is not appended itself, because the Else branch skips
          ' every character while the mode is on; "]" ends it and is dropped too, so "0[ pcs]"
          ' becomes "0".
          If (lChar = "[") Then
            lIsLiteralText = True
          End If

          If (lChar = "]") Then
            lIsLiteralText = False
          Else
            If (lIsLiteralText = False) Then
              Select Case lChar
                ' ***********
                ' MODIFIERS *
                ' ***********
                Case "d"c
                  .Append("D")
                Case "D"c
                  .Append("d")
                Case "Y"c
                  .Append("y")
                Case "T"c
                  .Append("t")
                Case "h"c
                  .Append(If(lImplicit12HourRepresentationsFound, "h", "H"))

                ' These cases come after the letter cases, so a separator equal to one of those
                ' letters is handled as the letter.
                Case pDecimalSeparator
                  .Append(".")
                Case pThousandsSeparator
                  .Append(",")

                Case Else
                  .Append(lChar)
              End Select
            End If
          End If
        Next
      End With

      Return lFormatStringBuilder.ToString()
    End Function

#End Region

#Region "Visitor URLs"

    ''' <summary>
    ''' Only sheets are accepted. The sheet id fills %%SheetId%% in the app's visitor URL template,
    ''' then "/options/clearselections" and, for each filtered field, "/select/&lt;encoded field
    ''' name&gt;/&lt;values joined by ;&gt;" are appended to the path. A field Region with A and B
    ''' selected adds "/select/Region/A;B". The values are the converted ones from GetFieldValues,
    ''' written with ToString.
    ''' </summary>
    Friend Overrides Function GetVisitorUrl(pObjectId As String, pApplyCurrentFilters As Boolean) As String
      If (TypeOf (Me.GetGenericObject(pObjectId)) IsNot QsSheet) Then
        Throw New Exception("Visitor URLs for datasources of type '" & Me.GetType.Name & "' can only be created for sheets.")
      End If

      Dim lUriBuilder As New UriBuilder(Me.App.Settings.VisitorUrlTemplate.Replace("%%SheetId%%", pObjectId))
      With lUriBuilder
        .Path = .Path & "/options/clearselections"
      End With

      For Each lFieldName In Me.GetFilteredFieldNames()
        With lUriBuilder
          .Path = .Path & "/select/" & WebSupporter.EncodeUriComponent(lFieldName) & "/" & String.Join(Of Object)(";", Me.GetFieldValues(lFieldName, DatasourceFieldValueSelector.AllSelectedValues))
        End With
      Next

      Return lUriBuilder.ToString()
    End Function

#End Region

#Region "Keep Alive"

    ''' <summary>
    ''' Always True, so this connector always asks for keep-alive calls.
    ''' </summary>
    Friend Overrides Function RequiresKeepAlive() As Boolean
      Return True
    End Function
    ''' <summary>
    ''' A cheap expression whose evaluation makes a round trip to the engine; its result is
    ''' discarded.
    ''' </summary>
    Friend Overrides Sub KeepAlive()
      Me.EvaluateExpression("=year(today())")
    End Sub

#End Region

    ''' <summary>
    ''' Per-call memo used by GetFieldValues; keys combine the number's string form with the text,
    ''' so equal pairs share one result.
    ''' </summary>
    Friend Class ConversionResultCache
      Private ReadOnly Property ResultsByHash As Dictionary(Of String, ConversionResult) = New Dictionary(Of String, ConversionResult)()

      Friend Sub CacheResult(pNumber As Double, pText As String, pResult As ConversionResult)
        Me.ResultsByHash(Me.BuildHash(pNumber, pText)) = pResult
      End Sub
      Friend Function TryGetResult(pNumber As Double, pText As String, ByRef pResult As ConversionResult) As Boolean
        Return Me.ResultsByHash.TryGetValue(Me.BuildHash(pNumber, pText), pResult)
      End Function

      ''' <summary>
      ''' The fixed separator keeps number and text apart: 12 with "3" and 1 with "23" give
      ''' different keys. Storing and lookup both use the same ToString call, so they agree within
      ''' one call.
      ''' </summary>
      Private Function BuildHash(pNumber As Double, pText As String) As String
        Return pNumber.ToString() & "_ӿ☼ӿ_" & pText
      End Function
    End Class

    ''' <summary>
    ''' Supplies candidate format strings to ConvertFromQlikSenseValue: a large set of number
    ''' formats built once from templates, and a fixed list of date and time formats. Shared
    ''' property initializers run in text order before the shared constructor body, so the template
    ''' arrays exist when BuildNumberFormatStringTemplates runs.
    ''' </summary>
    Private Class FormatStringProvider
      Private Shared ReadOnly Property NumberFormatStringTemplates As List(Of String) = Nothing
      ''' <summary>
      ''' 44 templates, each a positive and a negative section that differ in where the minus sign
      ''' or parentheses go. "#" marks where the numeric pattern goes; the other two placeholder
      ''' characters are later replaced by the symbol and the unit found in the text, or removed
      ''' when none is found.
      ''' </summary>
      Private Shared ReadOnly Property NumberFormatStringRawTemplates As String() = {"␒␑#;-␒␑#", "␒␑#;␒-␑#", "␒␑#;␒␑-#", "␒␑#;␒␑#-", "␒␑#;(␒␑#)", "␒␑#;␒(␑#)", "␒␑#;␒␑(#)",
                                                                                     "␑␒#;-␑␒#", "␑␒#;␑-␒#", "␑␒#;␑␒-#", "␑␒#;␑␒#-", "␑␒#;(␑␒#)", "␑␒#;␑(␒#)", "␑␒#;␑␒(#)",
                                                                                     "#␑␒;-#␑␒", "#␑␒;#-␑␒", "#␑␒;#␑-␒", "#␑␒;#␑␒-", "#␑␒;(#␑␒)", "#␑␒;(#␑)␒", "#␑␒;(#)␑␒",
                                                                                     "#␒␑;-#␒␑", "#␒␑;#-␒␑", "#␒␑;#␒-␑", "#␒␑;#␒␑-", "#␒␑;(#␒␑)", "#␒␑;(#␒)␑", "#␒␑;(#)␒␑",
                                                                                     "␒#␑;-␒#␑", "␒#␑;␒-#␑", "␒#␑;␒#-␑", "␒#␑;␒#␑-", "␒#␑;(␒#␑)", "␒#␑;(␒#)␑", "␒#␑;␒(#)␑", "␒#␑;␒(#␑)",
                                                                                     "␑#␒;-␑#␒", "␑#␒;␑-␒#", "␑#␒;␑#-␒", "␑#␒;␑#␒-", "␑#␒;(␑#␒)", "␑#␒;(␑#)␒", "␑#␒;␑(#)␒", "␑#␒;␑(#␒)"}
      ''' <summary>
      ''' 17 integer-part patterns; BuildNumberFormatStringTemplates combines each with 0 to 16
      ''' decimals and every raw template.
      ''' </summary>
      Private Shared ReadOnly Property NumberFormatStringPreDecimalFormatTemplates As String() = {"#", "#,##0", "0", "00", "000", "0000", "00000", "000000", "0000000", "00000000", "000000000", "0000000000", "00000000000", "000000000000", "0000000000000", "00000000000000", "000000000000000"}
      ''' <summary>
      ''' Searched in array order, and the first entry found in the text wins, so earlier entries
      ''' take precedence over later ones.
      ''' </summary>
      Private Shared ReadOnly Property NumberFormatSymbols As String() = {">", "<", "▲", "▼", "▶", "◀", "◆", "△", "▽", "▷", "◁", "◇"}
      ''' <summary>
      ''' Same rule as for the symbols; units are searched before symbols.
      ''' </summary>
      Private Shared ReadOnly Property NumberFormatUnits As String() = {"%", "pp", "лв", "BGN", "CHF", "Kč", "CZK", "kr", "DKK", "€", "EUR", "£", "GBP", "kn", "HRK", "₾", "GEL", "ft", "HUF", "NOK", "zł", "PLN", "₽", "RUB", "lei", "RON", "SEK", "₺", "TRY", "₴", "UAH", "د.إ", "AED", "₪", "ILS", "Ksh", "KES", ".د.م", "MAD", "₦", "NGN", "\R", "ZAR", "R$", "BRL", "$", "CAD", "CLP", "COP", "MXN", "S/.", "PEN", "USD", "AUD", "৳", "BDT", "¥ /元", "CNY", "HK$", "元", "HKD", "Rp", "IDR", "₹", "INR", "¥", "JPY", "RM", "MYR", "NZD", "₱", "PHP", "Rs", "PKR", "SGD", "₩", "KRW", "LKR", "฿", "THB", "₫", "VND", "₿", "BTC", "XBT", "XRP", "ɱ", "XMR", "Ł", "LTC", "Ξ", "ETH"}
      Friend Shared ReadOnly Property DateTimeFormatStrings As String() = BuildDateTimeFormatStrings()

      Shared Sub New()
        NumberFormatStringTemplates = BuildNumberFormatStringTemplates()
      End Sub

      ''' <summary>
      ''' Yields 17 × 17 × 44 = 12716 strings. For "#,##0" with two decimals and the template
      ''' "#␑␒;-#␑␒" the result is "#,##0.00␑␒;-#,##0.00␑␒". Only the template's "#" is replaced, so
      ''' the "#" inside "#,##0" stays.
      ''' </summary>
      Private Shared Function BuildNumberFormatStringTemplates() As List(Of String)
        Dim lPreDecimalFormat As String = String.Empty
        Dim lFormatString As List(Of String) = New List(Of String)
        Dim i As Byte = Nothing

        For Each lPreDecimalFormatTemplate In NumberFormatStringPreDecimalFormatTemplates
          i = 0
          Do
            lPreDecimalFormat = lPreDecimalFormatTemplate & If(i = 0, String.Empty, ".") & New String("0"c, i)
            For Each lFormatStringTemplate In NumberFormatStringRawTemplates
              lFormatString.Add(lFormatStringTemplate.Replace("#", lPreDecimalFormat))
            Next
            i += 1
          Loop While i <= 16
        Next

        Return lFormatString
      End Function
      ''' <summary>
      ''' Day-month-year, ISO, US and dashed dates, each alone and with 24-hour or 12-hour times,
      ''' plus "MMM yyyy" and time-only patterns; they are tried in this order.
      ''' </summary>
      Private Shared Function BuildDateTimeFormatStrings() As String()
        Return {"dd.MM.yyyy", "dd.MM.yyyy HH:mm", "dd.MM.yyyy hh:mm t", "dd.MM.yyyy hh:mm tt", "dd.MM.yyyy HH:mm:ss", "dd.MM.yyyy hh:mm:ss t", "dd.MM.yyyy hh:mm:ss tt",
                "yyyy-MM-dd", "yyyy-MM-dd HH:mm", "yyyy-MM-dd hh:mm t", "yyyy-MM-dd hh:mm tt", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd hh:mm:ss t", "yyyy-MM-dd hh:mm:ss tt",
                "dd/MM/yyyy", "dd/MM/yyyy HH:mm", "dd/MM/yyyy hh:mm t", "dd/MM/yyyy hh:mm tt", "dd/MM/yyyy HH:mm:ss", "dd/MM/yyyy hh:mm:ss t", "dd/MM/yyyy hh:mm:ss tt",
                "MM/dd/yyyy", "MM/dd/yyyy HH:mm", "MM/dd/yyyy hh:mm t", "MM/dd/yyyy hh:mm tt", "MM/dd/yyyy HH:mm:ss", "MM/dd/yyyy hh:mm:ss t", "MM/dd/yyyy hh:mm:ss tt",
                "d-M-yyyy", "d-M-yyyy HH:mm", "d-M-yyyy hh:mm t", "d-M-yyyy hh:mm tt", "d-M-yyyy HH:mm:ss", "d-M-yyyy hh:mm:ss t", "d-M-yyyy hh:mm:ss tt",
                "dd-MM-yyyy", "dd-MM-yyyy HH:mm", "dd-MM-yyyy hh:mm t", "dd-MM-yyyy hh:mm tt", "dd-MM-yyyy HH:mm:ss", "dd-MM-yyyy hh:mm:ss t", "dd-MM-yyyy hh:mm:ss tt",
                "MMM yyyy", "HH:mm", "hh:mm t", "hh:mm tt", "HH:mm:ss", "HH:mm:ss t", "HH:mm:ss tt"}
      End Function

      ''' <summary>
      ''' For each candidate unit, the forms with a trailing space, a leading space and no space are
      ''' tried in that order, and the first one found in the text is taken and removed. Symbols are
      ''' then searched the same way on the reduced text, so at most one unit and one symbol are
      ''' found. Both are substituted into every template, with empty strings where nothing was
      ''' found: for "12.5 %" the unit is " %", there is no symbol, and "#␑␒;-#␑␒" with "0.0" yields
      ''' "0.0 %;-0.0 %". Empty slots make many templates identical, hence the set.
      ''' </summary>
      Friend Shared Function GetApplicableNumberFormatStrings(pText As String) As IEnumerable(Of String)
        Dim lAdjustedText As String = String.Empty
        Dim lUnit As String = String.Empty
        Dim lSymbol As String = String.Empty
        Dim lFormatString As String = String.Empty
        Dim lFormatStrings As New HashSet(Of String)

        lAdjustedText = pText

        For Each lUnitCandidate In QsAppConnector.FormatStringProvider.NumberFormatUnits
          For Each lUnitTest In {lUnitCandidate & " ", " " & lUnitCandidate, lUnitCandidate}
            If (lAdjustedText.Contains(lUnitTest) = True) Then
              lUnit = lUnitTest
              lAdjustedText = lAdjustedText.Replace(lUnitTest, String.Empty)
              Exit For
            End If
          Next

          If (lUnit <> String.Empty) Then Exit For
        Next

        For Each lSymbolCandidate In QsAppConnector.FormatStringProvider.NumberFormatSymbols
          For Each lSymbolTest In {lSymbolCandidate & " ", " " & lSymbolCandidate, lSymbolCandidate}
            If (lAdjustedText.Contains(lSymbolTest) = True) Then
              lSymbol = lSymbolTest
              lAdjustedText = lAdjustedText.Replace(lSymbolTest, String.Empty)
              Exit For
            End If
          Next

          If (lSymbol <> String.Empty) Then Exit For
        Next

        For Each lFormatString In FormatStringProvider.NumberFormatStringTemplates
          lFormatString = lFormatString.Replace("␒", lSymbol).Replace("␑", lUnit)
          If (lFormatStrings.Contains(lFormatString) = False) Then lFormatStrings.Add(lFormatString)
        Next

        Return lFormatStrings
      End Function
    End Class

    ''' <summary>
    ''' Tracks the fields locked through it so they can be lifted and restored as a group. A counter
    ''' supports nesting: the first TemporarilyRemoveFieldLocks unlocks all tracked fields and
    ''' remembers them, nested calls only raise the counter, and the restore that brings it back to
    ''' zero relocks them and forgets the list. While the counter is not zero, LockField and
    ''' UnlockField throw.
    ''' </summary>
    Friend Class QsFieldLockManager
      Private ReadOnly Property Connector As QsAppConnector = Nothing
      Private ReadOnly Property LockedFieldNames As List(Of String) = New List(Of String)
      Private ReadOnly Property TemporarilyUnlockedFieldNames As List(Of String) = New List(Of String)
      ''' <summary>
      ''' Any non-zero count counts as the mode, including a negative one left by a restore without
      ''' a matching remove.
      ''' </summary>
      Private ReadOnly Property IsInTemporarilyUnlockedMode As Boolean
        Get
          If (Me.TemporarilyUnlockedModeTokens = 0) Then
            Return False
          Else
            Return True
          End If
        End Get
      End Property
      Private Property TemporarilyUnlockedModeTokens As Integer = 0

      Friend Sub New(pConnector As QsAppConnector)
        Me._Connector = pConnector
      End Sub

      ''' <summary>
      ''' Locks the field in the app first, then records the name once; repeated locks add no
      ''' duplicate.
      ''' </summary>
      Friend Sub LockField(pName As String)
        If (Me.IsInTemporarilyUnlockedMode = True) Then Throw New Exception("Fields cannot be locked while in temporarily unlocked field mode.")

        Me.Connector.App.LockField(pName)
        If (Me.LockedFieldNames.Contains(pName) = False) Then Me.LockedFieldNames.Add(pName)
      End Sub
      ''' <summary>
      ''' Unlocks the field in the app even for names that were never recorded, then drops the name
      ''' if present.
      ''' </summary>
      Friend Sub UnlockField(pName As String)
        If (Me.IsInTemporarilyUnlockedMode = True) Then Throw New Exception("Fields cannot be unlocked while in temporarily unlocked field mode.")

        Me.Connector.App.UnlockField(pName)
        If (Me.LockedFieldNames.Contains(pName) = True) Then Me.LockedFieldNames.Remove(pName)
      End Sub

      ''' <summary>
      ''' The names are copied to a separate list first because UnlockField removes each one from
      ''' LockedFieldNames, which cannot change while being enumerated. The counter rises only after
      ''' the loop, because UnlockField throws once the mode is on. With A and B locked, the first
      ''' call unlocks both and sets the count to 1; a nested call only sets it to 2.
      ''' </summary>
      Friend Sub TemporarilyRemoveFieldLocks()
        If (Me.IsInTemporarilyUnlockedMode = False) Then
          Me.TemporarilyUnlockedFieldNames.AddRange(Me.LockedFieldNames)
          For Each lField In Me.TemporarilyUnlockedFieldNames
            Me.UnlockField(lField)
          Next
        End If

        Me.TemporarilyUnlockedModeTokens += 1
      End Sub
      ''' <summary>
      ''' The counter drops before the check, so the mode is off when LockField runs, and relocking
      ''' puts the names back into LockedFieldNames. Continuing the example, the first restore only
      ''' lowers the count to 1; the second lowers it to 0 and relocks A and B.
      ''' </summary>
      Friend Sub RestoreTemporarilyRemovedFieldLocks()
        Me.TemporarilyUnlockedModeTokens -= 1

        If (Me.IsInTemporarilyUnlockedMode = False) Then
          For Each lField In Me.TemporarilyUnlockedFieldNames
            Me.LockField(lField)
          Next

          Me.TemporarilyUnlockedFieldNames.Clear()
        End If
      End Sub
    End Class

    ''' <summary>
    ''' Only navigates the browser view to the options URL; reading the loaded page is left to the
    ''' base extractor, whose HtmlCode ReadServerThemeContent uses.
    ''' </summary>
    Private Class ThemeExtractor
      Inherits QuabeTor.Server.Web.WebBrowserContentExtractor

      Protected Overrides Sub ExtractContentInternally()
        View.LoadUrl(Options.Url)
      End Sub

    End Class

  End Class
End Namespace
