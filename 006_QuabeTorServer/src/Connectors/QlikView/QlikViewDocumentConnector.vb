' Connects the server's datasource layer to one QlikView document through the QlikView COM
' automation interface. The constructor starts an application instance, opens the document and
' records an initial state; the overrides then read fields, variables, bookmarks, reports and
' sheet objects, and apply selections. An empty dummy sheet is activated after most operations and
' removed around saves. A nested lock manager remembers which fields this connector has locked, so
' saves and graphic extraction can lift those locks and reapply them. Nested processors export
' sheets and objects to temporary bitmap, text or workbook files, read them back and delete them;
' for pivot tables, a model of left and top items built from the object's properties decides which
' extracted cells are headers, totals or sub-totals.
Imports QuabeTor.Server.Collections
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Platform.Windows
Imports QuabeTor.Server.Printing
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Connectors.QlikView.Extractors
Imports QlikView

Namespace Connectors.QlikView
    ''' <summary>
    ''' Each instance serves one open document. Every member works on the Application and Document
    ''' created in the constructor, so members are only usable between construction and
    ''' CloseConnection.
    ''' </summary>
    Friend Class QlikViewDocumentConnector

        Inherits DatasourceConnector
    
#Region "Fields"
        
        ''' <summary>
        ''' Operating-system process of the QlikView application started for this connection, looked
        ''' up by the process id the application reports.
        ''' </summary>
        Private _QvProcess As Process = Nothing
        ''' <summary>
        ''' Built with Me so the manager can resolve fields through GetField. It records every lock
        ''' applied by this connector.
        ''' </summary>
        Private _FieldLockManager As New QlikViewDocumentFieldLockManager(Me)
        Private _Application As Application = Nothing
        Private _Document As Document = Nothing
        ''' <summary>
        ''' Sheet that was active right after the document opened; DeleteDummySheet reactivates it
        ''' after removing the dummy sheet.
        ''' </summary>
        Private Property InitialSheet As Sheet = Nothing
        ''' <summary>
        ''' Empty sheet created by this connector and activated between operations. It stays Nothing
        ''' when the document refuses to create it.
        ''' </summary>
        Private Property DummySheet As Sheet = Nothing
        ' Helper object needed for accessing sheet object in sheet child objects
        Private _ObjectHierarchy As QlikViewSheetObjectHierarchy = Nothing

        ''' <summary>
        ''' Shared by all instances in the process, so environment initialization and COM object
        ''' creation run for one connector at a time.
        ''' </summary>
        Private Shared _ComObjectCreationLock As New System.Threading.ReaderWriterLockSlim
    
#End Region
    
#Region "Private Properties"
        
        Private ReadOnly Property QvProcess As Process
            
            Get
                ' Return the referenced Process object
                Return _QvProcess
            End Get
        
        End Property
        
        Private Shared ReadOnly Property ComObjectCreationLock As System.Threading.ReaderWriterLockSlim
            
            Get
                Return _ComObjectCreationLock
            End Get
        
        End Property
        
        Private ReadOnly Property FieldLockManager As QlikViewDocumentFieldLockManager
            
            Get
                ' Return the referenced QlikViewDocumentFieldLockManager object
                Return _FieldLockManager
            End Get
        
        End Property
        
        Private ReadOnly Property Application As Application
            
            Get
                ' Return the referenced Application object
                Return _Application
            End Get
        
        End Property
        
        Private ReadOnly Property Document As Document
            
            Get
                ' Get the referenced Document object
                Return _Document
            End Get
        
        End Property

        Private ReadOnly Property ObjectHierarchy As QlikViewSheetObjectHierarchy
            
            Get
                Return _ObjectHierarchy
            End Get
        
        End Property
    
#End Region
        
#Region "Public Methods"
        
        ''' <summary>
        ''' Holds the shared write lock only while the environment is initialized and the
        ''' application object is created; the document is opened outside the lock. After an error,
        ''' the outer handler tries to quit the application before rethrowing. The steps after
        ''' opening run in a fixed order: remember the active sheet, create the dummy sheet, capture
        ''' the initial state, then build the hierarchy. The state and the hierarchy are therefore
        ''' taken while the dummy sheet exists.
        ''' </summary>
        Public Sub New(pDatasource As QlikViewDocumentDatasource)
            
            MyBase.New(pDatasource, Nothing)

            ' If Initialize fails, Application is still Nothing when the outer handler runs. The
            ' Quit call there then raises, that error is swallowed, and the original exception is
            ' rethrown.
            Try
                ComObjectCreationLock.EnterWriteLock()
            
                ' Initialize the QlikView environment so the given QlikView registry key is taken into account.
                Try
                    QlikViewEnvironment.Initialize()
                Catch
                    ' The Finally further down belongs to a later Try that is never entered on
                    ' this path, so the write lock has to be released here, exactly once, before
                    ' rethrowing.
                    ComObjectCreationLock.ExitWriteLock()
                    Throw
                End Try
            
                ' Create the Application object that will connect to the QlikView document.
            
                Try
                    ' The ProgId names the COM class whose identity SetDComIdentity configures.
                    _Application = CType(CreateObject("QlikTech.QlikView"), Application)
                    Application.RevokeClassObjects()
                    ' Seems like a jump start is needed in case the previous instance is being closed off
                    System.Threading.Thread.Sleep(2000)
                    Application.WaitForIdle(0)
                Finally
                    ' Releasing in Finally keeps other connectors in the process from waiting
                    ' forever when CreateObject, the sleep or the idle wait throws.
                    ComObjectCreationLock.ExitWriteLock()
                End Try
                
                ' Get the process started. It can now be terminated in case the connection being opened pursues for too long.
                _QvProcess = Process.GetProcessById(Application.GetProcessId)
                ' Without a current task execution context the process id is not registered
                ' anywhere, and nothing outside this instance knows about the process.
                If TaskExecutionContext.Current IsNot Nothing Then
                    TaskExecutionContext.Current.RegisterExternalProcessId(QvProcess.Id)
                End If
                
                ' Open the QlikView document
                If pDatasource.UseCustomSectionAccessCredentials Then
                    ' Custom section access credentials are passed only when the datasource asks
                    ' for them; otherwise both credential arguments are Nothing.
                    _Document = Application.OpenDocEx(pDatasource.GetQvwConnectionString, 1, False, pDatasource.SectionAccessUsername, pDatasource.SectionAccessPassword.PlainText, Nothing, False, False)
                Else
                    _Document = Application.OpenDocEx(pDatasource.GetQvwConnectionString, 1, False, Nothing, Nothing, Nothing, False, False)
                End If
                
                ' A Nothing result is the only failure signal checked. The message lists the
                ' possible causes together with the runtime user name, because the call returns
                ' nothing more specific.
                If Document Is Nothing Then
                    Throw New Exception("The QlikView document could not be opened. Either the local QVW document is not accessible, or the QVP connection string is wrong or section access restrictions are being enforced and preventing the user '" & RuntimeContext.Credentials.Username & "' from having ADMIN access or the custom section access credentials are invalid.")
                Else
                    Application.WaitForIdle(0)
                    Document.Activate()
                    ' Stored so the saves and CloseConnection can return to this sheet after the
                    ' dummy sheet is removed.
                    InitialSheet = Document.ActiveSheet
                    ' Create a dummy sheet allowing to retrieve all the objects from the initial datasource state
                    CreateDummySheet()
                    ' Captured only after the dummy sheet has been created and activated.
                    InitialDatasourceState = CreateDatasourceState()
                    ' Built once per connection. EnsureSheetObjectActiveAndVisible later looks
                    ' objects up in this snapshot, so containers changed afterwards are not
                    ' reflected.
                    _ObjectHierarchy = BuildSheetObjectHierarchy()
                End If
                
            Catch e As Exception
                Try
                    Application.Quit(0)
                Catch
                    ' Ignore exception
                End Try
                ' A bare Throw rethrows the original exception with its stack, not any error from
                ' Quit.
                Throw
            End Try
            
        End Sub
        
        ''' <summary>
        ''' Tears down in a fixed order: remove the dummy sheet, close the document, pause two
        ''' seconds, wait for idle, then quit the application. Every exception is swallowed, so a
        ''' close that fails partway reports nothing and leaves whatever state it had reached.
        ''' </summary>
        Friend Overrides Sub CloseConnection()
            
            Try
                ' Delete the dummy-sheet
                DeleteDummySheet()
                WaitForIdle()
                ' Close the document
                Document.CloseDoc()
                WaitForIdle()
                ' Jump start because the previous instance of the document is still being closed off
                System.Threading.Thread.Sleep(2000)
                ' Make sure it's closed
                Application.WaitForIdle(0)
                Application.Quit(0)
            Catch e As Exception
                ' Ignore exception here
            End Try
        
        End Sub

        ''' <summary>
        ''' Saves the open document to its own QVW path. Connector-applied field locks and the dummy
        ''' sheet are removed first so neither ends up in the saved file, and both are put back in
        ''' Finally even when SaveAs throws. The Select compares exact runtime types, so a
        ''' datasource of any other type, a subclass included, matches no case and nothing is saved.
        ''' </summary>
        Friend Overrides Sub Save()

            Select Case Datasource.GetType
                
                Case GetType(QlikViewLocalDocumentDatasource)
                    
                    FieldLockManager.TemporarilyRemoveFieldLocks()
                    Try
                        DeleteDummySheet()
                        Document.SaveAs(Datasource.CastAs(Of QlikViewLocalDocumentDatasource).QvwPath, 0)
                    Finally
                        ' Restoration runs in reverse order of removal: a fresh dummy sheet is
                        ' created and activated first, then the locks are reapplied.
                        CreateDummySheet()
                        FieldLockManager.RestoreTemporarilyRemovedFieldLocks()
                    End Try
                
                Case GetType(QlikViewServerDocumentDatasource)
                
                    Throw New NotImplementedException()
            
            End Select
        
        End Sub
    
        ''' <summary>
        ''' Same lock and dummy-sheet bracket as Save, but the document is written to the path given
        ''' by the caller instead of the datasource's QVW path.
        ''' </summary>
        Friend Overrides Sub SaveToFile(ByVal pFilePath As String)
            
            Select Case Datasource.GetType
                
                Case GetType(QlikViewLocalDocumentDatasource)
                    
                    FieldLockManager.TemporarilyRemoveFieldLocks()
                    Try
                        DeleteDummySheet()
                        Document.SaveAs(pFilePath, 0)
                    Finally
                        CreateDummySheet()
                        FieldLockManager.RestoreTemporarilyRemovedFieldLocks()
                    End Try
                
                Case GetType(QlikViewServerDocumentDatasource)
                
                    Throw New NotImplementedException()

            End Select
            
        End Sub
    
        ''' <summary>
        ''' Applies the same bracket around ReduceAndSaveAs. There is no datasource type check, so
        ''' it runs for every kind of datasource.
        ''' </summary>
        Friend Overrides Sub SaveReducedAs(pFilePath As String)

            FieldLockManager.TemporarilyRemoveFieldLocks()
            Try
                DeleteDummySheet()
                ' Missing.Value is the standard interop marker for an omitted optional COM
                ' argument.
                Document.ReduceAndSaveAs(pFilePath, Nothing, System.Reflection.Missing.Value)
            Finally
                CreateDummySheet()
                FieldLockManager.RestoreTemporarilyRemovedFieldLocks()
            End Try
            
        End Sub

        ''' <summary>
        ''' Shared by this class and the nested processors to wait for the application to become
        ''' idle after a change.
        ''' </summary>
        Private Sub WaitForIdle()
            Application.WaitForIdle(0)
        End Sub
        
        ''' <summary>
        ''' Only local documents are reloaded. A ReloadEx result greater than zero counts as failure
        ''' and returns False at once, without the idle wait; zero or less waits for idle and
        ''' returns True.
        ''' </summary>
        Friend Overrides Function Reload() As Boolean

            If TypeOf Datasource Is QlikViewServerDocumentDatasource Then
                
                Throw New NotImplementedException()
            
            Else ' it is a local document
                
                ' Try to reload
                If Document.ReloadEx(2, 1) > 0 Then

                    ' The reload failed
                    Return False
                    
                Else
                    
                    Application.WaitForIdle(0)
                    Return True
                    
                End If
                
            End If
        
        End Function
    
#End Region

#Region "Field Values"

        ''' <summary>
        ''' Central field lookup. Instead of returning Nothing it throws a message that names the
        ''' field, so callers, the lock manager included, can use the result directly.
        ''' </summary>
        Private Function GetField(pName As String) As Field
            
            Dim lvReturnValue As Field = Document.GetField(pName, Nothing)
            If lvReturnValue Is Nothing Then
                Throw New Exception("The field '" & pName & "' could not be found in the QlikView Document!")
            End If
            
            Return lvReturnValue
        
        End Function
    
        ''' <summary>
        ''' Collects names from the document's field descriptions in their listed order, adding a
        ''' name only the first time it appears.
        ''' </summary>
        Friend Overrides Function GetFieldNames() As IEnumerable(Of String)
            
            Dim lvResults As New List(Of String)
        
            Dim lvField As IFieldDescription = Nothing
            Dim lvAllDescriptions As IArrayOfFieldDescription = Nothing
            
            lvAllDescriptions = Document.GetFieldDescriptions
            For i = 0 To lvAllDescriptions.Count - 1
                lvField = lvAllDescriptions.Item(i)
                If Not lvResults.Contains(lvField.Name) Then lvResults.Add(lvField.Name)
            Next
            
            Return lvResults
            
        End Function
    
        ''' <summary>
        ''' Returns the distinct values chosen by pSelector, converted by ConvertFromQlikViewValue
        ''' according to the type GetFieldDataType reports. Numeric values whose number is NaN are
        ''' dropped. Example: in a numeric field without tags, a value with Number 4 comes back as
        ''' Double 4.0; a text value in a text field comes back as its string.
        ''' </summary>
        Friend Overrides Function GetFieldValues(pName As String, pSelector As DatasourceFieldValueSelector) As ObjectList

            Dim lvResults As New ObjectList ' allow for duplicates
            Dim lvDataType As QlikViewDataType = GetFieldDataType(pName)

            For Each lvValue In GetInternalFieldValues(pName, pSelector)
                If Not lvValue.IsNumeric OrElse Not Double.IsNaN(lvValue.Number) Then lvResults.Add(ConvertFromQlikViewValue(If(lvValue.IsNumeric, CObj(lvValue.Number), lvValue.Text), lvDataType))
            Next

            Return lvResults
        
        End Function

        ''' <summary>
        ''' Returns the same distinct values without conversion: a Double for numeric entries and a
        ''' String otherwise. This is the form FilterFieldToNativeValues accepts back.
        ''' </summary>
        Protected Overrides Function GetNativeFieldValues(pName As String, pSelector As DatasourceFieldValueSelector) As ObjectList

            Dim lvResults As New ObjectList ' allow for duplicates

            For Each lvValue In GetInternalFieldValues(pName, pSelector)
                lvResults.Add(lvValue.NativeValue)
            Next

            Return lvResults
            
        End Function

        ''' <summary>
        ''' Reads one or more value groups of the field and removes duplicates by native value,
        ''' keeping the first one seen. The field is unlocked before reading and locked afterwards,
        ''' so it is locked on return whatever its state was before. Because UnlockField and
        ''' LockField throw while locks are temporarily removed, this must not run inside that
        ''' window.
        ''' </summary>
        Private Function GetInternalFieldValues(pFieldName As String, pSelector As DatasourceFieldValueSelector) As IEnumerable(Of QlikViewFieldValue)

            Dim lvField As Field = Nothing
            Dim lvValues As IArrayOfFieldValue = Nothing
            Dim lvValuesGroup As New List(Of IArrayOfFieldValue)
            Dim lvFieldValue As QlikViewFieldValue = Nothing
            Dim lvFieldValues As New List(Of QlikViewFieldValue)
            ' Duplicates are found with List.Contains, that is Object.Equals on boxed values.
            ' Double 1 and String "1" count as different, and a boxed NaN equals another boxed
            ' NaN.
            Dim lvNativeValues As New List(Of Object) ' used to remove duplicates

            lvField = GetField(pFieldName)
            FieldLockManager.UnlockField(pFieldName)
                    
            Select Case pSelector
                ' All merges the four groups in this order, so a value present in several groups
                ' is kept from the first, for example from the possible values.
                Case DatasourceFieldValueSelector.All
                    lvValuesGroup.Add(lvField.GetPossibleValues(Integer.MaxValue, False))
                    lvValuesGroup.Add(lvField.GetSelectedValues(Integer.MaxValue, False))
                    lvValuesGroup.Add(lvField.GetExcludedValues(Integer.MaxValue, False))
                    lvValuesGroup.Add(lvField.GetAlternativeValues(Integer.MaxValue, False))
                Case DatasourceFieldValueSelector.Applicable
                    ' Filtered out values don't exist in this group
                    lvValuesGroup.Add(lvField.GetPossibleValues(Integer.MaxValue, False))
                Case DatasourceFieldValueSelector.Filtered
                    lvValuesGroup.Add(lvField.GetSelectedValues(Integer.MaxValue, False))
            End Select
                    
            For i = 0 To lvValuesGroup.Count - 1
                
                lvValues = lvValuesGroup(i)
                For j = 0 To lvValues.Count - 1

                    lvFieldValue = New QlikViewFieldValue(lvValues(j))
                    If Not lvNativeValues.Contains(lvFieldValue.NativeValue) Then
                        lvFieldValues.Add(lvFieldValue)
                        lvNativeValues.Add(lvFieldValue.NativeValue)
                    End If

                Next

            Next
            
            FieldLockManager.LockField(pFieldName)

            Return lvFieldValues
            
        End Function
        
        Private Shared Function AreNativeValuesEqual(pValue1 As IFieldValue, pValue2 As IFieldValue) As Boolean

            If pValue1.IsNumeric <> pValue2.IsNumeric Then
                Return False
            End If
            
            If pValue1.IsNumeric Then
                
                If Double.IsNaN(pValue1.Number) AndAlso Double.IsNaN(pValue2.Number) Then
                    Return True
                ElseIf Double.IsNaN(pValue1.Number) AndAlso Not Double.IsNaN(pValue2.Number) Then
                    Return False
                ElseIf Not Double.IsNaN(pValue1.Number) AndAlso Double.IsNaN(pValue2.Number) Then
                    Return False
                ElseIf pValue1.Number = pValue2.Number Then
                    Return True
                Else
                    Return False
                End If

            Else
                
                If pValue1.Text = pValue2.Text Then
                    Return True
                Else
                    Return False
                End If

            End If
                
        End Function
        
        Private Shared Function ContainsNativeValue(pValues As IEnumerable(Of IFieldValue), pValue As IFieldValue) As Boolean

            For Each lvValue In pValues
                If AreNativeValuesEqual(lvValue, pValue) Then
                    Return True
                End If
            Next
            
            Return False
        
        End Function

