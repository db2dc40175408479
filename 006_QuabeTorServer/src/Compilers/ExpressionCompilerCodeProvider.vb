' Supplies the shared functions that expressions call at run time: user lookups, culture and
' formatting helpers, text and list helpers, date-week arithmetic, and access to the datasources,
' value tables, report documents and local variables of the running task. Most datasource
' functions share one pattern. They check that Execution.TaskExecutionContext.Current exists, look
' up the datasource by exact name among the workspace's datasources, and hand the work to the
' connector the context supplies for it. Values move in and out wrapped in
' ExpressionCompilerTypeProvider.ExpressionValue, and helpers read a single scalar with GetScalar
' or GetScalarAs. Lookups that find nothing throw an Exception with a readable message rather than
' returning Nothing, so a failing expression names the missing item.
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency.Querying
Imports System.Drawing
Imports QuabeTor.Server.Connectors
Imports QuabeTor.Server.Connectors.QlikSense
Imports System.Text

Namespace Compilers
    Public Class ExpressionCompilerCodeProvider
        ''' <summary>
        ''' Guard for the functions that read datasources, local variables or cross-product state
        ''' from the current task execution context; without it they would fail with a null
        ''' reference instead of this message.
        ''' </summary>
        Private Shared Sub ValidateContext()
            If (Execution.TaskExecutionContext.Current Is Nothing) Then
                Throw New Exception("A task execution context is required for this operation.")
            End If
        End Sub

        ''' <summary>
        ''' Wraps all arguments into one ExpressionValue, so an expression can build a list inline
        ''' from any number of values.
        ''' </summary>
        Public Shared Function CreateList(ParamArray pValues() As Object) As ExpressionCompilerTypeProvider.ExpressionValue
            Return New ExpressionCompilerTypeProvider.ExpressionValue(pValues)
        End Function

        ''' <summary>
        ''' Returns the platform line break as a one-item ExpressionValue so expressions can
        ''' concatenate it like any other value.
        ''' </summary>
        Public Shared Function NewLine() As ExpressionCompilerTypeProvider.ExpressionValue
            Return New ExpressionCompilerTypeProvider.ExpressionValue(New Object() {Environment.NewLine})
        End Function

        ''' <summary>
        ''' Looks up the first repository user whose Name property equals pName. When no user
        ''' matches, it throws instead of returning Nothing.
        ''' </summary>
        Public Shared Function GetUserByName(ByVal pName As String) As ExpressionCompilerCodeProvider.UserItem
            Dim vUser As User = Nothing

            ' Query by property condition; FirstOrDefault yields Nothing when nothing matches,
            ' which the next check turns into an exception.
            vUser = Runtime.RuntimeContext.Repository.QueryEntities(Of User)(New EntityPropertyQueryCondition("Name", EntityPropertyQueryOperator.Equals, pName)).FirstOrDefault
            If vUser Is Nothing Then
                Throw New Exception(String.Concat("A user with the name '", pName, "' does not exist in the repository."))
            Else
                Return New UserItem(vUser)
            End If
        End Function

        ''' <summary>
        ''' Same as GetUserByName, but the repository query matches on the EMailAddress property.
        ''' </summary>
        Public Shared Function GetUserByEMailAddress(ByVal pEMailAddress As String) As ExpressionCompilerCodeProvider.UserItem
            Dim vUser As User = Nothing

            vUser = Runtime.RuntimeContext.Repository.QueryEntities(Of User)(New EntityPropertyQueryCondition("EMailAddress", EntityPropertyQueryOperator.Equals, pEMailAddress)).FirstOrDefault
            If vUser Is Nothing Then
                Throw New Exception(String.Concat("A user with the e-mail address '", pEMailAddress, "' does not exist in the repository."))
            Else
                Return New UserItem(vUser)
            End If
        End Function

        ''' <summary>
        ''' Delegates the lookup to User.GetByWindowsAccountName and throws when it returns Nothing;
        ''' found users are copied into a UserItem.
        ''' </summary>
        Public Shared Function GetUserByWindowsAccountName(ByVal pWindowsAccountName As String) As ExpressionCompilerCodeProvider.UserItem
            Dim vUser As User

            vUser = User.GetByWindowsAccountName(pWindowsAccountName)
            If vUser Is Nothing Then
                Throw New Exception(String.Concat("A user with the windows account name '", pWindowsAccountName, "' does not exist in the repository."))
            Else
                Return New UserItem(vUser)
            End If
        End Function

        ''' <summary>
        ''' Delegates the lookup to User.GetByCustomUsername; a Nothing result becomes an exception
        ''' naming the requested username.
        ''' </summary>
        Public Shared Function GetUserByCustomUsername(ByVal pCustomUsername As String) As ExpressionCompilerCodeProvider.UserItem
            Dim vUser As User

            vUser = User.GetByCustomUsername(pCustomUsername)
            If vUser Is Nothing Then
                Throw New Exception(String.Concat("A user with the custom username '", pCustomUsername, "' does not exist in the repository."))
            Else
                Return New UserItem(vUser)
            End If
        End Function

        ''' <summary>
        ''' Delegates the lookup to User.GetByMatchCode; a Nothing result becomes an exception
        ''' naming the match code.
        ''' </summary>
        Public Shared Function GetUserByMatchCode(ByVal pMatchCode As String) As ExpressionCompilerCodeProvider.UserItem
            Dim vUser As User

            vUser = User.GetByMatchCode(pMatchCode)
            If vUser Is Nothing Then
                Throw New Exception(String.Concat("A user with the match code '", pMatchCode, "' does not exist in the repository."))
            Else
                Return New UserItem(vUser)
            End If
        End Function

        ''' <summary>
        ''' Parses pUri with the Uri constructor first, so malformed text throws UriFormatException
        ''' before any load is attempted.
        ''' </summary>
        Public Shared Function LoadImage(ByVal pUri As String) As Image
            Return ImageSupporter.LoadImage(New Uri(pUri))
        End Function

        ''' <summary>
        ''' Prefers the culture of the running task. Outside a task, for example when an expression
        ''' is evaluated with no context, it falls back to the default culture in the server
        ''' configuration.
        ''' </summary>
        Public Shared Function GetCulture() As System.Globalization.CultureInfo
            If (Server.Execution.TaskExecutionContext.Current Is Nothing) Then
                Return Persistency.Entities.ServerConfiguration.Read.DefaultCulture
            Else
                Return Server.Execution.TaskExecutionContext.Current.Culture
            End If
        End Function

        ''' <summary>
        ''' Resolves a culture by name. Any lookup failure is replaced by an exception whose message
        ''' names the culture; the original exception is not attached.
        ''' </summary>
        Public Shared Function GetCulture(ByVal pCultureName As String) As System.Globalization.CultureInfo
            Try
                Return System.Globalization.CultureInfo.GetCultureInfo(pCultureName)
            Catch ex As Exception
                Throw New Exception(String.Concat("Culture info with name '", pCultureName, "' does not exist or is not supported."))
            End Try
        End Function

        ''' <summary>
        ''' In Visual Basic, comparing with String.Empty is also true for Nothing, so both an empty
        ''' and a missing name select the contextual culture. Any other name must resolve or
        ''' GetCulture throws.
        ''' </summary>
        Public Shared Function GetCultureOrDefault(ByVal pCultureName As String) As System.Globalization.CultureInfo
            If (pCultureName = String.Empty) Then
                Return GetCulture()
            Else
                Return GetCulture(pCultureName)
            End If
        End Function

        ''' <summary>
        ''' Returns every value of the field, using the All selector.
        ''' </summary>
        Public Shared Function GetAllDatasourceFieldValues(ByVal pDatasourceName As String, ByVal pFieldName As String) As IEnumerable(Of Object)
            Return GetDatasourceFieldValues(pDatasourceName, pFieldName, DatasourceFieldValueSelector.All)
        End Function

        ''' <summary>
        ''' Returns the field's values through the Filtered selector; GetDatasourceFilters uses the
        ''' same selector to list current selections.
        ''' </summary>
        Public Shared Function GetFilteredDatasourceFieldValues(ByVal pDatasourceName As String, ByVal pFieldName As String) As IEnumerable(Of Object)
            Return GetDatasourceFieldValues(pDatasourceName, pFieldName, DatasourceFieldValueSelector.Filtered)
        End Function

        ''' <summary>
        ''' Returns the field's values through the Applicable selector.
        ''' </summary>
        Public Shared Function GetApplicableDatasourceFieldValues(ByVal pDatasourceName As String, ByVal pFieldName As String) As IEnumerable(Of Object)
            Return GetDatasourceFieldValues(pDatasourceName, pFieldName, DatasourceFieldValueSelector.Applicable)
        End Function

        ''' <summary>
        ''' Shared implementation of the three field-value functions. It resolves the datasource by
        ''' name within the workspace, asks the task's connector for the field values with the given
        ''' selector, and copies them into a new list.
        ''' </summary>
        Private Shared Function GetDatasourceFieldValues(ByVal pDatasourceName As String, ByVal pFieldName As String, ByVal pSelector As DatasourceFieldValueSelector) As IEnumerable(Of Object)
            Dim vDatasource As Datasource = Nothing
            Dim vFieldValues As New List(Of Object)

            ValidateContext()

            ' Exact name match against the datasources visible in the workspace context; if
            ' several share a name, the first one returned is used.
            vDatasource = WorkspaceContext.GetDatasources(Of Datasource)(New EntityPropertyQueryCondition("Name", EntityPropertyQueryOperator.Equals, pDatasourceName)).FirstOrDefault
            If vDatasource Is Nothing Then
                Throw New Exception(String.Concat("A datasource with the name '", pDatasourceName, "' does not exist in the associated context. The datasource you are trying to access either does not exist in the current workspace or this expression is not allowed to access datasources."))
            Else
                ' Values are copied into a list, so the connector's result is fully enumerated
                ' before it is returned.
                For Each vFieldValue As Object In Execution.TaskExecutionContext.Current.GetDatasourceConnector(vDatasource).GetFieldValues(pFieldName, pSelector)
                    vFieldValues.Add(vFieldValue)
                Next
                Return vFieldValues
            End If
        End Function

        ''' <summary>
        ''' Returns the URL the connector builds for the object id, with or without the current
        ''' filters depending on pApplyCurrentFilters.
        ''' </summary>
        Public Shared Function GetDatasourceObjectVisitorUrl(ByVal pDatasourceName As String, ByVal pObjectId As String, ByVal pApplyCurrentFilters As Boolean) As String
            Dim vDatasource As Datasource = Nothing

            ValidateContext()

            vDatasource = WorkspaceContext.GetDatasources(Of Datasource)(New EntityPropertyQueryCondition("Name", EntityPropertyQueryOperator.Equals, pDatasourceName)).FirstOrDefault
            If vDatasource Is Nothing Then
                Throw New Exception(String.Concat("A datasource with the name '", pDatasourceName, "' does not exist in the associated context. The datasource you are trying to access either does not exist in the current workspace or this expression is not allowed to access datasources."))
            Else
                Return Execution.TaskExecutionContext.Current.GetDatasourceConnector(vDatasource).GetVisitorUrl(pObjectId, pApplyCurrentFilters)
            End If
        End Function

        ''' <summary>
        ''' Resolves the named datasource and returns the text the connector extracts for the object
        ''' id.
        ''' </summary>
        Public Shared Function GetQlikSenseTextImageContent(ByVal pDatasourceName As String, ByVal pObjectId As String) As String
            Dim vDatasource As Datasource = Nothing

            ValidateContext()

            vDatasource = WorkspaceContext.GetDatasources(Of Datasource)(New EntityPropertyQueryCondition("Name", EntityPropertyQueryOperator.Equals, pDatasourceName)).FirstOrDefault
            If vDatasource Is Nothing Then
                Throw New Exception(String.Concat("A datasource with the name '", pDatasourceName, "' does not exist in the associated context. The datasource you are trying to access either does not exist in the current workspace or this expression is not allowed to access datasources."))
            Else
                Return Execution.TaskExecutionContext.Current.GetDatasourceConnector(vDatasource).ExtractText(pObjectId)
            End If
        End Function

        ''' <summary>
        ''' Works on the datasource object currently being extracted by the task. It reports True
        ''' when the connector counts at least one data cell for that object; pIncludeNullValues
        ''' decides whether null cells count.
        ''' </summary>
        Public Shared Function DoesVisualizationHaveData(ByVal pIncludeNullValues As Boolean) As Boolean
            ' Called outside an extraction there is no object to inspect, so the function throws
            ' instead of answering False.
            If (Execution.TaskExecutionContext.Current.ExtractedDatasourceObject Is Nothing) Then
                Throw New Exception("No visualization is currently being extracted.")
            Else
                If (Execution.TaskExecutionContext.Current.GetDatasourceConnector(Execution.TaskExecutionContext.Current.ExtractedDatasourceObject.Datasource).GetObjectDataCellCount(Execution.TaskExecutionContext.Current.ExtractedDatasourceObject.ObjectId, pIncludeNullValues) > 0) Then
                    Return True
                Else
                    Return False
                End If
            End If
        End Function

        ''' <summary>
        ''' Resolves the named datasource and returns the connector's value for the variable,
        ''' unconverted.
        ''' </summary>
        Public Shared Function GetDatasourceVariableValue(ByVal pDatasourceName As String, ByVal pVariableName As String) As Object
            Dim vDatasource As Datasource = Nothing

            ValidateContext()

            vDatasource = WorkspaceContext.GetDatasources(Of Datasource)(New EntityPropertyQueryCondition("Name", EntityPropertyQueryOperator.Equals, pDatasourceName)).FirstOrDefault
            If vDatasource Is Nothing Then
                Throw New Exception(String.Concat("A datasource with the name '", pDatasourceName, "' does not exist in the associated context. The datasource you are trying to access either does not exist in the current workspace or this expression is not allowed to access datasources."))
            Else
                Return Execution.TaskExecutionContext.Current.GetDatasourceConnector(vDatasource).GetVariableValue(pVariableName)
            End If
        End Function

        ''' <summary>
        ''' Passes pExpression as is to the connector of the named datasource and returns its result
        ''' unconverted.
        ''' </summary>
        Public Shared Function EvaluateDatasourceExpression(ByVal pDatasourceName As String, ByVal pExpression As String) As Object
            Dim vDatasource As Datasource = Nothing

            ValidateContext()

            vDatasource = WorkspaceContext.GetDatasources(Of Datasource)(New EntityPropertyQueryCondition("Name", EntityPropertyQueryOperator.Equals, pDatasourceName)).FirstOrDefault
            If vDatasource Is Nothing Then
                Throw New Exception(String.Concat("A datasource with the name '", pDatasourceName, "' does not exist in the associated context. The datasource you are trying to access either does not exist in the current workspace or this expression is not allowed to access datasources."))
            Else
                Return Execution.TaskExecutionContext.Current.GetDatasourceConnector(vDatasource).EvaluateExpression(pExpression)
            End If
        End Function

        ''' <summary>
        ''' Sends pSql to the connector together with pReturnValueType, which defaults to 0 and is
        ''' passed on unchanged.
        ''' </summary>
        Public Shared Function EvaluateSqlDatasourceExpression(ByVal pDatasourceName As String, ByVal pSql As String, Optional ByVal pReturnValueType As Integer = 0) As Object
            Dim vDatasource As Datasource = Nothing

            ValidateContext()

            vDatasource = WorkspaceContext.GetDatasources(Of Datasource)(New EntityPropertyQueryCondition("Name", EntityPropertyQueryOperator.Equals, pDatasourceName)).FirstOrDefault
            If vDatasource Is Nothing Then
                Throw New Exception(String.Concat("A datasource with the name '", pDatasourceName, "' does not exist in the associated context. The datasource you are trying to access either does not exist in the current workspace or this expression is not allowed to access datasources."))
            Else
                Return Execution.TaskExecutionContext.Current.GetDatasourceConnector(vDatasource).EvaluateSqlDatasourceExpression(pSql, pReturnValueType)
            End If
        End Function

        ''' <summary>
        ''' Like EvaluateSqlDatasourceExpression, but it first checks that the datasource lists the
        ''' DaxOrDmvQueries feature before the query is sent to the connector.
        ''' </summary>
        Public Shared Function EvaluateDaxOrDmvDatasourceExpression(ByVal pDatasourceName As String, ByVal pDaxOrDmvQuery As String, Optional ByVal pReturnValueType As Integer = 0) As Object
            Dim vDatasource As Datasource = Nothing

            ValidateContext()

            vDatasource = WorkspaceContext.GetDatasources(Of Datasource)(New EntityPropertyQueryCondition("Name", EntityPropertyQueryOperator.Equals, pDatasourceName)).FirstOrDefault
            If vDatasource Is Nothing Then
                Throw New Exception(String.Concat("A datasource with the name '", pDatasourceName, "' does not exist in the associated context. The datasource you are trying to access either does not exist in the current workspace or this expression is not allowed to access datasources."))
            Else
                ' Capability check on the datasource entity; only datasources that declare the
                ' feature reach the connector call.
                If (vDatasource.GetFeatures.Contains(DatasourceFeature.DaxOrDmvQueries)) Then
                    Return Execution.TaskExecutionContext.Current.GetDatasourceConnector(vDatasource).EvaluateDaxOrDmvDatasourceExpression(pDaxOrDmvQuery, pReturnValueType)
                Else
                    Throw New Exception(String.Format("Datasource with the name '{0}' does support '{1}'.", pDatasourceName, NameOf(EvaluateDaxOrDmvDatasourceExpression)))
                End If
            End If
        End Function

        ''' <summary>
        ''' Builds a text dump of the current selections. For each field name the connector reports
        ''' as filtered, it writes a header line such as FIELD 'Country': followed by one line per
        ''' filtered value.
        ''' </summary>
        Public Shared Function GetDatasourceFilters(ByVal pDatasourceName As String) As String
            Dim vDatasource As Datasource = Nothing
            Dim vConnector As DatasourceConnector = Nothing

            ValidateContext()

            ' Unlike the other lookups there is no Else branch; the Throw leaves the function, so
            ' the code below runs only with a resolved datasource.
            vDatasource = WorkspaceContext.GetDatasources(Of Datasource)(New EntityPropertyQueryCondition("Name", EntityPropertyQueryOperator.Equals, pDatasourceName)).FirstOrDefault
            If vDatasource Is Nothing Then
                Throw New Exception(String.Concat("A datasource with the name '", pDatasourceName, "' does not exist in the associated context. The datasource you are trying to access either does not exist in the current workspace or this expression is not allowed to access datasources."))
            End If

            vConnector = Execution.TaskExecutionContext.Current.GetDatasourceConnector(vDatasource)

            Dim vBuilder As New StringBuilder
            ' Each field triggers a separate GetFieldValues call with the Filtered selector, so
            ' the output lists only the selected values.
            For Each vFieldName In vConnector.GetFilteredFieldNames
                vBuilder.AppendLine(String.Concat("FIELD '", vFieldName, "':"))
                For Each vFieldValue In vConnector.GetFieldValues(vFieldName, DatasourceFieldValueSelector.Filtered)
                    vBuilder.AppendLine(vFieldValue.ToString)
                Next
            Next

            Return vBuilder.ToString
        End Function

        ''' <summary>
        ''' Adds up the Content length of each file in the named collection of the running task and
        ''' returns the total as a single-value ExpressionValue. An empty collection yields 0.
        ''' </summary>
        Public Shared Function GetFileCollectionSize(ByVal pName As String) As ExpressionCompilerTypeProvider.ExpressionValue
            ' Long accumulator, so totals beyond the Integer range do not overflow.
            Dim vSize As Long = 0
            Dim vFileCollection As Data.FileCollection

            vFileCollection = Execution.TaskExecutionContext.Current.GetFileCollection(pName)
            For Each vFile In vFileCollection.Files
                vSize += vFile.Content.Length
            Next
            vFileCollection = Nothing

            Return New ExpressionCompilerTypeProvider.ExpressionValue(New Object() {vSize})
        End Function

        ''' <summary>
        ''' Stores the value wrapped as a one-item ExpressionValue in the current context, so
        ''' GetLocalVariable hands back the same wrapped form.
        ''' </summary>
        Public Shared Sub SetLocalVariable(ByVal pName As String, ByVal pValue As Object)
            ValidateContext()
            Execution.TaskExecutionContext.Current.SetLocalVariable(pName, New ExpressionCompilerTypeProvider.ExpressionValue(New Object() {pValue}))
        End Sub

        ''' <summary>
        ''' Returns the variable as the context stores it, as an ExpressionValue.
        ''' </summary>
        Public Shared Function GetLocalVariable(ByVal pName As String) As ExpressionCompilerTypeProvider.ExpressionValue
            ValidateContext()
            Return Execution.TaskExecutionContext.Current.GetLocalVariable(pName)
        End Function

        ''' <summary>
        ''' Each ConvertTo function wraps the argument in an ExpressionValue and lets GetScalarAs
        ''' perform the conversion, so all of them follow the same conversion rules.
        ''' </summary>
        Public Shared Function ConvertToBoolean(ByVal pValue As Object) As Boolean
            Return (New ExpressionCompilerTypeProvider.ExpressionValue(New Object() {pValue}).GetScalarAs(Of Boolean))
        End Function

        ''' <summary>
        ''' Converts to a date and then passes it through DateTimeSupporter.GetDayDateTime.
        ''' </summary>
        Public Shared Function ConvertToDate(ByVal pValue As Object) As Date
            Return DateTimeSupporter.GetDayDateTime(New ExpressionCompilerTypeProvider.ExpressionValue(New Object() {pValue}).GetScalarAs(Of Date))
        End Function

        Public Shared Function ConvertToDateTime(ByVal pValue As Object) As Date
            Return (New ExpressionCompilerTypeProvider.ExpressionValue(New Object() {pValue}).GetScalarAs(Of DateTime))
        End Function

        Public Shared Function ConvertToNumber(ByVal pValue As Object) As Double
            Return New ExpressionCompilerTypeProvider.ExpressionValue(New Object() {pValue}).GetScalarAs(Of Double)
        End Function

        Public Shared Function ConvertToText(ByVal pValue As Object) As String
            Return (New ExpressionCompilerTypeProvider.ExpressionValue(New Object() {pValue}).GetScalarAs(Of String))
        End Function

        ''' <summary>
        ''' Format overloads funnel into the CultureInfo overload; this one uses GetCulture, meaning
        ''' the task culture or the server default.
        ''' </summary>
        Public Shared Function Format(ByVal pValue As Object, ByVal pFormatString As String) As String
            Return Format(pValue, pFormatString, GetCulture())
        End Function

        ''' <summary>
        ''' Converts the value to DateTime first, so text or other date representations are
        ''' formatted as dates with pFormatString in the contextual culture.
        ''' </summary>
        Public Shared Function FormatDate(ByVal pValue As Object, ByVal pFormatString As String) As String
            Return Format(ConvertToDateTime(New ExpressionCompilerTypeProvider.ExpressionValue(New Object() {pValue}).GetScalar), pFormatString, GetCulture())
        End Function

        ''' <summary>
        ''' Same as the two-argument FormatDate, but with a named culture; an unknown name throws
        ''' through GetCulture.
        ''' </summary>
        Public Shared Function FormatDate(ByVal pValue As Object, ByVal pFormatString As String, ByVal pCultureName As String) As String
            Return Format(ConvertToDateTime(New ExpressionCompilerTypeProvider.ExpressionValue(New Object() {pValue}).GetScalar), pFormatString, GetCulture(pCultureName))
        End Function

        ''' <summary>
        ''' Resolves the culture by name, which throws for unknown names, and then formats.
        ''' </summary>
        Public Shared Function Format(ByVal pValue As Object, ByVal pFormatString As String, ByVal pCultureName As String) As String
            Return Format(pValue, pFormatString, GetCulture(pCultureName))
        End Function

        ''' <summary>
        ''' Reduces the value to its scalar before handing it to FormattingSupporter.Format with the
        ''' given format string and culture.
        ''' </summary>
        Public Shared Function Format(ByVal pValue As Object, ByVal pFormatString As String, ByVal pCulture As System.Globalization.CultureInfo) As String
            Return FormattingSupporter.Format(New ExpressionCompilerTypeProvider.ExpressionValue(New Object() {pValue}).GetScalar, pFormatString, pCulture)
        End Function

        ''' <summary>
        ''' Compiles the code text with Expression.FromCode, evaluates it, and materialises the
        ''' results into an array.
        ''' </summary>
        Public Shared Function EvaluateExpression(ByVal pCode As String) As Object()
            Return Expression.FromCode(pCode).Evaluate.ToArray
        End Function

        ''' <summary>
        ''' Capitalises each space-separated word: the first character is upper-cased and the rest
        ''' lower-cased. A null value yields an empty string.
        ''' </summary>
        Public Shared Function Capitalize(ByVal pValue As Object) As String
            Dim vText As String = String.Empty
            Dim vItems As List(Of String)
            Dim vValue As ExpressionCompilerTypeProvider.ExpressionValue

            vItems = New List(Of String)
            vValue = New ExpressionCompilerTypeProvider.ExpressionValue(New Object() {pValue})
            If vValue.IsNothing Then
                vText = String.Empty
            Else
                vText = vValue.GetScalarAs(Of String)
            End If
            vValue = Nothing

            ' Splitting on a single space keeps empty items from repeated spaces, and they are
            ' rejoined unchanged, so spacing survives; "hELLO  wORLD" becomes "Hello  World".
            For Each vItem In vText.Split(Space(1))
                If vItem.Length < 1 Then
                    vItems.Add(vItem)
                Else
                    vItems.Add(vItem.Substring(0, 1).ToUpper & vItem.Substring(1).ToLower)
                End If
            Next
            Return String.Join(Space(1), vItems)
        End Function

        ''' <summary>
        ''' Joins every item of the values with pSeparator. An item that is Nothing becomes empty
        ''' text and keeps its place, so Concat(",", "a", Nothing, "b") gives "a,,b".
        ''' </summary>
        Public Shared Function Concat(ByVal pSeparator As String, ByVal ParamArray pValues As Object()) As String
            Dim vSplitItems As List(Of String) = Nothing

            vSplitItems = New List(Of String)
            For Each vItem In New ExpressionCompilerTypeProvider.ExpressionValue(pValues)
                vSplitItems.Add(If(vItem Is Nothing, String.Empty, vItem.ToString))
            Next
            Return String.Join(pSeparator, vSplitItems.ToArray)
        End Function

        ''' <summary>
        ''' Reads the value as a string and splits it on the single separator character; adjacent
        ''' separators produce empty entries.
        ''' </summary>
        Public Shared Function [Split](pValue As Object, pSeparator As Char) As String()
            Return New ExpressionCompilerTypeProvider.ExpressionValue(New Object() {pValue}).GetScalarAs(Of String).Split(pSeparator)
        End Function

        ''' <summary>
        ''' Replaces each occurrence of the find text with the replacement, working on the textual
        ''' form of each scalar.
        ''' </summary>
        Public Shared Function Replace(ByVal pValue As Object, ByVal pFind As Object, ByVal pReplaceWith As Object) As String
            Dim vValue As Object = Nothing
            Dim vFind As Object = Nothing
            Dim vReplaceWith As Object = Nothing

            vValue = New ExpressionCompilerTypeProvider.ExpressionValue(New Object() {pValue}).GetScalar
            ' A null value returns Nothing, and a null find text returns the value unchanged.
            If vValue Is Nothing Then
                Return vValue
            End If

            vFind = New ExpressionCompilerTypeProvider.ExpressionValue(New Object() {pFind}).GetScalar
            If vFind Is Nothing Then
                Return vValue
            End If

            vReplaceWith = New ExpressionCompilerTypeProvider.ExpressionValue(New Object() {pReplaceWith}).GetScalar
            ' A null replacement counts as empty text, so matches are removed: Replace("a-b-c",
            ' "-", Nothing) yields "abc".
            If vReplaceWith Is Nothing Then vReplaceWith = String.Empty

            Return vValue.ToString.Replace(vFind.ToString, vReplaceWith.ToString)
        End Function

        ''' <summary>
        ''' Upper-cases each item of the value rather than only its scalar, so a list input gives a
        ''' list of the same length. Items that are Nothing stay Nothing.
        ''' </summary>
        Public Shared Function ToUpper(ByVal pValue As Object) As ExpressionCompilerTypeProvider.ExpressionValue
            Dim vValues As ExpressionCompilerTypeProvider.ExpressionValue
            Dim vReturnValues As ExpressionCompilerTypeProvider.ExpressionValue

            vValues = New ExpressionCompilerTypeProvider.ExpressionValue(New Object() {pValue})
            vReturnValues = New ExpressionCompilerTypeProvider.ExpressionValue

            For Each vValue In vValues.ToObjectList
                If (vValue Is Nothing) Then
                    vReturnValues.Add(vValue)
                Else
                    vReturnValues.Add(vValue.ToString.ToUpper)
                End If
            Next

            Return vReturnValues
        End Function

        ''' <summary>
        ''' Lower-case counterpart of ToUpper: it works item by item, keeps Nothing items, and keeps
        ''' the item count.
        ''' </summary>
        Public Shared Function ToLower(ByVal pValue As Object) As ExpressionCompilerTypeProvider.ExpressionValue
            Dim vValues As ExpressionCompilerTypeProvider.ExpressionValue
            Dim vReturnValues As ExpressionCompilerTypeProvider.ExpressionValue

            vValues = New ExpressionCompilerTypeProvider.ExpressionValue(New Object() {pValue})
            vReturnValues = New ExpressionCompilerTypeProvider.ExpressionValue

            For Each vValue In vValues.ToObjectList
                If (vValue Is Nothing) Then
                    vReturnValues.Add(vValue)
                Else
                    vReturnValues.Add(vValue.ToString.ToLower)
                End If
            Next

            Return vReturnValues
        End Function

        ''' <summary>
        ''' Returns the first pNumberOfChars characters of the text. The count is capped at the text
        ''' length, so Left("Hello", 10) returns "Hello" instead of throwing.
        ''' </summary>
        Public Shared Function Left(ByVal pValue As Object, ByVal pNumberOfChars As Object) As ExpressionCompilerTypeProvider.ExpressionValue
            Dim vNumberOfChars As Int16 = Int16.MinValue
            Dim vText As String = String.Empty

            vText = New ExpressionCompilerTypeProvider.ExpressionValue(New Object() {pValue}).GetScalarAs(Of String)
            vNumberOfChars = Math.Min(vText.Length, New ExpressionCompilerTypeProvider.ExpressionValue(New Object() {pNumberOfChars}).GetScalarAs(Of Int16))
            Return New ExpressionCompilerTypeProvider.ExpressionValue(New Object() {vText.Substring(0, vNumberOfChars)})
        End Function

        ''' <summary>
        ''' Returns the last pNumberOfChars characters, capped at the text length. For example,
        ''' Right("Hello", 3) computes Substring(5 - 3, 3) and gives "llo".
        ''' </summary>
        Public Shared Function Right(ByVal pValue As Object, ByVal pNumberOfChars As Object) As ExpressionCompilerTypeProvider.ExpressionValue
            Dim vNumberOfChars As Int16 = Int16.MinValue
            Dim vText As String = String.Empty

            vText = New ExpressionCompilerTypeProvider.ExpressionValue(New Object() {pValue}).GetScalarAs(Of String)
            vNumberOfChars = Math.Min(vText.Length, New ExpressionCompilerTypeProvider.ExpressionValue(New Object() {pNumberOfChars}).GetScalarAs(Of Int16))
            Return New ExpressionCompilerTypeProvider.ExpressionValue(New Object() {vText.Substring(vText.Length - vNumberOfChars, vNumberOfChars)})
        End Function

        ''' <summary>
        ''' Unlike Left and Right, start and length are not clamped; a range outside the text makes
        ''' String.Substring throw ArgumentOutOfRangeException.
        ''' </summary>
        Public Shared Function Substring(ByVal pValue As Object, ByVal pStartIndex As Object, ByVal pNumberOfChars As Object) As ExpressionCompilerTypeProvider.ExpressionValue
            Dim vStartIndex As Int16 = Int16.MinValue
            Dim vNumberOfChars As Int16 = Int16.MinValue
            Dim vText As String = String.Empty

            vText = New ExpressionCompilerTypeProvider.ExpressionValue(New Object() {pValue}).GetScalarAs(Of String)
            vStartIndex = New ExpressionCompilerTypeProvider.ExpressionValue(New Object() {pStartIndex}).GetScalarAs(Of Int16)
            vNumberOfChars = New ExpressionCompilerTypeProvider.ExpressionValue(New Object() {pNumberOfChars}).GetScalarAs(Of Int16)
            Return New ExpressionCompilerTypeProvider.ExpressionValue(New Object() {vText.Substring(vStartIndex, vNumberOfChars)})
        End Function

        ''' <summary>
        ''' URL-encodes the text form of the value with HttpUtility.UrlEncode, which writes spaces
        ''' as '+'.
        ''' </summary>
        Public Shared Function EncodeUri(ByVal pValue As Object) As ExpressionCompilerTypeProvider.ExpressionValue
            Dim vValueString As String = String.Empty

            vValueString = New ExpressionCompilerTypeProvider.ExpressionValue(New Object() {pValue}).GetScalarAs(Of String)
            Return New ExpressionCompilerTypeProvider.ExpressionValue(New Object() {System.Web.HttpUtility.UrlEncode(vValueString)})
        End Function

        ''' <summary>
        ''' HTML-encodes the text form of the value, escaping characters such as &lt;, &gt; and
        ''' &amp;.
        ''' </summary>
        Public Shared Function EncodeHtml(ByVal pValue As Object) As ExpressionCompilerTypeProvider.ExpressionValue
            Dim vValueString As String = String.Empty

            vValueString = New ExpressionCompilerTypeProvider.ExpressionValue(New Object() {pValue}).GetScalarAs(Of String)
            Return New ExpressionCompilerTypeProvider.ExpressionValue(New Object() {System.Net.WebUtility.HtmlEncode(vValueString)})
        End Function

        ''' <summary>
        ''' Pads on the left to pLength. The pad text is narrowed to a Char, and Visual Basic keeps
        ''' its first character, so PadLeft(7, 3, "0") gives "007". Text already at least pLength
        ''' long comes back unchanged.
        ''' </summary>
        Public Shared Function PadLeft(ByVal pValue As Object, ByVal pLength As Integer, ByVal pPadWith As Object) As Object
            Dim vPadChar As Char = ChrW(0)
            Dim vValue As ExpressionCompilerTypeProvider.ExpressionValue

            vValue = New ExpressionCompilerTypeProvider.ExpressionValue(New Object() {pValue})
            vPadChar = New ExpressionCompilerTypeProvider.ExpressionValue(New Object() {pPadWith}).GetScalarAs(Of String)
            Return New ExpressionCompilerTypeProvider.ExpressionValue(New Object() {vValue.GetScalarAs(Of String).PadLeft(pLength, vPadChar)})
        End Function

        ''' <summary>
        ''' Right-hand counterpart of PadLeft; the first character of pPadWith is appended until the
        ''' text reaches pLength.
        ''' </summary>
        Public Shared Function PadRight(ByVal pValue As Object, ByVal pLength As Integer, ByVal pPadWith As Object) As Object
            Dim vPadChar As Char = ChrW(0)
            Dim vValue As ExpressionCompilerTypeProvider.ExpressionValue

            vValue = New ExpressionCompilerTypeProvider.ExpressionValue(New Object() {pValue})
            vPadChar = New ExpressionCompilerTypeProvider.ExpressionValue(New Object() {pPadWith}).GetScalarAs(Of String)
            Return New ExpressionCompilerTypeProvider.ExpressionValue(New Object() {vValue.GetScalarAs(Of String).PadRight(pLength, vPadChar)})
        End Function

        ''' <summary>
        ''' Shortens text longer than pMaximumLength so that the cut text plus the ellipsis is
        ''' exactly pMaximumLength long. With "Hello World", 8 and "...", it keeps 5 characters and
        ''' returns "Hello...". Nothing becomes an empty string.
        ''' </summary>
        Public Shared Function LimitText(ByVal pValue As Object, ByVal pMaximumLength As Integer, ByVal pEllipsis As String) As String
            If (pValue Is Nothing) Then
                Return String.Empty
            Else
                If pValue.ToString.Length <= pMaximumLength Then
                    Return pValue.ToString
                Else
                    Return pValue.ToString.Substring(0, pMaximumLength - pEllipsis.Length) & pEllipsis
                End If
            End If
        End Function

        ''' <summary>
        ''' Builds an opaque colour from red, green and blue; Color.FromArgb throws
        ''' ArgumentException for a component outside 0 to 255.
        ''' </summary>
        Public Shared Function Rgb(ByVal pR As Integer, pG As Integer, pB As Integer) As System.Drawing.Color
            Return System.Drawing.Color.FromArgb(pR, pG, pB)
        End Function

        ''' <summary>
        ''' Numeric values go to the Long overload of ConvertToColor, and anything else goes to the
        ''' string overload with the value's text.
        ''' </summary>
        Public Shared Function GetQlikSenseColor(ByVal pValue As Object) As System.Drawing.Color
            Dim vValue As ExpressionCompilerTypeProvider.ExpressionValue

            vValue = New ExpressionCompilerTypeProvider.ExpressionValue(New Object() {pValue})
            If (vValue.IsNumeric) Then
                Return QsAppConnector.ConvertToColor(vValue.GetScalarAs(Of Long))
            Else
                Return QsAppConnector.ConvertToColor(vValue.ToString)
            End If
        End Function

        ''' <summary>
        ''' Builds a random password of pLength characters drawn from the 62 ASCII letters and
        ''' digits, using a cryptographic random source. A length of zero or less returns an empty
        ''' string.
        ''' </summary>
        Public Shared Function CreatePassword(ByVal pLength As Integer) As String
            Const vCharacters As String = "abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789"
            Dim vText As StringBuilder = New StringBuilder
            Dim vBuffer(0) As Byte
            ' Rejection limit for unbiased mapping: 256 Mod 62 is 8, so the limit is 248. Bytes 0
            ' to 247 cover each character exactly four times, and higher bytes are discarded.
            Dim vLimit As Integer = 256 - (256 Mod vCharacters.Length)

            Using vRandom As New System.Security.Cryptography.RNGCryptoServiceProvider
                While vText.Length < pLength
                    vRandom.GetBytes(vBuffer)
                    ' For example, byte 200 gives index 200 Mod 62 = 14, which is 'o', while byte
                    ' 250 is skipped and a new byte is drawn. The loop runs until enough
                    ' characters are accepted.
                    If (vBuffer(0) < vLimit) Then
                        vText.Append(vCharacters(vBuffer(0) Mod vCharacters.Length))
                    End If
                End While
            End Using
            Return vText.ToString
        End Function

#Region "Case expression"
        ''' <summary>
        ''' Compares pValue with the case/result pairs in pParameters and returns the result of the
        ''' first matching case. pValue is not part of pParameters, so at least two entries are
        ''' needed there.
        ''' </summary>
        Public Shared Function SelectCase(ByVal pValue As Object, ByVal ParamArray pParameters As Object()) As ExpressionCompilerTypeProvider.ExpressionValue
            ' Parameters after pValue are read in pairs as (case, result). An odd count makes the
            ' last entry the fallback returned when no case matches; without one, an empty
            ' ExpressionValue is returned.
            Dim vValue As ExpressionCompilerTypeProvider.ExpressionValue = Nothing
            Dim vCases As List(Of ExpressionCompilerTypeProvider.ExpressionValue) = Nothing
            Dim vResults As List(Of ExpressionCompilerTypeProvider.ExpressionValue) = Nothing
            Dim vOtherResult As ExpressionCompilerTypeProvider.ExpressionValue = Nothing
            Dim vParameterOffset As Integer = Integer.MinValue

            ' Fewer than two parameters cannot form one case/result pair.
            If (pParameters.Count < 2) Then
                Throw New Exception("SelectCase needs to have at least three parameters: value, case1, result1.")
            End If

            vValue = New ExpressionCompilerTypeProvider.ExpressionValue(New Object() {pValue})
            vOtherResult = New ExpressionCompilerTypeProvider.ExpressionValue
            vParameterOffset = 0
            ' A non-zero remainder converts to True. With five parameters (1, "a", 2, "b", "z")
            ' the last one, "z", becomes the fallback and the offset drops it from the pairing.
            If (pParameters.Count Mod 2) Then
                vOtherResult = New ExpressionCompilerTypeProvider.ExpressionValue(New Object() {pParameters(pParameters.Count - 1)})
                vParameterOffset = -1
            End If

            vCases = New List(Of ExpressionCompilerTypeProvider.ExpressionValue)
            vResults = New List(Of ExpressionCompilerTypeProvider.ExpressionValue)
            ' The loop bound reaches the last pair start: five parameters with offset -1 give 5 -
            ' 1 - 2 = 2, so indices 0 and 2 start the pairs (1, "a") and (2, "b").
            For vCounter = 0 To pParameters.Count + vParameterOffset - 2 Step 2
                vCases.Add(New ExpressionCompilerTypeProvider.ExpressionValue(New Object() {pParameters(vCounter)}))
                vResults.Add(New ExpressionCompilerTypeProvider.ExpressionValue(New Object() {pParameters(vCounter + 1)}))
            Next

            For vCounter = 0 To vCases.Count - 1
                ' Cases are tested in order with the ExpressionValue equality operator, so the
                ' first match wins if several cases are equal.
                If vCases(vCounter) = vValue Then
                    Return vResults(vCounter)
                End If
            Next
            Return vOtherResult
        End Function
