' Binds the server's generic datasource operations to one open Qlik Sense app. A factory opens the
' app and a companion web browser over one connection, and most overrides then delegate to that
' app object. Field filtering works together with a nested lock manager: fields are locked after a
' filter is applied, unlocked before they are changed or cleared, and temporarily unlocked as a
' group while a graphic is extracted. Values from the engine arrive as number/text pairs and are
' turned into .NET numbers, dates or text by matching their text against suggested and generated
' format strings; values sent to the engine are turned into duals. Theme activation reads a theme
' JSON from a source chosen by the datasource type to find the current font, and default number
' separators are read from app variables through expression evaluation.
Imports System.Collections.ObjectModel
Imports System.Drawing
Imports System.Net.Http
Imports System.Text
Imports QuabeTor.Server.Collections
Imports QuabeTor.Server.Compilers
Imports QuabeTor.Server.Connectors.QlikSense.Extractors
Imports QuabeTor.Server.Connectors.QlikSense.Model
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Json
Imports QuabeTor.Server.Logging
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Web

Namespace Connectors.QlikSense

  Friend Class QlikSenseAppConnector
    Inherits DatasourceConnector

    ''' <summary>
    ''' One shared log writer for all connector instances; GetObjectTitle writes its failures here
    ''' instead of letting them propagate.
    ''' </summary>
    Private Shared ReadOnly Property LogWriter As New RawLogWriter("QlikSenseAppConnector")

#Region "Properties"

    ''' <summary>
    ''' Backing field for CurrentThemeFont. ActivateTheme sets it to a fallback font before parsing
    ''' any theme, so it is never left holding an earlier theme's font after a failed parse.
    ''' </summary>
    Private m_CurrentThemeFont As String = String.Empty

    ''' <summary>
    ''' The open app, assigned once in the constructor and disposed in CloseConnection. Every engine
    ''' call in this class, including those made by the lock manager, goes through it.
    ''' </summary>
    Private ReadOnly Property App As QsApp = Nothing

    ''' <summary>
    ''' Holds the theme id exactly as passed to ActivateTheme, so an empty id stays empty here even
    ''' though "sense" is used to read content; GetSingleObjectUrl relies on this to omit the theme
    ''' parameter.
    ''' </summary>
    Private Property CurrentThemeId As String = String.Empty

    Friend Property CurrentThemeFont As String
      Get
        Return m_CurrentThemeFont
      End Get
      Private Set(value As String)
        m_CurrentThemeFont = value
      End Set
    End Property

    ''' <summary>
    ''' Created with this connector as owner; it calls back into App to lock and unlock fields and
    ''' remembers which names it locked.
    ''' </summary>
    Private ReadOnly Property FieldLockManager As New QlikSenseAppFieldLockManager(Me)

    ''' <summary>
    ''' Created from the same connection and id as the app; ReadServerThemeContent loads theme files
    ''' through it, and CloseConnection disposes it.
    ''' </summary>
    Friend ReadOnly Property WebBrowser As WebBrowser = Nothing

#End Region

#Region "Constructors/Factories"

    ''' <summary>
    ''' Private, so instances come only from FromDatasource, which has already opened the app and
    ''' the browser.
    ''' </summary>
    Private Sub New(
      pDatasource As Datasource,
      pApp As QsApp,
      pWebBrowser As WebBrowser
    )

      MyBase.New(pDatasource)

      _App = pApp
      _WebBrowser = pWebBrowser

      ' The datasource's default theme is activated before the initial state is captured, so the
      ' font and theme id are already set when InitialDatasourceState is created.
      Me.ActivateTheme(pDatasource.CastAs(Of QlikSenseAppDatasource)().DefaultThemeId)

      ' Set the initial datasource state right with the constructor.

      Me.InitialDatasourceState = Me.CreateDatasourceState()

    End Sub

    ''' <summary>
    ''' Opens the app named by the datasource's "AppId" property and creates the browser; both calls
    ''' receive the same generated id, "mdeploy_" plus a new GUID, so each connector gets a distinct
    ''' id.
    ''' </summary>
    Friend Shared Function FromDatasource(
      pDatasource As QlikSenseAppDatasource
    ) As QlikSenseAppConnector

      Dim lApp As QsApp = Nothing
      Dim lConnection As QsConnection = Nothing
      Dim lWebBrowserId As String = String.Empty

      lConnection = pDatasource.CreateQsConnection()

      lWebBrowserId = "mdeploy_" & Guid.NewGuid.ToString()

      lApp = lConnection.OpenApp(CStr(pDatasource.GetProperty("AppId").Value), lWebBrowserId)

      Return New QlikSenseAppConnector(pDatasource, lApp, lConnection.CreateWebBrowser(lWebBrowserId))

    End Function

#End Region

#Region "Methods"

#Region "IDisposable"

    ''' <summary>
    ''' Releases the app first and then the browser created with it in FromDatasource.
    ''' </summary>
    Friend Overrides Sub CloseConnection()
      Me.App.Dispose()
      Me.WebBrowser.Dispose()
    End Sub

#End Region

#Region "Save"

    Friend Overrides Sub Save()
      Me.App.Save()
    End Sub

    Friend Overrides Sub SaveToFile(
      pFilePath As String
    )

      Throw New NotImplementedException()

    End Sub

    Friend Overrides Sub SaveReducedAs(
      pFilePath As String
    )

      Throw New NotImplementedException()

    End Sub

#End Region

#Region "Reload"

    ''' <summary>
    ''' Returns the engine's reload result unchanged; no state of this connector is reset.
    ''' </summary>
    Friend Overrides Function Reload() As Boolean
      Return Me.App.Reload()
    End Function

#End Region