#End Region

#Region "Field Filters"
        
        Private Sub CheckFieldFilterRestrictions(pName As String)
            
            Dim lvField As Field = Nothing

            lvField = GetField(pName)
            CheckFieldFilterRestrictions(lvField)
            
        End Sub

        ''' <summary>
        ''' Refuses to filter a field whose one-and-only-one option is set.
        ''' RemoveFieldFilterRestrictions clears that option.
        ''' </summary>
        Private Sub CheckFieldFilterRestrictions(pField As Field)
            
            If pField.GetProperties.OneAndOnlyOne Then
                Throw New Exception("The field '" & pField.Name & "' of datasource '" & Datasource.Name & "' has the option 'Always One Select Value' enabled. Mail & Deploy cannot perform filter operations on such a field; you can use a 'Remove Datasource Field Filter Restrictions Action' to remove the restriction.")
            End If
            
        End Sub

        ''' <summary>
        ''' Writes the properties back only when the option is actually set, so calling it on an
        ''' unrestricted field leaves the field untouched.
        ''' </summary>
        Friend Overrides Sub RemoveFieldFilterRestrictions(pName As String)
            
            Dim lvField As Field = Nothing
            Dim lvProperties As IFieldProperties = Nothing

            lvField = GetField(pName)
            lvProperties = lvField.GetProperties
            
            If lvProperties.OneAndOnlyOne Then
                lvProperties.OneAndOnlyOne = False
                lvField.SetProperties(lvProperties)
            End If
            
        End Sub
        
        ''' <summary>
        ''' Replaces the field's selection with pValues. Either exact values are converted into a
        ''' value array and selected in one call, or each value's text is toggled as a search
        ''' pattern. pInvert then swaps the result for its complement. At the end the field is
        ''' locked and recorded by the lock manager.
        ''' </summary>
        Friend Overrides Sub FilterField(pName As String, pValues As ObjectList, pPerformMatchFilter As Boolean, pInvert As Boolean)

            Dim lvField As Field = Nothing
            Dim lvValues As IArrayOfFieldValue = Nothing
            
            lvField = GetField(pName)
            CheckFieldFilterRestrictions(lvField)
            
            ' RemoveFieldFilter unlocks the field and clears its selection, so the selection below
            ' starts from an empty state. It also repeats the restriction check made just above.
            RemoveFieldFilter(pName)
            
            If Not pPerformMatchFilter Then
                
                ' GetNoValues yields an empty array. Each Add appends a blank entry, and
                ' ConvertToFieldValue fills that last entry in place, which is why the last index
                ' is used.
                lvValues = lvField.GetNoValues()
                For Each lvObject In pValues
                    lvValues.Add()
                    ConvertToFieldValue(lvObject, lvValues(lvValues.Count - 1))
                Next
                
                lvField.SelectValues(lvValues, False, False)
                    
            Else
                
                ' Retrieve all objects matching the supplied text
                For Each lvObject In pValues
                    ' ToggleSelect receives the value's text, so non-string values are matched by
                    ' their ToString form.
                    lvField.ToggleSelect(lvObject.ToString, True, 0)
                Next
                
            End If

            If pInvert Then
                ' An empty selected-values result means no value matched, so all possible values
                ' are selected instead. Otherwise the excluded values are selected in place of the
                ' matched ones.
                If lvField.GetSelectedValues(0, False).Count = 0 Then
                    lvField.SelectPossible(False)
                Else
                    lvField.SelectExcluded(False)
                End If
            End If
            
            Application.WaitForIdle(0)
            FieldLockManager.LockField(pName)
            
        End Sub
        
        Friend Overrides Sub FilterField(pName As String, pAlternateStateName As String, pValues As ObjectList)
            
            Throw New NotImplementedException()
            
        End Sub

        ''' <summary>
        ''' Selects exactly the given native values. Each element must be exactly a Double or a
        ''' String at run time; an Int32 or a Date raises, whereas FilterField converts them. The
        ''' restriction check happens inside RemoveFieldFilter. When an element is rejected, the
        ''' previous filter has already been cleared.
        ''' </summary>
        Protected Overrides Sub FilterFieldToNativeValues(pName As String, pValues As ObjectList)
            
            Dim lvField As Field = Nothing
            Dim lvFieldProperties As IFieldProperties = Nothing
            Dim lvValues As IArrayOfFieldValue = Nothing
            Dim lvNewValue As IFieldValue = Nothing
            
            lvField = GetField(pName)
            lvFieldProperties = lvField.GetProperties()
            RemoveFieldFilter(pName)
            
            lvValues = lvField.GetNoValues()
            For Each lvValue In pValues
            
                lvValues.Add()
                lvNewValue = lvValues.Item(lvValues.Count - 1)
                
                Select Case lvValue.GetType
                    
                    Case GetType(Double)
                        lvNewValue.IsNumeric = True
                        lvNewValue.Number = CDbl(lvValue)
                    
                    Case GetType(String)
                        lvNewValue.IsNumeric = False
                        lvNewValue.Text = CStr(lvValue)
                        
                    Case Else
                        Throw New Exception("The value '" & lvValue.ToString & "' is of type '" & lvValue.GetType.Name & "' which is not a native data type for QlikView documents.")
                
                End Select
                
            Next
            
            ' All values go into one SelectValues call, which runs only after every element has
            ' been converted.
            lvField.SelectValues(lvValues, False, False)
            
            Application.WaitForIdle(0)
            FieldLockManager.LockField(pName)
            
        End Sub

        ''' <summary>
        ''' Throws before touching the field if its one-and-only-one option is set; otherwise it
        ''' unlocks and clears the field. The field is left unlocked.
        ''' </summary>
        Friend Overrides Sub RemoveFieldFilter(pName As String)
            
            Dim lvField As Field = Nothing
            
            lvField = GetField(pName)

            CheckFieldFilterRestrictions(lvField)
            
            FieldLockManager.UnlockField(pName)
            lvField.Clear()
            
            Application.WaitForIdle(0)
            
        End Sub
        
        ''' <summary>
        ''' Clears the selections of every field through the document. The lock manager's list of
        ''' locked names is not updated here.
        ''' </summary>
        Friend Overrides Sub RemoveAllFieldFilters()
            
            Document.ClearAll(True, Nothing)
            Application.WaitForIdle(0)
            
        End Sub
        
        ''' <summary>
        ''' Field names come from the VarId collection of the current-selections result. Each name
        ''' is added once, in the order returned.
        ''' </summary>
        Friend Overrides Function GetFilteredFieldNames() As IEnumerable(Of String)
            
            Dim lvReturn As New List(Of String)
            Dim lvNames As IReturn5 = Nothing

            lvNames = Document.GetCurrentSelections(Nothing)

            For Each lvResult As String In lvNames.VarId
                If Not lvReturn.Contains(lvResult) Then lvReturn.Add(lvResult)
            Next
            
            Return lvReturn
            
        End Function
        
#End Region
    
