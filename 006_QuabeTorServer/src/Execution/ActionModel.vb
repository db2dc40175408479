' Keeps a registry of the concrete action classes found in the loaded assemblies and maps action
' types to the UI symbols used to draw them. Initialize scans the app domain and appends matches
' to a shared list, which GetTypes then returns. Initialize must therefore run before GetTypes is
' used, and a second call would add the same types again. GetSymbol and GetClosingSymbol map by
' exact runtime type, each with an overload taking an action instance. MayBeUsedInHierarchy reads
' a type's ActionAttribute to decide where the action may be placed.
Imports System.Reflection
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Ui

Namespace Execution

  Friend Class ActionModel

    ''' <summary>
    ''' Only Initialize appends to this list, and GetTypes hands out this same list object rather
    ''' than a snapshot.
    ''' </summary>
    Private Shared ReadOnly Property CachedActionTypes As New List(Of Type)

    Friend Shared Sub Initialize()

      ' Only assemblies already loaded when Initialize runs are scanned; an assembly loaded
      ' afterwards contributes nothing until Initialize is called again.
      For Each _Assembly In AppDomain.CurrentDomain.GetAssemblies()
        ' A library whose types refer to another build of a dependency (the Snowflake client's
        ' netstandard build against the AWS core's net472 build) throws here; the types that load
        ' are enough, since actions are the server's own.
        Dim _Types As Type()
        Try
          _Types = _Assembly.GetTypes()
        Catch _Exception As ReflectionTypeLoadException
          ' ReflectionTypeLoadException.Types holds Nothing for each type that failed to load, so
          ' those entries are dropped and the rest are kept.
          _Types = _Exception.Types.Where(Function(qType) qType IsNot Nothing).ToArray()
        End Try
        For Each _Type In _Types
          ' IsAbstract excludes abstract bases and interfaces. IsAssignableFrom accepts Action
          ' itself as well as any derived class, so any non-abstract match is listed.
          If _Type.IsAbstract = False AndAlso GetType(Persistency.Entities.Action).IsAssignableFrom(_Type) Then
            ActionModel.CachedActionTypes.Add(_Type)
          End If
        Next
      Next

    End Sub

    Friend Shared Function GetTypes() As IEnumerable(Of Type)

      Return ActionModel.CachedActionTypes

    End Function

    ''' <summary>
    ''' Returns Nothing when the type carries no ActionAttribute. GetCustomAttribute(Of T) throws
    ''' when more than one such attribute is applied.
    ''' </summary>
    Private Shared Function GetAttribute(pType As Type) As ActionAttribute

      Return pType.GetCustomAttribute(Of ActionAttribute)()

    End Function

    ''' <summary>
    ''' Select Case compares Type values by equality, so only the exact listed type matches. A
    ''' subclass of, for example, GroupAction falls through to Case Else and throws. Several types
    ''' share a symbol: FilterDatasourceFieldAction and RemoveDatasourceFieldFilterAction both
    ''' return Symbol.Filter.
    ''' </summary>
    Friend Shared Function GetSymbol(pType As Type) As Symbol

      Select Case pType
        Case GetType(ActivateCultureAction)
          Return Symbol.Culture
        Case GetType(ActivateDatasourceBookmarkAction)
          Return Symbol.Filter
        Case GetType(ActivateDatasourceThemeAction)
          Return Symbol.Style
        Case GetType(AddContentToFileCollectionAction)
          Return Symbol.Folder
        Case GetType(ClickDatasourceButtonAction)
          Return Symbol.Datasource
        Case GetType(ConvertContentAction)
          Return Symbol.Convert
        Case GetType(CreateFileCollectionAction)
          Return Symbol.Folder
        Case GetType(CreateReportDocumentAction)
          Return Symbol.Report
        Case GetType(CycleAction)
          Return Symbol.GroupStart
        Case GetType(ImpersonateAction)
          Return Symbol.GroupStart
        Case GetType(DistributeReportDocumentToLibraryAction)
          Return Symbol.Report
        Case GetType(FilterDynamicDatasourceFieldsAction)
          Return Symbol.Filter
        Case GetType(ExecuteCodeAction)
          Return Symbol.Expression
        Case GetType(ExecuteTaskAction)
          Return Symbol.Start
        Case GetType(FilterDatasourceFieldAction)
          Return Symbol.Filter
        Case GetType(GroupAction)
          Return Symbol.GroupStart
        Case GetType(InitializeDatasourceObjectAction)
          Return Symbol.Datasource
        Case GetType(MergeFileCollectionContentAction)
          Return Symbol.MergeDocuments
        Case GetType(MergeReportDocumentAction)
          Return Symbol.MergeDocuments
        Case GetType(OutputDebugInformationAction)
          Return Symbol.Bug
        Case GetType(PrintContentAction)
          Return Symbol.Printer
        Case GetType(RebuildDatasourceCacheAction)
          Return Symbol.Datasource
        Case GetType(ReloadDatasourceAction)
          Return Symbol.Datasource
        Case GetType(ReloadValueTableAction)
          Return Symbol.Table
        Case GetType(RemoveAllContentFromFileCollectionAction)
          Return Symbol.Folder
        Case GetType(RemoveAllDatasourceFieldFiltersAction)
          Return Symbol.Filter
        Case GetType(RemoveDatasourceFieldFilterAction)
          Return Symbol.Filter
        Case GetType(RemoveDatasourceFieldFilterRestrictionsAction)
          Return Symbol.Datasource
        Case GetType(RunApplicationAction)
          Return Symbol.Shell
        Case GetType(SaveContentToFileSystemAction)
          Return Symbol.Save
        Case GetType(SaveContentToDownloadCacheAction)
          Return Symbol.Download
        Case GetType(SaveDatasourceAction)
          Return Symbol.Datasource
        Case GetType(SaveDatasourceToFileSystemAction)
          Return Symbol.Datasource
        Case GetType(SaveReducedDatasourceToFileSystemAction)
          Return Symbol.Save
        Case GetType(SaveSplittedReportDocumentToFileCollectionAction)
          Return Symbol.Save
        Case GetType(SaveSplittedReportDocumentToFileSystemAction)
          Return Symbol.Save
        Case GetType(SendEMailAction)
          Return Symbol.EMail
        Case GetType(SetDatasourceVariableAction)
          Return Symbol.Variable
        Case GetType(SetLocalVariableAction)
          Return Symbol.Variable
        Case GetType(SortDatasourceObjectAction)
          Return Symbol.SortedAscending
        Case GetType(StopTaskExecutionAction)
          Return Symbol.StopOperation
        Case GetType(SynchronizeUserDirectoryAction)
          Return Symbol.UserDirectory
        Case GetType(UploadContentToAmazonAwsS3Action)
          Return Symbol.AmazonAws
        Case GetType(UploadContentToBoxAction)
          Return Symbol.Upload
        Case GetType(UploadContentToGoogleDriveAction)
          Return Symbol.Upload
        Case GetType(UploadContentToDropboxAction)
          Return Symbol.Dropbox
        Case GetType(UploadContentToFilesComAction)
          Return Symbol.Upload
        Case GetType(UploadContentToFtpAction)
          Return Symbol.Upload
        Case GetType(UploadContentToSharePointAction)
          Return Symbol.Upload
        Case GetType(WriteTextFileAction)
          Return Symbol.TextFile
        ' Every type that Initialize collects needs a case here, or asking for its symbol throws.
        Case Else
          Throw New Exception("The action type '" & pType.Name & "' does not have a symbol.")
      End Select

    End Function

    ''' <summary>
    ''' The lookup uses the instance's runtime type, so the same exact-match rule applies. A Nothing
    ''' action fails on GetType before the lookup starts.
    ''' </summary>
    Friend Shared Function GetSymbol(pAction As Persistency.Entities.Action) As Symbol

      Return ActionModel.GetSymbol(pAction.GetType)

    End Function

    ''' <summary>
    ''' Only CycleAction, GroupAction and ImpersonateAction have a closing symbol. They are exactly
    ''' the types GetSymbol maps to GroupStart, so each opens with GroupStart and closes with
    ''' GroupEnd. Calling this for any other action throws.
    ''' </summary>
    Friend Shared Function GetClosingSymbol(pType As Type) As Symbol

      Select Case pType
        Case GetType(CycleAction)
          Return Symbol.GroupEnd
        Case GetType(GroupAction)
          Return Symbol.GroupEnd
        Case GetType(ImpersonateAction)
          Return Symbol.GroupEnd
        Case Else
          Throw New Exception("The action type '" & pType.Name & "' does not have a closing symbol.")
      End Select

    End Function

    Friend Shared Function GetClosingSymbol(pAction As Persistency.Entities.Action) As Symbol

      ' Delegates by runtime type, so a derived class of a grouping action has no closing symbol
      ' and throws.
      Return ActionModel.GetClosingSymbol(pAction.GetType)

    End Function

    ''' <summary>
    ''' Returns False both when the type has no ActionAttribute and when the attribute's
    ''' HierarchyTypes lacks pHierarchyType. An unattributed action type is therefore allowed in no
    ''' hierarchy at all.
    ''' </summary>
    Friend Shared Function MayBeUsedInHierarchy(pType As Type, pHierarchyType As ActionHierarchyType) As Boolean

      Dim _Attribute = ActionModel.GetAttribute(pType)

      If _Attribute Is Nothing Then Return False
      If _Attribute.HierarchyTypes.Contains(pHierarchyType) Then Return True

      Return False

    End Function

  End Class

End Namespace
