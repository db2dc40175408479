' Evaluates user expressions by generating VB.NET source, compiling it with VbNetCompiler and
' either running it or only checking its syntax. The public EvaluateExpression collects global and
' local module code and passes it to the private overload. That overload turns the expression's
' portions into code through ConvertExpressionToVbNetCode, fills the resource template and
' compiles against AssemblyNames. Every non-code portion is resolved at once and stored in a list
' that the compiled Evaluate method receives; the code reads each value back by index.
' ValidateSyntax compiles without running, and ThrowAdjustedExpressionCompilerException rewrites
' compile errors against a readable listing of the modules and the expression.
Imports System.Text
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Persistency.Entities

Namespace Compilers

	Friend Class ExpressionCompiler

		''' <summary>
		''' Lazily built list of references passed to every compilation; it stays Nothing until
		''' AssemblyNames is first read.
		''' </summary>
		Private Shared m_AssemblyNames As String() = Nothing
		''' <summary>
		''' Guards the check-and-assign of m_AssemblyNames so concurrent first readers build the
		''' array once.
		''' </summary>
		Private Shared _AssemblyNamesLock As New System.Threading.ReaderWriterLockSlim()

#Region "Properties"

		''' <summary>
		''' Every call after the first returns the same shared array instance, so changing its
		''' elements would affect all later compilations.
		''' </summary>
		Private Shared ReadOnly Property AssemblyNames As String()
			Get
				' A write lock is taken even when the array already exists because the getter may
				' assign the field, which keeps the Nothing check and the assignment atomic; as a
				' result every read is serialized.
				AssemblyNamesLock.EnterWriteLock()

				Try
					' Framework assemblies are named bare, but the JSON library is resolved under
					' the runtime root's Library folder, and the executing assembly is added by
					' location so generated code can reference types from this assembly, such as
					' those named in ProcessDynamicValue casts.
					If m_AssemblyNames Is Nothing Then m_AssemblyNames = {"system.dll", "system.core.dll", "system.drawing.dll", "system.linq.dll", "microsoft.visualbasic.dll", "netstandard.dll", Runtime.RuntimeContext.RootDirectoryPath & "\Library\System.Text.Json.Dll", System.Reflection.Assembly.GetExecutingAssembly().Location}

					Return m_AssemblyNames

				Finally
					' Released in Finally so an exception while building the paths cannot leave
					' the lock held and block every later compilation.
					AssemblyNamesLock.ExitWriteLock()
				End Try
			End Get
		End Property
		Private Shared ReadOnly Property AssemblyNamesLock As System.Threading.ReaderWriterLockSlim
			Get
				Return _AssemblyNamesLock
			End Get
		End Property