#Region "Sheets and Sheet Objects"
        
        ''' <summary>
        ''' A creation failure is tolerated. DummySheet stays Nothing, ActivateDummySheet and
        ''' DeleteDummySheet then do nothing, and the connector carries on without a dummy sheet.
        ''' </summary>
        Private Sub CreateDummySheet()

            Try
                DummySheet = Document.CreateSheet()
            Catch e As Exception
                DummySheet = Nothing
                ' Ignore exception if a dummy sheet could not be created
            End Try
            
            ActivateDummySheet()
        
        End Sub
        
        Private Sub ActivateDummySheet()
            
            If DummySheet IsNot Nothing Then DummySheet.Activate()
        
        End Sub
        
        ''' <summary>
        ''' After the sheet is removed, the sheet that was active when the document opened is
        ''' reactivated. DummySheet keeps its reference after removal; the save methods call
        ''' CreateDummySheet again right after.
        ''' </summary>
        Private Sub DeleteDummySheet()
            
            If DummySheet IsNot Nothing Then
                DummySheet.Remove()
                InitialSheet.Activate()
            End If
            
        End Sub
        
        ''' <summary>
        ''' Builds the object list in three passes. First one entry per sheet, then the leaf objects
        ''' of each sheet with containers flattened recursively, then one entry per leaf object
        ''' whose type the configuration knows. Objects for which FindObjectType returns Nothing are
        ''' left out, and an object id is listed at most once per sheet.
        ''' </summary>
        Friend Overrides Function GetObjects() As IEnumerable(Of DatasourceObject)

            Dim lvSheet As Sheet = Nothing
            Dim lvSheetObject As SheetObject = Nothing
            Dim lvSheetObjects As New Dictionary(Of Sheet, List(Of SheetObject))
            Dim lvProperties As ISheetProperties = Nothing
            Dim lvDatasourceObject As DatasourceObject = Nothing
            Dim lvReturnValue As New List(Of DatasourceObject)
            Dim lvConfiguration As QlikViewConfiguration = Nothing
            Dim lvObjectType As QlikViewDatasourceObjectType = Nothing
            Dim lvObjectIdsBySheet As New Dictionary(Of Sheet, List(Of String))
           
            ' The configuration is read once per call and used for both the sheet and the object
            ' type lookups.
            lvConfiguration = QlikViewConfiguration.Read()
           
            ' Collect the sheets
            For i = 0 To Document.NoOfSheets - 1
           
                lvSheet = Document.GetSheet(i.ToString)
                ' Get object type
                lvObjectType = lvConfiguration.FindObjectType(-1)
           
                ' Add a datasource object for the sheet
                lvDatasourceObject = New DatasourceObject()
                With lvDatasourceObject
                    lvProperties = lvSheet.GetProperties()
                    .ContainerType = DatasourceObject.DatasourceObjectContainerType.Sheet
                    .ParentContainerType = DatasourceObject.DatasourceObjectParentContainerType.None
                    .ParentContainerId = String.Empty ' the sheet has no parent
                    .ParentContainerName = String.Empty ' the sheet has no parent
                    .ObjectId = lvSheet.GetProperties.SheetId
                    .Name = lvSheet.GetProperties.Name
                    .Type = lvObjectType.GetCopy
                    
                End With
                lvReturnValue.Add(lvDatasourceObject)
           
            Next
           
            ' Iterate through the sheets in order to get their objects
            For i = 0 To Document.NoOfSheets - 1
           
                lvSheet = Document.GetSheet(i.ToString)
                lvSheetObjects.Add(lvSheet, New List(Of SheetObject))
           
                ' Iterate through the sheet's objects in order to also find those contained in containers
                For j = 0 To lvSheet.NoOfSheetObjects - 1
           
                    lvSheetObject = lvSheet.SheetObjects(CStr(j))
           
                    ' Containers are not listed themselves; only the objects they contain, at any
                    ' depth, are added.
                    If TypeOf CObj(lvSheetObject) Is Container Then
                        ' The sheet object is a container, need to collect its objects
                        CollectContainerObjects(lvSheetObject, lvSheetObjects.Item(lvSheet))
                    Else
                        ' The sheet object is a regular sheet object
                        lvSheetObjects.Item(lvSheet).Add(lvSheetObject)
                    End If
           
                Next
           
            Next
           
            ' Iterate through the sheet objects to build datasource objects for them
            For Each lvSheet In lvSheetObjects.Keys

                lvObjectIdsBySheet.Add(lvSheet, New List(Of String))

                For Each lvSheetObject In lvSheetObjects.Item(lvSheet)

                    ' Get the object type
                    lvObjectType = lvConfiguration.FindObjectType(lvSheetObject.GetObjectType)
                    If lvObjectType IsNot Nothing Then

                        ' An id already listed for this sheet is skipped, so an object collected
                        ' twice gives a single entry.
                        If Not lvObjectIdsBySheet(lvSheet).Contains(lvSheetObject.GetObjectId) Then

                            ' Add a datasource object for the sheet object
                            lvDatasourceObject = New DatasourceObject()
                            With lvDatasourceObject
                                lvProperties = lvSheet.GetProperties()
                                .ContainerType = DatasourceObject.DatasourceObjectContainerType.None
                                .ParentContainerType = DatasourceObject.DatasourceObjectParentContainerType.Sheet
                                .ParentContainerId = lvProperties.SheetId
                                .ParentContainerName = lvProperties.Name
                                .ObjectId = lvSheetObject.GetObjectId
                                ' The caption is read only for types that declare the title
                                ' feature; every other object gets an empty name.
                                .Name = If(lvObjectType.SupportsFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasTitle), lvSheetObject.GetCaption.Name.v, String.Empty)
                                .Type = lvObjectType.GetCopy()

                            End With
                            lvReturnValue.Add(lvDatasourceObject)
                            lvObjectIdsBySheet(lvSheet).Add(lvDatasourceObject.ObjectId)

                        End If

                    End If

                Next

            Next

            Return lvReturnValue
        
        End Function

        ''' <summary>
        ''' Returns the raw caption without evaluating a leading '=' expression. An unknown id
        ''' raises through GetSheetObject.
        ''' </summary>
        Friend Overrides Function GetObjectTitle(pObjectId As String) As String

            Return GetSheetObject(pObjectId).GetCaption.Name.v

        End Function

        ''' <summary>
        ''' Returns the ids of the sheet's leaf objects in sheet order, with containers flattened
        ''' the same way as in GetObjects. Duplicates are kept.
        ''' </summary>
        Friend Function GetObjectIds(pSheet As Sheet) As IEnumerable(Of String)
            
            Dim lvReturnValue As New List(Of String)
            Dim lvSheetObject As SheetObject = Nothing
            Dim lvSheetObjects As New List(Of SheetObject)
            
            For i = 0 To pSheet.NoOfSheetObjects - 1
                
                lvSheetObject = pSheet.SheetObjects(CStr(i))
                
                If TypeOf lvSheetObject Is Container Then
                    ' The sheet object is a container, need to collect its objects
                    CollectContainerObjects(lvSheetObject, lvSheetObjects)
                Else
                    ' The sheet object is a regular sheet object
                    lvSheetObjects.Add(lvSheetObject)
                End If
                
            Next
            
            For Each lvSheetObject In lvSheetObjects
                lvReturnValue.Add(lvSheetObject.GetObjectId)
            Next

            lvSheetObjects.Clear()
        
            Return lvReturnValue
            
        End Function

        Private Function GetEvaluatedObjectTitle(pTitle As String) As String

            Dim lvTitle As String = pTitle.Trim
            Dim lvValue As Object = Nothing

            If Not lvTitle.StartsWith("=") Then
                ' Use the actual given title
                GetEvaluatedObjectTitle = pTitle
            Else
                ' Get the object title from the expression's value
                lvValue = EvaluateExpression(pTitle)
                GetEvaluatedObjectTitle = If(lvValue Is Nothing, String.Empty, lvValue.ToString)
            End If

        End Function
        
        ''' <summary>
        ''' Depth-first. Each contained object is looked up by id in the document, nested containers
        ''' are descended into, and only non-container objects are appended to pResults.
        ''' </summary>
        Private Sub CollectContainerObjects(pContainer As Container, pResults As List(Of SheetObject))
            
            Dim lvContainerObject As SheetObject = Nothing
            Dim lvProperties As IContainerProperties = pContainer.GetProperties
            
            For i = 0 To lvProperties.ContainedObjects.Count - 1
                
                lvContainerObject = Document.GetSheetObject(lvProperties.ContainedObjects.Item(i).Def.ObjectId)
                
                If TypeOf CObj(lvContainerObject) Is Container Then
                    CollectContainerObjects(lvContainerObject, pResults)
                Else
                    pResults.Add(lvContainerObject)
                End If
                
            Next
            
        End Sub
        
        ''' <summary>
        ''' Throwing lookup used by the processors and the hierarchy code: an unknown or
        ''' inaccessible id raises instead of returning Nothing.
        ''' </summary>
        Friend Function GetSheetObject(pObjectId As String) As SheetObject

            Dim lvReturnValue As SheetObject = Document.GetSheetObject(pObjectId)
            If lvReturnValue Is Nothing Then
                Throw New Exception("The sheet object with ID '" & pObjectId & "' does not exist or is not accessible in the QlikView Document.")
            End If
            Return lvReturnValue

        End Function

        ''' <summary>
        ''' Registers each top-level object of every sheet under that sheet's id with no parent, and
        ''' records the contents of containers recursively as child definitions. The parent links
        ''' let EnsureSheetObjectActiveAndVisible climb from a nested object to its top-level
        ''' container.
        ''' </summary>
        Private Function BuildSheetObjectHierarchy() As QlikViewSheetObjectHierarchy

            Dim lvSheetId As String = String.Empty
            Dim lvObject As SheetObject = Nothing
            Dim lvSheetObjects As Object = Nothing
            Dim lvReturnValue As New QlikViewSheetObjectHierarchy
            Dim lvObjectDefinition As QlikViewSheetObjectDefinition = Nothing

            For i = 0 To Document.NoOfSheets - 1

                ' Get the sheet ID and the sheet's objects
                With Document.GetSheet(i.ToString)

                    lvSheetId = .GetProperties().SheetId
                    ' The object array is fetched once per sheet and indexed by position, with
                    ' NoOfSheetObjects as the bound.
                    lvSheetObjects = .GetSheetObjects()

                    For j = 0 To .NoOfSheetObjects - 1

                        lvObject = lvSheetObjects(j)
                        lvObjectDefinition = New QlikViewSheetObjectDefinition(Nothing, lvObject.GetObjectId)
                        lvReturnValue.RegisterDefinition(lvSheetId, lvObjectDefinition)
                        If TypeOf lvObject Is Container Then
                            CollectSheetObjectHierarchy(lvObject, lvObjectDefinition)
                        End If

                    Next

                End With

            Next

            Return lvReturnValue

        End Function

        ''' <summary>
        ''' Unlike CollectContainerObjects, this keeps container nodes in the tree and links each
        ''' child to its parent definition. A contained id that cannot be resolved raises through
        ''' GetSheetObject.
        ''' </summary>
        Private Sub CollectSheetObjectHierarchy(pParentContainer As Container, pParentDefinition As QlikViewSheetObjectDefinition)

            Dim lvContainedObjects As IArrayOfContainerItemDef = pParentContainer.GetProperties().ContainedObjects
            Dim lvSheetObject As SheetObject = Nothing
            Dim lvObjectId As String = String.Empty
            Dim lvObjectDefinition As QlikViewSheetObjectDefinition = Nothing

            For i = 0 To lvContainedObjects.Count - 1

                lvObjectId = lvContainedObjects.Item(i).Def.ObjectId
                lvSheetObject = GetSheetObject(lvObjectId)
                lvObjectDefinition = New QlikViewSheetObjectDefinition(pParentDefinition, lvObjectId)

                pParentDefinition.ChildDefinitions.Add(lvObjectDefinition)
                If TypeOf lvSheetObject Is Container Then CollectSheetObjectHierarchy(lvSheetObject, lvObjectDefinition)

            Next

        End Sub

        ''' <summary>
        ''' Climbs from the object through its parent containers. At each level, the container is
        ''' told to show the tab holding the child on the path. Example: for object C inside
        ''' container B inside container A, B shows C, then A shows B. A top-level object has no
        ''' parent, so the loop body never runs. The id must exist in the hierarchy captured at
        ''' connect time.
        ''' </summary>
        Private Sub EnsureSheetObjectActiveAndVisible(pSheetObjectId As String)

            Dim lvDefinition As QlikViewSheetObjectDefinition = Nothing
            Dim lvParent As QlikViewSheetObjectDefinition = Nothing
            Dim lvContainer As Container = Nothing
            Dim lvItems As IArrayOfContainerItemDef = Nothing

            lvDefinition = ObjectHierarchy.FindDefinition(pSheetObjectId)
            lvParent = lvDefinition.ParentObjectDefinition

            Do While lvParent IsNot Nothing

                lvContainer = GetSheetObject(lvParent.ObjectId)
                lvItems = lvContainer.GetProperties().ContainedObjects

                For i = 0 To lvItems.Count - 1

                    ' The loop index is the child's position in ContainedObjects, and that
                    ' position is what ShowSingleObject receives.
                    If lvItems.Item(i).Def.ObjectId = lvDefinition.ObjectId Then
                        ' The item has been found
                        lvContainer.ShowSingleObject(i)
                        Exit For
                    End If
                    
                Next

                ' Moving one level up: the container just handled becomes the child that its own
                ' parent must show.
                lvDefinition = lvParent
                lvParent = lvDefinition.ParentObjectDefinition

            Loop

        End Sub

        Friend Overrides Function GetObjectDataCellCount(pObjectId As String, pIncludeNullValues As Boolean) As Integer
            Throw New NotImplementedException()
        End Function

        ''' <summary>
        ''' The object is cast straight to Button, so an id belonging to another object type raises
        ''' an invalid cast. After the press, the method waits for the application to become idle.
        ''' </summary>
        Friend Overrides Sub ClickButton(pObjectId As String)

            DirectCast(GetSheetObject(pObjectId), [Button]).Press()
            WaitForIdle()
            
        End Sub

#End Region
    
#Region "Reports"
        
        ''' <summary>
        ''' Any lookup error is wrapped in a message naming the report id, with the original
        ''' exception kept as the inner exception.
        ''' </summary>
        Private Function GetReport(pReportId As String) As IReport
            
            Try
                Return Document.GetDocReport(pReportId)
            Catch e As Exception
                Throw New Exception("The report with ID '" & pReportId & "' could not be found in the QlikView document.", e)
            End Try
            
        End Function

        ''' <summary>
        ''' Only each report's name and id are copied into the result, in the document's order.
        ''' </summary>
        Friend Overrides Function GetReports() As IEnumerable(Of DatasourceReport)
            
            Dim lvReturnValue As New List(Of DatasourceReport)
            Dim lvReport As IReport = Nothing
            Dim lvAllReports As IArrayOfReport = Nothing

            lvAllReports = Document.GetDocReports()

            For i = 0 To lvAllReports.Count - 1

                lvReport = lvAllReports.Item(i)

                lvReturnValue.Add(New DatasourceReport)
                With lvReturnValue.Last
                    .Name = lvReport.Name
                    .ReportId = lvReport.Id
                End With

            Next
            
            Return lvReturnValue
            
        End Function

        ''' <summary>
        ''' Prints the report through the server's printer while holding the printer lock and
        ''' returns the bytes PrinterManager collects. A run-once file is prepared only for PDF
        ''' output, with the value 192 passed through unchanged; other file types skip that step.
        ''' Setting the default printer, printing and collecting the result all happen before the
        ''' lock is disposed.
        ''' </summary>
        Friend Overrides Function CreateReport(pReportId As String, pFileType As FileType) As Byte()
            
            Dim lvReport As IReport = Nothing
            Dim lvValue As Integer = Integer.MinValue
            
            lvReport = GetReport(pReportId)
            
            Using PrinterManager.CreatePrinterLock
                
                Select Case pFileType
                    Case FileType.AdobePdfDocument
                        lvValue = 192
                        PrinterManager.CreatePrinterRunOnceFile(pFileType, lvValue)
                End Select
                
                PrinterManager.SetDefaultPrinter(PrinterManager.PrinterName)
                Document.PrintReport(lvReport.Id, PrinterManager.PrinterName, False)
                CreateReport = PrinterManager.GetPrintingResult
                
            End Using

        End Function

#End Region
    
#Region "Variables"
        
        ''' <summary>
        ''' Throwing lookup; HasVariable is the check that does not throw.
        ''' </summary>
        Private Function GetVariable(pName As String) As Variable
    
            Dim lvVariable As Variable = Document.GetVariable(pName)
            
            If lvVariable Is Nothing Then
                Throw New Exception("The variable '" & pName & "' does not exist or is not accessible in the QlikView Document.")
            Else
                Return lvVariable
            End If
            
        End Function

        Private Function HasVariable(pName As String) As Boolean

            If Document.GetVariable(pName) Is Nothing Then
                Return False
            Else
                Return True
            End If
        
        End Function
        
        ''' <summary>
        ''' Returns names in the order of the document's variable descriptions, without removing
        ''' duplicates.
        ''' </summary>
        Friend Overrides Function GetVariableNames() As IEnumerable(Of String)
            
            Dim lvReturnValue As New List(Of String)
            Dim lvDescriptions As IArrayOfVariableDescription = Nothing
            
            lvDescriptions = Document.GetVariableDescriptions()
            
            For i = 0 To lvDescriptions.Count - 1
                lvReturnValue.Add(lvDescriptions.Item(i).Name)
            Next
            
            Return lvReturnValue
            
        End Function
        
        ''' <summary>
        ''' Builds the expression from '=' and the name in double quotes, for example ="vCount" for
        ''' the name vCount. The value therefore comes from the document's expression engine: a
        ''' Double when numeric, otherwise text.
        ''' </summary>
        Friend Overrides Function GetVariableValue(pName As String) As Object
            Return EvaluateExpression("=""" & pName & """")
        End Function
        
        ''' <summary>
        ''' Creates the variable when it is missing, records its current value with the datasource
        ''' state, and only then overwrites the content with pValue's string form. Because the old
        ''' value is read after a possible creation, a new variable records the value it had just
        ''' after creation. pValue must not be Nothing, since ToString is called on it.
        ''' </summary>
        Friend Overrides Sub SetVariableValue(pName As String, pValue As Object)
    
            Dim lvVariable As Variable = Nothing

            If Not HasVariable(pName) Then Document.CreateVariable(pName)
            lvVariable = GetVariable(pName)

            GetDatasourceState().RegisterVariableValueChanged(pName, GetVariableValue(pName))
            lvVariable.SetContent(pValue.ToString, False)
    
        End Sub

#End Region

#Region "Bookmarks"
    
        ''' <summary>
        ''' The COM method returns an untyped collection; each element is converted with CStr.
        ''' </summary>
        Friend Overrides Function GetBookmarkNames() As IEnumerable(Of String)
    
            Dim lvReturnValue As New List(Of String)

            For Each lvBookmarkName In Document.GetDocBookmarkNames()
                lvReturnValue.Add(CStr(lvBookmarkName))
            Next
            
            Return lvReturnValue
        
        End Function

        ''' <summary>
        ''' An unknown name raises with a clear message before RecallDocBookmark is called. After
        ''' the recall, the dummy sheet is activated again and the application is waited on.
        ''' </summary>
        Friend Overrides Sub ActivateBookmark(pName As String)
            
            If Not GetBookmarkNames().Contains(pName) Then
                Throw New Exception("A bookmark named '" & pName & "' does not exist in the QlikView document.")
            End If
            
            Document.RecallDocBookmark(pName)
            ActivateDummySheet()
            WaitForIdle()
            
        End Sub
    
#End Region

#Region "Expressions"

        ''' <summary>
        ''' Adds a leading '=' only when the code, after trimming its start, lacks one; code that
        ''' already begins with '=' is passed unchanged, leading spaces included. Example:
        ''' 'Sum(Sales)' is evaluated as '=Sum(Sales)'. Evaluation errors are wrapped with the
        ''' expression text. The result is a boxed Double for numeric values and the text otherwise.
        ''' </summary>
        Friend Overrides Function EvaluateExpression(pCode As String) As Object

            Dim lvValue As IFieldValue = Nothing
            
            Try
                lvValue = Document.EvaluateEx(If(pCode.TrimStart.StartsWith("="), pCode, "=" & pCode))
            Catch e As Exception
                Throw New Exception("An exception occurred when evaluating expression '" & pCode & "' in the QlikView Document.", e)
            End Try
            
            If lvValue.IsNumeric Then Return lvValue.Number
            Return lvValue.Text

        End Function

#End Region
    
