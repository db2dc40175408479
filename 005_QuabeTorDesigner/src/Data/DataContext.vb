' Holds the designer's loaded report and the server-supplied supporting data as shared state for
' the whole process, so every caller sees one copy. Lookups and capability checks wrap their work
' in a DataContextLock, which takes an exclusive write lock on a recursive ReaderWriterLockSlim.
' Initialize must run first: it loads supporting data, then fetches the report and stores a clone
' in RuntimeContext. ReloadSupportingData fetches everything from the server, swaps the lists
' under the lock, clears the field-value cache and then notifies registered callbacks. The
' Supports* functions inspect the runtime type of Report to decide which element kinds and table
' features the designer offers.
Imports System.Threading

Imports QuabeTor.Interop

Imports QuabeTor.Designer.Runtime

Namespace Data
  Friend Class DataContext

#Region " Fields "

    ''' <summary>
    ''' Stays Nothing until Initialize assigns it. Supports* checks built on TypeOf therefore return
    ''' False before initialization rather than throwing.
    ''' </summary>
    Private Shared m_Report As ReportStructure = Nothing

#End Region

#Region " Properties "

    ''' <summary>
    ''' The setter is private, and Initialize is the only code here that assigns it.
    ''' </summary>
    Friend Shared Property Report As ReportStructure
      Get
        Return m_Report
      End Get
      Private Set(value As ReportStructure)
        m_Report = value
      End Set
    End Property

    ''' <summary>
    ''' Reads Report without taking the lock. The result for a report that is not template-based
    ''' depends on CastAs, so callers check SupportsTemplates or TypeOf first.
    ''' </summary>
    Friend Shared ReadOnly Property TemplateBasedReport As TemplateBasedReportStructure
      Get
        Return Report.CastAs(Of TemplateBasedReportStructure)
      End Get
    End Property

    Friend Shared ReadOnly Property DatasourceEmbeddedReport As DatasourceEmbeddedReportStructure
      Get
        Return Report.CastAs(Of DatasourceEmbeddedReportStructure)
      End Get
    End Property

    ''' <summary>
    ''' Converts Report to the interface without a type test. SupportsCultureAwareness is the
    ''' guarded check for whether the report implements it.
    ''' </summary>
    Friend Shared ReadOnly Property CultureAwareReport As ICultureAwareReportStructure
      Get
        Return Report
      End Get
    End Property

#Region " Cached supporting data "

    ''' <summary>
    ''' Each supporting-data list is created once and never reassigned here. ReloadSupportingData
    ''' clears and refills it in place, so a reference a caller already holds shows the new
    ''' contents.
    ''' </summary>
    Private Shared _Connections As New List(Of ConnectionStructure)

    ''' <summary>
    ''' Returns the live list, not a copy, and without taking the lock. Enumerating or changing it
    ''' outside a DataContextLock bypasses the synchronization that the lookup methods use.
    ''' </summary>
    Friend Shared ReadOnly Property Connections As List(Of ConnectionStructure)
      Get
        Return _Connections
      End Get
    End Property

    Private Shared _Datasources As New List(Of DatasourceStructure)

    Friend Shared ReadOnly Property Datasources As List(Of DatasourceStructure)
      Get
        Return _Datasources
      End Get
    End Property

    Private Shared _DatasourceCaches As New List(Of DatasourceCacheStructure)

    Friend Shared ReadOnly Property DatasourceCaches As List(Of DatasourceCacheStructure)
      Get
        Return _DatasourceCaches
      End Get
    End Property

    Private Shared _GlobalModules As New List(Of GlobalModuleStructure)

    Friend Shared ReadOnly Property GlobalModules As List(Of GlobalModuleStructure)
      Get
        Return _GlobalModules
      End Get
    End Property

    Private Shared _GlobalVariables As New List(Of GlobalVariableStructure)

    Friend Shared ReadOnly Property GlobalVariables As List(Of GlobalVariableStructure)
      Get
        Return _GlobalVariables
      End Get
    End Property

    Private Shared _GlobalStyles As New List(Of GlobalStyleStructure)

    Friend Shared ReadOnly Property GlobalStyles As List(Of GlobalStyleStructure)
      Get
        Return _GlobalStyles
      End Get
    End Property

    Private Shared _ValueTables As New List(Of ValueTableStructure)

    Friend Shared ReadOnly Property ValueTables As List(Of ValueTableStructure)
      Get
        Return _ValueTables
      End Get
    End Property

