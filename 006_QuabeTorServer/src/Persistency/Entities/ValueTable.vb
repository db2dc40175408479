' Stores a table of values read from a datasource as a serialized byte blob, and answers lookups
' that filter those values by user. Reload pulls values through a datasource connector, writes
' (user key, expression code) pairs through ValueTableSerializer into Content, stamps the reload
' time and persists. GetEntries and both Query overloads parse Content again on every call and
' pick entries according to UserMatchingMode. The file also holds several small persisted entities
' and MergeReportDocumentAction. That action takes a report document from the current task
' execution context, merges it with referenced content files in an order set by MergeType, and
' either overwrites the document or registers a modified copy under a new name.
Option Strict On
Option Explicit On
Option Infer Off
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Validation
Imports QuabeTor.Server.Localization

Namespace Persistency.Entities
  Friend Class ValueTable
    Inherits WorkspaceEntity
    Implements IHaveAName


#Region "Public Constructors"
    ''' <summary>
    ''' Content starts empty, so GetEntries yields no entries until Reload has run;
    ''' LastReloadDateTimeUtc starts at Date.MaxValue and is replaced by the real UTC time on each
    ''' Reload.
    ''' </summary>
    Public Sub New()
      Me.Name = String.Empty
      Me.Datasource = Nothing
      Me.UserMatchingMode = ValueTable.ValueTableUserMatchingMode.None
      Me.UserFieldName = String.Empty
      Me.ValueFieldName = String.Empty
      Me.Content = New Byte() {}
      Me.LastReloadDateTimeUtc = Date.MaxValue
    End Sub
#End Region '"Public Constructors"

#Region "Properties"
    ''' <summary>
    ''' Selects which user property Query compares entry keys against; with None every entry applies
    ''' to every user and no user field is read.
    ''' </summary>
    Friend Enum ValueTableUserMatchingMode As Byte
      None = 0
      CustomUsername = 1
      WindowsAccountName = 2
      CustomUsernameOrWindowsAccountName = 3
      MatchCode = 4
      EMailAddress = 5
    End Enum

    ''' <summary>
    ''' Produces the Content format: a flat run of length-prefixed strings, read in pairs as key
    ''' then expression code, with no count or header, so the reader stops only at the end of the
    ''' stream.
    ''' </summary>
    Friend Class ValueTableSerializer
      Implements IDisposable


      Friend Sub New()
        MyBase.New()
        _Stream = New System.IO.MemoryStream
        _Writer = New System.IO.BinaryWriter(Me.Stream)
      End Sub


      ''' <summary>
      ''' The write order, key then code, must match the read order in DeserializeValues; the
      ''' expression is stored as its ToCode text and rebuilt with Expression.FromCode.
      ''' </summary>
      Friend Sub AppendData(ByVal pUserMatch As String, ByVal pExpression As Expression)
        Me.Writer.Write(pUserMatch)
        Me.Writer.Write(pExpression.ToCode)
      End Sub

      Friend Function GetContent() As Byte()
        Return Me.Stream.ToArray
      End Function

      ''' <summary>
      ''' Checks Position against Length before each pair, so an empty array returns an empty list;
      ''' an array ending after a key but before its code makes the second ReadString throw. Results
      ''' are collected into a list so both streams can be closed before returning.
      ''' </summary>
      Friend Shared Function DeserializeValues(ByVal pContent As Byte()) As IEnumerable(Of KeyValuePair(Of String, Expression))
        Dim mResults As New List(Of KeyValuePair(Of String, Expression))

        Using mStream As New System.IO.MemoryStream(pContent)
          Using mReader As New System.IO.BinaryReader(mStream)
            Do
              If mStream.Position = mStream.Length Then Exit Do
              mResults.Add(New KeyValuePair(Of String, Expression)(mReader.ReadString, Expression.FromCode(mReader.ReadString)))
            Loop
          End Using
        End Using

        Return mResults
      End Function

      Private ReadOnly Property Stream As System.IO.MemoryStream = Nothing
      Private ReadOnly Property Writer As System.IO.BinaryWriter = Nothing
      ''' <summary>
      ''' The IsDisposed flag makes repeated Dispose calls do nothing after the first one.
      ''' </summary>
      Private Sub IDisposable_Dispose() Implements IDisposable.Dispose
        If Not Me.IsDisposed Then
          Me.IsDisposed = True

          Me.Writer.Dispose()
          Me.Stream.Dispose()
        End If

        GC.SuppressFinalize(Me)
      End Sub

      Private Property IsDisposed As Boolean = False
    End Class '"ValueTableSerializer"

    ''' <summary>
    ''' Exposes Name through IHaveAName without adding a second public member.
    ''' </summary>
    Private ReadOnly Property IHaveAName_Name As String Implements IHaveAName.Name
      Get
        Return Me.Name
      End Get
    End Property

    <EntityProperty(EntityPropertyFeature.Indexed)>
    Friend Property Name As String
    <EntityProperty()>
    Friend Property Datasource As Datasource
    <EntityProperty()>
    Friend Property UserMatchingMode As ValueTable.ValueTableUserMatchingMode
    <EntityProperty()>
    Friend Property UserFieldName As String
    <EntityProperty()>
    Friend Property ValueFieldName As String
    <EntityProperty()>
    Friend Property Content As Byte()
    <EntityProperty()>
    Friend Property LastReloadDateTimeUtc As DateTime
#End Region '"Properties"

#Region "Protected Methods"
    ''' <summary>
    ''' UserFieldName is required only when UserMatchingMode is not None, because Reload reads the
    ''' user field only in that case.
    ''' </summary>
    Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)
      MyBase.CollectValidationMessages(pResult)

      '--- Check "Name" property
      If Me.Name = String.Empty Then pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage("Name"))

      '--- Check "Datasource" property
      If Me.Datasource Is Nothing Then pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage("Datasource"))

      '--- Check "ValueFieldName" property
      If Me.ValueFieldName = String.Empty Then pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage("ValueFieldName"))

      '--- Check "UserFieldName" property
      If (Me.UserMatchingMode <> ValueTable.ValueTableUserMatchingMode.None) AndAlso (Me.UserFieldName = String.Empty) Then pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage("UserFieldName"))
    End Sub

    ''' <summary>
    ''' The caption combines the localized phrase for this entity type with the table's Name.
    ''' </summary>
    Friend Overrides Function GetCaption() As LocalizableString
      Return New LocalizableString(LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType), Me.Name)
    End Function