#Region "Sheet Object Extraction"

        ''' <summary>
        ''' Delegates to SheetObjectProcessor, whose constructor raises for an unknown object id.
        ''' </summary>
        Friend Overrides Function ExtractTableDump(pObjectId As String, pFileType As FileType) As Byte()
            
            Dim lvProcessor As New SheetObjectProcessor(Me, pObjectId)
            Return lvProcessor.ExtractTableDump(pFileType:=pFileType)
            
        End Function

        ''' <summary>
        ''' Field locks set by this connector are lifted for the whole extraction and reapplied in
        ''' Finally, even when the extractor throws. The extractor class and its settings come from
        ''' GetExtractorTypeInformation. The class is instantiated by reflection through a
        ''' non-public instance constructor, so that constructor must accept this argument array in
        ''' exactly this order and with these types.
        ''' </summary>
        Friend Overrides Function ExtractGraphic(pObjectId As String, pIntendedWidth As Integer, pIntendedHeight As Integer, pZoomFactor As Decimal, pTitleExtractionMode As DatasourceObjectGraphicExtractor.DatasourceObjectTitleExtractionMode, pParameters As NamedValueCollection) As Graphic

            FieldLockManager.TemporarilyRemoveFieldLocks()
            
            Try
                Dim lvExtractorType As DatasourceConnector.ExtractorTypeInformation = GetExtractorTypeInformation(pObjectId, GetType(Graphic), GetType(QlikViewGraphicExtractor))
                Dim lvExtractor As QlikViewGraphicExtractor = Activator.CreateInstance(lvExtractorType.Type, System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic, Nothing, {Me, pObjectId, pIntendedWidth, pIntendedHeight, pZoomFactor, pParameters, lvExtractorType.Settings}, Nothing)
                lvExtractorType = Nothing
                Return lvExtractor.Extract()
            Finally
                FieldLockManager.RestoreTemporarilyRemovedFieldLocks()
            End Try
            
        End Function

        ''' <summary>
        ''' Same reflective construction as ExtractGraphic with four arguments: connector, object
        ''' id, parameters and settings. Field locks stay in place during this extraction.
        ''' </summary>
        Friend Overrides Function ExtractDataTable(pObjectId As String, Optional pParameters As NamedValueCollection = Nothing) As DataTable

            Dim lvExtractorType As DatasourceConnector.ExtractorTypeInformation = GetExtractorTypeInformation(pObjectId, GetType(DataTable), GetType(QlikViewDataTableExtractor))
            Dim lvExtractor As QlikViewDataTableExtractor = Activator.CreateInstance(lvExtractorType.Type, System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic, Nothing, {Me, pObjectId, pParameters, lvExtractorType.Settings}, Nothing)
            lvExtractorType = Nothing
            Return lvExtractor.Extract()

        End Function

        ''' <summary>
        ''' Tags take precedence over the numeric flag, and $date over $integer. A field tagged with
        ''' both is treated as a date, a numeric field with neither tag as Double, and every other
        ''' field as text.
        ''' </summary>
        Private Function GetFieldDataType(pFieldName As String) As QlikViewDataType

            Dim lvDescription As IFieldDescription = Nothing
            Dim lvTags As Object()

            lvDescription = Document.GetFieldDescription(pFieldName)
            lvTags = CType(lvDescription.Tags, Object())

            If lvTags.Contains("$date") Then
                Return QlikViewDataType.OleDateTime
            ElseIf lvTags.Contains("$integer") Then
                Return QlikViewDataType.IntegerNumeric
            ElseIf lvDescription.IsNumeric Then
                Return QlikViewDataType.DoubleNumeric
            Else
                Return QlikViewDataType.Text
            End If

        End Function

        Private Shared Function ConvertFromQlikViewValue(pValue As Object, pDataType As QlikViewDataType) As Object

            Select Case pDataType
                Case QlikViewDataType.Text
                    Return pValue.ToString
                Case QlikViewDataType.IntegerNumeric
                    Return Convert.ToInt32(pValue)
                Case QlikViewDataType.DoubleNumeric
                    Return Convert.ToDouble(pValue)
                Case QlikViewDataType.OleDateTime
                    Return DateTime.FromOADate(Convert.ToDouble(pValue))
                Case Else
                    Throw New Exception("The data type '" & pDataType.ToString & "' is unknown.")
            End Select

        End Function

        ''' <summary>
        ''' Fills a preallocated field value in place. Strings become text with Number NaN, Dates
        ''' become their OLE Automation number with empty text, and any other type TypeSupporter
        ''' reports as numeric becomes a Double. Nothing and all other types raise. Example: Int32 7
        ''' gives IsNumeric True, Number 7.0 and empty Text.
        ''' </summary>
        Private Shared Sub ConvertToFieldValue(pValue As Object, pFieldValue As IFieldValue)

            If pValue Is Nothing Then
                Throw New Exception("The given value is null and cannot be converted into a QlikView Field Value.")
            End If

            Select Case pValue.GetType

                Case GetType(String)
                    pFieldValue.IsNumeric = False
                    pFieldValue.Number = Double.NaN
                    pFieldValue.Text = CStr(pValue)

                Case GetType(Date)
                    pFieldValue.IsNumeric = True
                    pFieldValue.Number = CDate(pValue).ToOADate
                    pFieldValue.Text = String.Empty

                Case Else

                    If TypeSupporter.IsOfNumericType(pValue) Then
                        pFieldValue.IsNumeric = True
                        pFieldValue.Number = Convert.ToDouble(pValue)
                        pFieldValue.Text = String.Empty
                    Else
                        Throw New Exception("The type '" & pValue.GetType.Name & "' cannot be converted into a QlikView Field Value.")
                    End If

            End Select

        End Sub

#End Region

#Region "Miscellaneous"

        Friend Function GetQlikViewVersion() As String

            Return Application.QvVersion()

        End Function

        ''' <summary>
        ''' Passes the Windows account and password to WindowsSupporter as the DCOM identity for the
        ''' application registered under this AppID.
        ''' </summary>
        Friend Shared Sub SetDComIdentity(pWindowsAccountName As String, pPassword As String)

            WindowsSupporter.SetDComAppIdentity("{0E4678AA-415E-11D1-934D-0040333C91CC}", pWindowsAccountName, pPassword)

        End Sub

        ''' <summary>
        ''' Returning False tells the base connector that no keep-alive calls are needed.
        ''' </summary>
        Friend Overrides Function RequiresKeepAlive() As Boolean

            Return False

        End Function

        Friend Overrides Sub KeepAlive()

            Throw New NotImplementedException()

        End Sub

#End Region