#End Region

#Region "Alert feedback"
        ''' <summary>
        ''' Passes the alert id to AlertStatistics.UpdateStatistics with no values.
        ''' </summary>
        Public Shared Sub UpdateAlertStatistics(ByVal pAlertId As Guid)
            Persistency.Entities.AlertStatistics.UpdateStatistics(pAlertId)
        End Sub

        ''' <summary>
        ''' Converts the values to text for the statistics update, dropping items that are Nothing
        ''' before ToString would be called on them.
        ''' </summary>
        Public Shared Sub UpdateAlertStatistics(ByVal pAlertId As Guid, ByVal pValues As ExpressionCompilerTypeProvider.ExpressionValue)
            Dim vStringValues As New List(Of String)

            For Each vValue In pValues
                If (vValue IsNot Nothing) Then
                    vStringValues.Add(vValue.ToString)
                End If
            Next
            Persistency.Entities.AlertStatistics.UpdateStatistics(pAlertId, vStringValues)
        End Sub

        ''' <summary>
        ''' Asks the alert statistics whether the given value is silenced for the alert.
        ''' </summary>
        Public Shared Function IsAlertValueSilenced(ByVal pAlertId As Guid, ByVal pValue As String) As Boolean
            Return Persistency.Entities.AlertStatistics.IsValueSilenced(pAlertId, pValue)
        End Function