#Region "Fields"

    ''' <summary>
    ''' Lists field names in the order the app returns its definitions; the read-only wrapper keeps
    ''' callers from changing the list.
    ''' </summary>
    Friend Overrides Function GetFieldNames() As IEnumerable(Of String)

      Dim lFieldNames As List(Of String) = New List(Of String)()

      For Each lDefinition As QsFieldDefinition In Me.App.GetFieldDefinitions()
        lFieldNames.Add(lDefinition.Name)
      Next

      Return New ReadOnlyCollection(Of String)(lFieldNames)

    End Function

    ''' <summary>
    ''' Returns display values: each cell goes through ConvertFromQlikSenseValue with an empty
    ''' suggested format, so a number whose text matches a generated number format stays a number, a
    ''' date-like one becomes a Date, and anything else becomes its text. Null cells produce
    ''' Nothing, because the Unknown result carries no value. Separators come from the default
    ''' formatting info, not from any dynamic culture.
    ''' </summary>
    Friend Overrides Function GetFieldValues(
      pName As String,
      pSelector As DatasourceFieldValueSelector
    ) As ObjectList

      Dim lValues As ObjectList = New ObjectList()
      Dim lNumberFormattingInfo As NumberFormattingInfo = Nothing

      lNumberFormattingInfo = Me.GetDefaultNumberFormattingInfo()

      For Each lCell As QsNxCell In Me.GetFieldValueCells(pName, pSelector)
        ' Qlik Sense only knows a generic value type, so we have to convert the native values here and pass a suggested format string,
        ' which will be the default format string used for a column in a data table.
        lValues.Add(Me.ConvertFromQlikSenseValue(lCell, lNumberFormattingInfo, String.Empty).Value)
      Next

      Return lValues

    End Function

    ''' <summary>
    ''' Maps the connector's selector one to one onto the engine's selector. A value outside the
    ''' three known cases throws instead of falling back to All.
    ''' </summary>
    Private Function GetFieldValueCells(
      pName As String,
      pSelector As DatasourceFieldValueSelector
    ) As IEnumerable(Of QsNxCell)

      Dim lValueSelector As QsFieldValueSelector = QsFieldValueSelector.All

      Select Case pSelector
        Case DatasourceFieldValueSelector.All
          lValueSelector = QsFieldValueSelector.All
        Case DatasourceFieldValueSelector.Applicable
          lValueSelector = QsFieldValueSelector.Applicable
        Case DatasourceFieldValueSelector.Filtered
          lValueSelector = QsFieldValueSelector.Filtered
        Case Else
          Throw New Exception("The field value selector '" & pSelector.ToString() & "' is not supported.")
      End Select

      Return Me.App.GetFieldValues(pName, lValueSelector)

    End Function

    ''' <summary>
    ''' Returns values in the engine's own form so they can be passed back to
    ''' FilterFieldToNativeValues: numeric cells as Double, others as their text. Null cells are
    ''' skipped, so the list can be shorter than the number of cells.
    ''' </summary>
    Protected Overrides Function GetNativeFieldValues(
      pName As String,
      pSelector As DatasourceFieldValueSelector
    ) As ObjectList

      Dim lValues As ObjectList = New ObjectList()

      For Each lCell As QsNxCell In Me.GetFieldValueCells(pName, pSelector)

        If Not lCell.IsNull Then

          If lCell.IsNumeric Then
            lValues.Add(lCell.Number)
          Else
            lValues.Add(lCell.Text)
          End If

        End If

      Next

      Return lValues

    End Function

    ''' <summary>
    ''' Throws when the field has "Always One Selected Value" set, because no filter operation is
    ''' performed on such a field; RemoveFieldFilterRestrictions clears that flag.
    ''' </summary>
    Private Sub CheckFieldFilterRestrictions(
      pName As String
    )

      If Me.App.GetFieldAlwaysOneSelectedValue(pName) Then
        Throw New Exception("The field '" & pName & "' of datasource '" & Me.Datasource.Name & "' has the option 'Always One Selected Value' enabled. EvvaRex cannot perform filter operations on such a field; you can use a 'Remove Datasource Field Filter Restrictions Action' to remove the restriction.")
      End If

    End Sub

    ''' <summary>
    ''' Clears the engine flag, after which CheckFieldFilterRestrictions no longer throws for this
    ''' field.
    ''' </summary>
    Friend Overrides Sub RemoveFieldFilterRestrictions(
      pName As String
    )

      Me.App.SetFieldAlwaysOneSelectedValue(pName, False)

    End Sub

    ''' <summary>
    ''' Replaces the field's selection. In match mode each value's ToString text is sent in its own
    ''' FilterField call; otherwise all values are turned into duals and sent in one call. With
    ''' pInvert it selects, reads the filtered set, clears, reads the applicable set and reselects
    ''' the difference through a non-inverted recursive call, which does the locking. The
    ''' non-inverted path locks the field itself at the end.
    ''' </summary>
    Friend Overrides Sub FilterField(
      pName As String,
      pValues As ObjectList,
      pPerformMatchFilter As Boolean,
      pInvert As Boolean
    )

      Dim lApplicableValues As ObjectList = Nothing
      Dim lFilteredValues As ObjectList = Nothing
      Dim lNewValues As ObjectList = Nothing

      ' Runs before anything changes, so a restricted field keeps its current selection when this
      ' throws.
      Me.CheckFieldFilterRestrictions(pName)                                               ' We must enable the field before a filter operation can be performed!

      Me.RemoveFieldFilter(pName)                                                         ' Remove all previous field filters if there have been any.

      If pPerformMatchFilter Then
        For Each lValue As Object In pValues
          Me.App.FilterField(pName, lValue.ToString())
        Next
      Else
        ' ConvertToDuals converts the whole list first, so a value of an unsupported type throws
        ' before the engine is called.
        Me.App.FilterField(pName, ConvertToDuals(pValues).ToArray())
      End If

      ' Example: applicable values {A, B, C} and a filter on {B} give filtered {B}, so the field
      ' ends up selected to {A, C}.
      If pInvert Then

        lNewValues = New ObjectList()

        ' The filtered set must be read before RemoveFieldFilter, because after clearing there is
        ' no selection left to read.
        lFilteredValues = Me.GetFieldValues(pName, DatasourceFieldValueSelector.Filtered)

        Me.RemoveFieldFilter(pName)
        lApplicableValues = Me.GetFieldValues(pName, DatasourceFieldValueSelector.Applicable)

        For Each lValue As Object In lApplicableValues
          If Not lFilteredValues.Contains(lValue) Then
            lNewValues.Add(lValue)
          End If
        Next

        ' When every applicable value was part of the original filter there is nothing to select,
        ' so the field is left cleared and unlocked rather than being filtered to an empty list.
        If lNewValues.Count = 0 Then
          Me.RemoveFieldFilter(pName)
          Exit Sub
        End If

        Me.FilterField(pName, lNewValues, False, False)
      Else
        Me.FieldLockManager.LockField(pName)
      End If

    End Sub

    ''' <summary>
    ''' Restores a selection from values made by GetNativeFieldValues. Each Double becomes a dual
    ''' with empty text and each String becomes a dual with a NaN number. The field is unlocked
    ''' before the selection is changed and locked again afterwards, keeping the lock manager's list
    ''' accurate.
    ''' </summary>
    Protected Overrides Sub FilterFieldToNativeValues(
      pName As String,
      pValues As ObjectList
    )

      Dim lDuals As List(Of QsDual) = New List(Of QsDual)()

      Me.FieldLockManager.UnlockField(pName)

      For Each lValue As Object In pValues

        ' The match is on the exact runtime type, so Integer, Decimal or Date values throw here
        ' even though ConvertToDual accepts them.
        Select Case lValue.GetType()

          Case GetType(Double)
            lDuals.Add(New QsDual(CDbl(lValue), String.Empty))

          Case GetType(String)
            lDuals.Add(New QsDual(Double.NaN, CStr(lValue)))

          Case Else
            Throw New Exception("The value '" & lValue.ToString() & "' is of type '" & lValue.GetType().Name & "' which is not a native data type for Qlik Sense apps.")

        End Select

      Next

      Me.App.FilterField(pName, lDuals.ToArray())
      Me.FieldLockManager.LockField(pName)

    End Sub

    ''' <summary>
    ''' The order is restriction check, then unlock through the lock manager so its list drops the
    ''' field, then clear the engine selection.
    ''' </summary>
    Friend Overrides Sub RemoveFieldFilter(
      pName As String
    )

      Me.CheckFieldFilterRestrictions(pName)              ' We must enable the field before a filter operation can be performed!
      Me.FieldLockManager.UnlockField(pName)
      Me.App.ClearFieldFilters(pName)                     ' Remove all previous field filters if there have been any.

    End Sub

    Friend Overrides Sub RemoveAllFieldFilters()

      Me.App.ClearAllFieldFilters(True)

    End Sub

    Friend Overrides Function GetFilteredFieldNames() As IEnumerable(Of String)
      Return Me.App.GetFilteredFieldNames()
    End Function

#End Region

#Region "Objects"

    ''' <summary>
    ''' Builds the object list in two passes: first every sheet the configuration recognises, then
    ''' every master visualization and every sheet child it recognises. Objects for which
    ''' FindObjectType returns Nothing are left out. A dictionary keyed by identifier records each
    ''' object's parent, either the master-items marker string or the owning QsSheet.
    ''' </summary>
    Friend Overrides Function GetObjects() As IEnumerable(Of DatasourceObject)

      Dim lObject As DatasourceObject = Nothing
      Dim lObjects As List(Of DatasourceObject) = New List(Of DatasourceObject)()
      Dim lSelectedObjectType As QlikSenseDatasourceObjectType = Nothing
      Dim lObjectTypeConfiguration As QlikSenseConfiguration = Nothing
      Dim lSheets As List(Of QsSheet) = New List(Of QsSheet)()
      Dim lIdentifiers As List(Of QsGenericObjectIdentifier) = New List(Of QsGenericObjectIdentifier)()
      Dim lParentContainerType As Object = Nothing
      Dim lIdentifierParentContainers As Dictionary(Of QsGenericObjectIdentifier, Object) = New Dictionary(Of QsGenericObjectIdentifier, Object)()

      ' Read once per call and reused for every sheet and object lookup below.
      lObjectTypeConfiguration = QlikSenseConfiguration.Read()

      With Me.App.GetAllGenericObjectIdentifiers()

        For Each lIdentifier As QsGenericObjectIdentifier In .MasterObjectIdentifiers
          lIdentifiers.Add(lIdentifier)
          ' The marker string is the dictionary value that the second pass tests to recognise
          ' master visualizations, as opposed to sheet children.
          lIdentifierParentContainers.Add(lIdentifier, "master_visualizations_folder")
        Next

        For Each lItem As KeyValuePair(Of QsSheet, IEnumerable(Of QsGenericObjectIdentifier)) In .ObjectIdentifiersBySheet

          lSheets.Add(lItem.Key)

          For Each lIdentifier As QsGenericObjectIdentifier In lItem.Value
            lIdentifiers.Add(lIdentifier)
            lIdentifierParentContainers.Add(lIdentifier, lItem.Key)
          Next

        Next

      End With

      ' Sheets become objects of container type Sheet with no parent, so their parent fields are
      ' set to None and empty strings.
      For Each lSheet As QsSheet In lSheets

        lSelectedObjectType = lObjectTypeConfiguration.FindObjectType(lSheet)

        If lSelectedObjectType IsNot Nothing Then

          lObject = New DatasourceObject()

          lObject.ObjectId = lSheet.Id
          lObject.Name = lSheet.Title
          lObject.Type = lSelectedObjectType.GetCopy()
          lObject.ContainerType = DatasourceObject.DatasourceObjectContainerType.Sheet
          lObject.ParentContainerType = DatasourceObject.DatasourceObjectParentContainerType.None
          lObject.ParentContainerName = String.Empty
          lObject.ParentContainerId = String.Empty
          lObjects.Add(lObject)

        End If

      Next

      For Each lIdentifier As QsGenericObjectIdentifier In lIdentifiers

        ' Fetches each object by id so the configuration can classify it from the object itself,
        ' not just from its identifier.
        lSelectedObjectType = lObjectTypeConfiguration.FindObjectType(Me.GetGenericObject(lIdentifier.Id))

        If lSelectedObjectType IsNot Nothing Then

          lObject = New DatasourceObject()

          With lObject
            .ObjectId = lIdentifier.Id
            ' The title is looked up only for types with the HasTitle feature. GetObjectTitle
            ' returns an empty string on failure, so a title error does not drop the object.
            .Name = If(lSelectedObjectType.SupportsFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasTitle), Me.GetObjectTitle(lIdentifier.Id), String.Empty)
            .Type = lSelectedObjectType.GetCopy()

            ' The stored value is either the marker string or a QsSheet, so at most one of the two
            ' blocks below applies to an object.
            lParentContainerType = lIdentifierParentContainers(lIdentifier)
            If TypeOf lParentContainerType Is String AndAlso CStr(lParentContainerType) = "master_visualizations_folder" Then
              .ContainerType = DatasourceObject.DatasourceObjectContainerType.None
              .ParentContainerType = DatasourceObject.DatasourceObjectParentContainerType.CustomFolder
              .ParentContainerName = "Master Visualizations"
              .ParentContainerId = "master_visualizations_folder"
            End If

            If TypeOf lParentContainerType Is QsSheet Then
              .ContainerType = DatasourceObject.DatasourceObjectContainerType.None
              .ParentContainerType = DatasourceObject.DatasourceObjectParentContainerType.Sheet
              .ParentContainerName = CType(lParentContainerType, QsSheet).Title
              .ParentContainerId = CType(lParentContainerType, QsSheet).Id
            End If
          End With

          lObjects.Add(lObject)

        End If

      Next

      Return New ReadOnlyCollection(Of DatasourceObject)(lObjects)

    End Function

    Friend Function GetGenericObject(
      pId As String
    ) As QsGenericObject

      Return Me.App.GetGenericObject(pId)

    End Function

    Friend Function GetGenericObject(Of T As QsGenericObject)(
      pId As String
    ) As QsGenericObject

      Return Me.App.GetGenericObject(Of T)(pId)

    End Function

    ''' <summary>
    ''' Returns the title of a sheet or visualization and an empty string for any other object type.
    ''' If the lookup throws, the error is logged and an empty string is returned; thread aborts are
    ''' excluded from the catch so cancellation still propagates.
    ''' </summary>
    Friend Overrides Function GetObjectTitle(
      pObjectId As String
    ) As String

      Dim lTempObject As QsGenericObject = Nothing

      Try

        lTempObject = Me.GetGenericObject(pObjectId)

        If TypeOf lTempObject Is QsSheet Then
          Return CType(lTempObject, QsSheet).Title
        End If

        If TypeOf lTempObject Is QsVisualization Then
          Return CType(lTempObject, QsVisualization).Title
        End If

      Catch lException As Exception When Not TypeOf lException Is Threading.ThreadAbortException
        LogWriter.WriteException(New Exception("The title for object ID '" & pObjectId & "' lead to an exception.", lException))
        Return String.Empty
      End Try

      Return String.Empty

    End Function

    ''' <summary>
    ''' Appends the current theme id as an extra parameter when one is set. Example: with theme id
    ''' "dark" the result is the visualization URL followed by "&amp;theme=dark".
    ''' </summary>
    Friend Function GetSingleObjectUrl(
      pObjectId As String
    ) As String

      Dim lObjectUrl As String = Me.App.GetVisualizationUrl(pObjectId)

      If Me.CurrentThemeId <> String.Empty Then
        lObjectUrl &= "&theme=" & Me.CurrentThemeId
      End If

      Return lObjectUrl

    End Function

    ''' <summary>
    ''' Expects an "Items" array in which each item has an "ObjectId" and a "Patches" array whose
    ''' entries carry qOp, qPath and qValue. Items without patches are skipped. One list is reused
    ''' and cleared per item, and it is copied to an array before applying, so each object receives
    ''' only its own patches as soft patches.
    ''' </summary>
    Friend Overrides Sub SetObjectStates(
      pStates As JsonObject
    )

      Dim lPatches As List(Of QsNxPatch) = New List(Of QsNxPatch)()

      For Each lItem As JsonNode In pStates.GetArray("Items", Nothing)

        If lItem.GetArray("Patches", Nothing).Count <> 0 Then

          lPatches.Clear()

          For Each lPatch As JsonNode In lItem.GetArray("Patches", Nothing)

            ' Entries with a missing or unknown qOp match no case and are dropped without an
            ' error.
            Select Case (lPatch.GetString("qOp", ""))

              Case "add"
                lPatches.Add(QsNxPatch.FromAdd(lPatch.GetString("qPath", ""), lPatch.GetString("qValue", "")))

              Case "replace"
                lPatches.Add(QsNxPatch.FromReplace(lPatch.GetString("qPath", ""), lPatch.GetString("qValue", "")))

              Case "remove"
                lPatches.Add(QsNxPatch.FromRemove(lPatch.GetString("qPath", "")))

            End Select

          Next

          Me.GetGenericObject(lItem.GetString("ObjectId", "")).ApplySoftPatches(lPatches.ToArray)

        End If

      Next

    End Sub

    Friend Overrides Sub ClickButton(
      pObjectId As String
    )

      Throw New NotImplementedException()

    End Sub