#Region "Nested Types"

        ''' <summary>
        ''' Conversion targets chosen by GetFieldDataType and applied by ConvertFromQlikViewValue.
        ''' </summary>
        Private Enum QlikViewDataType As Byte
            Text
            IntegerNumeric
            DoubleNumeric
            OleDateTime
        End Enum

        ''' <summary>
        ''' Copies Number, IsNumeric and Text out of a COM field value when constructed, so later
        ''' comparisons read plain .NET values.
        ''' </summary>
        Private Class QlikViewFieldValue

            Private _Number As Double = Double.NaN
            Private _IsNumeric As Boolean = False
            Private _Text As String = String.Empty

            Friend ReadOnly Property Number As Double
                Get
                    Return _Number
                End Get
            End Property

            Friend ReadOnly Property IsNumeric As Boolean
                Get
                    Return _IsNumeric
                End Get
            End Property

            Friend ReadOnly Property Text As String
                Get
                    Return _Text
                End Get
            End Property

            ''' <summary>
            ''' A Double when numeric, a String otherwise; GetInternalFieldValues compares this
            ''' boxed value to drop duplicates.
            ''' </summary>
            Friend ReadOnly Property NativeValue As Object
                Get
                    Return If(IsNumeric, CObj(Number), Text)
                End Get
            End Property

            Friend Sub New(pFieldValue As IFieldValue)
                Me.New(pFieldValue.Number, pFieldValue.IsNumeric, pFieldValue.Text)
            End Sub

            Friend Sub New(pNumber As Double, pIsNumeric As Boolean, pText As String)

                MyBase.New

                _Number = pNumber
                _IsNumeric = pIsNumeric
                _Text = pText

            End Sub

        End Class

        ''' <summary>
        ''' Holds, per sheet, the top-level object definitions; each one is the root of a tree of
        ''' contained objects.
        ''' </summary>
        Private Class QlikViewSheetObjectHierarchy

            ''' <summary>
            ''' Keyed by sheet id; RegisterDefinition creates a sheet's list on first use, and
            ''' entries keep their registration order.
            ''' </summary>
            Private ReadOnly Property DefinitionsBySheetId As Dictionary(Of String, List(Of QlikViewSheetObjectDefinition)) = New Dictionary(Of String, List(Of QlikViewSheetObjectDefinition))

            Friend Sub RegisterDefinition(pSheetId As String, pDefinition As QlikViewSheetObjectDefinition)

                If Not DefinitionsBySheetId.ContainsKey(pSheetId) Then DefinitionsBySheetId.Add(pSheetId, New List(Of QlikViewSheetObjectDefinition))
                DefinitionsBySheetId(pSheetId).Add(pDefinition)

            End Sub

            ''' <summary>
            ''' Searches the sheets in dictionary order and each tree depth-first. The first
            ''' definition with a matching id is returned, and Nothing when no tree contains the id.
            ''' </summary>
            Friend Function FindDefinition(pSheetObjectId As String) As QlikViewSheetObjectDefinition

                Dim lvDefinition As QlikViewSheetObjectDefinition = Nothing

                For Each lvEntry In DefinitionsBySheetId
                    For Each lvSheetDefinition In lvEntry.Value
                        lvDefinition = lvSheetDefinition.FindDefinition(pSheetObjectId)
                        If lvDefinition IsNot Nothing Then Return lvDefinition
                    Next
                Next

                Return Nothing

            End Function

        End Class

        ''' <summary>
        ''' Tree node holding an object id, its parent node (Nothing for top-level objects) and the
        ''' nodes of the objects it contains.
        ''' </summary>
        Private Class QlikViewSheetObjectDefinition

            Friend ReadOnly Property ParentObjectDefinition As QlikViewSheetObjectDefinition = Nothing
            Friend ReadOnly Property ObjectId As String = String.Empty
            Friend ReadOnly Property ChildDefinitions As List(Of QlikViewSheetObjectDefinition) = New List(Of QlikViewSheetObjectDefinition)

            Friend Sub New(pParentObjectDefinition As QlikViewSheetObjectDefinition, pObjectId As String)

                MyBase.New()
                _ParentObjectDefinition = pParentObjectDefinition
                _ObjectId = pObjectId

            End Sub

            Friend Function FindDefinition(pSheetObjectId As String) As QlikViewSheetObjectDefinition

                Dim lvDefinition As QlikViewSheetObjectDefinition = Nothing

                ' A node is checked before its children, so a parent whose id matches wins over
                ' any matching descendant.
                If ObjectId = pSheetObjectId Then Return Me

                For Each lvChildDefinition In ChildDefinitions
                    lvDefinition = lvChildDefinition.FindDefinition(pSheetObjectId)
                    If lvDefinition IsNot Nothing Then Return lvDefinition
                Next

                Return Nothing

            End Function

        End Class

        ''' <summary>
        ''' Exports a whole sheet, looked up by id when constructed, as a bitmap.
        ''' </summary>
        Friend Class SheetProcessor

            Private ReadOnly Property DocumentConnector As QlikViewDocumentConnector = Nothing
            Friend ReadOnly Property Sheet As Sheet = Nothing
            
            Friend Sub New(pDocumentConnector As QlikViewDocumentConnector, pSheetId As String)

                MyBase.New

                _DocumentConnector = pDocumentConnector
                _Sheet = DocumentConnector.Document.GetSheetById(pSheetId)

            End Sub

            ''' <summary>
            ''' Writes the sheet to a temporary BMP with a unique name, reads it back into an image
            ''' and deletes the file. The caption-and-border chart preference is off during the
            ''' export and set back to its previous value afterwards, and the dummy sheet is
            ''' reactivated once the bitmap is written. The zoom factor is passed as a percentage:
            ''' 1.5 becomes 150.
            ''' </summary>
            Friend Function ExtractGraphic(pIntendedWidth As Integer, pIntendedHeight As Integer, pZoomFactor As Decimal) As Graphic
                
                Dim lvImage As System.Drawing.Image = Nothing
                Dim lvBitmapPath As String = String.Empty
                Dim lvUserPreferences As IUserPreferences = Nothing
                ' Temporary data needed for extraction
                Dim lvChartUseCapNBorder As Boolean = False

                lvBitmapPath = RuntimeContext.TemporaryDataDirectoryPath & "\" & Guid.NewGuid.ToString & ".bmp"

                lvUserPreferences = DocumentConnector.Application.GetUserPreferences
                lvChartUseCapNBorder = lvUserPreferences.ChartUseCapNBorder
                lvUserPreferences.ChartUseCapNBorder = False
                DocumentConnector.Application.SetUserPreferences(lvUserPreferences)

                Sheet.Activate()
                DocumentConnector.WaitForIdle()
                Sheet.ExportBitmapToFileEx(lvBitmapPath, pIntendedWidth, pIntendedHeight, CInt(pZoomFactor * 100))
                DocumentConnector.ActivateDummySheet()

                lvUserPreferences.ChartUseCapNBorder = lvChartUseCapNBorder
                DocumentConnector.Application.SetUserPreferences(lvUserPreferences)

                lvImage = ImageSupporter.ConvertToImage(System.IO.File.ReadAllBytes(lvBitmapPath))
                System.IO.File.Delete(lvBitmapPath)

                Return New Graphic(lvImage, pZoomFactor)

            End Function

        End Class

        ''' <summary>
        ''' Works on one sheet object resolved in the constructor; an unknown id raises there.
        ''' </summary>
        Friend Class SheetObjectProcessor

            Private ReadOnly Property DocumentConnector As QlikViewDocumentConnector = Nothing
            Friend ReadOnly Property SheetObject As SheetObject = Nothing
            
            Friend Sub New(pDocumentConnector As QlikViewDocumentConnector, pObjectId As String)

                MyBase.New

                _DocumentConnector = pDocumentConnector
                _SheetObject = DocumentConnector.GetSheetObject(pObjectId)

            End Sub

            ''' <summary>
            ''' Exports the object's data to a temporary file and returns its bytes. Only table
            ''' boxes, pivot tables and straight tables are handled, each as CSV, tab-separated text
            ''' or XLSX. Pivot tables are forced fully expanded and straight tables made to show
            ''' headers for the export, then set back to their previous values. For any other object
            ''' type or file type no file is written, and the existence check turns that into an
            ''' exception.
            ''' </summary>
            Friend Function ExtractTableDump(ByVal pFileType As FileType) As Byte()

                Dim lvUserPreferences As IUserPreferences = Nothing
                ' Temporary object values
                Dim lvSelectionStampInBIFFExport As Boolean = False
                Dim lvSuppressHeaders As Boolean = False
                Dim lvPivotTableAlwaysFullyExpanded As Boolean = False
                Dim lvFilePath As String = String.Empty

                SheetObject.GetSheet.Activate()
                DocumentConnector.WaitForIdle()
                ' Called once the sheet is active and idle, before anything is exported.
                SheetObject.Restore()
                DocumentConnector.WaitForIdle()

                lvFilePath = RuntimeContext.TemporaryDataDirectoryPath & "\" & Guid.NewGuid.ToString

                lvUserPreferences = DocumentConnector.Application.GetUserPreferences

                lvSelectionStampInBIFFExport = lvUserPreferences.SelectionStampInBIFFExport
                ' The selection-stamp preference is off only for the export; its previous value is
                ' written back after the Select.
                lvUserPreferences.SelectionStampInBIFFExport = False
                DocumentConnector.Application.SetUserPreferences(lvUserPreferences)

                Select Case SheetObject.GetObjectType

                    Case 4 ' Table box
                        With CType(SheetObject, TableBox)
                            Select Case pFileType
                                Case FileType.CsvFile : .Export(lvFilePath, ",", 0, False)
                                Case FileType.TextFile : .Export(lvFilePath, ControlChars.Tab, 0, False)
                                Case FileType.MicrosoftExcelWorkbook : .ExportXlsx(lvFilePath)
                            End Select
                        End With
                    Case 10 ' Pivot table
                        ' SetPivotTableAlwaysExpanded returns the previous flag, which is passed
                        ' back after the export to restore it.
                        lvPivotTableAlwaysFullyExpanded = SetPivotTableAlwaysExpanded(CType(SheetObject, PivotTableBox), True)
                        With CType(SheetObject, PivotTableBox)
                            Select Case pFileType
                                Case FileType.CsvFile : .Export(lvFilePath, ",", 0, False)
                                Case FileType.TextFile : .Export(lvFilePath, ControlChars.Tab, 0, False)
                                Case FileType.MicrosoftExcelWorkbook : .ExportXlsx(lvFilePath)
                            End Select
                        End With
                        SetPivotTableAlwaysExpanded(CType(SheetObject, PivotTableBox), lvPivotTableAlwaysFullyExpanded)
                    Case 11 ' Straight table
                        ' False keeps headers in the export; the previous setting is saved and
                        ' reapplied after the export.
                        lvSuppressHeaders = SetStraightTableSuppressHeaders(CType(SheetObject, StraightTableBox), False)
                        With CType(SheetObject, StraightTableBox)
                            Select Case pFileType
                                Case FileType.CsvFile : .Export(lvFilePath, ",", 0, False)
                                Case FileType.TextFile : .Export(lvFilePath, ControlChars.Tab, 0, False)
                                Case FileType.MicrosoftExcelWorkbook : .ExportXlsx(lvFilePath)
                            End Select
                        End With
                        SetStraightTableSuppressHeaders(CType(SheetObject, StraightTableBox), lvSuppressHeaders)
                End Select

                lvUserPreferences.SelectionStampInBIFFExport = lvSelectionStampInBIFFExport
                DocumentConnector.Application.SetUserPreferences(lvUserPreferences)
                DocumentConnector.ActivateDummySheet()

                ' A missing file is the only failure signal checked after the export.
                If Not System.IO.File.Exists(lvFilePath) Then Throw New Exception("The table dump did not work as expected.")

                ' Finally deletes the temporary file even when reading it fails.
                Try
                    Return System.IO.File.ReadAllBytes(lvFilePath)
                Finally
                    System.IO.File.Delete(lvFilePath)
                End Try

            End Function

            ''' <summary>
            ''' Produces a bitmap of one object. The sheet is activated, every enclosing container
            ''' is switched to show the object, and the object is exported at the requested size and
            ''' zoom percentage. Graph, PivotTableBox, StraightTableBox and TextObject are exported;
            ''' for any other type no bitmap is written and reading the missing file raises. The
            ''' caption-and-border preference is off during the export, and the temporary file is
            ''' deleted after reading.
            ''' </summary>
            Friend Function ExtractGraphic(pIntendedWidth As Integer, pIntendedHeight As Integer, pZoomFactor As Decimal) As Graphic

                Dim lvImage As System.Drawing.Image = Nothing
                Dim lvBitmapPath As String = String.Empty
                Dim lvUserPreferences As IUserPreferences = Nothing
                ' Temporary data needed for extraction
                Dim lvChartUseCapNBorder As Boolean = False

                lvBitmapPath = RuntimeContext.TemporaryDataDirectoryPath & "\" & Guid.NewGuid.ToString & ".bmp"

                lvUserPreferences = DocumentConnector.Application.GetUserPreferences
                lvChartUseCapNBorder = lvUserPreferences.ChartUseCapNBorder
                lvUserPreferences.ChartUseCapNBorder = False
                DocumentConnector.Application.SetUserPreferences(lvUserPreferences)

                SheetObject.GetSheet.Activate()
                DocumentConnector.WaitForIdle()

                ' Relies on the hierarchy captured at connect time to switch each enclosing
                ' container, innermost first, to this object's tab.
                DocumentConnector.EnsureSheetObjectActiveAndVisible(SheetObject.GetObjectId)

                If TypeOf SheetObject Is Graph Then
                    DocumentConnector.WaitForIdle()
                    CType(SheetObject, Graph).ExportBitmapToFileEx(lvBitmapPath, pIntendedWidth, pIntendedHeight, CInt(pZoomFactor * 100))
                    DocumentConnector.WaitForIdle()
                End If
                If TypeOf SheetObject Is PivotTableBox Then
                    DocumentConnector.WaitForIdle()
                    CType(SheetObject, PivotTableBox).ExportBitmapToFileEx(lvBitmapPath, pIntendedWidth, pIntendedHeight, CInt(pZoomFactor * 100))
                    DocumentConnector.WaitForIdle()
                End If
                If TypeOf SheetObject Is StraightTableBox Then
                    DocumentConnector.WaitForIdle()
                    CType(SheetObject, StraightTableBox).ExportBitmapToFileEx(lvBitmapPath, pIntendedWidth, pIntendedHeight, CInt(pZoomFactor * 100))
                    DocumentConnector.WaitForIdle()
                End If
                If TypeOf SheetObject Is TextObject Then
                    DocumentConnector.WaitForIdle()
                    CType(SheetObject, TextObject).ExportBitmapToFileEx(lvBitmapPath, pIntendedWidth, pIntendedHeight, CInt(pZoomFactor * 100))
                    DocumentConnector.WaitForIdle()
                End If

                DocumentConnector.ActivateDummySheet()
                lvUserPreferences.ChartUseCapNBorder = lvChartUseCapNBorder
                DocumentConnector.Application.SetUserPreferences(lvUserPreferences)

                lvImage = ImageSupporter.ConvertToImage(System.IO.File.ReadAllBytes(lvBitmapPath))
                System.IO.File.Delete(lvBitmapPath)

                Return New Graphic(lvImage, pZoomFactor)

            End Function

            ''' <summary>
            ''' Exports the object to a temporary Excel file and loads every worksheet into a
            ''' DataTable row by row. It then sets cell types, carries left borders down to filler
            ''' rows, sets text wrapping and automatic heights, and splits hyperlinks. Table boxes,
            ''' pivot tables, straight tables and the chart type codes 12 to 16 are exported. Object
            ''' properties changed for the export are restored right after it; the selection-stamp
            ''' preference and the dummy sheet are restored at the end.
            ''' </summary>
            Friend Function ExtractDataTable() As DataTable

                Dim lvDataTable As DataTable = Nothing
                Dim lvSheet As Sheet = Nothing
                Dim lvVersion As String = String.Empty
                Dim lvUserPreferences As IUserPreferences = Nothing
                Dim lvFilePath As String = String.Empty
                Dim lvExtractionMethod As DataTableExtractionMethod = DataTableExtractionMethod.Xls
                Dim lvSelectionStampInBIFFExport As Boolean = False
                Dim lvSuppressHeaders As Boolean = False
                Dim lvPivotTableAlwaysFullyExpanded As Boolean = False
                Dim lvFewerTotalsPosition As TotalsPosition = TotalsPosition.None
                Dim lvPivotTableExtracted As Boolean = False
                Dim lvGraphProperties As IGraphProperties = Nothing
                Dim lvCurrentLineType As LineType = LineType.None
                Dim lvCurrentBorderColor As System.Drawing.Color = System.Drawing.Color.Empty
                Dim lvCurrentBorderWidth As Integer = Integer.MinValue
                Dim lvHeaderMultiLine As Boolean = False
                Dim lvMultiLine As Boolean = False
                Dim lvContainer As Container = Nothing
                Dim lvContainerProperties As IContainerProperties = Nothing
                Dim lvHyperlink As String = String.Empty
                Dim lvDisabledExpressionIndexes As New List(Of Integer)
                Dim lvHorizontal As Boolean = False

                lvDataTable = New DataTable

                lvSheet = SheetObject.GetSheet()
                lvSheet.Activate()
                DocumentConnector.WaitForIdle()
                SheetObject.Restore() ' For straight tables
                DocumentConnector.WaitForIdle()

                ' Show the sheet objects contained into containers (otherwise straight tables are not exported)
                For Each lvObject In lvSheet.GetSheetObjects
                    ' Only containers placed directly on the sheet are examined, and only when the
                    ' object is one of their direct children.
                    If TypeOf lvObject Is Container Then
                        lvContainer = CType(lvObject, Container)
                        lvContainerProperties = lvContainer.GetProperties()
                        For i = 0 To lvContainerProperties.ContainedObjects.Count - 1
                            If lvContainerProperties.ContainedObjects(i).Def.ObjectId = SheetObject.GetObjectId Then
                                lvContainer.ShowSingleObject(i)
                                DocumentConnector.WaitForIdle()
                            End If
                        Next
                    End If
                Next

                ' Define temporary file path
                lvFilePath = RuntimeContext.TemporaryDataDirectoryPath & "\" & Guid.NewGuid.ToString

                ' QlikView 12.30 and higher support the XLSX format, older versions use the BIFF format (aka XLS).
                ' So the file format to use is evaluated based on the accurate QlikView version
                lvVersion = DocumentConnector.GetQlikViewVersion()
                ' Example: '12.30' gives 30 as the second part and selects XLSX. A second part
                ' below 30, or a first part other than 12, selects XLS. The second part must parse
                ' as an Int16.
                If lvVersion.StartsWith("12.") AndAlso Convert.ToInt16(lvVersion.Split("."c)(1)) >= 30 Then
                    lvExtractionMethod = DataTableExtractionMethod.Xlsx
                    lvFilePath &= ".xlsx"
                Else
                    lvExtractionMethod = DataTableExtractionMethod.Xls
                    lvFilePath &= ".xls"
                End If

                ' Change user preferences to ensure the data table is extracted without selection stamp
                lvUserPreferences = DocumentConnector.Application.GetUserPreferences()
                lvSelectionStampInBIFFExport = lvUserPreferences.SelectionStampInBIFFExport
                lvUserPreferences.SelectionStampInBIFFExport = False
                DocumentConnector.Application.SetUserPreferences(lvUserPreferences)

                Select Case SheetObject.GetObjectType
                    
                    ' Extract the data table from a table box
                    Case 4
                        With CType(SheetObject, TableBox)
                            Select Case lvExtractionMethod
                                Case DataTableExtractionMethod.Xls
                                    .ExportBiff(lvFilePath)
                                Case DataTableExtractionMethod.Xlsx
                                    .ExportXlsx(lvFilePath)
                            End Select
                            ' The multi-line flags are read here so the wrap-text pass further
                            ' down can apply them to header and body cells.
                            lvMultiLine = .GetProperties.Layout.MultiLine <> 0
                            lvHeaderMultiLine = .GetProperties.Layout.HeaderMultiLine <> 0
                        End With
                   
                    ' Extract the data table from a pivot table box
                    Case 10
                        lvPivotTableAlwaysFullyExpanded = SetPivotTableAlwaysExpanded(CType(SheetObject, PivotTableBox), True)
                        With CType(SheetObject, PivotTableBox)
                            Select Case lvExtractionMethod
                                Case DataTableExtractionMethod.Xls
                                    .ExportBiff(lvFilePath)
                                Case DataTableExtractionMethod.Xlsx
                                    .ExportXlsx(lvFilePath)
                            End Select
                            lvMultiLine = .GetProperties.TableProperties.MultiLine <> 0
                            lvHeaderMultiLine = .GetProperties.TableProperties.HeaderMultiLine <> 0
                        End With
                        SetPivotTableAlwaysExpanded(CType(SheetObject, PivotTableBox), lvPivotTableAlwaysFullyExpanded)
                        ' This flag sends the table through ApplyPivotTableSettings instead of the
                        ' flat header, data and totals marking used for the other object types.
                        lvPivotTableExtracted = True

                    ' Extract the data table from a straight table box
                    Case 11
                        lvSuppressHeaders = SetStraightTableSuppressHeaders(CType(SheetObject, StraightTableBox), False)
                        With CType(SheetObject, StraightTableBox)
                            lvGraphProperties = .GetProperties()
                            ' Change the presentation of the expressions using presentation 8 for the extraction
                            For i = 0 To lvGraphProperties.Expressions.Count - 1
                                ' Expressions whose image presentation is 8 are temporarily set to
                                ' 0, and their indexes are kept so exactly those can be set back
                                ' to 8 after the export. Only the first item of each expression
                                ' group is inspected.
                                If lvGraphProperties.Expressions(i).Item(0).Data.ExpressionVisual.ImageRepresentation.Presentation = 8 Then
                                    lvGraphProperties.Expressions(i).Item(0).Data.ExpressionVisual.ImageRepresentation.Presentation = 0
                                    lvDisabledExpressionIndexes.Add(i)
                                End If
                            Next
                            ' Set the graph properties in the straight table box used for data table extraction if some expressions have been changed above
                            If lvDisabledExpressionIndexes.Count > 0 Then
                                .SetProperties(lvGraphProperties)
                                DocumentConnector.WaitForIdle()
                            End If
                            ' Export the table box to the file system
                            Select Case lvExtractionMethod
                                Case DataTableExtractionMethod.Xls
                                    .ExportBiff(lvFilePath)
                                Case DataTableExtractionMethod.Xlsx
                                    .ExportXlsx(lvFilePath)
                            End Select

                            If lvDisabledExpressionIndexes.Count > 0 Then
                                ' Restore the presentation of the changed expressions
                                For Each i As Integer In lvDisabledExpressionIndexes
                                    lvGraphProperties.Expressions(i).Item(0).Data.ExpressionVisual.ImageRepresentation.Presentation = 8
                                Next
                                .SetProperties(lvGraphProperties)
                                DocumentConnector.WaitForIdle()
                            End If

                            ' Properties are read again after the restore, so the multi-line and
                            ' horizontal flags come from the object's current settings.
                            lvGraphProperties = .GetProperties()
                            lvMultiLine = lvGraphProperties.TableProperties.MultiLine <> 0
                            lvHeaderMultiLine = lvGraphProperties.TableProperties.HeaderMultiLine <> 0

                            ' Determine the totals position from the first expression using partial sums
                            With lvGraphProperties
                                ' An expression item with partial sums sets the totals row
                                ' position from TableTotalPosition: 0 puts totals before the body
                                ' and 1 after. Other values, and tables without partial sums,
                                ' leave None.
                                For i = 0 To .Expressions.Count - 1
                                    For j = 0 To .Expressions(i).Count - 1
                                        If .Expressions(i).Item(j).Data.ExpressionData.UsePartialSum Then
                                            Select Case .TableProperties.TableTotalPosition
                                                Case 0
                                                    lvFewerTotalsPosition = TotalsPosition.Before
                                                Case 1
                                                    lvFewerTotalsPosition = TotalsPosition.After
                                            End Select
                                            Exit For
                                        End If
                                    Next
                                Next
                            End With

                            lvHorizontal = .GetProperties.TableProperties.Horizontal

                        End With
                        SetStraightTableSuppressHeaders(CType(SheetObject, StraightTableBox), lvSuppressHeaders)

                    ' Extract the data table from a chart
                    Case 12, 13, 14, 15, 16
                        ' Charts use neither wrap flag; both are set to False below.
                        With CType(SheetObject, Graph)
                            Select Case lvExtractionMethod
                                Case DataTableExtractionMethod.Xls
                                    .ExportBiff(lvFilePath)
                                Case DataTableExtractionMethod.Xlsx
                                    .ExportXlsx(lvFilePath)
                            End Select
                        End With
                        lvMultiLine = False
                        lvHeaderMultiLine = False

                End Select

                ' Extract the data from the file
                Using lvWorkbook As New MicrosoftExcelWorkbook(lvFilePath)

                    ' Rows from every worksheet are appended to one table in worksheet order. Each
                    ' row gets as many cells as its worksheet's column count, each holding the raw
                    ' content and the style of the workbook cell.
                    For Each lvSheetId In lvWorkbook.GetWorksheetIds

                        For lvRowIndex = 0 To lvWorkbook.GetRowCount(lvSheetId) - 1

                            With lvDataTable.AppendRow()

                                For lvColumnIndex = 0 To lvWorkbook.GetColumnCount(lvSheetId) - 1

                                    With .AppendCell()
                                        
                                        .Value = CType(lvWorkbook.GetContainerContent(New MicrosoftExcelWorkbook.WorkbookCellReference(lvSheetId, lvRowIndex, lvColumnIndex)), MicrosoftExcelWorkbook.WorkbookCellContent).Content
                                        .ValueType = DataTableCellValueType.Raw
                                        .Style = lvWorkbook.GetStyle(New MicrosoftExcelWorkbook.WorkbookCellReference(lvSheetId, lvRowIndex, lvColumnIndex))

                                    End With

                                Next

                            End With

                        Next

                    Next

                End Using

                ' The file is deleted only after the Using block has disposed the workbook.
                System.IO.File.Delete(lvFilePath)

                If Not lvDataTable.IsEmpty Then

                    ' Add the columns
                    For Each lvCell In lvDataTable.Rows.First.Cells
                        ' The column count follows the first row's cell count, and every column is
                        ' sized automatically.
                        lvDataTable.Columns.Add(New DataTableColumn(DataTableColumnWidthType.Automatic))
                    Next

                End If

                ' Non-pivot tables use a flat layout: the first row is the top header, all other
                ' rows are data, plus an optional totals row from the straight-table partial-sum
                ' position.
                If Not lvDataTable.IsEmpty AndAlso Not lvPivotTableExtracted Then

                    ' Mark the data table body cells as is
                    For Each lvRow In lvDataTable.Rows
                        For Each lvCell In lvRow.Cells
                            lvCell.Type = DataTableCellType.Data
                        Next
                    Next

                    ' Mark the data table header cells as is
                    For Each lvCell In lvDataTable.Rows.First.Cells
                        lvCell.Type = DataTableCellType.DataTopHeader
                    Next

                    ' If appropriate, handle the fact that totals are displayed before or after the records
                    Select Case lvFewerTotalsPosition
                        ' Before marks the row just after the header rows counted by
                        ' GetHeaderRowCount; After marks the last row of the table.
                        Case TotalsPosition.None
                            ' No action needed
                        Case TotalsPosition.Before
                            ' Mark those of the first body row as totals cells
                            For Each lvCell In lvDataTable.Rows(lvDataTable.GetHeaderRowCount).Cells
                                lvCell.Type = DataTableCellType.Total
                            Next
                        Case TotalsPosition.After
                            ' Mark those of the last body row as totals cells
                            For Each lvCell In lvDataTable.Rows(lvDataTable.Rows.Count - 1).Cells
                                lvCell.Type = DataTableCellType.Total
                            Next

                    End Select

                End If

                ' Pivot tables take their cell types from the structure derived from the object's
                ' properties.
                If lvPivotTableExtracted Then
                    ApplyPivotTableSettings(CType(SheetObject, PivotTableBox), lvDataTable)
                End If
                
                ' Copies the left border of the last all-data row onto the all-filler rows that
                ' follow it. Example: a data row with a thin black left border followed by two
                ' filler rows gives both filler rows that border. Filler rows that come before any
                ' data row receive LineType.None, Color.Empty and Integer.MinValue.
                For Each lvRow In lvDataTable.Rows
                    
                    If lvRow.ContainsOnlyCells(DataTableCellType.Filler) Then
                        ' Replace the explicitly set border by the current active one defined by the previous row containing data cells only
                        lvRow.Cells.First.Style.LeftBorderLineType.Value = lvCurrentLineType
                        lvRow.Cells.First.Style.LeftBorderColor.Value = lvCurrentBorderColor
                        lvRow.Cells.First.Style.LeftBorderWidth.Value = lvCurrentBorderWidth
                    End If

                    If lvRow.ContainsOnlyCells(DataTableCellType.Data) Then
                        lvCurrentLineType = lvRow.Cells.First.Style.LeftBorderLineType.Value
                        lvCurrentBorderColor = lvRow.Cells.First.Style.LeftBorderColor.Value
                        lvCurrentBorderWidth = lvRow.Cells.First.Style.LeftBorderWidth.Value
                    End If

                Next

                ' Set the wrap text flag according to the cell type
                For Each lvRow In lvDataTable.Rows
                    ' Header and filler cells take the header multi-line flag; data, total and
                    ' sub-total cells take the body flag.
                    For Each lvCell In lvRow.Cells
                        Select Case lvCell.Type
                            Case DataTableCellType.DataLeftHeader, DataTableCellType.DataTopHeader, DataTableCellType.Filler
                                lvCell.Style.WrapText.SetValue(lvHeaderMultiLine)
                            Case DataTableCellType.Data, DataTableCellType.Total, DataTableCellType.TotalsLeftHeader, DataTableCellType.TotalsTopHeader, DataTableCellType.SubTotal, DataTableCellType.SubTotalsLeftHeader, DataTableCellType.SubTotalsTopHeader
                                lvCell.Style.WrapText.SetValue(lvMultiLine)
                            Case DataTableCellType.Filler
                                ' Nothing to do
                        End Select
                    Next
                Next
                ' Row heights are set to automatic only after every cell's wrap flag has been
                ' assigned.
                For Each lvRow In lvDataTable.Rows
                    lvRow.SetAutomaticHeight()
                Next

                ' Set the hyperlinks
                For Each lvRow In lvDataTable.Rows
                    For Each lvCell In lvRow.Cells
                        ' Values containing '<url>' in any letter case are split at its first
                        ' occurrence, and 5 is the length of that marker. Example:
                        ' 'Report<url>target' in a data cell becomes the value 'Report' with
                        ' hyperlink 'target', underlined. Header, total and other non-data cells
                        ' keep only the text before the marker.
                        If lvCell.Value IsNot Nothing AndAlso lvCell.ValueType = DataTableCellValueType.Raw AndAlso lvCell.Value.ToString.ToLower.Contains("<url>") Then
                            lvHyperlink = lvCell.Value.ToString()
                            If lvCell.Type = DataTableCellType.Data Then
                                ' The cell is of data type: extract the link
                                lvCell.Value = lvHyperlink.Substring(0, lvHyperlink.ToLower.IndexOf("<url>"))
                                lvCell.HyperlinkUrl = lvHyperlink.Substring(lvHyperlink.ToLower.IndexOf("<url>") + 5)
                                lvCell.ValueType = DataTableCellValueType.Hyperlink
                                lvCell.Style.FontUnderlined.SetValue(True)
                            Else
                                ' The cell is not of data type: remove the link
                                lvCell.Value = lvHyperlink.Substring(0, lvHyperlink.ToLower.IndexOf("<url>"))
                            End If
                        End If
                    Next
                Next
                
                lvUserPreferences.SelectionStampInBIFFExport = lvSelectionStampInBIFFExport
                DocumentConnector.Application.SetUserPreferences(lvUserPreferences)
                DocumentConnector.ActivateDummySheet()

                Return lvDataTable

            End Function

            Private Function IsDimensionVisible(pDimension As IChartDimensionDataDef) As Boolean

                Return IsConditionFulfilled(pDimension.EnableCondition)

            End Function

            Private Function IsExpressionVisible(pExpression As IMainExpressionData) As Boolean

                If Not pExpression.Data.ExpressionData.Enable Then
                    Return False
                Else
                    Return IsConditionFulfilled(pExpression.Data.EnableCondition)
                End If

            End Function

            Private Function IsConditionFulfilled(pCondition As ICondExDef) As Boolean

                Select Case pCondition.Type
                    Case 0 ' The condition is always false
                        Return False
                    Case 2 ' The condition is conditional
                        If String.IsNullOrWhiteSpace(pCondition.Expression) Then
                            Return True
                        Else
                            Return Not DocumentConnector.EvaluateExpression(pCondition.Expression) = 0
                        End If
                    Case Else
                        Return True
                End Select

            End Function

            ''' <summary>
            ''' Assigns pivot cell types in layers, each later layer overwriting earlier ones. All
            ''' cells start as Data; then come the top header rows, the left header columns, the
            ''' grand-total rows and columns, and finally the sub-total rows and columns. The
            ''' sub-total passes leave cells already marked Total as they are. All counts come from
            ''' the PivotTableStructure, so the extracted table is expected to have that layout.
            ''' </summary>
            Private Sub ApplyPivotTableSettings(pPivotTable As PivotTableBox, pTable As DataTable)

                Dim lvStructure As PivotTableStructure = Nothing
                Dim lvCurrentCellType As DataTableCellType = DataTableCellType.Data
                Dim lvBodyFirstRowIndex As Integer = Integer.MinValue
                Dim lvBodyFirstColumnIndex As Integer = Integer.MinValue
                Dim lvTotalRowCount As Integer = Integer.MinValue
                Dim lvTotalColumnCount As Integer = Integer.MinValue
                Dim lvLeftAreaColumnCount As Integer = Integer.MinValue
                Dim lvHeaderAreaRowCount As Integer = Integer.MinValue
                Dim lvExpressionCount As Integer = Integer.MinValue
                Dim lvExpressionItemLocation As PivotTableStructureItemLocation = PivotTableStructureItemLocation.Left
                Dim lvRelativeExpressionItemIndex As Integer = Integer.MinValue
                Dim lvSubTotalCount As Integer = Integer.MinValue
                Dim lvCurrentRowIndex As Integer = Integer.MinValue
                Dim lvTotalCount As Integer = Integer.MinValue
                Dim lvCurrentColumnIndex As Integer = Integer.MinValue

                lvStructure = GetPivotTableStructure(pPivotTable)

                ' Reset the type of all cells
                For Each lvRow In pTable.Rows
                    For Each lvCell In lvRow.Cells
                        lvCell.Type = DataTableCellType.Data
                    Next
                Next

                ' Mark the top header cells
                For lvAreaRowIndex = 0 To lvStructure.GetHeaderAreaRowCount - 1
                    For Each lvCell In pTable.Rows(lvAreaRowIndex).Cells
                        lvCell.Type = DataTableCellType.DataTopHeader
                    Next
                Next

                ' Mark the left header cells
                lvCurrentCellType = If(lvStructure.LeftItems.Count = 0, DataTableCellType.Filler, DataTableCellType.DataLeftHeader)
                ' Left-area columns below the header rows become left headers, or Filler when the
                ' structure has no left items at all.
                For lvAreaColumnIndex = 0 To lvStructure.GetLeftAreaColumnCount - 1
                    For lvRowIndex = lvStructure.GetHeaderAreaRowCount To pTable.Rows.Count - 1
                        pTable.Rows(lvRowIndex).Cells(lvAreaColumnIndex).Type = lvCurrentCellType
                    Next
                Next

                ' Mark the total row data and left header cells, if any
                If pTable.GetBodyRowCount > 0 Then

                    lvTotalRowCount = lvStructure.GetTotalRowCount
                    ' With totals before, total rows start right after the header area; with
                    ' totals after, they are the last lvTotalRowCount rows. Example: 10 rows, a
                    ' header area of 2 and one total row give row 2 or row 9.
                    lvBodyFirstRowIndex = If(lvStructure.TotalsPosition = TotalsPosition.Before, lvStructure.GetHeaderAreaRowCount, pTable.Rows.Count - lvTotalRowCount)

                    For lvTotalRowIndex = 0 To lvTotalRowCount - 1

                        With pTable.Rows(lvBodyFirstRowIndex + lvTotalRowIndex)
                            For lvColumnIndex = 0 To pTable.Columns.Count - 1
                                ' Cells of a total row that lie in the left area become total left
                                ' headers; the rest become totals.
                                If lvColumnIndex >= lvStructure.GetLeftAreaColumnCount Then
                                    .Cells(lvColumnIndex).Type = DataTableCellType.Total
                                Else
                                    .Cells(lvColumnIndex).Type = DataTableCellType.TotalsLeftHeader
                                End If
                            Next
                        End With

                    Next

                End If

                ' Mark the total column data and top header cells, if any
                If pTable.GetBodyRowCount > 0 Then

                    lvTotalColumnCount = lvStructure.GetTotalColumnCount
                    ' Column counterpart of the row placement. Example: 6 columns, a left area of
                    ' 2 and one total column give column 2 before or column 5 after; header-area
                    ' cells of that column become total top headers.
                    lvBodyFirstColumnIndex = If(lvStructure.TotalsPosition = TotalsPosition.Before, lvStructure.GetLeftAreaColumnCount, pTable.Columns.Count - lvTotalColumnCount)

                    For lvTotalColumnIndex = 0 To lvTotalColumnCount - 1
                        For lvRowIndex = 0 To pTable.Rows.Count - 1
                            With pTable.Rows(lvRowIndex)
                                If lvRowIndex >= lvStructure.GetHeaderAreaRowCount Then
                                    .Cells(lvBodyFirstColumnIndex + lvTotalColumnIndex).Type = DataTableCellType.Total
                                Else
                                    .Cells(lvBodyFirstColumnIndex + lvTotalColumnIndex).Type = DataTableCellType.TotalsTopHeader
                                End If
                            End With
                        Next
                    Next

                End If

                ' Sub-totals are marked only when the table has body rows. The column loop below
                ' also starts at the second top item, like the row loop.
                If pTable.HasBodyRows Then

                    lvExpressionCount = lvStructure.ExpressionCount
                    lvExpressionItemLocation = lvStructure.ExpressionItemLocation
                    lvRelativeExpressionItemIndex = lvStructure.RelativeExpressionItemIndex
                    lvLeftAreaColumnCount = lvStructure.GetLeftAreaColumnCount()
                    lvHeaderAreaRowCount = lvStructure.GetHeaderAreaRowCount()

                    ' Mark the sub-total row cells
                    For lvDimensionIndex = 1 To lvStructure.LeftItems.Count - 1 ' The first left dimension cannot be a sub-total

                        lvSubTotalCount = lvStructure.GetSubTotalRowCount(lvStructure.LeftItems(lvDimensionIndex))

                        If lvSubTotalCount <> 0 Then
                            For Each lvGroup In pTable.CalculatePivotGroupsByCrossAxisIndex({DataTableCellType.DataLeftHeader}).ElementAtOrDefault(lvDimensionIndex - 1)
                                ' Example: a group spanning rows 4 to 8 with one sub-total row
                                ' marks row 4 when totals come before and row 8 (8 + 1 - 1) when
                                ' they come after.
                                lvCurrentRowIndex = If(lvStructure.TotalsPosition = TotalsPosition.Before, lvGroup.FirstIndex, lvGroup.LastIndex + 1 - lvSubTotalCount)
                                For lvSubTotalRelativeIndex = 0 To lvSubTotalCount - 1
                                    ' Only columns after the group's FirstCrossAxisIndex change
                                    ' type; cells in the left area become sub-total left headers.
                                    For lvColumnIndex = lvGroup.FirstCrossAxisIndex + 1 To pTable.Columns.Count - 1
                                        With pTable.Rows(lvCurrentRowIndex + lvSubTotalRelativeIndex).Cells(lvColumnIndex)

                                            If lvColumnIndex >= lvLeftAreaColumnCount Then
                                                ' Cells where sub-totals cross grand totals keep the
                                                ' Total type.
                                                If .Type <> DataTableCellType.Total Then .Type = DataTableCellType.SubTotal
                                            Else
                                                .Type = DataTableCellType.SubTotalsLeftHeader
                                            End If

                                        End With
                                    Next
                                Next
                            Next
                        End If

                    Next

                    ' Mark the sub-total column cells
                    For lvDimensionIndex = 1 To lvStructure.TopItems.Count - 1

                        lvTotalCount = lvStructure.GetSubTotalColumnCount(lvStructure.TopItems(lvDimensionIndex))

                        If lvTotalCount <> 0 Then
                            For Each lvGroup In pTable.CalculatePivotGroupsByCrossAxisIndex(New DataTableCellType(0) {}).ElementAtOrDefault(lvDimensionIndex - 1)
                                ' Same placement along columns: the first columns of the group
                                ' when totals come before, its last lvTotalCount columns when they
                                ' come after.
                                lvCurrentColumnIndex = If(lvStructure.TotalsPosition = TotalsPosition.Before, lvGroup.FirstIndex, lvGroup.LastIndex + 1 - lvTotalCount)
                                For lvTotalRelativeIndex = 0 To lvTotalCount - 1
                                    For lvRowIndex = lvGroup.FirstCrossAxisIndex + 1 To pTable.Rows.Count - 1
                                        With pTable.Rows(lvRowIndex).Cells(lvCurrentColumnIndex + lvTotalRelativeIndex)

                                            If lvRowIndex >= lvHeaderAreaRowCount Then
                                                If .Type <> DataTableCellType.Total Then .Type = DataTableCellType.SubTotal
                                            Else
                                                .Type = DataTableCellType.SubTotalsTopHeader
                                            End If

                                        End With
                                    Next
                                Next
                            Next
                        End If

                    Next

                End If

            End Sub

            ''' <summary>
            ''' Derives the ordered left and top items of a pivot table: where the expression block
            ''' sits among the dimension slots, how many expressions are active, which dimensions
            ''' are shown, and whether totals come before or after. The expression position and the
            ''' disabled flags come from the XML properties file when the object writes one.
            ''' Otherwise they are worked out from the properties, and the position by finding an
            ''' expression label among the exported top cells.
            ''' </summary>
            Private Function GetPivotTableStructure(pPivotTable As PivotTableBox) As PivotTableStructure

                Dim lvXmlDocument As Xml.XmlDocument = Nothing
                Dim lvCurrentDimensionIndex As Integer = Integer.MinValue
                Dim lvExpressionGroupIndex As Integer = Integer.MinValue
                Dim lvExpressionGroupCount As Integer = Integer.MinValue
                Dim lvExpressionItemPosition As Integer = Integer.MinValue
                Dim lvDisabledExpressionIndexes As New List(Of Integer)
                Dim lvXmlFilePath As String = RuntimeContext.TemporaryDataDirectoryPath & "\" & Guid.NewGuid.ToString & ".xml"
                Dim lvGraphProperties As IGraphProperties = Nothing
                Dim lvTableProperties As ITableProperties = Nothing
                Dim lvDimensionCount As Integer = 0
                Dim lvItems As New List(Of PivotTableStructureItem)
                Dim lvCurrentArea As PivotTableStructureItemLocation = PivotTableStructureItemLocation.Left
                Dim lvExpressionLabel As String = String.Empty
                Dim lvRectangle As IRect = Nothing
                Dim lvCellsData As IExportCellsData = Nothing
                Dim lvCell As IExportCell = Nothing
                Dim lvRowCells As IArrayOfExportCell = Nothing

                lvGraphProperties = pPivotTable.GetProperties()
                lvTableProperties = lvGraphProperties.TableProperties

                ' The file goes to a unique temporary path and is deleted after it has been
                ' parsed.
                pPivotTable.WriteXmlPropertiesFile(lvXmlFilePath)

                If System.IO.File.Exists(lvXmlFilePath) Then
                    ' Read the expression position and the disabled expressions from the XML properties file

                    lvXmlDocument = Xml.XmlDocument.FromFile(lvXmlFilePath)

                    ' The value is used directly as the slot index of the expression block among
                    ' the dimension slots.
                    lvExpressionItemPosition = Convert.ToInt16(lvXmlDocument.RootElement.FindFirstChildElement("ExpressionPosition").Text)

                    lvExpressionGroupIndex = -1

                    For Each lvExpressionNode In lvXmlDocument.RootElement.GetFirstChildElement("GraphProperties").GetFirstChildElement("_ExpressionDatas").GetChildElements("ExpressionData")

                        lvExpressionGroupIndex += 1 ' Increase the expression group index

                        ' Group indexes count the ExpressionData elements in document order and
                        ' are used below as indexes into lvGraphProperties.Expressions.
                        If Not Convert.ToBoolean(lvExpressionNode.GetFirstChildElement("Enable").Text) Then
                            lvDisabledExpressionIndexes.Add(lvExpressionGroupIndex)
                        End If

                    Next

                    System.IO.File.Delete(lvXmlFilePath)

                Else
                    ' Collect the indexes of disabled expression groups
                    For lvExpressionGroupIndex = 0 To lvGraphProperties.Expressions.Count - 1

                        ' Without the XML file, a group counts as disabled when its first item is
                        ' not enabled, when its condition type is 0, or when a type 2 condition
                        ' does not evaluate to -1.
                        If Not lvGraphProperties.Expressions(lvExpressionGroupIndex).Item(0).Data.ExpressionData.Enable Then
                            lvDisabledExpressionIndexes.Add(lvExpressionGroupIndex)
                            Continue For
                        End If

                        With lvGraphProperties.Expressions(lvExpressionGroupIndex).Item(0).Data.EnableCondition

                            Select Case .Type
                                Case Is = 0 ' The condition is always false
                                    lvDisabledExpressionIndexes.Add(lvExpressionGroupIndex)
                                Case Is = 2 ' The condition is conditional
                                    ' Evaluate the condition and add the expression index in case the condition is false
                                    If Convert.ToInt32(pPivotTable.GetDoc.Evaluate(.Expression)) <> -1 Then lvDisabledExpressionIndexes.Add(lvExpressionGroupIndex)
                            End Select

                        End With

                    Next
                    ' In case there's only one expression, take the expression position into account
                    If lvGraphProperties.Expressions.Count - lvDisabledExpressionIndexes.Count = 1 Then
                        ' The single enabled expression is on the top
                        lvExpressionItemPosition = lvGraphProperties.Dimensions.Count
                    Else
                        ' The label kept is that of the last enabled expression. A label starting
                        ' with '=' is evaluated first, so the comparison is against the displayed
                        ' text.
                        For lvExpressionGroupIndex = 0 To lvGraphProperties.Expressions.Count - 1
                            If Not lvDisabledExpressionIndexes.Contains(lvExpressionGroupIndex) Then
                                lvExpressionLabel = lvGraphProperties.Expressions(lvExpressionGroupIndex).Item(0).Data.ExpressionVisual.Label.v
                                If lvExpressionLabel.Trim.StartsWith("=") Then lvExpressionLabel = pPivotTable.GetDoc.Evaluate(lvExpressionLabel)
                            End If
                        Next

                        ' Requests export cells for a band starting at the object's top-left
                        ' corner, the full width and 50 high, so only the top rows are scanned for
                        ' the label.
                        lvRectangle = pPivotTable.GetRect()
                        lvRectangle.Left = 0
                        lvRectangle.Top = 0
                        lvRectangle.Width = Integer.MaxValue
                        lvRectangle.Height = 50
                        lvCellsData = pPivotTable.GetCellsDataForExport(lvRectangle)
                        For lvSelectionIndex = 0 To lvCellsData.Cells.Count - 1
                            lvRowCells = lvCellsData.Cells(lvSelectionIndex)
                            For lvCellIndex = 0 To lvRowCells.Count - 1
                                lvCell = lvRowCells(lvCellIndex)
                                ' The first cell whose text equals the label and whose type is 7
                                ' or 8 fixes the position. For 7 it is the number of left
                                ' dimensions plus the row index; for 8 it is the cell's column
                                ' index. Example: a type 8 match in row 0, column 3 gives position
                                ' 3.
                                If lvCell.t = lvExpressionLabel AndAlso (lvCell.ct = 7 OrElse lvCell.ct = 8) Then
                                    If lvCell.ct = 7 Then
                                        ' The expression has been found on the left: at least one expression is on the left
                                        lvExpressionItemPosition = lvTableProperties.NumberOfLeftDimensions + lvSelectionIndex
                                    End If
                                    If lvCell.ct = 8 Then
                                        ' The expression has been found on top: at least one expression is on the top
                                        lvExpressionItemPosition = lvCellIndex
                                    End If
                                    Exit For
                                End If
                            Next
                            ' Stops at the first row that contained a match. If nothing matches,
                            ' the position stays Integer.MinValue, no slot becomes the expression
                            ' item, and every ExpressionItem-based member of the structure throws
                            ' later.
                            If lvExpressionItemPosition <> Integer.MinValue Then Exit For
                        Next
                    End If

                End If

                lvDimensionCount = lvGraphProperties.Dimensions.Count

                lvCurrentArea = PivotTableStructureItemLocation.Left
                lvCurrentDimensionIndex = 0

                ' A position equal to Byte.MaxValue is mapped to the slot after the last
                ' dimension.
                If lvExpressionItemPosition = Byte.MaxValue Then lvExpressionItemPosition = lvDimensionCount

                ' Slots run from 0 to the dimension count, one more than the number of dimensions,
                ' because the expression block takes a slot too. Slots at or beyond
                ' NumberOfLeftDimensions are top items. Example: 3 dimensions, 2 on the left and
                ' expression position 1 give D0 left, the expressions left, D1 top and D2 top,
                ' since after the expression slot each dimension's index is its slot minus 1.
                For lvAreaItemIndex = 0 To lvDimensionCount

                    If lvAreaItemIndex >= lvTableProperties.NumberOfLeftDimensions Then lvCurrentArea = PivotTableStructureItemLocation.Top

                    If lvAreaItemIndex = lvExpressionItemPosition Then
                        ' The current item is an expression: sets the number of involved expressions
                        lvExpressionGroupCount = 0

                        For lvExpressionGroupIndex = 0 To lvGraphProperties.Expressions.Count - 1

                            If Not lvDisabledExpressionIndexes.Contains(lvExpressionGroupIndex) Then

                                With lvGraphProperties.Expressions.Item(lvExpressionGroupIndex).Item(0).Data

                                    ' An expression is counted only when it is not in the disabled
                                    ' list, its condition type is not 0, and a type 2 condition
                                    ' evaluates to something other than 0 through the connector.
                                    If .EnableCondition.Type <> 0 AndAlso (.EnableCondition.Type <> 2 OrElse DocumentConnector.EvaluateExpression(.EnableCondition.Expression) <> 0) Then
                                        ' The expression is enabled or conditionally enabled
                                        lvExpressionGroupCount += 1
                                    End If

                                End With

                            End If

                        Next

                        lvItems.Add(New PivotTableExpressionStructureItem(lvCurrentArea, lvExpressionGroupCount))
                        ' The following dimensions are shifted by the expression item
                        lvCurrentDimensionIndex = -1

                    Else
                        ' The current item is a dimension

                        With lvGraphProperties.Dimensions(lvAreaItemIndex + lvCurrentDimensionIndex)
                            ' A dimension that fails its enable condition adds no item but still
                            ' uses its slot, so the slots after it keep their area.
                            If .EnableCondition.Type <> 0 AndAlso (.EnableCondition.Type <> 2 OrElse DocumentConnector.EvaluateExpression(.EnableCondition.Expression) <> 0) Then
                                lvItems.Add(New PivotTableDimensionStructureItem(lvCurrentArea, lvGraphProperties.Dimensions(lvAreaItemIndex + lvCurrentDimensionIndex)))
                            End If

                        End With

                    End If

                Next

                ' A PivotTableTotalPosition of 0 means totals before; every other value is treated
                ' as after.
                Dim lvReturnValue As New PivotTableStructure(If(lvTableProperties.PivotTableTotalPosition = 0, TotalsPosition.Before, TotalsPosition.After))
                lvReturnValue.Items.AddRange(lvItems)
                Return lvReturnValue

            End Function

            ''' <summary>
            ''' Sets PivotAlwaysFullyExpanded and returns the previous value, so a second call with
            ''' that value puts it back.
            ''' </summary>
            Private Function SetPivotTableAlwaysExpanded(pObject As PivotTableBox, pValue As Boolean) As Boolean

                Dim lvReturnValue As Boolean = False
                Dim lvGraphProperties As IGraphProperties = Nothing

                With pObject
                    lvGraphProperties = .GetProperties()
                    lvReturnValue = lvGraphProperties.TableProperties.PivotAlwaysFullyExpanded
                    lvGraphProperties.TableProperties.PivotAlwaysFullyExpanded = pValue
                    .SetProperties(lvGraphProperties)
                End With

                Return lvReturnValue

            End Function

            ''' <summary>
            ''' Sets SuppressHeader and returns the previous value, so a second call with that value
            ''' puts it back.
            ''' </summary>
            Private Function SetStraightTableSuppressHeaders(pObject As StraightTableBox, pValue As Boolean) As Boolean

                Dim lvReturnValue As Boolean = False
                Dim lvGraphProperties As IGraphProperties = Nothing

                With pObject
                    lvGraphProperties = .GetProperties()
                    lvReturnValue = lvGraphProperties.TableProperties.SuppressHeader
                    lvGraphProperties.TableProperties.SuppressHeader = pValue
                    .SetProperties(lvGraphProperties)
                End With

                Return lvReturnValue

            End Function

            ''' <summary>
            ''' Ordered pivot items plus the totals position. The counting methods derive the header
            ''' area, the left area, and the total and sub-total sizes from the item order and the
            ''' single expression item. Every property is recomputed on each access.
            ''' </summary>
            Private Class PivotTableStructure

                Friend ReadOnly Property Items As List(Of PivotTableStructureItem) = New List(Of PivotTableStructureItem)
                Friend ReadOnly Property TotalsPosition As TotalsPosition

                Friend ReadOnly Property LeftItems As IEnumerable(Of PivotTableStructureItem)

                    Get
                        Return Items.FindAll(Function(pItem) pItem.Location = PivotTableStructureItemLocation.Left)
                    End Get
                        
                End Property

                Friend ReadOnly Property LeftDimensionItemCount As Integer

                    Get

                        LeftDimensionItemCount = 0

                        For Each lvItem In LeftItems
                            If lvItem.Type = PivotTableStructureItemType.Dimension Then LeftDimensionItemCount += 1
                        Next

                    End Get
                        
                End Property

                Friend ReadOnly Property TopItems As IEnumerable(Of PivotTableStructureItem)

                    Get
                        Return Items.FindAll(Function(pItem) pItem.Location = PivotTableStructureItemLocation.Top)
                    End Get
                        
                End Property

                Friend ReadOnly Property TopDimensionItemCount As Integer

                    Get

                        TopDimensionItemCount = 0

                        For Each lvItem In TopItems
                            If lvItem.Type = PivotTableStructureItemType.Dimension Then TopDimensionItemCount += 1
                        Next

                    End Get
                        
                End Property

                ''' <summary>
                ''' Returns the first expression item in Items. A structure without one throws, and
                ''' so does every member that depends on ExpressionItemLocation, ExpressionCount or
                ''' RelativeExpressionItemIndex.
                ''' </summary>
                Friend ReadOnly Property ExpressionItem As PivotTableExpressionStructureItem

                    Get

                        For Each lvItem In Items
                            If lvItem.Type = PivotTableStructureItemType.Expression Then Return DirectCast(lvItem, PivotTableExpressionStructureItem)
                        Next

                        Throw New Exception("This pivot table structure does not contain any expression item.")

                    End Get
                        
                End Property

                Friend ReadOnly Property RelativeExpressionItemIndex As Integer
                    
                    Get
                        Return GetRelativeIndex(ExpressionItem)
                    End Get
                
                End Property

                Friend ReadOnly Property ExpressionItemLocation As PivotTableStructureItemLocation

                    Get
                        Return ExpressionItem.Location
                    End Get
                        
                End Property

                Friend ReadOnly Property ExpressionCount As Integer

                    Get
                        Return ExpressionItem.ExpressionCount
                    End Get
                        
                End Property

                Friend Sub New(pTotalsPosition As TotalsPosition)

                    MyBase.New()

                    _TotalsPosition = pTotalsPosition

                End Sub

                ''' <summary>
                ''' Position of pItem among the items of its own area, compared by reference; throws
                ''' when pItem does not belong to this structure.
                ''' </summary>
                Friend Function GetRelativeIndex(pItem As PivotTableStructureItem) As Integer
                    
                    Dim lvItems As IEnumerable(Of PivotTableStructureItem) = Nothing
                    
                    Select Case pItem.Location

                        Case PivotTableStructureItemLocation.Left
                            lvItems = LeftItems

                        Case PivotTableStructureItemLocation.Top
                            lvItems = TopItems

                    End Select
                    
                    For i = 0 To lvItems.Count - 1
                        
                        If lvItems(i) Is pItem Then
                            Return i
                        End If
                        
                    Next
                    
                    Throw New Exception("The relative index of a pivot table structure item could not be determined.")
                    
                End Function

                ''' <summary>
                ''' Rows of the top header area: one per top dimension, plus one when two or more
                ''' expressions sit on top, and at least one in all. One more title row is added
                ''' when both axes have dimensions, fewer than two expressions sit on the left, and
                ''' the last top item is not the expression block. Example: 2 left dimensions and 1
                ''' top dimension followed by 3 top expressions give 1 + 1 = 2 rows; no title row is
                ''' added because the last top item is the expression block.
                ''' </summary>
                Friend Function GetHeaderAreaRowCount() As Integer

                    Dim lvReturnValue As Integer = 0
                    Dim lvLeftAreaExpressionCount As Integer = 0

                    If ExpressionItemLocation = PivotTableStructureItemLocation.Left Then lvLeftAreaExpressionCount = ExpressionCount

                    lvReturnValue = TopDimensionItemCount
                    If ExpressionItemLocation = PivotTableStructureItemLocation.Top AndAlso ExpressionCount > 1 Then lvReturnValue += 1
                    If lvReturnValue < 1 Then lvReturnValue = 1

                    If TopDimensionItemCount > 0 AndAlso LeftDimensionItemCount > 0 AndAlso lvLeftAreaExpressionCount < 2 Then
                        If TopItems.Count = 0 OrElse TopItems.Last.Type <> PivotTableStructureItemType.Expression Then
                            lvReturnValue += 1
                        End If
                    End If

                    Return lvReturnValue

                End Function

                ''' <summary>
                ''' Column counterpart of GetHeaderAreaRowCount. With the same example, 2 left
                ''' dimensions and no left expressions give 2, and no extra column is added because
                ''' 3 expressions sit on top.
                ''' </summary>
                Friend Function GetLeftAreaColumnCount() As Integer

                    Dim lvReturnValue As Integer = 0
                    Dim lvTopAreaExpressionCount As Integer = 0

                    If ExpressionItemLocation = PivotTableStructureItemLocation.Top Then lvTopAreaExpressionCount = ExpressionCount

                    lvReturnValue = LeftDimensionItemCount
                    If ExpressionItemLocation = PivotTableStructureItemLocation.Left AndAlso ExpressionCount > 1 Then lvReturnValue += 1
                    If lvReturnValue < 1 Then lvReturnValue = 1

                    If LeftDimensionItemCount > 0 AndAlso TopDimensionItemCount > 0 AndAlso lvTopAreaExpressionCount < 2 Then
                        If LeftItems.Count = 0 OrElse LeftItems.Last.Type <> PivotTableStructureItemType.Expression Then
                            lvReturnValue += 1
                        End If
                    End If

                    Return lvReturnValue

                End Function

                ''' <summary>
                ''' Grand-total rows exist only when the first left item is a dimension with totals.
                ''' There is one per expression when the expressions sit on the left, otherwise a
                ''' single row. Example: first left dimension with totals and 3 expressions on the
                ''' left give 3 rows.
                ''' </summary>
                Friend Function GetTotalRowCount() As Integer

                    If LeftDimensionItemCount > 0 AndAlso LeftItems.First.Type = PivotTableStructureItemType.Dimension AndAlso LeftItems.First.CastAs(Of PivotTableDimensionStructureItem).HasTotals Then
                        If ExpressionItemLocation = PivotTableStructureItemLocation.Left Then
                            Return ExpressionCount
                        Else
                            Return 1
                        End If
                    Else
                        Return 0
                    End If

                End Function

                ''' <summary>
                ''' Zero for the first left item, for the expression block and for a dimension
                ''' without totals. Otherwise one row per expression when the item comes before the
                ''' expression block on the left, else one row. Example: with left items D0, D1,
                ''' expressions(3), D1 gets 3 rows; with D0, expressions(3), D1, it gets 1. With the
                ''' expressions on top, the expression index is -1 and the answer is always 1.
                ''' </summary>
                Friend Function GetSubTotalRowCount(pItem As PivotTableStructureItem) As Integer

                    Dim lvItemRelativeIndex As Integer = Integer.MinValue
                    Dim lvExpressionRelativeIndex As Integer = Nothing

                    If pItem.Location <> PivotTableStructureItemLocation.Left Then Throw New Exception("The sub-total row count cannot be evaluated for a pivot table structure item located at the top.")

                    lvItemRelativeIndex = GetRelativeIndex(pItem)
                    lvExpressionRelativeIndex = If(ExpressionItemLocation = pItem.Location, RelativeExpressionItemIndex, -1)

                    If lvItemRelativeIndex = 0 OrElse pItem.Type = PivotTableStructureItemType.Expression OrElse Not pItem.CastAs(Of PivotTableDimensionStructureItem).HasTotals Then
                        GetSubTotalRowCount = 0
                    Else
                        If lvItemRelativeIndex < lvExpressionRelativeIndex Then
                            GetSubTotalRowCount = ExpressionCount
                        Else
                            GetSubTotalRowCount = 1
                        End If
                    End If

                End Function

                ''' <summary>
                ''' Column counterpart of GetTotalRowCount, based on the first top item and on
                ''' expressions sitting on top.
                ''' </summary>
                Friend Function GetTotalColumnCount() As Integer

                    If TopDimensionItemCount > 0 AndAlso TopItems.First.Type = PivotTableStructureItemType.Dimension AndAlso TopItems.First.CastAs(Of PivotTableDimensionStructureItem).HasTotals Then
                        If ExpressionItemLocation = PivotTableStructureItemLocation.Top Then
                            Return ExpressionCount
                        Else
                            Return 1
                        End If
                    Else
                        Return 0
                    End If

                End Function

                ''' <summary>
                ''' Column counterpart of GetSubTotalRowCount, valid only for top items; the same
                ''' index comparison against the expression block decides between ExpressionCount
                ''' and 1.
                ''' </summary>
                Friend Function GetSubTotalColumnCount(pItem As PivotTableStructureItem) As Integer

                    Dim lvItemRelativeIndex As Integer = Integer.MinValue
                    Dim lvExpressionRelativeIndex As Integer = Nothing

                    If pItem.Location <> PivotTableStructureItemLocation.Top Then Throw New Exception("The sub-total column count cannot be evaluated for a pivot table structure item located at the left.")

                    lvItemRelativeIndex = GetRelativeIndex(pItem)
                    lvExpressionRelativeIndex = If(ExpressionItemLocation = pItem.Location, RelativeExpressionItemIndex, -1)

                    If lvItemRelativeIndex = 0 OrElse pItem.Type = PivotTableStructureItemType.Expression OrElse Not pItem.CastAs(Of PivotTableDimensionStructureItem).HasTotals Then
                        Return 0
                    Else
                        If lvItemRelativeIndex < lvExpressionRelativeIndex Then
                            Return ExpressionCount
                        Else
                            Return 1
                        End If
                    End If

                End Function

            End Class

            ''' <summary>
            ''' Base type for one slot of the pivot layout; Location says which axis the slot
            ''' belongs to.
            ''' </summary>
            Private MustInherit Class PivotTableStructureItem

                Inherits BaseObject

                Friend ReadOnly Property Location As PivotTableStructureItemLocation = PivotTableStructureItemLocation.Left
                Friend MustOverride ReadOnly Property Type As PivotTableStructureItemType

                Friend Sub New(pLocation As PivotTableStructureItemLocation)

                    MyBase.New()

                    _Location = pLocation

                End Sub

            End Class

            Private Class PivotTableDimensionStructureItem

                Inherits PivotTableStructureItem

                Friend Overrides ReadOnly Property Type As PivotTableStructureItemType

                    Get
                        Return PivotTableStructureItemType.Dimension
                    End Get
                        
                End Property

                Friend ReadOnly Property Dimension As IChartDimensionDataDef = Nothing

                ''' <summary>
                ''' Only a ShowPartialSums value of exactly 1 counts as showing totals.
                ''' </summary>
                Friend ReadOnly Property HasTotals As Boolean

                    Get

                        If Dimension.ShowPartialSums = 1 Then
                            Return True
                        Else
                            Return False
                        End If

                    End Get

                End Property

                Friend Sub New(pLocation As PivotTableStructureItemLocation, pDimension As IChartDimensionDataDef)

                    MyBase.New(pLocation)

                    _Dimension = pDimension

                End Sub

            End Class

            Private Class PivotTableExpressionStructureItem

                Inherits PivotTableStructureItem

                Friend Overrides ReadOnly Property Type As PivotTableStructureItemType

                    Get
                        Return PivotTableStructureItemType.Expression
                    End Get
                        
                End Property

                ''' <summary>
                ''' Number of active expressions counted when the structure was built.
                ''' </summary>
                Friend ReadOnly Property ExpressionCount As Integer = Integer.MinValue

                Friend Sub New(pLocation As PivotTableStructureItemLocation, pExpressionCount As Integer)

                    MyBase.New(pLocation)

                    _ExpressionCount = pExpressionCount

                End Sub

            End Class

            Private Enum DataTableExtractionMethod As Byte
                Xls
                Xlsx
            End Enum

            Private Enum PivotTableStructureItemLocation As Byte
                Left
                Top
            End Enum

            Private Enum PivotTableStructureItemType As Byte
                Dimension
                Expression
            End Enum

            ''' <summary>
            ''' None means no totals row or column was detected for a straight table.
            ''' </summary>
            Private Enum TotalsPosition As Byte
                None
                Before
                After
            End Enum

        End Class

#End Region
        
#Region "Field Lock Manager"
        
        ''' <summary>
        ''' Keeps the names of fields locked through this connector, so the locks can be lifted all
        ''' at once and reapplied later. Lock and unlock calls are refused while the locks are
        ''' temporarily lifted.
        ''' </summary>
        Private Class QlikViewDocumentFieldLockManager
            