#End Region

		''' <summary>
		''' Entry point for runtime evaluation: it builds the module code from the current execution
		''' context and delegates with syntax validation off. pParameters supplies values for
		''' parameter portions, matched by name.
		''' </summary>
		Friend Shared Function EvaluateExpression(pExpression As QuabeTor.Server.Persistency.Entities.Expression, ParamArray pParameters As QuabeTor.Server.Persistency.Entities.Expression.ExpressionParameterValue()) As ExpressionCompilerTypeProvider.ExpressionValue
			Dim lExecutionContext As TaskExecutionContext = Nothing
			Dim lCodeModulesContent As String = String.Empty
			Dim lStringBuilder As StringBuilder

			'Initializes the execution context
			lExecutionContext = TaskExecutionContext.Current

			'Prepares code modules to be included in the compiled sources
			lStringBuilder = New StringBuilder

			If lExecutionContext Is Nothing Then
				'When there is no any execution context running, it happens that there is an action expression value referring to a global variable being
				'evaluated during task execution ("TaskExecutionStatusForm" service). In this case an the only modules to be used/take into account
				'are global ones.
				For Each lGlobalModule As GlobalModule In Runtime.RuntimeContext.Repository.QueryEntities(Of GlobalModule)()
					' A newline follows each module so the next one starts on its own line; global
					' modules always come before local ones.
					lStringBuilder.Append(lGlobalModule.Code)
					lStringBuilder.AppendLine()
				Next
			Else
				'Firstly, adds the code global modules
				For Each lGlobalModule As GlobalModule In lExecutionContext.GlobalModules
					lStringBuilder.Append(lGlobalModule.Code)
					lStringBuilder.AppendLine()
				Next

				'Secondly, if there is at least one, considers the execution context local modules
				For Each lLocalModule As LocalModule In lExecutionContext.LocalModules
					lStringBuilder.Append(lLocalModule.Code)
					lStringBuilder.AppendLine()
				Next
			End If

			lCodeModulesContent = lStringBuilder.ToString()
			lStringBuilder = Nothing

			' False enables the literal shortcut and makes the compiled code actually run.
			Return ExpressionCompiler.EvaluateExpression(pExpression, False, lCodeModulesContent, pParameters)
		End Function
		''' <summary>
		''' Core pipeline: convert portions to code, return early for a literal, fill the template,
		''' compile, throw on errors, return Nothing when only validating, otherwise invoke
		''' ExpressionEvaluator.Evaluate and normalize its result into an ExpressionValue.
		''' </summary>
		Private Shared Function EvaluateExpression(pExpression As QuabeTor.Server.Persistency.Entities.Expression, pPerformSyntaxValidation As Boolean, pModulesCode As String, ParamArray pParameters As QuabeTor.Server.Persistency.Entities.Expression.ExpressionParameterValue()) As ExpressionCompilerTypeProvider.ExpressionValue
			Dim lCompilerResult As VbNetCompilerResult = Nothing
			' The template resource must contain both the @@ExpressionCode@@ and
			' @@CodeModulesContent@@ tokens; StringBuilder.Replace substitutes every occurrence.
			Dim lStringBuilder As StringBuilder = New StringBuilder(My.Resources.BaseResources.Code_Expression_vb)
			Dim lExecutionContext As TaskExecutionContext = TaskExecutionContext.Current
			Dim lExpressionCode As String = String.Empty
			Dim lMethodInfo As System.Reflection.MethodInfo = Nothing
			Dim lEngineInstance As Object = Nothing
			Dim lResultAsObject As Object = Nothing
			Dim lEvaluatedExpresssion As ExpressionCompilerTypeProvider.ExpressionValue = Nothing
			Dim lReturnedLiteralIsValid As Boolean = False
			Dim lReturnedLiteral As Object = Nothing
			' Filled by ConvertExpressionToVbNetCode in portion order; the index written into the
			' code for a value is its position in this list, and the same list instance is later
			' passed to Evaluate.
			Dim lDynamicValues As List(Of Object) = New List(Of Object)

			' The conversion returns a String typed as Object, and that string is then used in
			' concatenation and Replace.
			lExpressionCode = ConvertExpressionToVbNetCode(pExpression, lDynamicValues, pParameters)

			'When syntax is not being validated, checks if the expression is returning a literal. If it's case it is computed only once in order to avoid creating a new class
			'instance for each literal occurence
			If Not pPerformSyntaxValidation Then
				' "Return " is prefixed so the helper sees a complete statement; when it reports a
				' literal, nothing is compiled and any collected dynamic values are ignored.
				VbNetCompiler.GetReturnedLiteral("Return " & lExpressionCode, lReturnedLiteralIsValid, lReturnedLiteral)

				If lReturnedLiteralIsValid Then Return New ExpressionCompilerTypeProvider.ExpressionValue(lReturnedLiteral)
			End If

			' The expression is substituted first, so a module token inside expression code would
			' also be replaced by the next call, while module code, inserted last, is never
			' rescanned.
			lStringBuilder.Replace("@@ExpressionCode@@", lExpressionCode)
			lStringBuilder.Replace("@@CodeModulesContent@@", pModulesCode)

			'Creates a new VB compiler
			Dim lIVbNetCompiler As VbNetCompiler = New VbNetCompiler()

			'Compiles the code
			lCompilerResult = lIVbNetCompiler.Compile(lStringBuilder.ToString(), ExpressionCompiler.AssemblyNames)

			' The exception carries the full generated source with the compiler's line numbers,
			' which ThrowAdjustedExpressionCompilerException later maps back onto a readable
			' listing.
			If lCompilerResult.HasErrors Then Throw New ExpressionCompilerException(lStringBuilder.ToString(), lCompilerResult.Errors.ToArray(), lCompilerResult.ErrorLineNumbers.ToArray())

			'When only syntax is being validated, the compiled code is not run
			If pPerformSyntaxValidation Then Return Nothing

			'Retrieves the reference to the method info representing the method to evaluate the expression
			Dim lType As Type = lCompilerResult.Assembly.GetType("ExpressionEvaluator")
			' The compiled template must define a type whose full name is exactly
			' ExpressionEvaluator, with a public Evaluate method that accepts the dynamic value
			' list.
			lMethodInfo = lType.GetMethod("Evaluate")

			'Creates a new instance of the compiled type to evaluate the expression
			lEngineInstance = Activator.CreateInstance(lType)

			Try
				' The List itself is the single argument, so the generated code reads
				' pDynamicValues(i) straight from it.
				lResultAsObject = lMethodInfo.Invoke(lEngineInstance, {lDynamicValues})

			Catch lException As System.Threading.ThreadAbortException
				' Listed before the general handler so a thread abort propagates unchanged rather
				' than being unwrapped.
				Throw

			Catch lException As Exception
				' MethodInfo.Invoke wraps exceptions thrown by the invoked code in a
				' TargetInvocationException, so the inner exception is thrown instead, letting
				' callers see the expression's own error.
				Throw lException.InnerException
			End Try

			'Makes the result being an expression value
			If lResultAsObject Is Nothing Then
				' A Nothing result becomes an empty ExpressionValue, so evaluation (unlike syntax
				' validation) returns an object rather than Nothing.
				lEvaluatedExpresssion = New ExpressionCompilerTypeProvider.ExpressionValue()

			ElseIf TypeOf (lResultAsObject) Is ExpressionCompilerTypeProvider.ExpressionValue Then
				' An ExpressionValue result is returned as it is, not wrapped again.
				lEvaluatedExpresssion = CType(lResultAsObject, ExpressionCompilerTypeProvider.ExpressionValue)

			ElseIf TypeOf (lResultAsObject) Is System.Collections.IEnumerable AndAlso Not TypeOf (lResultAsObject) Is String Then
				Dim lExpressionValues As ExpressionCompilerTypeProvider.ExpressionValue = New ExpressionCompilerTypeProvider.ExpressionValue

				For Each lExpressionValue As Object In CType(lResultAsObject, System.Collections.IEnumerable)
					' Elements are added one by one, so an array {1, 2} gives a two-element
					' ExpressionValue rather than one element holding the array.
					lExpressionValues.Add(lExpressionValue)
				Next

				lEvaluatedExpresssion = lExpressionValues

			Else
				'Creates an expression value to hold the evaluated expression
				lEvaluatedExpresssion = New ExpressionCompilerTypeProvider.ExpressionValue(lResultAsObject)

			End If

			Return lEvaluatedExpresssion
		End Function

		''' <summary>
		''' Compiles the expression without an execution context against all repository global
		''' modules, with custom global modules overriding by Id, plus only the custom local
		''' modules. It throws an ExpressionCompilerException with remapped line numbers when
		''' compilation fails.
		''' </summary>
		Friend Shared Sub ValidateSyntax(pExpression As QuabeTor.Server.Persistency.Entities.Expression, pCustomLocalModules As IEnumerable(Of QuabeTor.Server.Persistency.Entities.LocalModule), pCustomGlobalModules As IEnumerable(Of QuabeTor.Server.Persistency.Entities.GlobalModule))
			Dim lExpression As QuabeTor.Server.Persistency.Entities.Expression = Nothing
			Dim lVbNetExpressionPortions As List(Of QuabeTor.Server.Persistency.Entities.ExpressionPortion) = New List(Of QuabeTor.Server.Persistency.Entities.ExpressionPortion)
			Dim lLocalModules As List(Of QuabeTor.Server.Persistency.Entities.LocalModule) = New List(Of QuabeTor.Server.Persistency.Entities.LocalModule)
			Dim lGlobalModules As List(Of QuabeTor.Server.Persistency.Entities.GlobalModule) = New List(Of QuabeTor.Server.Persistency.Entities.GlobalModule)
			Dim lExecutionContext As TaskExecutionContext
			Dim lCodeModulesContent As String = String.Empty
			Dim lGlobalModules_Index As Dictionary(Of Guid, QuabeTor.Server.Persistency.Entities.GlobalModule) = New Dictionary(Of Guid, QuabeTor.Server.Persistency.Entities.GlobalModule)
			Dim lStringBuilder As StringBuilder

			' Nothing adds no local modules; repository local modules are never loaded here.
			If pCustomLocalModules IsNot Nothing Then lLocalModules.AddRange(pCustomLocalModules)

			'Compiles a global modules list
			For Each lGlobalModule As QuabeTor.Server.Persistency.Entities.GlobalModule In Runtime.RuntimeContext.Repository.QueryEntities(Of QuabeTor.Server.Persistency.Entities.GlobalModule)()
				lGlobalModules.Add(lGlobalModule)
				' Dictionary.Add throws an ArgumentException if the repository yields two global
				' modules with the same Id.
				lGlobalModules_Index.Add(lGlobalModule.Id, lGlobalModule)
			Next

			'Checks if there are any custom global module and substitute the corresponding modules using the current values
			If pCustomGlobalModules IsNot Nothing Then
				For Each lGlobalModule As QuabeTor.Server.Persistency.Entities.GlobalModule In pCustomGlobalModules
					If lGlobalModules_Index.ContainsKey(lGlobalModule.Id) Then
						' A known Id overwrites Code on the queried entity object in place,
						' keeping the repository module's name and position in the compile order.
						lGlobalModules_Index(lGlobalModule.Id).Code = lGlobalModule.Code
					Else
						' Unknown Ids are appended at the end but not indexed, so a later custom
						' module with the same new Id is appended again rather than replacing it.
						lGlobalModules.Add(lGlobalModule)
					End If
				Next
			End If

			'Prepares code modules to be included in the compiled sources
			lStringBuilder = New StringBuilder

			'Firstly, adds the code global modules
			For Each lGlobalModule As QuabeTor.Server.Persistency.Entities.GlobalModule In lGlobalModules
				' Three blank lines go only between modules, never before the first one.
				If lStringBuilder.Length <> 0 Then
					lStringBuilder.AppendLine()
					lStringBuilder.AppendLine()
					lStringBuilder.AppendLine()
				End If

				' "'" plus 15 asterisks matches the 16 characters of "'GLOBAL MODULE: ", so for a
				' module named Utils both the 21-character header line and the banner line are 21
				' characters long.
				lStringBuilder.AppendLine("'***************" & New String("*"c, lGlobalModule.Name.Length))
				lStringBuilder.AppendLine("'GLOBAL MODULE: " & lGlobalModule.Name)
				lStringBuilder.AppendLine("'***************" & New String("*"c, lGlobalModule.Name.Length))
				lStringBuilder.AppendLine()
				' Append rather than AppendLine leaves module code without a trailing newline; the
				' separator of the next module supplies it.
				lStringBuilder.Append(lGlobalModule.Code)
			Next

			'Secondly, adds the report custom local modules
			For Each lLocalModule As QuabeTor.Server.Persistency.Entities.LocalModule In lLocalModules
				If lStringBuilder.Length <> 0 Then
					lStringBuilder.AppendLine()
					lStringBuilder.AppendLine()
					lStringBuilder.AppendLine()
				End If

				' Fourteen asterisks plus "'" match the 15 characters of "'LOCAL MODULE: ", so the
				' banner lines have the header's length.
				lStringBuilder.AppendLine("'**************" & New String("*"c, lLocalModule.Name.Length))
				lStringBuilder.AppendLine("'LOCAL MODULE: " & lLocalModule.Name)
				lStringBuilder.AppendLine("'**************" & New String("*"c, lLocalModule.Name.Length))
				lStringBuilder.AppendLine()
				lStringBuilder.Append(lLocalModule.Code)
			Next

			lCodeModulesContent = lStringBuilder.ToString()
			lStringBuilder = Nothing

			lExpression = pExpression

			' A Nothing expression is replaced by the code Nothing so the modules are still
			' compiled and checked; pExpression itself stays Nothing for the error adjustment.
			If lExpression Is Nothing Then lExpression = QuabeTor.Server.Persistency.Entities.Expression.FromCode("Nothing")

			'Compiles a new expression including as much as possible vb.net code portions, in order to test more errors simultaneously
			For Each lExpressionPortion As QuabeTor.Server.Persistency.Entities.ExpressionPortion In lExpression.Portions
				If TypeOf (lExpressionPortion) Is QuabeTor.Server.Persistency.Entities.VbNetCodeExpressionPortion Then
					lVbNetExpressionPortions.Add(lExpressionPortion)

				Else
					' Each non-code portion becomes a placeholder typed Object, so no execution
					' context, data source or parameter value is needed and the surrounding code
					' can still be type-checked.
					lVbNetExpressionPortions.Add(New QuabeTor.Server.Persistency.Entities.VbNetCodeExpressionPortion("DirectCast(New ExpressionValue(), Object)"))
				End If
			Next

			lExpression = QuabeTor.Server.Persistency.Entities.Expression.FromPortions(lVbNetExpressionPortions.ToArray())

			Try
				' True skips the literal shortcut, so even a literal expression is compiled with
				' the modules. No parameters are passed, which works because only code portions
				' remain and ConvertExpressionToVbNetCode never looks up parameters for them.
				ExpressionCompiler.EvaluateExpression(lExpression, True, lCodeModulesContent)

			Catch lException As ExpressionCompilerException
				' Only compiler errors are rewritten; any other exception is rethrown unchanged.
				ThrowAdjustedExpressionCompilerException(lException, pExpression)

			Catch lException As Exception
				Throw

			End Try
		End Sub

		''' <summary>
		''' Rebuilds a readable listing from the generated source and remaps each compiler error
		''' line onto it. Lines between '[[include]] and '[[exclude]] markers are copied; markers
		''' and excluded lines are dropped, and each dropped line lowers the offset by one. At
		''' '[[expression]] the original expression code and a six-line header are inserted and the
		''' walk stops. It always ends by throwing.
		''' </summary>
		Private Shared Sub ThrowAdjustedExpressionCompilerException(pException As ExpressionCompilerException, pExpression As QuabeTor.Server.Persistency.Entities.Expression)
			Dim lMainCode As Integer = Integer.MinValue
			Dim lCodeLines As List(Of String) = New List(Of String)
			Dim lCodeModuleDefinitionFound As Boolean = False
			Dim lIndentingSpaceCound As Integer = Integer.MinValue
			Dim lCode As String = String.Empty
			Dim lErrorMessageLineNumbers As List(Of Integer) = New List(Of Integer)
			Dim lErrorMessageLineNumberMap As Dictionary(Of Integer, Integer) = New Dictionary(Of Integer, Integer)

			lIndentingSpaceCound = 0

			lCodeModuleDefinitionFound = False

			lMainCode = 0

			' CRLF is normalized to LF before splitting so the 1-based line count matches the
			' compiler's numbering whatever newline style the source uses.
			For Each lLine As String In pException.Code.Replace(System.Environment.NewLine, vbLf).Split(vbLf)
				lMainCode += 1

				' Marker matching ignores case and surrounding whitespace.
				If lLine.ToLower().Trim() = "'[[include]]" Then
					lCodeModuleDefinitionFound = True

					lIndentingSpaceCound -= 1

				ElseIf lLine.ToLower().Trim() = "'[[exclude]]" Then
					lCodeModuleDefinitionFound = False

					lIndentingSpaceCound -= 1

				ElseIf lLine.ToLower().Trim() = "'[[expression]]" Then
					'The whole expression code has to be added at this line
					If pExpression Is Nothing Then
						' With no expression there is nothing to list after this marker, so the
						' walk ends and later source lines get no mapping.
						Exit For

					Else
						lCodeLines.Add(String.Empty)
						lCodeLines.Add(String.Empty)
						lCodeLines.Add("'**********")
						lCodeLines.Add("'EXPRESSION")
						lCodeLines.Add("'**********")
						lCodeLines.Add(String.Empty)

						' The user's own code from ToCode is listed, not the generated code with
						' its placeholders; each line is paired with the next source line, one to
						' one.
						For Each lEpressionCodeLine As String In pExpression.ToCode().Replace(System.Environment.NewLine, vbLf).Split(vbLf)
							lMainCode += 1

							lCodeLines.Add(lEpressionCodeLine)

							lErrorMessageLineNumberMap.Add(lMainCode, lMainCode + lIndentingSpaceCound + 5)
						Next

						Exit For
					End If

				Else
					If lCodeModuleDefinitionFound Then
						lCodeLines.Add(lLine)

						lErrorMessageLineNumberMap.Add(lMainCode, lMainCode + lIndentingSpaceCound)

					Else
						' Lines outside an include block are dropped, and the offset shrinks so
						' later mapped lines shift up by one.
						lIndentingSpaceCound -= 1

					End If

				End If
			Next

			' The listing is joined with the platform newline, so its line numbers are the mapped
			' numbers.
			lCode = String.Join(System.Environment.NewLine, lCodeLines)

			For Each lErrorMessageLineNumber As Integer In pException.ErrorMessageLineNumbers
				' Only lines that were copied into the listing have a map entry; an error line
				' outside them leaves the original exception to be thrown unadjusted.
				If Not lErrorMessageLineNumberMap.ContainsKey(lErrorMessageLineNumber) Then Throw pException

				lErrorMessageLineNumbers.Add(lErrorMessageLineNumberMap(lErrorMessageLineNumber))
			Next

			' Messages are kept as they are, and the remapped numbers stay in the same order as
			' the original ones.
			Throw New ExpressionCompilerException(lCode, pException.ErrorMessages, lErrorMessageLineNumbers.ToArray())
		End Sub
		''' <summary>
		''' Builds the expression's code by concatenating one fragment per portion in order. Code
		''' portions are copied verbatim; every other portion is resolved now and stored through
		''' ProcessDynamicValue, which emits an indexed read of pDynamicValues. Select Case compares
		''' exact runtime types, so a portion whose type is not exactly one of these adds nothing.
		''' </summary>
		Private Shared Function ConvertExpressionToVbNetCode(pExpression As QuabeTor.Server.Persistency.Entities.Expression, pDynamicValues As List(Of Object), ParamArray pParameters As QuabeTor.Server.Persistency.Entities.Expression.ExpressionParameterValue()) As Object
			Dim lStringBuilder As StringBuilder = New StringBuilder()
			Dim lVbNetCode As String = String.Empty
			' It may be Nothing on the public path without a context; only parameter, global
			' variable and code portions convert without using it.
			Dim lExecutionContext As TaskExecutionContext = QuabeTor.Server.Execution.TaskExecutionContext.Current
			Dim lExpressionParameterValue As QuabeTor.Server.Persistency.Entities.Expression.ExpressionParameterValue = Nothing

			'Gets VB.Net code for each portion
			For Each lExpressionPortion As QuabeTor.Server.Persistency.Entities.ExpressionPortion In pExpression.Portions
				Select Case lExpressionPortion.GetType()
					Case GetType(QuabeTor.Server.Persistency.Entities.ExpressionParameterExpressionPortion)
						Dim lExpressionParameter As QuabeTor.Server.Persistency.Entities.ExpressionParameterExpressionPortion = CType(lExpressionPortion, QuabeTor.Server.Persistency.Entities.ExpressionParameterExpressionPortion)

						lExpressionParameterValue = Nothing

						' The first parameter whose name matches wins; an omitted ParamArray gives
						' an empty array, so every parameter portion then throws.
						For Each lExpressionParameterValue_Aux As QuabeTor.Server.Persistency.Entities.Expression.ExpressionParameterValue In pParameters
							If lExpressionParameterValue_Aux.Name = lExpressionParameter.Name Then
								lExpressionParameterValue = lExpressionParameterValue_Aux
								Exit For
							End If
						Next

						If lExpressionParameterValue Is Nothing Then Throw New Exception("An expression parameter '" & lExpressionParameter.Name & "' does not exist.")

						' The parameter value is stored raw, not wrapped in an ExpressionValue, so
						' the emitted cast uses the value's own runtime type.
						lStringBuilder.Append(ProcessDynamicValue(lExpressionParameterValue.Value, pDynamicValues))

					Case GetType(QuabeTor.Server.Persistency.Entities.GlobalVariableExpressionPortion)
						Dim lGlobalVariableExpressionPortion As QuabeTor.Server.Persistency.Entities.GlobalVariableExpressionPortion = CType(lExpressionPortion, QuabeTor.Server.Persistency.Entities.GlobalVariableExpressionPortion)

						' The global variable is evaluated again each time it appears, and its
						' evaluated items are wrapped as one ExpressionValue.
						lStringBuilder.Append(ProcessDynamicValue(New ExpressionCompilerTypeProvider.ExpressionValue(lGlobalVariableExpressionPortion.GlobalVariable.Value.Evaluate().ToArray()), pDynamicValues))

					Case GetType(QuabeTor.Server.Persistency.Entities.ReportDocumentTitleExpressionPortion)
						Dim lDocumentTitleExpressionPortion As QuabeTor.Server.Persistency.Entities.ReportDocumentTitleExpressionPortion = CType(lExpressionPortion, QuabeTor.Server.Persistency.Entities.ReportDocumentTitleExpressionPortion)

						lStringBuilder.Append(ProcessDynamicValue(New ExpressionCompilerTypeProvider.ExpressionValue(lExecutionContext.GetReportDocument(lDocumentTitleExpressionPortion.ReportDocumentName).Title), pDynamicValues))

					Case GetType(QuabeTor.Server.Persistency.Entities.ReportDocumentHtmlBodyExpressionPortion)
						Dim lDocumentHtmlBodyExpressionPortion As QuabeTor.Server.Persistency.Entities.ReportDocumentHtmlBodyExpressionPortion = CType(lExpressionPortion, QuabeTor.Server.Persistency.Entities.ReportDocumentHtmlBodyExpressionPortion)
						Dim lReportDocument As QuabeTor.Server.Persistency.Entities.ReportDocument = lExecutionContext.GetReportDocument(lDocumentHtmlBodyExpressionPortion.ReportDocumentName)

						' Only HTML report documents have a body to extract; any other file type
						' throws with the document name.
						If lReportDocument.FileType <> QuabeTor.Server.Io.FileType.HtmlDocument Then
							Throw New Exception("Cannot evaluate the HTML body of report document '" & CType(lExpressionPortion, QuabeTor.Server.Persistency.Entities.ReportDocumentHtmlBodyExpressionPortion).ReportDocumentName & "' because it does not have file type '" & QuabeTor.Server.Io.FileType.HtmlDocument.ToString() & "'.")
						Else
							' The HtmlDocument is disposed as soon as its body code has been read,
							' since the read body string is kept.
							Using lHtmlFile As QuabeTor.Server.Io.HtmlDocument = New QuabeTor.Server.Io.HtmlDocument(lReportDocument.Content)
								lStringBuilder.Append(ProcessDynamicValue(New ExpressionCompilerTypeProvider.ExpressionValue(lHtmlFile.GetBodyCode()), pDynamicValues))
							End Using
						End If

					Case GetType(QuabeTor.Server.Persistency.Entities.CycleValueExpressionPortion)
						Dim lCycleValueExpressionPortion As QuabeTor.Server.Persistency.Entities.CycleValueExpressionPortion = CType(lExpressionPortion, QuabeTor.Server.Persistency.Entities.CycleValueExpressionPortion)

						lStringBuilder.Append(ProcessDynamicValue(New ExpressionCompilerTypeProvider.ExpressionValue(lExecutionContext.GetCycleValue(lCycleValueExpressionPortion.ValueName)), pDynamicValues))

					Case GetType(QuabeTor.Server.Persistency.Entities.RepeatedValueExpressionPortion)
						Dim lRepeatedValueExpressionPortion As QuabeTor.Server.Persistency.Entities.RepeatedValueExpressionPortion = CType(lExpressionPortion, QuabeTor.Server.Persistency.Entities.RepeatedValueExpressionPortion)

						lStringBuilder.Append(ProcessDynamicValue(New ExpressionCompilerTypeProvider.ExpressionValue(lExecutionContext.GetRepeatedValue(lRepeatedValueExpressionPortion.ValueName)), pDynamicValues))

					Case GetType(QuabeTor.Server.Persistency.Entities.LocalVariableExpressionPortion)
						Dim lLocalVariableExpressionPortion As QuabeTor.Server.Persistency.Entities.LocalVariableExpressionPortion = CType(lExpressionPortion, QuabeTor.Server.Persistency.Entities.LocalVariableExpressionPortion)

						lStringBuilder.Append(ProcessDynamicValue(New ExpressionCompilerTypeProvider.ExpressionValue(lExecutionContext.GetLocalVariable(lLocalVariableExpressionPortion.LocalVariableName)), pDynamicValues))

					Case GetType(QuabeTor.Server.Persistency.Entities.ReportParameterExpressionPortion)
						Dim lParameterExpressionPortion As QuabeTor.Server.Persistency.Entities.ReportParameterExpressionPortion = CType(lExpressionPortion, QuabeTor.Server.Persistency.Entities.ReportParameterExpressionPortion)

						lStringBuilder.Append(ProcessDynamicValue(New ExpressionCompilerTypeProvider.ExpressionValue(lExecutionContext.GetReportParameterValue(lParameterExpressionPortion.ParameterName).ToArray()), pDynamicValues))

					Case GetType(QuabeTor.Server.Persistency.Entities.TaskParameterExpressionPortion)
						Dim lParameterExpressionPortion As QuabeTor.Server.Persistency.Entities.TaskParameterExpressionPortion = CType(lExpressionPortion, QuabeTor.Server.Persistency.Entities.TaskParameterExpressionPortion)

						lStringBuilder.Append(ProcessDynamicValue(New ExpressionCompilerTypeProvider.ExpressionValue(lExecutionContext.GetTaskParameterValue(lParameterExpressionPortion.ParameterName).ToArray()), pDynamicValues))

					Case GetType(QuabeTor.Server.Persistency.Entities.DatasourceFieldExpressionPortion)
						Dim lFieldExpressionPortion As QuabeTor.Server.Persistency.Entities.DatasourceFieldExpressionPortion = CType(lExpressionPortion, QuabeTor.Server.Persistency.Entities.DatasourceFieldExpressionPortion)

						' Field values are fetched with the Applicable selector, and the resulting
						' collection becomes one ExpressionValue.
						lStringBuilder.Append(ProcessDynamicValue(New ExpressionCompilerTypeProvider.ExpressionValue(lExecutionContext.GetDatasourceConnector(lFieldExpressionPortion.DatasourceField.Datasource).GetFieldValues(lFieldExpressionPortion.DatasourceField.FieldName, Connectors.DatasourceFieldValueSelector.Applicable).ToArray()), pDynamicValues))

					Case GetType(QuabeTor.Server.Persistency.Entities.DatasourceVariableExpressionPortion)
						Dim lVariableExpressionPortion As QuabeTor.Server.Persistency.Entities.DatasourceVariableExpressionPortion = CType(lExpressionPortion, QuabeTor.Server.Persistency.Entities.DatasourceVariableExpressionPortion)

						lStringBuilder.Append(ProcessDynamicValue(New ExpressionCompilerTypeProvider.ExpressionValue(lExecutionContext.GetDatasourceConnector(lVariableExpressionPortion.Datasource).GetVariableValue(lVariableExpressionPortion.VariableName)), pDynamicValues))

					Case GetType(QuabeTor.Server.Persistency.Entities.DatasourceObjectVisitorUrlExpressionPortion)
						Dim lObjectVisitorUrlExpressionPortion As QuabeTor.Server.Persistency.Entities.DatasourceObjectVisitorUrlExpressionPortion = CType(lExpressionPortion, QuabeTor.Server.Persistency.Entities.DatasourceObjectVisitorUrlExpressionPortion)

						lStringBuilder.Append(ProcessDynamicValue(New ExpressionCompilerTypeProvider.ExpressionValue(lExecutionContext.GetDatasourceConnector(lObjectVisitorUrlExpressionPortion.DatasourceObject.Datasource).GetVisitorUrl(lObjectVisitorUrlExpressionPortion.DatasourceObject.ObjectId, True)), pDynamicValues))

					Case GetType(QuabeTor.Server.Persistency.Entities.DatasourceExpressionResultExpressionPortion)
						Dim lExpressionResultUrlExpressionPortion As QuabeTor.Server.Persistency.Entities.DatasourceExpressionResultExpressionPortion = CType(lExpressionPortion, QuabeTor.Server.Persistency.Entities.DatasourceExpressionResultExpressionPortion)

						lStringBuilder.Append(ProcessDynamicValue(New ExpressionCompilerTypeProvider.ExpressionValue(lExecutionContext.GetDatasourceConnector(lExpressionResultUrlExpressionPortion.Datasource).EvaluateExpression(lExpressionResultUrlExpressionPortion.Code)), pDynamicValues))

					Case GetType(QuabeTor.Server.Persistency.Entities.DatasourceObjectTitleExpressionPortion)
						Dim lDataobjectTitleExpressionPortion As QuabeTor.Server.Persistency.Entities.DatasourceObjectTitleExpressionPortion = CType(lExpressionPortion, QuabeTor.Server.Persistency.Entities.DatasourceObjectTitleExpressionPortion)

						lStringBuilder.Append(ProcessDynamicValue(New ExpressionCompilerTypeProvider.ExpressionValue(lExecutionContext.GetDatasourceConnector(lDataobjectTitleExpressionPortion.DatasourceObject.Datasource).GetObjectTitle(lDataobjectTitleExpressionPortion.DatasourceObject.ObjectId)), pDynamicValues))

					Case GetType(QuabeTor.Server.Persistency.Entities.VbNetCodeExpressionPortion)
						Dim lCodeExpressionPortion As QuabeTor.Server.Persistency.Entities.VbNetCodeExpressionPortion = CType(lExpressionPortion, QuabeTor.Server.Persistency.Entities.VbNetCodeExpressionPortion)

						' Fragments are joined with no separator, so code "1 + " followed by
						' parameter 5 gives "1 + DirectCast(pDynamicValues(0), System.Int32)".
						lStringBuilder.Append(lCodeExpressionPortion.Code)
				End Select
			Next

			Return lStringBuilder.ToString()
		End Function

		''' <summary>
		''' Appends the value and returns code that reads it back at index Count - 1, so the first
		''' value gets index 0. For a non-null value the cast names its runtime type, with
		''' nested-type "+" turned into "." and "[]" into "()", so a String array becomes
		''' System.String(). Nothing gets a bare, Object-typed read.
		''' </summary>
		Private Shared Function ProcessDynamicValue(pValue As Object, pDynamicValues As List(Of Object)) As Object
			pDynamicValues.Add(pValue)

			If pValue Is Nothing Then
				Return "pDynamicValues(" & (pDynamicValues.Count - 1).ToString() & ")"
			Else
				Return "DirectCast(pDynamicValues(" & (pDynamicValues.Count - 1).ToString() & "), " & pValue.GetType().FullName.Replace("+", ".").Replace("[]", "()") & ")"
			End If
		End Function

	End Class

	''' <summary>
	''' Holds a VbNetCompilerResult and exposes whether it has errors.
	''' </summary>
	Friend Class ExpressionCompilerResult

#Region "Attributes"

		Private _CompilerResult As VbNetCompilerResult = Nothing

#End Region

#Region "Properties"

		''' <summary>
		''' Forwards to the wrapped result, so it depends on the constructor having received a
		''' non-null result.
		''' </summary>
		Friend ReadOnly Property HasErrors As Boolean
			Get
				Return Me.CompilerResult.HasErrors
			End Get
		End Property
		Friend ReadOnly Property CompilerResult As VbNetCompilerResult
			Get
				Return _CompilerResult
			End Get
		End Property

#End Region

#Region "Constructors"

		Friend Sub New(pCompilerResult As VbNetCompilerResult)
			Me._CompilerResult = pCompilerResult
		End Sub

#End Region

	End Class

End Namespace