#End Region

#Region "Reports"

    Friend Overrides Function GetReports() As IEnumerable(Of DatasourceReport)

      ' Not used for Qlik Sense.

      Return New DatasourceReport() {}

    End Function

    Friend Overrides Function CreateReport(
      pReportId As String,
      pFileType As FileType
    ) As Byte()

      Throw New NotImplementedException()

    End Function

#End Region

#Region "Theme"

    ''' <summary>
    ''' Stores the id unchanged, then reads theme content with "sense" as the id when the given one
    ''' is empty. Text outside the outermost braces is cut off so content wrapped in other text can
    ''' still be parsed. The font becomes the first entry of "fontFamily"; if parsing fails or the
    ''' entry is empty, the fallback "QlikView Sans" stays. Thread aborts are rethrown.
    ''' </summary>
    Friend Overrides Sub ActivateTheme(
      pThemeId As String
    )

      Dim lThemeId As String = String.Empty
      Dim lThemeContent As String = String.Empty
      Dim lSingleFontName As String = String.Empty

      Me.CurrentThemeId = pThemeId

      lThemeId = pThemeId

      If lThemeId = String.Empty Then
        lThemeId = "sense"
      End If

      lThemeContent = Me.ReadThemeContent(lThemeId)

      ' Example: "<pre>{"a":1}</pre>" becomes "{"a":1}</pre>" after the first cut and "{"a":1}"
      ' after the second.
      If lThemeContent.Contains("{") Then
        lThemeContent = lThemeContent.Substring(lThemeContent.IndexOf("{"))
      End If

      If lThemeContent.Contains("}") Then
        lThemeContent = lThemeContent.Substring(0, lThemeContent.LastIndexOf("}") + 1)
      End If

      ' Set before parsing so that any failure below leaves this fallback in place.
      Me.CurrentThemeFont = "QlikView Sans"

      Try

        ' Example: a fontFamily of "Source Sans Pro, sans-serif" yields "Source Sans Pro".
        lSingleFontName = JsonObject.FromJsonString(lThemeContent).GetString("fontFamily", "").Split(","c).First()

        If lSingleFontName <> String.Empty Then
          Me.CurrentThemeFont = lSingleFontName
        End If

      Catch lCancelException As Threading.ThreadAbortException
        Throw
      Catch lException As Exception
      End Try

    End Sub

    ''' <summary>
    ''' Chooses the reader by the exact runtime type of the datasource. Any exception except a
    ''' thread abort results in an empty string; ActivateTheme then keeps its fallback font unless
    ''' the content yields a non-empty fontFamily.
    ''' </summary>
    Private Function ReadThemeContent(
      pThemeId As String
    ) As String

      Try

        Select Case Me.Datasource.GetType()
          Case GetType(QlikSenseDesktopAppDatasource)
            Return Me.ReadDesktopThemeContent(pThemeId)
          Case GetType(QlikSenseServerAppDatasource)
            Return Me.ReadServerThemeContent(pThemeId)
          Case GetType(QlikSenseSaasAppDatasource)
            Return Me.ReadSaasThemeContent(pThemeId)
          Case Else
            Return String.Empty
        End Select

      Catch lCancelException As Threading.ThreadAbortException
        Throw
      Catch lException As Exception
        Return String.Empty
      End Try

    End Function

    ''' <summary>
    ''' Resolves a cloud theme in up to three blocking requests sent with the API key as a bearer
    ''' token. First the default-theme list is read from a fixed content-delivery path; if the id is
    ''' listed, that theme's file from the same folder is returned. Otherwise the tenant's themes
    ''' API is listed to map ids to qext file names, and the file is downloaded through that API. An
    ''' id found in neither list gives an empty string, and the client is disposed in the Finally
    ''' block.
    ''' </summary>
    Private Function ReadSaasThemeContent(
      pThemeId As String
    ) As String

      Dim lHttpClient As HttpClient = Nothing
      Dim lThemesPhaseTask As Task(Of HttpResponseMessage) = Nothing
      Dim lTempTask As Task(Of String) = Nothing
      Dim lThemeContent As String = String.Empty
      Dim lTempUrl As String = String.Empty
      Dim lJson As JsonObject = Nothing
      Dim lSaasDatasource As QlikSenseSaasAppDatasource = Me.Datasource
      Dim lPredefinedThemeNamesById As Dictionary(Of String, String) = New Dictionary(Of String, String)()
      Dim lExternalThemeNamesById As Dictionary(Of String, String) = New Dictionary(Of String, String)()
      Dim lExternalThemeQextFilesById As Dictionary(Of String, String) = New Dictionary(Of String, String)()

      lHttpClient = New HttpClient()

      Try

      lHttpClient.DefaultRequestHeaders.Authorization = New Headers.AuthenticationHeaderValue("Bearer", lSaasDatasource.ApiKey)

      lThemesPhaseTask = lHttpClient.GetAsync("https://cdn.qlikcloud.com/sense-client/7.853.0/assets/external/sense-themes-default/default-themes.json")
      lThemesPhaseTask.Wait()

      lTempTask = lThemesPhaseTask.Result.Content.ReadAsStringAsync()
      lTempTask.Wait()
      lThemesPhaseTask.Result.Dispose()

      lJson = JsonObject.FromJsonString(lTempTask.Result)

      For Each lThemeJson As JsonNode In lJson.GetArray("default", Nothing)
        ' Only the dictionary keys are consulted below; each value keeps the last dot-separated
        ' part of the theme name.
        lPredefinedThemeNamesById.Add(lThemeJson.GetString("id", ""), lThemeJson.GetString("name", "").Split("."c).Last())
      Next

      If lPredefinedThemeNamesById.ContainsKey(pThemeId) Then

        lThemesPhaseTask = lHttpClient.GetAsync("https://cdn.qlikcloud.com/sense-client/7.853.0/assets/external/sense-themes-default/" & pThemeId & "/theme.json")
        lThemesPhaseTask.Wait()

        lTempTask = lThemesPhaseTask.Result.Content.ReadAsStringAsync()
        lTempTask.Wait()
        lThemesPhaseTask.Result.Dispose()

        Return lTempTask.Result

      End If

      ' Adds a slash only when missing, so a tenant URL given with or without a trailing slash
      ' produces the same "api/v1/themes" endpoint.
      lTempUrl = lSaasDatasource.Url

      If Not lTempUrl.EndsWith("/") Then
        lTempUrl &= "/"
      End If

      lTempUrl &= "api/v1/themes"

      lThemesPhaseTask = lHttpClient.GetAsync(lTempUrl)
      lThemesPhaseTask.Wait()

      lTempTask = lThemesPhaseTask.Result.Content.ReadAsStringAsync()
      lTempTask.Wait()
      lThemesPhaseTask.Result.Dispose()

      lJson = JsonObject.FromJsonString(lTempTask.Result)

      For Each lThemeJson As JsonNode In lJson.GetArray("data", Nothing)
        ' Assignment through the indexer keeps the last entry for a repeated id instead of
        ' throwing, unlike the Add calls used for the default list.
        lExternalThemeNamesById(lThemeJson.GetString("id", "")) = lThemeJson.GetString("name", "")
        lExternalThemeQextFilesById(lThemeJson.GetString("id", "")) = lThemeJson.GetString("qextFilename", "")
      Next

      If Not lExternalThemeQextFilesById.ContainsKey(pThemeId) Then
        Return String.Empty
      End If

      ' The download path is the themes endpoint, then "/", the qext file name and
      ' "/file/theme.json".
      lThemesPhaseTask = lHttpClient.GetAsync(lTempUrl & "/" & lExternalThemeQextFilesById(pThemeId) & "/file/theme.json")
      lThemesPhaseTask.Wait()

      lTempTask = lThemesPhaseTask.Result.Content.ReadAsStringAsync()
      lTempTask.Wait()
      lThemesPhaseTask.Result.Dispose()

      Return lTempTask.Result

      Finally
        lHttpClient.Dispose()
      End Try

    End Function

    ''' <summary>
    ''' Builds the base address as scheme, host and port plus the virtual proxy path when one is
    ''' set. It first loads the theme as an extension through the connector's browser with a
    ''' two-minute timeout and returns the first node text that starts with "{". If none is found,
    ''' it loads the built-in default-theme path and returns that page's HTML as is; ActivateTheme's
    ''' brace trimming then extracts the JSON.
    ''' </summary>
    Private Function ReadServerThemeContent(
      pThemeId As String
    ) As String

      Dim lServerDatasource As QlikSenseServerAppDatasource = Me.Datasource
      Dim lUrl As String = String.Empty
      Dim lHtmlContent As String = String.Empty
      Dim lDocument As HtmlAgilityPack.HtmlDocument = Nothing

      lUrl = WebSupporter.GetUriScheme(lServerDatasource.Protocol)
      lUrl &= "://" & lServerDatasource.Host
      lUrl &= ":" & lServerDatasource.Port.ToString()

      If lServerDatasource.VirtualProxyPath <> String.Empty Then
        lUrl &= "/" & lServerDatasource.VirtualProxyPath
      End If

      lHtmlContent = Me.WebBrowser.GetContent(New WebBrowserContentExtractionOptions(
        lUrl & "/extensions/" & pThemeId & "/theme.json",
        100,
        100,
        0,
        1,
        TimeSpan.FromMinutes(2),
        String.Empty,
        String.Empty),
        New ThemeExtractor(),
        Nothing
      ).HtmlCode

      Try

        lDocument = New HtmlAgilityPack.HtmlDocument()
        lDocument.LoadHtml(lHtmlContent)

        ' The document node itself comes first and its inner text spans the whole page, so any
        ' page whose trimmed text starts with "{" is returned whole.
        For Each lElement As HtmlAgilityPack.HtmlNode In lDocument.DocumentNode.DescendantsAndSelf()
          If lElement.InnerText.Trim().StartsWith("{") Then
            Return lElement.InnerText.Trim()
          End If
        Next

      Catch lCancelException As Threading.ThreadAbortException
        Throw
      Catch lException As Exception
      End Try

      Return Me.WebBrowser.GetContent(New WebBrowserContentExtractionOptions(
        lUrl & "/resources/assets/external/sense-themes-default/" & pThemeId & "/theme.json",
        100,
        100,
        0,
        1,
        TimeSpan.FromMinutes(2),
        String.Empty,
        String.Empty),
        New ThemeExtractor(),
        Nothing
      ).HtmlCode

    End Function

    ''' <summary>
    ''' Reads a default theme from a fixed local endpoint; only the built-in theme folder is tried,
    ''' with no extension lookup. The response body is returned as it is read.
    ''' </summary>
    Private Function ReadDesktopThemeContent(
      pThemeId As String
    ) As String

      Dim lHttpClient As HttpClient = Nothing
      Dim lTask As Task(Of HttpResponseMessage) = Nothing
      Dim lTask2 As Task(Of String) = Nothing

      lHttpClient = New HttpClient()
      Try
        lTask = lHttpClient.GetAsync("http://127.0.0.1:4848/resources/assets/external/sense-themes-default/" & pThemeId & "/theme.json")
        lTask.Wait()

        lTask2 = lTask.Result.Content.ReadAsStringAsync()
        lTask2.Wait()
        lTask.Result.Dispose()

        Return lTask2.Result
      Finally
        lHttpClient.Dispose()
      End Try

    End Function