#Region "Field Members"
            
            Private _Connector As QlikViewDocumentConnector = Nothing
            ''' <summary>
            ''' Names in the order they were first locked, each at most once.
            ''' </summary>
            Private _LockedFieldNames As New List(Of String)
            ''' <summary>
            ''' Copy of LockedFieldNames taken when the locks are lifted; cleared when they are
            ''' restored.
            ''' </summary>
            Private _TemporarilyUnlockedFieldNames As New List(Of String)
            
#End Region
            
#Region "Private Properties"
            
            Private ReadOnly Property Connector As QlikViewDocumentConnector
                
                Get
                    Return _Connector
                End Get
            
            End Property
            
            Private ReadOnly Property LockedFieldNames As List(Of String)
                
                Get
                    Return _LockedFieldNames
                End Get
            
            End Property
            
            Private ReadOnly Property TemporarilyUnlockedFieldNames As List(Of String)
                
                Get
                    Return _TemporarilyUnlockedFieldNames
                End Get
            
            End Property
            
            ''' <summary>
            ''' True from TemporarilyRemoveFieldLocks until RestoreTemporarilyRemovedFieldLocks.
            ''' </summary>
            Private Property IsInTemporarilyUnlockedMode As Boolean = False
            
#End Region
            
#Region "Public Methods"
            
            Friend Sub New(pConnector As QlikViewDocumentConnector)
                
                MyBase.New
                _Connector = pConnector
                
            End Sub
            
            Friend Sub LockField(pName As String)
                
                If IsInTemporarilyUnlockedMode Then
                    Throw New Exception("Fields cannot be locked while in temporarily unlocked field mode.")
                End If
                
                ' The lock is applied in the document first, so a missing field raises before its
                ' name is recorded.
                Connector.GetField(pName).Lock()
                
                If Not LockedFieldNames.Contains(pName) Then LockedFieldNames.Add(pName)
            
            End Sub
            
            Friend Sub UnlockField(pName As String)
                
                If IsInTemporarilyUnlockedMode Then
                    Throw New Exception("Fields cannot be unlocked while in temporarily unlocked field mode.")
                End If
                
                ' Unlocking a field that is not in the list still unlocks it in the document and
                ' leaves the list unchanged.
                Connector.GetField(pName).Unlock()
                
                If LockedFieldNames.Contains(pName) Then LockedFieldNames.Remove(pName)
            
            End Sub
            
            ''' <summary>
            ''' The names are copied first because UnlockField removes each one from
            ''' LockedFieldNames, a list that cannot change while it is being enumerated. The mode
            ''' flag is set only after the loop, since UnlockField throws once the flag is on. A
            ''' second call without a restore in between throws.
            ''' </summary>
            Friend Sub TemporarilyRemoveFieldLocks()
                
                If IsInTemporarilyUnlockedMode Then
                    Throw New Exception("Fields cannot be temporarily unlocked while already in temporarily unlocked field mode.")
                End If
                
                ' Copy all the locked fields, then unlock them so they can be locked again afterwards
                TemporarilyUnlockedFieldNames.AddRange(LockedFieldNames)
                For Each lvName In TemporarilyUnlockedFieldNames
                    UnlockField(lvName)
                Next
                IsInTemporarilyUnlockedMode = True
                
            End Sub
            
            Friend Sub RestoreTemporarilyRemovedFieldLocks()
                
                If Not IsInTemporarilyUnlockedMode Then
                    Throw New Exception("Temporarily removed field locks cannot be restored when not in temporarily unlocked field mode.")
                End If
                
                ' The flag is cleared before relocking because LockField throws while it is set.
                ' Each relock adds the name back to LockedFieldNames, so afterwards the list again
                ' holds the fields that were locked before the removal.
                IsInTemporarilyUnlockedMode = False
                For Each lvName In TemporarilyUnlockedFieldNames
                    LockField(lvName)
                Next
                ' Clearing the copy leaves the manager ready for the next
                ' TemporarilyRemoveFieldLocks call.
                TemporarilyUnlockedFieldNames.Clear()
                
            End Sub
            
#End Region
            
        End Class
        
#End Region

    End Class
    
End Namespace
