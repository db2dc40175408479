' Holds an expression as an ordered list of portions, where bracketed references inside code text
' become typed portions and all other text stays literal code. Parsing splits code into bracketed
' and plain components, joins dot-chained references, maps known reference shapes to portion
' types, and resolves datasource and global variable names against stored entities. ToCode joins
' the portions back into text, and validation reparses that text to report datasource names that
' no longer resolve. Evaluation passes the whole entity to the expression compiler, then converts
' or unwraps the returned value.
Option Explicit On
Option Infer Off
Option Strict On

Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Xml.Serialization
Imports QuabeTor.Server.Compilers
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Persistency.Validation

Namespace Persistency.Entities

	<Model.Entity(True, False)> _
	Friend Class Expression
		Inherits ComponentEntity

		''' <summary>
		''' Order matters: ToCode concatenates portions in this order, so it fixes the rendered
		''' code.
		''' </summary>
		<ChildEntityListAttribute()> _
		Friend ReadOnly Property Portions As EntityList(Of ExpressionPortion) = New EntityList(Of ExpressionPortion)()

		''' <summary>
		''' Validation is a round trip: the portions are rendered with ToCode and reparsed, and each
		''' datasource name the parser could not resolve yields one message owned by this entity;
		''' the reparsed expression is discarded.
		''' </summary>
		Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)
			MyBase.CollectValidationMessages(pResult)
			Dim lResult As ExpressionParserResult = Expression.Parse(ToCode())
			For Each lValidationMessage As Localization.LocalizableString In lResult.ValidationMessageStrings
				pResult.AddValidationMessage(New EntityValidationMessage(Me, lValidationMessage))
			Next
			lResult = Nothing
		End Sub

		Private Shared Function CreateReferencesNonExistingValidationMessageString(pDatasourceName As String) As Localization.LocalizableString
			Return New Localization.LocalizableString("[@Core.Entity.Expression.ValidationMessage.ReferencedDatasourceDoesNotExist@]", New Localization.LocalizableString() {pDatasourceName})
		End Function

		''' <summary>
		''' Empty means every portion is plain code holding only whitespace; any reference portion
		''' makes it non-empty, and an expression with no portions is empty.
		''' </summary>
		Friend Function IsEmpty() As Boolean
			For Each lPortion As ExpressionPortion In Portions
				If Not (TypeOf lPortion Is VbNetCodeExpressionPortion AndAlso DirectCast(lPortion, VbNetCodeExpressionPortion).Code.Trim() = String.Empty) Then
					Return False
				End If
			Next
			Return True
		End Function

		Friend Function Evaluate(ParamArray pParameters As ExpressionParameterValue()) As ExpressionCompilerTypeProvider.ExpressionValue
			Return ExpressionCompiler.EvaluateExpression(Me, pParameters)
		End Function

		''' <summary>
		''' Each element of the evaluated value is converted separately with Convert.ChangeType,
		''' giving one list entry per element; an element that cannot become T raises the conversion
		''' exception.
		''' </summary>
		Friend Function Evaluate(Of T)(ParamArray pParameters As ExpressionParameterValue()) As List(Of T)
			Dim lList As List(Of T) = New List(Of T)()
			For Each lElement As Object In Evaluate(pParameters)
				lList.Add(CType(Convert.ChangeType(lElement, GetType(T)), T))
			Next
			Return lList
		End Function

		Friend Function EvaluateScalar(ParamArray pParameters As ExpressionParameterValue()) As Object
			Return Evaluate(pParameters).GetScalar()
		End Function

		Friend Function EvaluateScalar(Of T)(ParamArray pParameters As ExpressionParameterValue()) As T
			Return Evaluate(pParameters).GetScalarAs(Of T)()
		End Function

		''' <summary>
		''' Any failure in evaluation or conversion is rethrown with the given message, keeping the
		''' original as inner exception.
		''' </summary>
		Friend Function EvaluateScalar(Of T)(pExceptionMessage As String, ParamArray pParameters As ExpressionParameterValue()) As T
			Try
				Return EvaluateScalar(Of T)(pParameters)
			Catch e As Exception
				Throw New Exception(pExceptionMessage, e)
			End Try
		End Function

		''' <summary>
		''' Three passes: split code into bracketed and plain components, group dot-chained
		''' bracketed components, then map each group to a typed portion or keep it as code. For
		''' example "[Datasource].[Orders].[Field].[Amount] * 2" gives components "[Datasource]",
		''' ".", "[Orders]", ".", "[Field]", ".", "[Amount]", " * 2", grouped as one four-part
		''' reference plus " * 2", which become a datasource field portion and a code portion when a
		''' datasource named Orders exists.
		''' </summary>
		Private Shared Function Parse(pCode As String) As ExpressionParserResult
			Dim lComponents As List(Of String) = New List(Of String)()
			Dim lPortions As List(Of List(Of String)) = New List(Of List(Of String))()
			Dim lIsString As Boolean = False
			Dim lBracketCount As Integer = Integer.MinValue
			Dim lExpressionPortions As List(Of ExpressionPortion) = New List(Of ExpressionPortion)()
			Dim lIsReference As Boolean = False
			Dim lDatasource As Datasource = Nothing
			Dim lExpression As Expression = Nothing
			Dim lValidationMessageStrings As List(Of Localization.LocalizableString) = New List(Of Localization.LocalizableString)()
			Dim lUnresolvedDatasources As List(Of String) = New List(Of String)()

			lBracketCount = 0

			' Quotes toggle string mode only outside brackets, so brackets inside string literals
			' stay plain text; a doubled quote toggles twice and leaves the mode unchanged.
			For Each lChar As Char In pCode
				If lBracketCount = 0 AndAlso lChar = """"c Then
					lIsString = Not lIsString
				End If

				If Not lIsString Then
					' Only the outermost bracket opens a component; nested brackets stay inside
					' its text, and the matching outermost close bracket ends it and opens an
					' empty component for following text.
					If lChar = "["c Then
						lBracketCount += 1
						If lBracketCount = 1 Then
							lComponents.Add(lChar)
							Continue For
						End If
					End If
					If lChar = "]"c Then
						lBracketCount -= 1
						If lBracketCount = 0 Then
							lComponents(lComponents.Count - 1) = lComponents.Last + lChar
							lComponents.Add(String.Empty)
							Continue For
						End If
					End If
				End If

				' Text before any bracket needs a component to append to.
				If lComponents.Count = 0 Then lComponents.Add(String.Empty)
				lComponents(lComponents.Count - 1) = lComponents.Last + lChar
			Next
			' List.Remove deletes one occurrence and returns True while it finds one, so the empty
			' loop repeats until no empty component remains, including the one left after a final
			' closing bracket.
			Do
			Loop While lComponents.Remove(String.Empty)

			For i As Integer = 0 To lComponents.Count - 1
				lPortions.Add(New List(Of String)())
				lPortions.Last.Add(lComponents(i))
				' When bracket, dot, bracket completes, the new group and the dot group are
				' dropped and the bracket joins the group before them, so "[A].[B].[C]" collapses
				' into one group of three.
				If i >= 2 AndAlso lComponents(i - 2).StartsWith("[") AndAlso lComponents(i - 2).EndsWith("]") AndAlso lComponents(i - 1) = "." AndAlso lComponents(i).StartsWith("[") AndAlso lComponents(i).EndsWith("]") Then
					lPortions.RemoveAt(lPortions.Count - 1)
					lPortions.RemoveAt(lPortions.Count - 1)
					lPortions.Last.Add(lComponents(i))
				End If
			Next

			For Each lPortion As List(Of String) In lPortions
				' Reassigned per component, so the group's last component decides whether it
				' counts as a reference.
				lIsReference = False
				For Each lComponent As String In lPortion
					If lComponent.StartsWith("[") AndAlso lComponent.EndsWith("]") Then
						lIsReference = True
					Else
						lIsReference = False
					End If
				Next
				If lIsReference Then
					' A lone bracketed name becomes an expression parameter; other shapes match on
					' group length and fixed keywords, taking the name from the last or middle
					' element.
					If lPortion.Count = 1 Then
						lExpressionPortions.Add(New ExpressionParameterExpressionPortion(StripComponent(lPortion.First())))
						Continue For
					ElseIf lPortion.Count = 2 AndAlso lPortion.First() = "[CycleValue]" Then
						lExpressionPortions.Add(New CycleValueExpressionPortion(StripComponent(lPortion.Last())))
						Continue For
					ElseIf lPortion.Count = 2 AndAlso lPortion.First() = "[RepeatedValue]" Then
						lExpressionPortions.Add(New RepeatedValueExpressionPortion(StripComponent(lPortion.Last())))
						Continue For
					ElseIf lPortion.Count = 2 AndAlso lPortion.First() = "[GlobalVariable]" Then
						lExpressionPortions.Add(New GlobalVariableExpressionPortion(GetGlobalVariable(lPortion.Last())))
						Continue For
					ElseIf lPortion.Count = 2 AndAlso lPortion.First() = "[LocalVariable]" Then
						lExpressionPortions.Add(New LocalVariableExpressionPortion(StripComponent(lPortion.Last())))
						Continue For
					ElseIf lPortion.Count = 2 AndAlso lPortion.First() = "[ReportParameter]" Then
						lExpressionPortions.Add(New ReportParameterExpressionPortion(StripComponent(lPortion.Last())))
						Continue For
					ElseIf lPortion.Count = 3 AndAlso lPortion.First() = "[ReportDocument]" AndAlso lPortion.Last() = "[Title]" Then
						lExpressionPortions.Add(New ReportDocumentTitleExpressionPortion(StripComponent(lPortion(1))))
						Continue For
					ElseIf lPortion.Count = 3 AndAlso lPortion.First() = "[ReportDocument]" AndAlso lPortion.Last() = "[HtmlBody]" Then
						lExpressionPortions.Add(New ReportDocumentHtmlBodyExpressionPortion(StripComponent(lPortion(1))))
						Continue For
					ElseIf lPortion.Count = 2 AndAlso lPortion.First() = "[TaskParameter]" Then
						lExpressionPortions.Add(New TaskParameterExpressionPortion(StripComponent(lPortion.Last())))
						Continue For
					ElseIf lPortion.Count = 4 AndAlso lPortion.First() = "[Datasource]" AndAlso lPortion(2) = "[Field]" Then
						' A datasource group is typed only when the named datasource exists;
						' otherwise its name is recorded once for validation and the group falls
						' through to become code.
						lDatasource = GetDatasource(lPortion(1))
						If Not lDatasource Is Nothing Then
							lExpressionPortions.Add(New DatasourceFieldExpressionPortion(lDatasource, StripComponent(lPortion.Last())))
							Continue For
						Else
							If Not lUnresolvedDatasources.Contains(lPortion(1)) Then lUnresolvedDatasources.Add(lPortion(1))
						End If
					ElseIf lPortion.Count = 4 AndAlso lPortion.First() = "[Datasource]" AndAlso lPortion(2) = "[Variable]" Then
						lDatasource = GetDatasource(lPortion(1))
						If Not lDatasource Is Nothing Then
							lExpressionPortions.Add(New DatasourceVariableExpressionPortion(lDatasource, StripComponent(lPortion.Last())))
							Continue For
						Else
							If Not lUnresolvedDatasources.Contains(lPortion(1)) Then lUnresolvedDatasources.Add(lPortion(1))
						End If
					ElseIf lPortion.Count = 4 AndAlso lPortion.First() = "[Datasource]" AndAlso lPortion(2) = "[VisitorURL]" Then
						lDatasource = GetDatasource(lPortion(1))
						If Not lDatasource Is Nothing Then
							lExpressionPortions.Add(New DatasourceObjectVisitorUrlExpressionPortion(lDatasource, StripComponent(lPortion.Last())))
							Continue For
						Else
							If Not lUnresolvedDatasources.Contains(lPortion(1)) Then lUnresolvedDatasources.Add(lPortion(1))
						End If
					ElseIf lPortion.Count = 4 AndAlso lPortion.First() = "[Datasource]" AndAlso lPortion(2) = "[ObjectTitle]" Then
						lDatasource = GetDatasource(lPortion(1))
						If Not lDatasource Is Nothing Then
							lExpressionPortions.Add(New DatasourceObjectTitleExpressionPortion(lDatasource, StripComponent(lPortion.Last())))
							Continue For
						Else
							If Not lUnresolvedDatasources.Contains(lPortion(1)) Then lUnresolvedDatasources.Add(lPortion(1))
						End If
					ElseIf lPortion.Count = 4 AndAlso lPortion.First() = "[Datasource]" AndAlso lPortion(2) = "[Expression]" Then
						lDatasource = GetDatasource(lPortion(1))
						If Not lDatasource Is Nothing Then
							lExpressionPortions.Add(New DatasourceExpressionResultExpressionPortion(GetDatasource(lPortion(1)), StripComponent(lPortion.Last())))
							Continue For
						Else
							If Not lUnresolvedDatasources.Contains(lPortion(1)) Then lUnresolvedDatasources.Add(lPortion(1))
						End If
					End If
				End If

				' Unmatched groups, including unknown reference shapes, are rejoined with dots to
				' restore their text and merged into a preceding code portion so adjacent plain
				' text stays one portion.
				If lExpressionPortions.Count <> 0 AndAlso TypeOf lExpressionPortions.Last Is VbNetCodeExpressionPortion Then
					DirectCast(lExpressionPortions.Last, VbNetCodeExpressionPortion).Code &= String.Join(".", lPortion)
				Else
					lExpressionPortions.Add(New VbNetCodeExpressionPortion(String.Join(".", lPortion)))
				End If
			Next

			lExpression = FromPortions(lExpressionPortions.ToArray())

			For Each lUnresolvedDatasource As String In lUnresolvedDatasources
				' Recorded names still carry their brackets, so they are stripped for the message.
				lValidationMessageStrings.Add(CreateReferencesNonExistingValidationMessageString(StripComponent(lUnresolvedDatasource)))
			Next

			Return New ExpressionParserResult(lExpression, lValidationMessageStrings)
		End Function

		''' <summary>
		''' Drops the first and last characters, the brackets; needs at least two characters, which
		''' every bracketed component has.
		''' </summary>
		Private Shared Function StripComponent(pComponent As String) As String
			Return pComponent.Substring(1, pComponent.Length - 2)
		End Function

		''' <summary>
		''' Exact name match; gives Nothing when none matches and the first result when several do.
		''' </summary>
		Private Shared Function GetDatasource(pComponent As String) As Datasource
			Return WorkspaceContext.GetDatasources(New EntityPropertyQueryCondition("Name", EntityPropertyQueryOperator.Equals, StripComponent(pComponent))).FirstOrDefault()
		End Function

		''' <summary>
		''' A missing global variable gives Nothing, which the parser passes to the portion as is.
		''' </summary>
		Private Shared Function GetGlobalVariable(pComponent As String) As GlobalVariable
			Return Runtime.RuntimeContext.Repository.QueryEntities(Of GlobalVariable)(New EntityPropertyQueryCondition("Name", EntityPropertyQueryOperator.Equals, StripComponent(pComponent))).FirstOrDefault()
		End Function

		Friend Shared Function FromPortions(ParamArray pPortions As ExpressionPortion()) As Expression
			Dim lExpression As Expression = New Expression()
			lExpression.Portions.AddRange(pPortions)
			Return lExpression
		End Function

		Friend Shared Function FromConstant(pValue As Object) As Expression
			Return FromPortions(VbNetCodeExpressionPortion.FromConstant(pValue))
		End Function

		''' <summary>
		''' Whitespace-only code gives Nothing rather than an empty expression; parse messages are
		''' dropped here, so unresolved datasources only surface through validation.
		''' </summary>
		Friend Shared Function FromCode(pCode As String) As Expression
			If pCode.Trim() = String.Empty Then
				Return Nothing
			Else
				Return Expression.Parse(pCode).Expression
			End If
		End Function

		Friend Shared Function GetLiteral(pConstant As Object) As String
			Return VbNetCompiler.GetLiteral(pConstant)
		End Function

		Friend Function ToCode() As String
			Dim lCodeBuilder As StringBuilder = New StringBuilder()
			For Each lPortion As ExpressionPortion In Portions
				lCodeBuilder.Append(lPortion.ToCode())
			Next
			Return lCodeBuilder.ToString()
		End Function

#Region "Helper Classes"

		Friend Class ExpressionParameter

			Friend ReadOnly Property Name As String = String.Empty

			Friend ReadOnly Property Description As String = String.Empty

			Friend Sub New(pName As String, pDescription As String)
				Name = pName
				Description = pDescription
			End Sub

		End Class 'ExpressionParameter

		''' <summary>
		''' Pairs a parameter name with the value handed to Evaluate.
		''' </summary>
		Friend Class ExpressionParameterValue

			Friend ReadOnly Property Name As String = String.Empty

			Friend ReadOnly Property Value As Object = Nothing

			Friend Sub New(pName As String, pValue As Object)
				Name = pName
				Value = pValue
			End Sub

		End Class 'ExpressionParameterValue

		''' <summary>
		''' Bundles the parsed expression with the messages gathered while parsing.
		''' </summary>
		Friend Class ExpressionParserResult

			Friend ReadOnly Property Expression As Expression = Nothing

			Friend ReadOnly Property ValidationMessageStrings As IEnumerable(Of Localization.LocalizableString)

			Friend Sub New(pExpression As Expression, pValidationMessageStrings As IEnumerable(Of Localization.LocalizableString))
				Expression = pExpression
				ValidationMessageStrings = pValidationMessageStrings
			End Sub

		End Class 'ExpressionParserResult

#End Region

	End Class 'Expression

End Namespace