#End Region '"Protected Methods"

#Region "Friend Methods"
    ''' <summary>
    ''' Inside a running task the connector comes from the current execution context; outside one it
    ''' is created directly from Datasource. Either way Datasource must be set, which validation
    ''' requires.
    ''' </summary>
    Friend Sub Reload()
      Dim mExecutionContext As Execution.TaskExecutionContext = Execution.TaskExecutionContext.Current
      Dim mDatasourceConnector As Connectors.DatasourceConnector

      If mExecutionContext Is Nothing Then
        mDatasourceConnector = Me.Datasource.CreateConnector(Nothing)
      Else
        mDatasourceConnector = mExecutionContext.GetDatasourceConnector(Me.Datasource)
      End If

      ' In None mode each value of ValueFieldName is stored with an empty key. Otherwise, for each
      ' value of UserFieldName, the connector is filtered on that field with the single value, and
      ' the Applicable values of ValueFieldName are stored under the user value's ToString.
      Using mSerializer As New ValueTable.ValueTableSerializer
        Select Case Me.UserMatchingMode
          Case ValueTable.ValueTableUserMatchingMode.None
            For Each mValue As Object In mDatasourceConnector.GetFieldValues(Me.ValueFieldName, Connectors.DatasourceFieldValueSelector.All)
              mSerializer.AppendData(String.Empty, Expression.FromConstant(mValue))
            Next '"mValue"

          Case Else
            For Each mUserName As Object In mDatasourceConnector.GetFieldValues(Me.UserFieldName, Connectors.DatasourceFieldValueSelector.All)
              mDatasourceConnector.FilterField(Me.UserFieldName, New Server.Collections.ObjectList(mUserName), False, False)

              For Each mValue As Object In mDatasourceConnector.GetFieldValues(Me.ValueFieldName, Connectors.DatasourceFieldValueSelector.Applicable)
                mSerializer.AppendData(mUserName.ToString, Expression.FromConstant(mValue))
              Next '"mValue"
            Next '"mUserName"
        End Select

        ' Content is replaced only after every pair has been written; if the connector throws, the
        ' old Content and timestamp stay and Persist is not reached.
        Me.Content = mSerializer.GetContent
      End Using

      Me.LastReloadDateTimeUtc = Date.UtcNow
      Me.Persist()
    End Sub

    ''' <summary>
    ''' No cached copy exists, so each call parses the whole Content blob again.
    ''' </summary>
    Friend Function GetEntries() As IEnumerable(Of KeyValuePair(Of String, Expression))
      Return ValueTable.ValueTableSerializer.DeserializeValues(Me.Content)
    End Function

    ''' <summary>
    ''' Keys and user properties are both lowered before comparing, so key "Alice" matches custom
    ''' username "alice". Entries with the same key each add their value, so results can repeat. The
    ''' MatchCode and EMailAddress cases skip users whose value is empty, so an empty key never
    ''' matches them.
    ''' </summary>
    Friend Function Query(ByVal pUser As User) As IEnumerable(Of Expression)
      Dim mResults As New List(Of Expression)

      For Each mEntry As KeyValuePair(Of String, Expression) In Me.GetEntries
        Select Case Me.UserMatchingMode
          Case ValueTable.ValueTableUserMatchingMode.None
            mResults.Add(mEntry.Value)

          Case ValueTable.ValueTableUserMatchingMode.CustomUsername
            If (pUser.HasCustomCredentials) AndAlso (pUser.CustomUsername.ToLower = mEntry.Key.ToLower) Then mResults.Add(mEntry.Value)

          Case ValueTable.ValueTableUserMatchingMode.WindowsAccountName
            If (pUser.HasWindowsAccount) AndAlso (pUser.WindowsAccountName.ToLower = mEntry.Key.ToLower) Then mResults.Add(mEntry.Value)

          Case ValueTable.ValueTableUserMatchingMode.CustomUsernameOrWindowsAccountName
            ' OrElse adds an entry at most once, even when both the Windows account name and the
            ' custom username equal the key.
            If ((pUser.HasWindowsAccount) AndAlso (pUser.WindowsAccountName.ToLower = mEntry.Key.ToLower)) OrElse
              ((pUser.HasCustomCredentials) AndAlso (pUser.CustomUsername.ToLower = mEntry.Key.ToLower)) Then mResults.Add(mEntry.Value)

          Case ValueTable.ValueTableUserMatchingMode.MatchCode
            If (pUser.MatchCode <> String.Empty) AndAlso (pUser.MatchCode.ToLower = mEntry.Key.ToLower) Then mResults.Add(mEntry.Value)

          Case ValueTable.ValueTableUserMatchingMode.EMailAddress
            If (pUser.EMailAddress <> String.Empty) AndAlso (pUser.EMailAddress.ToLower = mEntry.Key.ToLower) Then mResults.Add(mEntry.Value)
        End Select '"Me.UserMatchingMode"
      Next '"mEntry"

      Return mResults
    End Function

    ''' <summary>
    ''' Matches the given string directly against the keys, ignoring case, for every mode except
    ''' None; in those modes a Nothing argument throws on ToLower.
    ''' </summary>
    Friend Function Query(ByVal pUserMatch As String) As IEnumerable(Of Expression)
      Dim mResults As New List(Of Expression)

      For Each mEntry As KeyValuePair(Of String, Expression) In Me.GetEntries
        Select Case Me.UserMatchingMode
          Case ValueTable.ValueTableUserMatchingMode.None
            mResults.Add(mEntry.Value)

          Case Else
            If pUserMatch.ToLower = mEntry.Key.ToLower Then mResults.Add(mEntry.Value)
        End Select '"Me.UserMatchingMode"
      Next '"mEntry"

      Return mResults
    End Function