#End Region

#Region "Variables"

    ''' <summary>
    ''' Lists variable names in definition order; GetDefaultNumberFormattingInfo uses this list to
    ''' check which separator variables exist.
    ''' </summary>
    Friend Overrides Function GetVariableNames() As IEnumerable(Of String)

      Dim lVariableNames As List(Of String) = New List(Of String)()

      For Each lDefinition As QsVariableDefinition In Me.App.GetVariableDefinitions()
        lVariableNames.Add(lDefinition.Name)
      Next

      Return New ReadOnlyCollection(Of String)(lVariableNames)

    End Function

    ''' <summary>
    ''' A NaN number part marks a text variable, so its text is returned; otherwise the number is
    ''' returned and the text part is dropped.
    ''' </summary>
    Friend Overrides Function GetVariableValue(
      pName As String
    ) As Object

      Dim lValue As QsDual = Me.App.GetVariableValue(pName)

      If Double.IsNaN(lValue.Number) Then
        Return lValue.Text
      Else
        Return lValue.Number
      End If

    End Function

    Friend Overrides Sub SetVariableValue(
      pName As String,
      pValue As Object
    )

      Me.GetDatasourceState().RegisterVariableValueChanged(pName, Me.GetVariableValue(pName))

      If pValue Is Nothing Then
        Me.App.SetVariableValue(pName, Double.NaN)
        Exit Sub
      End If

      Select Case pValue.GetType()

        Case GetType(String)
          Me.App.SetVariableValue(pName, CStr(pValue))

        Case GetType(Byte),
             GetType(Int16),
             GetType(Int32),
             GetType(Int64),
             GetType(Single),
             GetType(Double),
             GetType(Decimal)
          Me.App.SetVariableValue(pName, Convert.ToDouble(pValue))

        Case GetType(Date)
          Me.App.SetVariableValue(pName, CDate(pValue).ToOADate())

        ' The expression compiler's dual keeps both its number and its text when sent to the
        ' engine.
        Case GetType(ExpressionCompilerTypeProvider.Dual)
          Me.App.SetVariableValue(pName, New QsDual(CType(pValue, ExpressionCompilerTypeProvider.Dual).Number, CType(pValue, ExpressionCompilerTypeProvider.Dual).Text))

        Case Else
          Throw New Exception("Unknown data type '" & pValue.GetType().ToString() & "'!")

      End Select

    End Sub

    Friend Overrides Sub SetVariableDefinition(
      pName As String,
      pDefinition As String
    )

      Me.App.SetVariableDefinition(pName, pDefinition)

    End Sub

#End Region

#Region "Bookmarks"

    Friend Overrides Function GetBookmarkNames() As IEnumerable(Of String)

      Dim lNames As List(Of String) = New List(Of String)()

      For Each lIdentifier As QsBookmarkIdentifier In Me.App.GetBookmarkIdentifiers()
        lNames.Add(lIdentifier.Title)
      Next

      Return New ReadOnlyCollection(Of String)(lNames)

    End Function

    Friend Overrides Sub ActivateBookmark(
      pName As String
    )

      Me.App.ApplyBookmark(pName)

    End Sub

#End Region