#End Region

#Region " Cached data "

    ''' <summary>
    ''' Holds the values fetched per datasource field. Lookups match on DatasourceId and FieldName
    ''' rather than on the key object itself, and ReloadSupportingData empties the cache.
    ''' </summary>
    Private Shared _CachedDatasourceFieldValues As New Dictionary(Of DatasourceFieldReferenceStructure, InteropStructureCollection(Of InteropStructure))

    Private Shared ReadOnly Property CachedDatasourceFieldValues As Dictionary(Of DatasourceFieldReferenceStructure, InteropStructureCollection(Of InteropStructure))
      Get
        Return _CachedDatasourceFieldValues
      End Get
    End Property

#End Region

#End Region

    ''' <summary>
    ''' Recursion support is required because locked methods call other locked methods on the same
    ''' thread. GetDatasourceObject calls GetDatasourceCache, which calls GetDatasource, and
    ''' Initialize calls ReloadSupportingData; without recursion, each nested EnterWriteLock would
    ''' throw.
    ''' </summary>
    Private Shared _Lock As New ReaderWriterLockSlim(LockRecursionPolicy.SupportsRecursion)

    Private Shared ReadOnly Property Lock As ReaderWriterLockSlim
      Get
        Return _Lock
      End Get
    End Property

    ''' <summary>
    ''' Enters the write lock when constructed and exits it on Dispose. Used in a Using block, it is
    ''' released even on an early Return or an exception.
    ''' </summary>
    Friend Class DataContextLock
      Implements IDisposable

      Private Property IsDisposed As Boolean

      Friend Sub New()
        IsDisposed = False

        LockDataContext()
      End Sub

      ''' <summary>
      ''' The IsDisposed flag makes a second Dispose a no-op, so each acquisition is exited exactly
      ''' once. When pDisposing is False, the lock is not released.
      ''' </summary>
      Protected Overridable Sub Dispose(pDisposing As Boolean)
        If Not IsDisposed Then
          If pDisposing Then
            UnlockDataContext()
          End If
          IsDisposed = True
        End If
      End Sub

      Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
      End Sub

    End Class

    Friend Shared Function CreateLock() As DataContextLock
      Return New DataContextLock
    End Function

    Private Shared Sub LockDataContext()
      ' Every acquisition is a write lock, so even pure reads run one thread at a time.
      Lock.EnterWriteLock()
    End Sub

    Private Shared Sub UnlockDataContext()
      ' ReaderWriterLockSlim requires the exit to happen on the thread that entered. A
      ' DataContextLock must therefore be disposed on the thread that created it.
      Lock.ExitWriteLock()
    End Sub

    ''' <summary>
    ''' Registration and invocation do not take the lock.
    ''' </summary>
    Private Shared ReadOnly Property SupportingDataUpdatedCallbackRecipients As New List(Of Action)

    ''' <summary>
    ''' Supporting data loads before the report. Callbacks fired by the nested reload therefore run
    ''' while Report still holds its previous value, which is Nothing on the first call.
    ''' </summary>
    Friend Shared Sub Initialize()
      Using lDataContextLock As DataContextLock = CreateLock()
        ReloadSupportingData()

        Report = RuntimeContext.ServerConnector.GetReport(RuntimeContext.ReportId)

        ' Keeps a separate cloned copy of the freshly loaded report in
        ' RuntimeContext.PreviouslySavedReport.
        RuntimeContext.PreviouslySavedReport = Report.GetClone
      End Using
    End Sub

    ''' <summary>
    ''' Linear scan that returns the first connection whose Id matches, or Nothing when none does.
    ''' </summary>
    Friend Shared Function GetConnection(ByVal pId As Guid) As ConnectionStructure
      Using lDataContextLock As DataContextLock = CreateLock()
        For Each lCurrentConnection In Connections
          If lCurrentConnection.Id = pId Then
            Return lCurrentConnection
          End If
        Next

        Return Nothing
      End Using
    End Function

    ''' <summary>
    ''' Same first-match scan as GetConnection, over Datasources.
    ''' </summary>
    Friend Shared Function GetDatasource(ByVal pId As Guid) As DatasourceStructure
      Using lDataContextLock As DataContextLock = CreateLock()
        For Each lCurrentDatasource In Datasources
          If lCurrentDatasource.Id = pId Then
            Return lCurrentDatasource
          End If
        Next

        Return Nothing
      End Using
    End Function

    ''' <summary>
    ''' Returns a cache from the server when one exists for the datasource. Otherwise it builds a
    ''' fresh cache that is not added to DatasourceCaches, so repeated calls for the same id get
    ''' different objects.
    ''' </summary>
    Friend Shared Function GetDatasourceCache(ByVal pDatasourceId As Guid) As DatasourceCacheStructure
      Using lDataContextLock As DataContextLock = CreateLock()
        For Each lCurrentDatasourceCache In DatasourceCaches
          If lCurrentDatasourceCache.Datasource.Id = pDatasourceId Then
            Return lCurrentDatasourceCache
          End If
        Next

        ' The cached data could not be found. Therefore, a new cache is created on the gui side.
        Dim lNewDatasourceCache As New DatasourceCacheStructure With {
          .Datasource = GetDatasource(pDatasourceId)
        }
        ' For an unknown id, GetDatasource returns Nothing and Workspace is left unset.
        If lNewDatasourceCache.Datasource IsNot Nothing Then lNewDatasourceCache.Workspace = lNewDatasourceCache.Datasource.Workspace

        Return lNewDatasourceCache
      End Using
    End Function

    ''' <summary>
    ''' Resolves the datasource cache, then delegates to its GetObject with pObjectId, all under one
    ''' lock hold.
    ''' </summary>
    Friend Shared Function GetDatasourceObject(ByVal pDatasourceId As Guid, ByVal pObjectId As String) As DatasourceObjectStructure
      Dim lDatasourceCache As DatasourceCacheStructure = Nothing

      Using lDataContextLock As DataContextLock = CreateLock()
        lDatasourceCache = GetDatasourceCache(pDatasourceId)

        If lDatasourceCache Is Nothing Then
          Return Nothing
        End If

        Return lDatasourceCache.GetObject(pObjectId)
      End Using
    End Function

    ''' <summary>
    ''' All server calls happen before the lock is taken, so other threads are blocked only during
    ''' the swap. When called from Initialize, the lock is already held during the fetches as well.
    ''' </summary>
    Friend Shared Sub ReloadSupportingData()
      Dim lConnections As IEnumerable(Of ConnectionStructure) = Nothing
      Dim lDatasources As IEnumerable(Of DatasourceStructure) = Nothing
      Dim lDatasourceCaches As IEnumerable(Of DatasourceCacheStructure) = Nothing
      Dim lGlobalModules As IEnumerable(Of GlobalModuleStructure) = Nothing
      Dim lGlobalStyles As IEnumerable(Of GlobalStyleStructure) = Nothing
      Dim lGlobalVariables As IEnumerable(Of GlobalVariableStructure) = Nothing
      Dim lValueTables As IEnumerable(Of ValueTableStructure) = Nothing

      lConnections = RuntimeContext.ServerConnector.GetConnections
      lDatasources = RuntimeContext.ServerConnector.GetDatasources
      lDatasourceCaches = RuntimeContext.ServerConnector.GetDatasourceCaches
      lGlobalModules = RuntimeContext.ServerConnector.GetGlobalModules
      lGlobalStyles = RuntimeContext.ServerConnector.GetGlobalStyles
      lGlobalVariables = RuntimeContext.ServerConnector.GetGlobalVariables
      lValueTables = RuntimeContext.ServerConnector.GetValueTables

      ' Equivalent to CreateLock. The lists are replaced one after another, so an exception
      ' partway through leaves the earlier lists refreshed and the later ones unchanged.
      Using lDataContextLock As New DataContext.DataContextLock
        Connections.Clear()
        Connections.AddRange(lConnections)
        Datasources.Clear()
        Datasources.AddRange(lDatasources)
        DatasourceCaches.Clear()
        DatasourceCaches.AddRange(lDatasourceCaches)
        GlobalModules.Clear()
        GlobalModules.AddRange(lGlobalModules)
        GlobalStyles.Clear()
        GlobalStyles.AddRange(lGlobalStyles)
        GlobalVariables.Clear()
        GlobalVariables.AddRange(lGlobalVariables)
        ValueTables.Clear()
        ValueTables.AddRange(lValueTables)

        ' Field values may depend on the datasources just replaced, so every cached entry is
        ' dropped and refetched on next use.
        CachedDatasourceFieldValues.Clear()
      End Using

      ' Runs on the reloading thread after the standalone lock is released. Under Initialize, it
      ' runs while the outer lock is still held.
      For Each lCurrentCallbackRecipient In SupportingDataUpdatedCallbackRecipients
        lCurrentCallbackRecipient.Invoke()
      Next
    End Sub

    ''' <summary>
    ''' Collects distinct local variable names in first-seen order: report-level actions first, then
    ''' group actions, then element actions. For example, a report setting "Total" plus a group
    ''' setting "Total" and "Count" yields Total, Count. Contains uses ordinal, case-sensitive
    ''' string comparison.
    ''' </summary>
    Friend Shared Function GetLocalVariableNames() As IEnumerable(Of String)
      Dim lLocalVariableNames As New List(Of String)

      Using lDataContextLock As DataContextLock = CreateLock()
        ' Global preparation actions
        For Each lCurrentPreparationAction In Report.PreparationActions
          If TypeOf lCurrentPreparationAction Is SetLocalVariableActionStructure Then
            Dim lCurrentSetLocalVariableAction As SetLocalVariableActionStructure = lCurrentPreparationAction.CastAs(Of SetLocalVariableActionStructure)

            If lLocalVariableNames.Contains(lCurrentSetLocalVariableAction.Name) = False Then
              lLocalVariableNames.Add(lCurrentSetLocalVariableAction.Name)
              lCurrentSetLocalVariableAction = Nothing
            End If
          End If
        Next

        ' Group preparation actions
        If TypeOf Report Is TemplateBasedReportStructure Then
          For Each lCurrentGroup In TemplateBasedReport.ElementGroups
            For Each lCurrentPreparationAction In lCurrentGroup.PreparationActions
              If TypeOf lCurrentPreparationAction Is SetLocalVariableActionStructure Then
                Dim lCurrentSetLocalVariableAction As SetLocalVariableActionStructure = lCurrentPreparationAction.CastAs(Of SetLocalVariableActionStructure)

                If lLocalVariableNames.Contains(lCurrentSetLocalVariableAction.Name) = False Then
                  lLocalVariableNames.Add(lCurrentSetLocalVariableAction.Name)
                  lCurrentSetLocalVariableAction = Nothing
                End If
              End If
            Next
          Next
        End If

        ' Element preparation actions
        If TypeOf Report Is TemplateBasedReportStructure Then
          For Each lCurrentElement In TemplateBasedReport.Elements
            For Each lCurrentPreparationAction In lCurrentElement.PreparationActions
              If TypeOf lCurrentPreparationAction Is SetLocalVariableActionStructure Then
                Dim lCurrentSetLocalVariableAction As SetLocalVariableActionStructure = lCurrentPreparationAction.CastAs(Of SetLocalVariableActionStructure)

                If lLocalVariableNames.Contains(lCurrentSetLocalVariableAction.Name) = False Then
                  lLocalVariableNames.Add(lCurrentSetLocalVariableAction.Name)
                  lCurrentSetLocalVariableAction = Nothing
                End If
              End If
            Next
          Next
        End If
      End Using

      ' The list is built under the lock but returned after release, and it is a new list owned by
      ' the caller.
      Return lLocalVariableNames
    End Function

    ''' <summary>
    ''' On a cache miss, the server is queried while the lock is still held, so other DataContext
    ''' callers wait for the round trip. Two different reference objects with the same DatasourceId
    ''' and FieldName share one cache entry.
    ''' </summary>
    Friend Shared Function GetDatasourceFieldValues(ByVal pField As DatasourceFieldReferenceStructure) As InteropStructureCollection(Of InteropStructure)
      Dim lValue As InteropStructureCollection(Of InteropStructure) = Nothing

      Using lDataContextLock As DataContextLock = CreateLock()
        For Each lCurrentKnownFieldValue In CachedDatasourceFieldValues
          If lCurrentKnownFieldValue.Key.DatasourceId = pField.DatasourceId AndAlso lCurrentKnownFieldValue.Key.FieldName = pField.FieldName Then
            Return lCurrentKnownFieldValue.Value
          End If
        Next

        lValue = RuntimeContext.ServerConnector.GetDatasourceFieldValues(pField)

        ' The caller's pField instance becomes the dictionary key; later lookups only compare its
        ' DatasourceId and FieldName.
        CachedDatasourceFieldValues.Add(pField, lValue)

        Return lValue
      End Using
    End Function

    ''' <summary>
    ''' Callbacks accumulate; the same action registered twice is invoked twice per reload.
    ''' </summary>
    Friend Shared Sub RegisterSupportingDataUpdatedCallbackRecipient(ByVal pCallback As Action)
      SupportingDataUpdatedCallbackRecipients.Add(pCallback)
    End Sub

    ''' <summary>
    ''' Template-based reports are the only kind that offer element groups and elements here.
    ''' </summary>
    Friend Shared Function SupportsTemplates() As Boolean
      Using lDataContextLock As DataContextLock = CreateLock()
        If TypeOf Report Is TemplateBasedReportStructure Then
          Return True
        End If

        Return False
      End Using
    End Function

    ''' <summary>
    ''' Tests the interface implemented by the report, independent of the template hierarchy.
    ''' </summary>
    Friend Shared Function SupportsCultureAwareness() As Boolean
      Using lDataContextLock As New DataContext.DataContextLock
        If TypeOf Report Is ICultureAwareReportStructure Then
          Return True
        End If

        Return False
      End Using
    End Function

    ''' <summary>
    ''' Charts need a template-based report that is neither CSV nor XML. Compare tables, which allow
    ''' CSV, and expressions, which allow XML.
    ''' </summary>
    Friend Shared Function SupportsChartElements() As Boolean
      Using lDataContextLock As New DataContext.DataContextLock
        If TypeOf Report Is TemplateBasedReportStructure = False Then
          Return False
        End If

        ' A CSV report that passed the template test still gets False here.
        If TypeOf Report Is CsvReportStructure Then
          Return False
        End If

        If TypeOf Report Is XmlReportStructure Then
          Return False
        End If

        Return True
      End Using
    End Function

    ''' <summary>
    ''' Any template-based report qualifies, including CSV and XML.
    ''' </summary>
    Friend Shared Function SupportsConditionElements() As Boolean
      Using lDataContextLock As New DataContext.DataContextLock
        If TypeOf Report Is TemplateBasedReportStructure = False Then
          Return False
        End If

        Return True
      End Using
    End Function

    ''' <summary>
    ''' Same rule as charts: template-based, excluding CSV and XML.
    ''' </summary>
    Friend Shared Function SupportsImageElements() As Boolean
      Using lDataContextLock As New DataContext.DataContextLock
        If TypeOf Report Is TemplateBasedReportStructure = False Then
          Return False
        End If

        If TypeOf Report Is CsvReportStructure Then
          Return False
        End If

        If TypeOf Report Is XmlReportStructure Then
          Return False
        End If

        Return True
      End Using
    End Function

    ''' <summary>
    ''' Excludes only CSV, so XML reports do support expressions.
    ''' </summary>
    Friend Shared Function SupportsExpressionElements() As Boolean
      Using lDataContextLock As New DataContext.DataContextLock
        If TypeOf Report Is TemplateBasedReportStructure = False Then
          Return False
        End If

        If TypeOf Report Is CsvReportStructure Then
          Return False
        End If

        Return True
      End Using
    End Function

    ''' <summary>
    ''' Same exclusions as charts and images.
    ''' </summary>
    Friend Shared Function SupportsHyperlinkElements() As Boolean
      Using lDataContextLock As New DataContext.DataContextLock
        If TypeOf Report Is TemplateBasedReportStructure = False Then
          Return False
        End If

        If TypeOf Report Is CsvReportStructure Then
          Return False
        End If

        If TypeOf Report Is XmlReportStructure Then
          Return False
        End If

        Return True
      End Using
    End Function

    ''' <summary>
    ''' Excludes only XML, so CSV reports do support tables.
    ''' </summary>
    Friend Shared Function SupportsTableElements() As Boolean
      Using lDataContextLock As New DataContext.DataContextLock
        If TypeOf Report Is TemplateBasedReportStructure = False Then
          Return False
        End If

        If TypeOf Report Is XmlReportStructure Then
          Return False
        End If

        Return True
      End Using
    End Function

    ''' <summary>
    ''' The explicit Nothing check is needed because Report.GetType would throw on Nothing, unlike
    ''' TypeOf. Select Case compares exact types, so a subclass of one of the four listed report
    ''' types returns False.
    ''' </summary>
    Friend Shared Function SupportsTableReportElementPivoting() As Boolean
      Using lDataContextLock As New DataContext.DataContextLock
        If Report Is Nothing Then
          Return False
        End If

        If TypeOf Report Is TemplateBasedReportStructure = False Then
          Return False
        End If

        Select Case Report.GetType
          Case GetType(HtmlReportStructure),
               GetType(MicrosoftExcelReportStructure),
               GetType(MicrosoftPowerPointReportStructure),
               GetType(MicrosoftWordReportStructure)
            Return True

          Case Else
            Return False
        End Select
      End Using
    End Function

    ''' <summary>
    ''' Same four exact report types as pivoting.
    ''' </summary>
    Friend Shared Function SupportsTableReportElementColumnWidths() As Boolean
      Using lDataContextLock As New DataContext.DataContextLock
        If Report Is Nothing Then
          Return False
        End If

        If TypeOf Report Is TemplateBasedReportStructure = False Then
          Return False
        End If

        Select Case Report.GetType
          Case GetType(HtmlReportStructure),
               GetType(MicrosoftExcelReportStructure),
               GetType(MicrosoftPowerPointReportStructure),
               GetType(MicrosoftWordReportStructure)
            Return True

          Case Else
            Return False
        End Select
      End Using
    End Function

    ''' <summary>
    ''' Same four exact report types as pivoting and column widths.
    ''' </summary>
    Friend Shared Function SupportsTableReportElementRowHeights() As Boolean
      Using lDataContextLock As New DataContext.DataContextLock
        If Report Is Nothing Then
          Return False
        End If

        If TypeOf Report Is TemplateBasedReportStructure = False Then
          Return False
        End If

        Select Case Report.GetType
          Case GetType(HtmlReportStructure),
               GetType(MicrosoftExcelReportStructure),
               GetType(MicrosoftPowerPointReportStructure),
               GetType(MicrosoftWordReportStructure)
            Return True

          Case Else
            Return False
        End Select
      End Using
    End Function

    ''' <summary>
    ''' Same four exact report types as the other table-feature checks.
    ''' </summary>
    Friend Shared Function SupportsTableReportElementStyling() As Boolean
      Using lDataContextLock As New DataContext.DataContextLock
        If Report Is Nothing Then
          Return False
        End If

        If TypeOf Report Is TemplateBasedReportStructure = False Then
          Return False
        End If

        Select Case Report.GetType
          Case GetType(HtmlReportStructure),
               GetType(MicrosoftExcelReportStructure),
               GetType(MicrosoftPowerPointReportStructure),
               GetType(MicrosoftWordReportStructure)
            Return True

          Case Else
            Return False
        End Select
      End Using
    End Function

    ''' <summary>
    ''' Same rule as expression elements: template-based, excluding only CSV.
    ''' </summary>
    Friend Shared Function SupportsRepeaterElements() As Boolean
      Using lDataContextLock As New DataContext.DataContextLock
        If TypeOf Report Is TemplateBasedReportStructure = False Then
          Return False
        End If

        If TypeOf Report Is CsvReportStructure Then
          Return False
        End If

        Return True
      End Using
    End Function

  End Class
End Namespace