#End Region '"Friend Methods"
  End Class '"ValueTable"

  ''' <summary>
  ''' Base for exclusion settings; ReplacementText stays Nothing until a value is assigned.
  ''' </summary>
  Friend MustInherit Class VisualizationReportElementExclusionSettings
    Inherits ComponentEntity


#Region "Properties"
    <EntityProperty()>
    Friend Property ReplacementText As Expression
#End Region '"Properties"

#Region "Protected Constructors"
    Protected Sub New()
      Me.ReplacementText = Nothing
    End Sub
#End Region '"Protected Constructors"
  End Class '"VisualizationReportElementExclusionSettings"

  ''' <summary>
  ''' Pairs a parameter name with its evaluated values; the parameterless constructor leaves Value
  ''' as Nothing.
  ''' </summary>
  Friend Class EvaluatedParameterValue
    Inherits ComponentEntity


#Region "Properties"
    <EntityProperty()>
    Friend Property ParameterName As String
    <EntityProperty()>
    Friend Property Value As QuabeTor.Server.Collections.ObjectList
#End Region '"Properties"

#Region "Public Constructors"
    Friend Sub New()
      Me.ParameterName = String.Empty
      Me.Value = Nothing
    End Sub

    Friend Sub New(ByVal pParameterName As String, ByVal pValue As QuabeTor.Server.Collections.ObjectList)
      Me.ParameterName = pParameterName
      Me.Value = pValue
    End Sub
#End Region '"Public Constructors"
  End Class '"EvaluatedParameterValue"

  Friend Class ExpressionParameterExpressionPortion
    Inherits ExpressionPortion


#Region "Properties"
    <EntityProperty()>
    Friend Property Name As String
#End Region '"Properties"

#Region "Public Constructors"
    Friend Sub New()
      Me.Name = String.Empty
    End Sub

    Friend Sub New(ByVal pName As String)
      Me.Name = pName
    End Sub
#End Region '"Public Constructors"

#Region "Friend Methods"
    ''' <summary>
    ''' Renders the parameter reference as the name in square brackets, for example Region becomes
    ''' "[Region]".
    ''' </summary>
    Friend Overrides Function ToCode() As String
      Return "[" & Me.Name & "]"
    End Function
#End Region '"Friend Methods"
  End Class '"ExpressionParameterExpressionPortion"

  <Execution.Action(Execution.ActionHierarchyType.FullActionHierarchy)>
  Friend Class MergeReportDocumentAction
    Inherits ReportDocumentCreatingAction


    ''' <summary>
    ''' No member has the value zero; the constructor's default is AppendContentToReportDocument.
    ''' </summary>
    Friend Enum MergeReportDocumentActionMergeType As Byte
      InsertContentBeforeReportDocument = 1
      AppendContentToReportDocument = 2
    End Enum