#Region "Expression Evaluation"

    ''' <summary>
    ''' Adds a leading "=" unless the trimmed code already starts with one, so "Sum(Sales)" is sent
    ''' as "=Sum(Sales)". A numeric result is returned as its number and any other result as its
    ''' text.
    ''' </summary>
    Friend Overrides Function EvaluateExpression(
      pCode As String
    ) As Object

      Dim lDual As QsDual = Nothing

      lDual = Me.App.EvaluateExpression(If(pCode.TrimStart().StartsWith("="), pCode, "=" & pCode))

      If lDual.IsNumeric Then
        Return lDual.Number
      Else
        Return lDual.Text
      End If

    End Function

#End Region

#Region "Extractors"

    Friend Overrides Function ExtractTableDump(
      pObjectId As String,
      pFileType As FileType
    ) As Byte()

      Throw New NotImplementedException()

    End Function

    ''' <summary>
    ''' Temporarily removes all tracked field locks, loads the visualization and its cached object,
    ''' optionally switches title visibility, copies the parameters and adds the title mode, builds
    ''' the extractor through reflection and tries the extraction up to eight times. The Finally
    ''' block restores the title and the field locks whether extraction succeeds or throws.
    ''' </summary>
    Friend Overrides Function ExtractGraphic(
      pObjectId As String,
      pIntendedWidth As Integer,
      pIntendedHeight As Integer,
      pZoomFactor As Decimal,
      pTitleExtractionMode As DatasourceObjectGraphicExtractor.DatasourceObjectTitleExtractionMode,
      pParameters As NamedValueCollection
    ) As Graphic

      Dim lVisualization As QsVisualization = Nothing
      Dim lImage As Graphic = Nothing
      Dim lExtractor As QlikSenseGraphicExtractor = Nothing
      Dim lShowTitleValue As Boolean = False
      Dim lTitleSwitched As Boolean = False
      Dim lObject As DatasourceObject = Nothing
      Dim lGeneratedParameters As NamedValueCollection = New NamedValueCollection()
      Dim lRetryCount As Integer = 0
      Dim lMaxRetryCount As Integer = 8

      ' Every call here is matched by exactly one RestoreTemporarilyRemovedFieldLocks in the
      ' Finally block, keeping the lock manager's token count balanced.
      Me.FieldLockManager.TemporarilyRemoveFieldLocks()

      Try

        lVisualization = Me.GetGenericObject(Of QsVisualization)(pObjectId)
        lObject = DatasourceCache.GetRequiredDatasourceObjectByObjectId(pObjectId)

        ' The title is switched only when the mode is not KeepOriginal, the object type supports a
        ' hideable title and the object is not a sheet container; the old value is kept so the
        ' Finally block can restore it.
        If pTitleExtractionMode <> DatasourceObjectGraphicExtractor.DatasourceObjectTitleExtractionMode.KeepOriginal AndAlso
           lObject.Type.SupportsFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasHideableTitle) AndAlso
           lObject.ContainerType <> DatasourceObject.DatasourceObjectContainerType.Sheet Then

          lShowTitleValue = lVisualization.ShowTitle
          lVisualization.ShowTitle = pTitleExtractionMode = DatasourceObjectGraphicExtractor.DatasourceObjectTitleExtractionMode.Show
          lTitleSwitched = True

        End If

        For Each lParameter As NamedValue In pParameters
          lGeneratedParameters.Add(New NamedValue(lParameter.Name, lParameter.Value))
        Next

        ' The title extraction behavior must be part of the intent.
        lGeneratedParameters.Add(New NamedValue("TitleExtractionMode", New ObjectList(pTitleExtractionMode)))

        With Me.GetExtractorTypeInformation(pObjectId, GetType(Graphic), GetType(QlikSenseGraphicExtractor))
          ' The extractor type reported for this object is created through a non-public instance
          ' constructor, so that constructor must take, in this order: connector, object,
          ' visualization, width, height, zoom factor, parameters and settings.
          lExtractor = Activator.CreateInstance(.Type, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic, Nothing, {Me, lObject, lVisualization, pIntendedWidth, pIntendedHeight, pZoomFactor, lGeneratedParameters, .Settings}, Nothing)
        End With

        ' Each failure increments the counter and the eighth one rethrows, so there are at most
        ' eight attempts; a thread abort is rethrown at once without retrying.
        Do
          Try
            lImage = lExtractor.Extract()
            Exit Do
          Catch lCancelException As Threading.ThreadAbortException
            Throw
          Catch lException As Exception
            lRetryCount += 1
            If lRetryCount >= lMaxRetryCount Then
              Throw
            End If
          End Try
        Loop

        Return lImage

      Finally

        If lTitleSwitched Then

          lVisualization.ShowTitle = lShowTitleValue

        End If

        Me.FieldLockManager.RestoreTemporarilyRemovedFieldLocks()
      End Try

    End Function

    ''' <summary>
    ''' Builds the extractor the same way as ExtractGraphic, without lock handling or title
    ''' switching; pParameters may be Nothing and is passed on unchanged.
    ''' </summary>
    Friend Overrides Function ExtractDataTable(
      pObjectId As String,
      Optional pParameters As NamedValueCollection = Nothing) As DataTable

      Dim lVisualization As QsVisualization = Nothing
      Dim lExtractor As QlikSenseDataTableExtractor = Nothing

      lVisualization = Me.GetGenericObject(Of QsVisualization)(pObjectId)

      With Me.GetExtractorTypeInformation(pObjectId, GetType(DataTable), GetType(QlikSenseDataTableExtractor))
        lExtractor = Activator.CreateInstance(.Type, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic, Nothing, {Me, DatasourceCache.GetRequiredDatasourceObjectByObjectId(pObjectId), lVisualization, pParameters, .Settings}, Nothing)
      End With

      Return lExtractor.Extract()

    End Function

#End Region

#Region "Value Conversion"

    ''' <summary>
    ''' Adapter for field value cells: wraps the one suggested format in an array and uses no result
    ''' cache.
    ''' </summary>
    Friend Shared Function ConvertFromQlikSenseValue(
      pCell As QsNxCell,
      pNumberFormattingInfo As NumberFormattingInfo,
      pSuggestedFormatString As String
    ) As ConversionResult

      Return ConvertFromQlikSenseValue(
        pCell.IsNull,
        pCell.Number,
        pCell.Text,
        pNumberFormattingInfo,
        {pSuggestedFormatString},
        Nothing
      )

    End Function

    ''' <summary>
    ''' Adapter for data table cells that carry several suggested formats; it also uses no cache.
    ''' </summary>
    Friend Shared Function ConvertFromQlikSenseValue(
      pCell As QsDataTableCell,
      pNumberFormattingInfo As NumberFormattingInfo,
      pSuggestedFormatStrings As IEnumerable(Of String)
    ) As ConversionResult

      Return ConvertFromQlikSenseValue(
        pCell.IsNull,
        pCell.Value.Number,
        pCell.Value.Text,
        pNumberFormattingInfo,
        pSuggestedFormatStrings,
        Nothing
      )

    End Function

    ''' <summary>
    ''' Checks in this order: null gives Unknown with no value; a NaN number gives Text; then the
    ''' cache; suggested formats as numbers; suggested formats as dates; generated number formats;
    ''' the fixed date/time list; and finally plain text. Only that final text result is stored in
    ''' the cache, so a cache hit can only return a text result that was reached earlier through the
    ''' full search.
    ''' </summary>
    Friend Shared Function ConvertFromQlikSenseValue(
      pIsNull As Boolean,
      pNumber As Double,
      pText As String,
      pNumberFormattingInfo As NumberFormattingInfo,
      pSuggestedFormatStrings As IEnumerable(Of String),
      pResultCache As ConversionResultCache
    ) As ConversionResult

      Dim lFormattedText As String = String.Empty
      Dim lDate As Date = Nothing
      Dim lResult As ConversionResult = Nothing

      ' Qlik Sense is doing a pretty neat job on telling apart dates and numbers, it is
      ' however subject to issues when format strings are very similar and subtile about
      ' applying time fields. However, this method shall render a very close result to
      ' Qlik Sense since retrieving numbers in native format by this time would be more
      ' expensive for the connectors than the small possibility of getting an unwanted
      ' formatting of certain number values.

      If pIsNull Then

        Return New ConversionResult(
          Nothing,
          QlikSenseAppConnector.QlikSenseDataType.Unknown,
          String.Empty
        )

      End If

      ' The procedure below renders a Qlik Sense data cell into a native .NET value.
      ' Since Qlik Sense sends an approximate number and no informeation about the
      ' internal data type, the following procedure correctly interpretes the value,
      ' type and format.

      lFormattedText = If(pText Is Nothing, String.Empty, pText)

      ' ---------------------------------------------------------------------------
      ' Check if the value is text...
      ' ---------------------------------------------------------------------------

      If Double.IsNaN(pNumber) Then

        Return New ConversionResult(
          lFormattedText,
          QlikSenseAppConnector.QlikSenseDataType.Text,
          String.Empty
        )

      End If

      ' The cache key uses the original text, not the empty-string replacement, together with the
      ' number.
      If pResultCache IsNot Nothing AndAlso
         pResultCache.TryGetResult(pNumber, pText, lResult) Then
        Return lResult
      End If

      ' ---------------------------------------------------------------------------
      ' Check if the value matches one of the suggested format strings...
      ' ---------------------------------------------------------------------------

      If pSuggestedFormatStrings.Count > 0 Then

        For Each lFormatString As String In pSuggestedFormatStrings

          ' Use matching function to handle non-breaking space that may occur.

          If pNumberFormattingInfo.MatchesFormattedText(pNumber, lFormatString, lFormattedText) Then
            Return New ConversionResult(
              pNumber,
              QlikSenseAppConnector.QlikSenseDataType.Number,
              lFormatString
            )
          End If

        Next

        ' If it matches none of these, the suggested format strings do not match, so let's
        ' try to check if it is date first.

        If DateTimeSupporter.IsValidOleDate(pNumber) Then

          Try

            ' IsValidOleDate is checked first so that FromOADate is only called on numbers that
            ' form a valid date.
            lDate = Date.FromOADate(pNumber)

            For Each lFormatString As String In pSuggestedFormatStrings

              If lDate.ToString(lFormatString, TaskExecutionContext.ApplicableCulture) = lFormattedText Then
                Return New ConversionResult(
                  lDate,
                  QlikSenseAppConnector.QlikSenseDataType.DateTime,
                  lFormatString
                )
              End If

            Next

          Catch lException As FormatException
          End Try

        End If

      End If

      ' ---------------------------------------------------------------------------
      ' Check if the value matches one of the pre-defined formats for numbers...
      ' ---------------------------------------------------------------------------

      For Each lFormatString As String In FormatStringProvider.GetApplicableNumberFormatStrings(lFormattedText)

        ' The candidate list depends only on the text's unit and symbol, so numbers with the same
        ' decoration share the same candidates.
        If pNumberFormattingInfo.MatchesFormattedText(pNumber, lFormatString, lFormattedText) Then
          Return New ConversionResult(
            pNumber,
            QlikSenseAppConnector.QlikSenseDataType.Number,
            lFormatString
          )
        End If

      Next

      ' ---------------------------------------------------------------------------
      ' Check if the value matches one of the pre-defined formats for date/time...
      ' ---------------------------------------------------------------------------

      If DateTimeSupporter.IsValidOleDate(pNumber) Then

        Try

          lDate = Date.FromOADate(pNumber)

          ' Dates are compared by rendering them with the task's culture and comparing the exact
          ' string; the first format that matches wins.
          For Each lFormatString As String In FormatStringProvider.DateTimeFormatStrings

            If lDate.ToString(lFormatString, TaskExecutionContext.ApplicableCulture) = lFormattedText Then
              Return New ConversionResult(
                lDate,
                QlikSenseAppConnector.QlikSenseDataType.DateTime,
                lFormatString
              )
            End If

          Next

        Catch lException As FormatException
        End Try

      End If

      ' ---------------------------------------------------------------------------
      ' If all failed, we interprete the value as text, as done for Qlik Sense apps
      ' ---------------------------------------------------------------------------

      lResult = New ConversionResult(
        lFormattedText,
        QlikSenseAppConnector.QlikSenseDataType.Text,
        String.Empty
      )

      If pResultCache IsNot Nothing Then
        pResultCache.CacheResult(pNumber, pText, lResult)
      End If

      Return lResult

    End Function

    ''' <summary>
    ''' Immutable result of a conversion: the .NET value, its detected type and the format string
    ''' that matched, which is empty for text and null.
    ''' </summary>
    Friend Class ConversionResult

      Friend ReadOnly Property Value As Object = Nothing

      Friend ReadOnly Property DataType As QlikSenseDataType = QlikSenseDataType.Unknown

      Friend ReadOnly Property GuessedFormatString As String = String.Empty

      Friend Sub New(
        pValue As Object,
        pDataType As QlikSenseDataType,
        pGuessedFormatString As String
      )

        _Value = pValue
        _DataType = pDataType
        _GuessedFormatString = pGuessedFormatString

      End Sub

    End Class

    ''' <summary>
    ''' A per-caller cache of text results; the caller decides how long it lives by holding the
    ''' instance.
    ''' </summary>
    Friend Class ConversionResultCache

      Private ReadOnly Property ResultsByHash As Dictionary(Of String, ConversionResult) = New Dictionary(Of String, ConversionResult)()

      Friend Sub CacheResult(
        pNumber As Double,
        pText As String,
        pResult As ConversionResult
      )

        Me.ResultsByHash(Me.BuildHash(pNumber, pText)) = pResult

      End Sub

      Friend Function TryGetResult(
        pNumber As Double,
        pText As String,
        ByRef pResult As ConversionResult
      ) As Boolean

        Return Me.ResultsByHash.TryGetValue(Me.BuildHash(pNumber, pText), pResult)

      End Function

      Private Function BuildHash(
        pNumber As Double,
        pText As String
      ) As String

        ' The key joins the number's default string form and the text with a fixed separator, so
        ' the same number with different text gets a different entry.
        Return pNumber.ToString() & "_ӿ☼ӿ_" & pText

      End Function

    End Class

    ''' <summary>
    ''' Generates the candidate format strings used to recognise how a number was displayed. Raw
    ''' templates are positive;negative patterns in which "#" stands for the digits, one placeholder
    ''' character for the symbol position and another for the unit position. These are expanded once
    ''' per process and filled per text in GetApplicableNumberFormatStrings.
    ''' </summary>
    Private Class FormatStringProvider

      ''' <summary>
      ''' Filled by the shared constructor: 17 pre-decimal forms times 0 to 16 decimals times 44 raw
      ''' templates gives 12716 entries.
      ''' </summary>
      Private Shared Property NumberFormatStringTemplates As List(Of String) = Nothing
      Private Shared ReadOnly Property NumberFormatStringRawTemplates As String() = {
        "␒␑#;-␒␑#",
        "␒␑#;␒-␑#",
        "␒␑#;␒␑-#",
        "␒␑#;␒␑#-",
        "␒␑#;(␒␑#)",
        "␒␑#;␒(␑#)",
        "␒␑#;␒␑(#)",
        "␑␒#;-␑␒#",
        "␑␒#;␑-␒#",
        "␑␒#;␑␒-#",
        "␑␒#;␑␒#-",
        "␑␒#;(␑␒#)",
        "␑␒#;␑(␒#)",
        "␑␒#;␑␒(#)",
        "#␑␒;-#␑␒",
        "#␑␒;#-␑␒",
        "#␑␒;#␑-␒",
        "#␑␒;#␑␒-",
        "#␑␒;(#␑␒)",
        "#␑␒;(#␑)␒",
        "#␑␒;(#)␑␒",
        "#␒␑;-#␒␑",
        "#␒␑;#-␒␑",
        "#␒␑;#␒-␑",
        "#␒␑;#␒␑-",
        "#␒␑;(#␒␑)",
        "#␒␑;(#␒)␑",
        "#␒␑;(#)␒␑",
        "␒#␑;-␒#␑",
        "␒#␑;␒-#␑",
        "␒#␑;␒#-␑",
        "␒#␑;␒#␑-",
        "␒#␑;(␒#␑)",
        "␒#␑;(␒#)␑",
        "␒#␑;␒(#)␑",
        "␒#␑;␒(#␑)",
        "␑#␒;-␑#␒",
        "␑#␒;␑-␒#",
        "␑#␒;␑#-␒",
        "␑#␒;␑#␒-",
        "␑#␒;(␑#␒)",
        "␑#␒;(␑#)␒",
        "␑#␒;␑(#)␒",
        "␑#␒;␑(#␒)"
      }

      Private Shared ReadOnly Property NumberFormatStringPreDecimalFormatTemplates As String() = {
        "#",
        "#,##0",
        "0",
        "00",
        "000",
        "0000",
        "00000",
        "000000",
        "0000000",
        "00000000",
        "000000000",
        "0000000000",
        "00000000000",
        "000000000000",
        "0000000000000",
        "00000000000000",
        "000000000000000"
      }

      ''' <summary>
      ''' The symbol and unit lists are searched in order and the first match wins, so an entry
      ''' earlier in a list takes precedence over a later one that also occurs in the text.
      ''' </summary>
      Private Shared ReadOnly Property NumberFormatSymbols As String() = {
        ">",
        "<",
        "▲",
        "▼",
        "▶",
        "◀",
        "◆",
        "△",
        "▽",
        "▷",
        "◁",
        "◇"
      }

      Private Shared ReadOnly Property NumberFormatUnits As String() = {
        "%",
        "pp",
        "лв",
        "BGN",
        "CHF",
        "Kč",
        "CZK",
        "kr",
        "DKK",
        "€",
        "EUR",
        "£",
        "GBP",
        "kn",
        "HRK",
        "₾",
        "GEL",
        "ft",
        "HUF",
        "NOK",
        "zł",
        "PLN",
        "₽",
        "RUB",
        "lei",
        "RON",
        "SEK",
        "₺",
        "TRY",
        "₴",
        "UAH",
        "د.إ",
        "AED",
        "₪",
        "ILS",
        "Ksh",
        "KES",
        ".د.م",
        "MAD",
        "₦",
        "NGN",
        "\R",
        "ZAR",
        "R$",
        "BRL",
        "$",
        "CAD",
        "CLP",
        "COP",
        "MXN",
        "S/.",
        "PEN",
        "USD",
        "AUD",
        "৳",
        "BDT",
        "¥ /元",
        "CNY",
        "HK$",
        "元",
        "HKD",
        "Rp",
        "IDR",
        "₹",
        "INR",
        "¥",
        "JPY",
        "RM",
        "MYR",
        "NZD",
        "₱",
        "PHP",
        "Rs",
        "PKR",
        "SGD",
        "₩",
        "KRW",
        "LKR",
        "฿",
        "THB",
        "₫",
        "VND",
        "₿",
        "BTC",
        "XBT",
        "XRP",
        "ɱ",
        "XMR",
        "Ł",
        "LTC",
        "Ξ",
        "ETH"
      }

      ''' <summary>
      ''' Fixed list, tried in order after the suggested formats; day-first patterns come before
      ''' month-first ones, so an ambiguous text matches the first pattern that renders it
      ''' identically.
      ''' </summary>
      Friend Shared ReadOnly Property DateTimeFormatStrings As String() = BuildDateTimeFormatStrings()

      Shared Sub New()
        NumberFormatStringTemplates = BuildNumberFormatStringTemplates()
      End Sub

      Private Shared Function BuildNumberFormatStringTemplates() As List(Of String)

        Dim lPreDecimalFormatString As String = String.Empty
        Dim lDecimalPlaces As Byte = 0
        Dim lProcessedFormatStrings As List(Of String) = New List(Of String)()

        For Each lPreDecimalTemplate As String In NumberFormatStringPreDecimalFormatTemplates

          lDecimalPlaces = 0

          Do

            ' Example: pre-decimal "#,##0" with 2 decimals gives "#,##0.00", and the raw template
            ' "#␑␒;(#␑␒)" becomes "#,##0.00␑␒;(#,##0.00␑␒)", since every "#" is replaced in a
            ' single pass.
            lPreDecimalFormatString = lPreDecimalTemplate & If(lDecimalPlaces = 0, String.Empty, ".") & New String("0"c, lDecimalPlaces)

            For Each lRawTemplate As String In NumberFormatStringRawTemplates
              lProcessedFormatStrings.Add(lRawTemplate.Replace("#", lPreDecimalFormatString))
            Next

            lDecimalPlaces += CByte(1)

          Loop While lDecimalPlaces <= 16

        Next

        Return lProcessedFormatStrings

      End Function

      Private Shared Function BuildDateTimeFormatStrings() As String()

        Return {
          "dd.MM.yyyy",
          "dd.MM.yyyy HH:mm",
          "dd.MM.yyyy hh:mm t",
          "dd.MM.yyyy hh:mm tt",
          "dd.MM.yyyy HH:mm:ss",
          "dd.MM.yyyy hh:mm:ss t",
          "dd.MM.yyyy hh:mm:ss tt",
          "yyyy-MM-dd",
          "yyyy-MM-dd HH:mm",
          "yyyy-MM-dd hh:mm t",
          "yyyy-MM-dd hh:mm tt",
          "yyyy-MM-dd HH:mm:ss",
          "yyyy-MM-dd hh:mm:ss t",
          "yyyy-MM-dd hh:mm:ss tt",
          "dd/MM/yyyy",
          "dd/MM/yyyy HH:mm",
          "dd/MM/yyyy hh:mm t",
          "dd/MM/yyyy hh:mm tt",
          "dd/MM/yyyy HH:mm:ss",
          "dd/MM/yyyy hh:mm:ss t",
          "dd/MM/yyyy hh:mm:ss tt",
          "MM/dd/yyyy",
          "MM/dd/yyyy HH:mm",
          "MM/dd/yyyy hh:mm t",
          "MM/dd/yyyy hh:mm tt",
          "MM/dd/yyyy HH:mm:ss",
          "MM/dd/yyyy hh:mm:ss t",
          "MM/dd/yyyy hh:mm:ss tt",
          "d-M-yyyy",
          "d-M-yyyy HH:mm",
          "d-M-yyyy hh:mm t",
          "d-M-yyyy hh:mm tt",
          "d-M-yyyy HH:mm:ss",
          "d-M-yyyy hh:mm:ss t",
          "d-M-yyyy hh:mm:ss tt",
          "dd-MM-yyyy",
          "dd-MM-yyyy HH:mm",
          "dd-MM-yyyy hh:mm t",
          "dd-MM-yyyy hh:mm tt",
          "dd-MM-yyyy HH:mm:ss",
          "dd-MM-yyyy hh:mm:ss t",
          "dd-MM-yyyy hh:mm:ss tt",
          "HH:mm",
          "hh:mm t",
          "hh:mm tt",
          "HH:mm:ss",
          "HH:mm:ss t",
          "HH:mm:ss tt"
        }

      End Function

      ''' <summary>
      ''' Finds at most one unit and at most one symbol in the text and removes each as it is found.
      ''' For each entry the space-suffixed form, then the space-prefixed form, then the bare form
      ''' is tried, so an adjacent space becomes part of the format. Both are then placed into every
      ''' template, and the set drops templates that become identical. Example: "12.5 %" yields the
      ''' unit " %" and no symbol, so "#␑␒" templates become "#,##0.0 %" and similar.
      ''' </summary>
      Friend Shared Function GetApplicableNumberFormatStrings(
        pText As String
      ) As IEnumerable(Of String)

        Dim lFormatString As String = String.Empty
        Dim lUnitString As String = String.Empty
        Dim lSymbolString As String = String.Empty
        Dim lInstantFormat As String = String.Empty
        Dim lSymbolAlternatives As HashSet(Of String) = New HashSet(Of String)()

        lFormatString = pText

        For Each lUnit As String In FormatStringProvider.NumberFormatUnits
          For Each lInstantUnit As String In {
            lUnit & Chr(32),
            Chr(32) & lUnit,
            lUnit
          }
            If lFormatString.Contains(lInstantUnit) Then
              lUnitString = lInstantUnit
              lFormatString = lFormatString.Replace(lInstantUnit, String.Empty)
              Exit For
            End If
          Next
          If lUnitString <> String.Empty Then Exit For
        Next

        ' Symbols are searched in the text after the unit has already been removed.
        For Each lSymbol As String In FormatStringProvider.NumberFormatSymbols
          For Each lInstantSymbol As String In {
            lSymbol & Chr(32),
            Chr(32) & lSymbol,
            lSymbol
          }
            If lFormatString.Contains(lInstantSymbol) Then
              lSymbolString = lInstantSymbol
              lFormatString = lFormatString.Replace(lInstantSymbol, String.Empty)
              Exit For
            End If
          Next
          If lSymbolString <> String.Empty Then Exit For
        Next

        For Each lBaseFormatString As String In FormatStringProvider.NumberFormatStringTemplates
          lInstantFormat = lBaseFormatString.Replace("␒", lSymbolString).Replace("␑", lUnitString)
          ' With an empty symbol and unit, templates that differ only in placeholder order
          ' collapse, so the set is much smaller than the template list.
          If Not lSymbolAlternatives.Contains(lInstantFormat) Then
            lSymbolAlternatives.Add(lInstantFormat)
          End If
        Next

        Return lSymbolAlternatives

      End Function

    End Class

    ''' <summary>
    ''' Nothing throws. A String becomes a text dual with a NaN number and a Date becomes its OLE
    ''' number with empty text. Any type TypeSupporter reports as numeric is converted to Double;
    ''' every other type throws.
    ''' </summary>
    Protected Shared Function ConvertToDual(
      pValue As Object
    ) As QsDual

      If pValue Is Nothing Then
        Throw New Exception("The given value is null and cannot be converted into a dual.")
      End If

      Select Case pValue.GetType()

        Case GetType(String)
          Return New QsDual(Double.NaN, CStr(pValue))

        Case GetType(Date)
          Return New QsDual(CDate(pValue).ToOADate(), String.Empty)

        Case Else
          If TypeSupporter.IsOfNumericType(pValue) Then
            Return New QsDual(Convert.ToDouble(pValue), String.Empty)
          End If

      End Select

      Throw New Exception("The type '" & pValue.GetType().Name & "' cannot be converted into a dual.")

    End Function

    ''' <summary>
    ''' Converts every value before returning, so FilterField learns about a bad value before the
    ''' engine is called.
    ''' </summary>
    Private Shared Function ConvertToDuals(
      pValues As IEnumerable
    ) As IEnumerable(Of QsDual)

      Dim lValues As List(Of QsDual) = New List(Of QsDual)()

      For Each lValue As Object In pValues
        lValues.Add(ConvertToDual(lValue))
      Next

      Return New ReadOnlyCollection(Of QsDual)(lValues)

    End Function

    ''' <summary>
    ''' A numeric dual is read as a packed ARGB integer and a text dual as a color expression.
    ''' </summary>
    Friend Shared Function ConvertToColor(
      pValue As QsDual
    ) As Color

      If pValue.IsNumeric Then
        Return ConvertToColor(Convert.ToInt64(pValue.Number))
      Else
        Return ConvertToColor(pValue.Text)
      End If

    End Function

    ''' <summary>
    ''' Formats the value as hex padded to eight digits; the first two of the last eight are alpha
    ''' and the last six are RGB. Example: 0xFF336699 gives alpha FF (255) and base color "#336699".
    ''' Alpha "00" returns Color.Empty, so a fully transparent value means no color.
    ''' </summary>
    Friend Shared Function ConvertToColor(
      pValue As Long
    ) As Color

      Dim lV As String = String.Empty
      Dim lAlpha As String = String.Empty
      Dim lColorCode As String = String.Empty
      Dim lBaseColor As System.Drawing.Color = Nothing

      lV = pValue.ToString("X").PadLeft(8, "0"c)

      lAlpha = lV.Substring(lV.Length - 8, 2)

      If lAlpha = "00" Then
        Return Color.Empty
      End If

      lV = lV.Substring(lV.Length - 6, 6)
      lBaseColor = ColorSupporter.FromCssColorValue("#" & lV)

      Return Color.FromArgb(
        Integer.Parse(lAlpha, System.Globalization.NumberStyles.HexNumber),
        lBaseColor.R,
        lBaseColor.G,
        lBaseColor.B
      )

    End Function

    ''' <summary>
    ''' Null, empty, "none" and "#none" (any case) mean no color. An "argb(a,r,g,b)" value is
    ''' reordered into "rgba(r,g,b,a)" before parsing, so "argb(255,10,20,30)" becomes
    ''' "rgba(10,20,30,255)"; other strings go to the color parser unchanged.
    ''' </summary>
    Friend Shared Function ConvertToColor(
      pValue As String
    ) As Color

      Dim lV As String = String.Empty
      Dim lValues As String() = Nothing

      If pValue Is Nothing OrElse
         pValue = String.Empty OrElse
         pValue.ToLower() = "none" OrElse
         pValue.ToLower() = "#none" Then
        Return Color.Empty
      End If

      lV = pValue.Trim

      If lV.ToLower().StartsWith("argb") Then
        lV = lV.Substring(lV.IndexOf("(") + 1)
        lV = lV.Substring(0, lV.LastIndexOf(")"))
        lValues = lV.Split(","c)
        lV = "rgba(" & lValues(1) & "," & lValues(2) & "," & lValues(3) & "," & lValues(0) & ")"
      End If

      Return ColorSupporter.FromCssColorValue(lV)

    End Function

    ''' <summary>
    ''' Numbers, dates and unknown values align right and text aligns left; any other enum value
    ''' throws.
    ''' </summary>
    Friend Shared Function GetDefaultHorizontalContentAlignment(
      pDataType As QlikSenseDataType
    ) As HorizontalContentAlignment

      Select Case pDataType
        Case QlikSenseDataType.Number,
             QlikSenseDataType.DateTime
          Return HorizontalContentAlignment.Right
        Case QlikSenseDataType.Text
          Return HorizontalContentAlignment.Left
        Case QlikSenseDataType.Unknown
          Return HorizontalContentAlignment.Right
        Case Else
          Throw New Exception("The default horizontal content alignment for Qlik Sense data type '" & pDataType.ToString() & "' could not be found.")
      End Select

    End Function

    ''' <summary>
    ''' An empty background gets black text. A background whose luminance is below 0.49 gets white
    ''' text, and any other background gets black text.
    ''' </summary>
    Friend Shared Function GetDefaultTextColor(
      pBackgroundColor As Color
    ) As Color

      If pBackgroundColor.IsEmpty Then
        Return Color.Black
      ElseIf pBackgroundColor.GetLuminance < 0.49 Then
        Return Color.White
      Else
        Return Color.Black
      End If

    End Function

    ''' <summary>
    ''' Explicit numeric values; code that stores or compares these numbers depends on them staying
    ''' fixed.
    ''' </summary>
    Friend Enum QlikSenseDataType

      Text = 0
      Number = 1
      DateTime = 3
      Unknown = 255

    End Enum

#End Region

    ''' <summary>
    ''' When the datasource uses a dynamic culture, the thousands and decimal separators are
    ''' evaluated from its configured expressions on every call; otherwise the defaults read from
    ''' app variables are used.
    ''' </summary>
    Friend Function GetEffectiveNumberFormattingInfo() As NumberFormattingInfo

      Dim lQlikSenseAppDatasource As QlikSenseAppDatasource = Me.Datasource.CastAs(Of QlikSenseAppDatasource)()

      If Not lQlikSenseAppDatasource.HasDynamicCulture Then
        Return Me.GetDefaultNumberFormattingInfo()
      End If

      Return New NumberFormattingInfo(
        Me.EvaluateExpression(lQlikSenseAppDatasource.DynamicThousandsSeparator).ToString(),
        Me.EvaluateExpression(lQlikSenseAppDatasource.DynamicDecimalSeparator).ToString()
      )

    End Function

    ''' <summary>
    ''' Each of the four getters lists the app's variables and may evaluate an expression, so one
    ''' call can cost four listings and four evaluations; GetFieldValues calls it once per
    ''' invocation.
    ''' </summary>
    Friend Function GetDefaultNumberFormattingInfo() As NumberFormattingInfo

      Return New NumberFormattingInfo(
        Me.GetDefaultNumberThousandsSeparator(),
        Me.GetDefaultNumberDecimalSeparator(),
        Me.GetDefaultMoneyThousandsSeparator(),
        Me.GetDefaultMoneyDecimalSeparator()
      )

    End Function

    ''' <summary>
    ''' Falls back to "." when the app has no DecimalSep variable; otherwise the evaluated result is
    ''' returned as a string.
    ''' </summary>
    Private Function GetDefaultNumberDecimalSeparator() As String

      If Not Me.GetVariableNames().Contains("DecimalSep") Then
        Return "."
      End If

      Return Me.EvaluateExpression("=DecimalSep").ToString()

    End Function

    ''' <summary>
    ''' Falls back to "," when the app has no ThousandSep variable.
    ''' </summary>
    Private Function GetDefaultNumberThousandsSeparator() As String

      If Not Me.GetVariableNames().Contains("ThousandSep") Then
        Return ","
      End If

      Return Me.EvaluateExpression("=ThousandSep").ToString()

    End Function

    ''' <summary>
    ''' Falls back to "." when the app has no MoneyDecimalSep variable.
    ''' </summary>
    Private Function GetDefaultMoneyDecimalSeparator() As String

      If Not Me.GetVariableNames().Contains("MoneyDecimalSep") Then
        Return "."
      End If

      Return Me.EvaluateExpression("=MoneyDecimalSep").ToString()

    End Function

    ''' <summary>
    ''' Falls back to "," when the app has no MoneyThousandSep variable.
    ''' </summary>
    Private Function GetDefaultMoneyThousandsSeparator() As String

      If Not Me.GetVariableNames().Contains("MoneyThousandSep") Then
        Return ","
      End If

      Return Me.EvaluateExpression("=MoneyThousandSep").ToString()

    End Function

    ''' <summary>
    ''' Turns a Sense format code into a .NET one character by character. "d" and "D" swap case; "Y"
    ''' becomes "y" and "T" becomes "t". "h" becomes "H" unless the format contains "tt" or "TT".
    ''' The first character of the decimal separator maps to "." and that of the thousands separator
    ''' to ",". Bracketed text is left out together with its brackets. Example: "DD.MM.YYYY hh:mm"
    ''' with separators "." and "," gives "dd.MM.yyyy HH:mm".
    ''' </summary>
    Friend Shared Function ConvertFromSenseFormatString(
      pFormatString As String,
      pDecimalSeparator As String,
      pThousandsSeparator As String
    ) As String

      Dim lFormatString As String = String.Empty
      Dim lResultCode As StringBuilder = New StringBuilder()
      Dim lIs12HourFormat As Boolean = False
      Dim lImmuneToMapping As Boolean = False

      lFormatString = If(pFormatString Is Nothing, String.Empty, pFormatString)
      lIs12HourFormat = lFormatString.Contains("tt") OrElse lFormatString.Contains("TT")

      With lResultCode
        For Each lCharacter As Char In lFormatString

          ' An opening bracket starts the skipped region and is itself skipped, because the check
          ' below already sees the flag set.
          If CStr(lCharacter) = "[" Then
            lImmuneToMapping = True
          End If

          If CStr(lCharacter) = "]" Then
            lImmuneToMapping = False
            Continue For
          End If

          If lImmuneToMapping Then
            Continue For
          End If

          Select Case lCharacter

            Case "d"c
              .Append("D")

            Case "D"c
              .Append("d")

            Case "Y"c
              .Append("y")

            Case "T"c
              .Append("t")

            Case "h"c
              .Append(If(lIs12HourFormat, "h", "H"))

            ' The letter cases come first in the Select, so they take precedence if a separator is
            ' one of those letters.
            Case CChar(pDecimalSeparator)
              .Append(".")

            Case CChar(pThousandsSeparator)
              .Append(",")

            Case Else
              .Append(lCharacter)

          End Select

        Next
      End With

      Return lResultCode.ToString()

    End Function

#Region "Sense"

    ''' <summary>
    ''' Works only for sheets. The sheet id is inserted into the app's visitor URL template,
    ''' "/options/clearselections" is appended, and each filtered field adds "/select/", the encoded
    ''' field name and its filtered values joined by ";". Example: field Region filtered to A and B
    ''' adds "/select/Region/A;B".
    ''' </summary>
    Friend Overrides Function GetVisitorUrl(
      pObjectId As String,
      pApplyCurrentFilters As Boolean
    ) As String

      Dim lBuilder As UriBuilder = Nothing

      If TypeOf Me.GetGenericObject(pObjectId) IsNot QsSheet Then
        Throw New Exception("Visitor URLs for datasources of type '" & Me.GetType().Name & "' can only be created for sheets.")
      End If

      lBuilder = New UriBuilder(Me.App.Settings.VisitorUrlTemplate.Replace("%%SheetId%%", pObjectId))

      With lBuilder
        .Path &= "/options/clearselections"
        For Each lFieldName As String In Me.GetFilteredFieldNames()
          .Path &= "/select/" & WebSupporter.EncodeUriComponent(lFieldName) & "/" & String.Join(";", Me.GetFieldValues(lFieldName, DatasourceFieldValueSelector.Filtered))
        Next
      End With

      Return lBuilder.ToString()

    End Function

    ''' <summary>
    ''' Always true for this connector; KeepAlive below supplies the periodic activity.
    ''' </summary>
    Friend Overrides Function RequiresKeepAlive() As Boolean
      Return True
    End Function

    ''' <summary>
    ''' Evaluates a small expression and discards the result; only the engine activity matters.
    ''' </summary>
    Friend Overrides Sub KeepAlive()

      Me.EvaluateExpression("=year(today())")

    End Sub

#End Region

#End Region

#Region "Nested Classes"

    ''' <summary>
    ''' Tracks the fields this connector has locked so they can all be unlocked around a graphic
    ''' extraction and locked again afterwards. A token counter lets such calls nest: only the
    ''' outermost removal unlocks and only the final restore relocks. While the count is above zero,
    ''' LockField and UnlockField throw, so filter changes during an extraction fail instead of
    ''' getting the lists out of step.
    ''' </summary>
    Private Class QlikSenseAppFieldLockManager

      Private ReadOnly Property Connector As QlikSenseAppConnector = Nothing

      Private ReadOnly Property LockedFieldNames As New List(Of String)

      Private ReadOnly Property TemporarilyUnlockedFieldNames As New List(Of String)

      Private ReadOnly Property IsInTemporarilyUnlockedMode As Boolean
        Get
          ' Any non-zero count, even a negative one, reads as temporarily unlocked mode.
          Return CBool(Me.TemporarilyUnlockedModeTokens)
        End Get
      End Property

      Private Property TemporarilyUnlockedModeTokens As Integer = 0

      Friend Sub New(
        pConnector As QlikSenseAppConnector
      )

        _Connector = pConnector

      End Sub

      Friend Sub LockField(
        pName As String
      )

        ' Locking is refused in temporarily unlocked mode because the field would be relocked and
        ' tracked inconsistently when the locks are restored.
        If Me.IsInTemporarilyUnlockedMode Then
          Throw New Exception("Fields cannot be locked while in temporarily unlocked field mode.")
        End If

        Me.Connector.App.LockField(pName)

        ' Keeps each name once, so a single UnlockField removes it from tracking.
        If Not Me.LockedFieldNames.Contains(pName) Then
          Me.LockedFieldNames.Add(pName)
        End If

      End Sub

      Friend Sub UnlockField(
        pName As String
      )

        If Me.IsInTemporarilyUnlockedMode Then
          Throw New Exception("Fields cannot be unlocked while in temporarily unlocked field mode.")
        End If

        Me.Connector.App.UnlockField(pName)

        If Me.LockedFieldNames.Contains(pName) Then
          Me.LockedFieldNames.Remove(pName)
        End If

      End Sub

      Friend Sub TemporarilyRemoveFieldLocks()

        If Not Me.IsInTemporarilyUnlockedMode Then

          ' The names are copied first because UnlockField removes them from LockedFieldNames,
          ' which would change that list while it was being iterated.
          Me.TemporarilyUnlockedFieldNames.AddRange(Me.LockedFieldNames)

          ' The token count is still zero here, so UnlockField does not throw; it is incremented
          ' only after the unlocking is done.
          For Each lFieldName As String In Me.TemporarilyUnlockedFieldNames
            Me.UnlockField(lFieldName)
          Next

        End If

        Me.TemporarilyUnlockedModeTokens += 1

      End Sub

      Friend Sub RestoreTemporarilyRemovedFieldLocks()

        ' Decremented first so that, when the count reaches zero, LockField no longer sees the
        ' unlocked mode and relocks each field, adding it back to LockedFieldNames.
        Me.TemporarilyUnlockedModeTokens -= 1

        If Not Me.IsInTemporarilyUnlockedMode Then

          For Each lFieldName As String In Me.TemporarilyUnlockedFieldNames
            Me.LockField(lFieldName)
          Next

          Me.TemporarilyUnlockedFieldNames.Clear()

        End If

      End Sub

    End Class

    ''' <summary>
    ''' A browser content extractor that only navigates to the requested URL; ReadServerThemeContent
    ''' then reads the loaded page's HTML from the result of GetContent.
    ''' </summary>
    Private Class ThemeExtractor
      Inherits WebBrowserContentExtractor

      Protected Overrides Sub ExtractContentInternally()
        MyBase.View.LoadUrl(MyBase.Options.Url)
      End Sub

    End Class

#End Region

  End Class

End Namespace