#End Region

#Region "Report functions"
        ''' <summary>
        ''' Reports whether the running task holds a report document with this name.
        ''' </summary>
        Public Shared Function DoesReportDocumentExist(ByVal pName As String) As Boolean
            Return Execution.TaskExecutionContext.Current.HasReportDocument(pName)
        End Function
#End Region

#Region "Value table functions"
        ''' <summary>
        ''' Returns the evaluated rows of a value table without user matching. Each row's Evaluate
        ''' result is added to the returned ExpressionValue.
        ''' </summary>
        Public Shared Function QueryValueTable(ByVal pName As String) As ExpressionCompilerTypeProvider.ExpressionValue
            Dim vValueTable As Persistency.Entities.ValueTable = Nothing
            Dim vValues As New ExpressionCompilerTypeProvider.ExpressionValue

            vValueTable = WorkspaceContext.GetValueTables(New EntityPropertyQueryCondition("Name", EntityPropertyQueryOperator.Equals, pName)).FirstOrDefault
            If (vValueTable Is Nothing) Then
                Throw New Exception(String.Concat("A value table named '", pName, "' does not exist in the current workspace."))
            End If
            ' Tables with a user matching mode must be read through the two-argument overload, so
            ' this one refuses them and names the right call in its error.
            If (vValueTable.UserMatchingMode <> Persistency.Entities.ValueTable.ValueTableUserMatchingMode.None) Then
                Throw New Exception("The value table has user matching mode. Please use the QueryValueTable(<valuetablename>, <usermatch>) function to query values from that value table.")
            End If
            ' Query is called with an empty string because no user match applies to this table.
            For Each vRow In vValueTable.Query(String.Empty)
                vValues.Add(vRow.Evaluate())
            Next
            Return vValues
        End Function

        ''' <summary>
        ''' Returns the rows that match pUserMatch in a value table that has a user matching mode.
        ''' Tables without a mode are rejected in favour of the one-argument overload.
        ''' </summary>
        Public Shared Function QueryValueTable(ByVal pName As String, ByVal pUserMatch As String) As ExpressionCompilerTypeProvider.ExpressionValue
            Dim vValueTable As Persistency.Entities.ValueTable = Nothing
            Dim vValues As New ExpressionCompilerTypeProvider.ExpressionValue

            vValueTable = WorkspaceContext.GetValueTables(New EntityPropertyQueryCondition("Name", EntityPropertyQueryOperator.Equals, pName)).FirstOrDefault
            If (vValueTable Is Nothing) Then
                Throw New Exception(String.Concat("A value table named '", pName, "' does not exist in the current workspace."))
            End If
            If (vValueTable.UserMatchingMode = Persistency.Entities.ValueTable.ValueTableUserMatchingMode.None) Then
                Throw New Exception("The value table has no user matching mode. Please use the QueryValueTable(<valuetablename>) function to query values from that value table.")
            End If
            For Each vRow In vValueTable.Query(pUserMatch)
                vValues.Add(vRow.Evaluate())
            Next
            Return vValues
        End Function
#End Region

#Region "Misc functions"
        ''' <summary>
        ''' Returns the Monday that starts the given ISO 8601 week. It finds the Thursday of the
        ''' week containing January 1, advances by whole weeks and steps back three days. For 2024,
        ''' January 1 is a Monday, so the Thursday is January 4, in week 1; week 10 gives January 4
        ''' + 63 days = March 7, minus 3 = March 4.
        ''' </summary>
        Public Shared Function GetFirstDayOfIso8601WeekOfYear(ByVal pYear As Integer, ByVal pWeekOfYear As Integer) As DateTime
            Const vIsoCalendarWeekRule As System.Globalization.CalendarWeekRule = System.Globalization.CalendarWeekRule.FirstFourDayWeek
            Const vIsoFirstDayOfWeek As DayOfWeek = DayOfWeek.Monday
            Dim vFirstDayOfFirstWeek As Date = Date.MaxValue
            Dim vCalendarWeekNumber As Integer = Integer.MinValue
            Dim vResult As Date

            vFirstDayOfFirstWeek = New DateTime(pYear, 1, 1)
            ' Asks whether that Thursday falls in week 1. For 2021, January 1 is a Friday, so the
            ' Thursday is December 31, 2020, in week 53. The next step then adds a full
            ' pWeekOfYear weeks: week 1 gives January 7, minus 3 = January 4, 2021. The calendar
            ' of the current culture is used.
            vCalendarWeekNumber = System.Globalization.CultureInfo.CurrentCulture.Calendar.GetWeekOfYear(vFirstDayOfFirstWeek.AddDays(4 - vFirstDayOfFirstWeek.DayOfWeek), vIsoCalendarWeekRule, vIsoFirstDayOfWeek)

            vResult = vFirstDayOfFirstWeek.AddDays(4 - vFirstDayOfFirstWeek.DayOfWeek)
            ' When the Thursday already lies in week 1 only pWeekOfYear - 1 weeks are added;
            ' otherwise it lies in the last week of the previous year and one more week is needed.
            vResult = vResult.AddDays(If(vCalendarWeekNumber = 1, pWeekOfYear - 1, pWeekOfYear) * 7)
            Return vResult.AddDays(-3)
        End Function

        ''' <summary>
        ''' Computes the ISO 8601 week number with the .NET FirstFourDayWeek rule and Monday as
        ''' first day. Monday to Wednesday are first moved three days forward, because those days
        ''' can belong to a week the .NET rule numbers differently.
        ''' </summary>
        Public Shared Function GetIso8601WeekOfYear(ByVal pDay As DateTime) As Integer
            Const vIsoCalendarWeekRule As System.Globalization.CalendarWeekRule = System.Globalization.CalendarWeekRule.FirstFourDayWeek
            Const vIsoFirstDayOfWeek As DayOfWeek = DayOfWeek.Monday
            Dim vDay As Date = pDay
            Dim vDayOfWeek As DayOfWeek = DayOfWeek.Monday

            vDayOfWeek = System.Globalization.CultureInfo.InvariantCulture.Calendar.GetDayOfWeek(pDay)
            ' For example, Tuesday December 31, 2024 is moved to Friday January 3, 2025, which
            ' returns week 1, its ISO week; read unshifted it would be reported as week 53. Sunday
            ' has DayOfWeek value 0 and is never shifted.
            If (vDayOfWeek >= DayOfWeek.Monday) AndAlso (vDayOfWeek <= DayOfWeek.Wednesday) Then
                vDay = vDay.AddDays(3)
            End If
            Return System.Globalization.CultureInfo.InvariantCulture.Calendar.GetWeekOfYear(vDay, vIsoCalendarWeekRule, vIsoFirstDayOfWeek)
        End Function

        ''' <summary>
        ''' Sends a HEAD request and returns True only for status 200 OK. Other statuses,
        ''' unreachable hosts, invalid URLs and non-HTTP responses, which fail the cast to
        ''' HttpWebResponse, all end in the general Catch and return False.
        ''' </summary>
        Public Shared Function CheckWebResource(ByVal pUrl As String) As Boolean
            Dim vRequest As System.Net.WebRequest = Nothing

            Try
                vRequest = System.Net.WebRequest.Create(pUrl)
                vRequest.Method = "HEAD"
                Using vResponse As System.Net.HttpWebResponse = vRequest.GetResponse
                    If (vResponse.StatusCode = System.Net.HttpStatusCode.OK) Then
                        Return True
                    Else
                        Return False
                    End If
                End Using
            Catch ex As System.Threading.ThreadAbortException
                Throw
            Catch ex As Exception
                Return False
            End Try
        End Function
#End Region

#Region "Password protect report document"
        ''' <summary>
        ''' Password-protects a report document of the running task in place. Only Excel workbook
        ''' and macro-enabled workbook types are supported; any other type throws.
        ''' </summary>
        Public Shared Sub PasswordProtectReportDocument(ByVal pName As String, ByVal pPassword As String)
            Dim vReportDocument As ReportDocument = Nothing

            vReportDocument = Execution.TaskExecutionContext.Current.GetReportDocument(pName)
            Select Case vReportDocument.FileType
                Case Io.FileType.MicrosoftExcelWorkbook, Io.FileType.MicrosoftExcelMacroEnabledWorkbook
                    ' The workbook is opened from the document's bytes, the password is set, and
                    ' the content is replaced with the re-saved workbook in its original file
                    ' type. Using disposes the workbook afterwards.
                    Using vWorkbook As QuabeTor.Server.Io.MicrosoftExcelWorkbook = New Io.MicrosoftExcelWorkbook(vReportDocument.Content)
                        vWorkbook.SetPassword(pPassword)
                        vReportDocument.Content = vWorkbook.GetContent(vReportDocument.FileType)
                    End Using

                Case Else
                    Throw New Exception(String.Concat("Files of type '", vReportDocument.FileType.ToString, "' cannot be password protected."))
            End Select
        End Sub
#End Region

#Region "Expression chaining execution support"
        ''' <summary>
        ''' Returns what the context reports for whether the current repeated cross-product position
        ''' is the first for the given code.
        ''' </summary>
        Public Shared Function IsFirstRepeatedCrossProduct(ByVal pCode As String) As Object
            ValidateContext()
            Return Execution.TaskExecutionContext.Current.GetRepeatedCrossProductPositionIsFirst(pCode)
        End Function

        ''' <summary>
        ''' Counterpart of IsFirstRepeatedCrossProduct, asking the context for the last position
        ''' instead.
        ''' </summary>
        Public Shared Function IsLastRepeatedCrossProduct(ByVal pCode As String) As Object
            ValidateContext()
            Return Execution.TaskExecutionContext.Current.GetRepeatedCrossProductPositionIsLast(pCode)
        End Function
#End Region

#Region "Helper classes"
        ''' <summary>
        ''' Read-only snapshot of a user, handed to expressions in place of the repository entity.
        ''' Unset identities stay empty strings, never Nothing.
        ''' </summary>
        Public Class UserItem
            Private _Name As String = String.Empty
            Private _EMailAddress As String = String.Empty
            Private _WindowsAccountName As String = String.Empty
            Private _CustomUsername As String = String.Empty

            Public ReadOnly Property Name As String
                Get
                    Return Me._Name
                End Get
            End Property

            Public ReadOnly Property EMailAddress As String
                Get
                    Return Me._EMailAddress
                End Get
            End Property

            Public ReadOnly Property WindowsAccountName As String
                Get
                    Return Me._WindowsAccountName
                End Get
            End Property

            Public ReadOnly Property CustomUsername As String
                Get
                    Return Me._CustomUsername
                End Get
            End Property

            ''' <summary>
            ''' Name and e-mail address are always copied. The custom username and Windows account
            ''' name are copied only when the user's flags say they exist; otherwise the properties
            ''' return empty strings.
            ''' </summary>
            Friend Sub New(ByVal pUser As Persistency.Entities.User)
                Me._Name = pUser.Name
                Me._EMailAddress = pUser.EMailAddress
                If (pUser.HasCustomCredentials) Then Me._CustomUsername = pUser.CustomUsername
                If (pUser.HasWindowsAccount) Then Me._WindowsAccountName = pUser.WindowsAccountName
            End Sub
        End Class
#End Region
    End Class
End Namespace