#Region "Properties"
    <EntityProperty()>
    Friend Property ReportDocumentName As String
    <EntityProperty()>
    Friend Property ContentReference As ContentReference
    <EntityProperty()>
    Friend Property MergeType As MergeReportDocumentActionMergeType
    <EntityProperty()>
    Friend Property CreateNewReportDocument As Boolean
    <EntityProperty()>
    Friend Property NewReportDocumentName As String
    <EntityProperty()>
    Friend Property NewReportDocumentTitle As Expression
#End Region '"Properties"

#Region "Public Constructors"
    Public Sub New()
      Me.ReportDocumentName = String.Empty
      Me.ContentReference = New QuabeTor.Server.Persistency.Entities.ContentReference
      Me.MergeType = MergeReportDocumentActionMergeType.AppendContentToReportDocument
      Me.CreateNewReportDocument = False
      Me.NewReportDocumentName = String.Empty
      Me.NewReportDocumentTitle = Nothing
    End Sub
#End Region '"Public Constructors"

#Region "Protected Methods"
    Protected Overrides Sub CollectValidationMessages(pResult As Validation.EntityValidationResult)
      MyBase.CollectValidationMessages(pResult)

      If Me.ReportDocumentName = String.Empty Then pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage("ReportDocumentName"))
    End Sub
#End Region '"Protected Methods"

#Region "Friend Methods"
    Friend Overrides Function GetFormattedActionCaption() As LocalizableString
      Return New LocalizableString(LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType, "Action"), Me.ReportDocumentName)
    End Function

    ''' <summary>
    ''' Always returns True; failures surface as exceptions from the context, the merge or the
    ''' expression evaluation.
    ''' </summary>
    Friend Overrides Function ExecuteAction() As Boolean
      Dim mMemoryFiles As New List(Of Io.MemoryFile)
      Dim mReportDocument As ReportDocument = Nothing
      Dim mNewReportDocument As ReportDocument = Nothing
      Dim mNewTagList As List(Of String) = Nothing
      Dim mMergedMemoryFile As QuabeTor.Server.Io.MemoryFile = Nothing

      '--- Addd files
      mReportDocument = Execution.TaskExecutionContext.Current.GetReportDocument(Me.ReportDocumentName)
      ' Content files go in first, so the MergeType branch only chooses where the document itself
      ' is placed.
      mMemoryFiles.AddRange(Me.ContentReference.GetFiles)

      ' With content files A and B, Insert gives [A, B, document] and Append gives [document, A,
      ' B]; the merge then produces the report document's file type.
      Select Case Me.MergeType
        Case MergeReportDocumentActionMergeType.InsertContentBeforeReportDocument
          ' The document's password from the execution context goes with its content, so a
          ' protected document can be read during the merge.
          mMemoryFiles.Add(New Io.MemoryFile(Io.IoSupporter.GetExtension(mReportDocument.FileType), mReportDocument.Content, Execution.TaskExecutionContext.Current.GetReportDocumentPassword(Me.ReportDocumentName)))

        Case MergeReportDocumentActionMergeType.AppendContentToReportDocument
          mMemoryFiles.Insert(0, New Io.MemoryFile(Io.IoSupporter.GetExtension(mReportDocument.FileType), mReportDocument.Content, Execution.TaskExecutionContext.Current.GetReportDocumentPassword(Me.ReportDocumentName)))
      End Select

      '--- Create merged memory file
      mMergedMemoryFile = QuabeTor.Server.Io.MemoryFile.Merge(mMemoryFiles, mReportDocument.FileType)

      '--- Applies changes
      If Me.CreateNewReportDocument Then
        ' The copy is marked as coming from a merge; its title is replaced only when
        ' NewReportDocumentTitle is set, otherwise the copied title stays.
        mNewReportDocument = DirectCast(mReportDocument.GetCopy, ReportDocument)
        mNewReportDocument.SetOriginMergeOperation()

        '--- Evaluate title
        If Me.NewReportDocumentTitle IsNot Nothing Then mNewReportDocument.Title = Me.NewReportDocumentTitle.EvaluateScalar(Of String)()

        '--- Sets content
        mNewReportDocument.Content = mMergedMemoryFile.Content
        ' The creation time is set only on the copy; the overwrite path leaves the original's
        ' metadata as it was.
        mNewReportDocument.CreationDateTimeUtc = Date.UtcNow

        '--- Add document
        Execution.TaskExecutionContext.Current.SetReportDocument(Me.NewReportDocumentName, mNewReportDocument)

        '--- Store password
        If mMemoryFiles.First.Password <> String.Empty Then Execution.TaskExecutionContext.Current.StoreReportDocumentPassword(mNewReportDocument, mMemoryFiles.First.Password)

        '--- Create and set tags
        mNewTagList = New List(Of String)
        ' The new tag list keeps the copy's tags first, then adds content tags not yet present;
        ' for example a, b plus b, c gives a, b, c. Contains compares case-sensitively.
        mNewTagList.AddRange(mNewReportDocument.Tags)

        For Each mTag As String In Me.ContentReference.GetTags
          If Not mNewTagList.Contains(mTag) Then mNewTagList.Add(mTag)
        Next '"mTag"

        mNewReportDocument.Tags = mNewTagList.ToArray
      Else
        ' Overwrites the original document's content in place; its title, tags and stored password
        ' are left unchanged.
        mReportDocument.Content = mMergedMemoryFile.Content
      End If

      Return True
    End Function

    ''' <summary>
    ''' The start and finish entries open and close a log group around the merge; only the start
    ''' message gets the document name as argument.
    ''' </summary>
    Protected Overrides Function CreateStartExecutionLogEntry() As Execution.ExecutionLogEntry
      Return New Execution.ExecutionLogEntry(Execution.ExecutionLogEntry.ExecutionLogEntryIndentType.OpenGroup, QuabeTor.Server.Data.Notification.NotificationType.Information, "[@" & LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.MergingReportDocument.Message@]", New LocalizableString() {Me.ReportDocumentName}, String.Empty, String.Empty)
    End Function

    Protected Overrides Function CreateFinishedExecutionLogEntry() As Execution.ExecutionLogEntry
      Return New Execution.ExecutionLogEntry(Execution.ExecutionLogEntry.ExecutionLogEntryIndentType.CloseGroup, QuabeTor.Server.Data.Notification.NotificationType.Information, "[@" & LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.FinishedMergingReportDocument.Message@]", New LocalizableString() {}, String.Empty, String.Empty)
    End Function

    ''' <summary>
    ''' Reports creation metadata only when a new document is produced; its file type is derived
    ''' from the source document's name.
    ''' </summary>
    Protected Overrides Function GetReportDocumentCreationMetaInformation() As ReportDocumentCreatingAction.ReportDocumentCreationMetaInformation
      If Not Me.CreateNewReportDocument Then Return Nothing
      Return ReportDocumentCreatingAction.ReportDocumentCreationMetaInformation.FromDerivedFileType(Me.NewReportDocumentName, Me.ReportDocumentName)
    End Function

    ''' <summary>
    ''' Returns Nothing on the overwrite path, since no new document name is registered then.
    ''' </summary>
    Friend Overrides Function GetCreatedReportDocumentInformation(pHierarchy As Execution.ActionHierarchy) As ReportDocumentCreatingAction.CreatedReportDocumentInformation
      If Not Me.CreateNewReportDocument Then Return Nothing
      Return New ReportDocumentCreatingAction.CreatedReportDocumentInformation(Me.NewReportDocumentName, Me.GetCreatedReportDocumentFileType(pHierarchy))
    End Function
#End Region '"Friend Methods"
  End Class '"MergeReportDocumentAction"

  Friend Class MicrosoftPowerPointDataTableExportSettings
    Inherits DataTableExportSettings


#Region "Properties"
    <EntityProperty()>
    Friend Property InsertionMode As QuabeTor.Server.Io.MicrosoftPowerPointPresentation.MicrosoftPowerPointPresentationDataTableInsertionMode
    <EntityProperty()>
    Friend Property ExistingTableInsertionMode As QuabeTor.Server.Io.MicrosoftPowerPointPresentation.MicrosoftPowerPointPresentationDataTableExistingTableInsertionMode
    <EntityProperty()>
    Friend Property MsoChartSettings As MsoChartSettings
#End Region '"Properties"

#Region "Public Constructors"
    ''' <summary>
    ''' By default a new table is created, an existing table is overwritten, and no chart settings
    ''' are set.
    ''' </summary>
    Public Sub New()
      Me.InsertionMode = QuabeTor.Server.Io.MicrosoftPowerPointPresentation.MicrosoftPowerPointPresentationDataTableInsertionMode.CreateNewTable
      Me.ExistingTableInsertionMode = QuabeTor.Server.Io.MicrosoftPowerPointPresentation.MicrosoftPowerPointPresentationDataTableExistingTableInsertionMode.Overwrite
      Me.MsoChartSettings = Nothing
    End Sub
#End Region '"Public Constructors"

  End Class '"MicrosoftPowerPointDataTableExportSettings"

End Namespace '"QuabeTor.Server.Persistency.Entities"
