' Abstract report that renders from stored templates and owns report elements, both directly and
' inside element groups. GetTemplates picks the templates to use, and the element lookups search
' direct and grouped elements by code. Shared helpers build and parse the placeholder phrases used
' in templates: visualization phrases between %%, repeater phrases between {{ }} and condition
' phrases between [[ ]]. Each phrase holds a code and optional parameters joined by the separator,
' and a leading / marks the closing phrase of a block.
Imports QuabeTor.Server.Text
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
	Friend MustInherit Class TemplateBasedReport
		Inherits Report

		Protected Sub New()
			' TemplateNames stays Nothing by default and is read only when the report has more
			' than one template.
			TemplateNames = Nothing

			_Templates = New EntityList(Of ReportTemplate)()
			_Elements = New EntityList(Of ReportElement)()
			_ElementGroups = New EntityList(Of ReportElementGroup)()
		End Sub

		<EntityProperty({})>
		Friend Property TemplateNames As Expression

		<ChildEntityList({})>
		Friend ReadOnly Property Templates As EntityList(Of ReportTemplate)

		<ChildEntityList({})>
		Friend ReadOnly Property Elements As EntityList(Of ReportElement)

		<ChildEntityList({})>
		Friend ReadOnly Property ElementGroups As EntityList(Of ReportElementGroup)

		Protected Function GetTemplates() As IEnumerable(Of ReportTemplate)
			Dim lReportTemplates As New List(Of ReportTemplate)()
			Dim lTemplateList As New Dictionary(Of String, ReportTemplate)()

			' With no templates the call fails instead of returning an empty sequence.
			If Templates.Count = 0 Then Throw New Exception("The report does not contain any template.")

			' A single template is used as is without evaluating TemplateNames, so TemplateNames
			' may be Nothing in this case.
			If Templates.Count = 1 Then Return {Templates.First()}

			' Dictionary.Add throws an ArgumentException when two templates share a name, so names
			' must be unique once there is more than one template.
			For Each lReportTemplate In Templates
				lTemplateList.Add(lReportTemplate.Name, lReportTemplate)
			Next

			' The result follows the order of the evaluated names and repeats a template whose
			' name appears twice. For example, names B, A give [B, A]. Any unknown name fails the
			' whole call.
			For Each lName In TemplateNames.Evaluate()
				If Not lTemplateList.ContainsKey(lName) Then Throw New Exception("The report does not contain a report template '" & lName & "'.")
				lReportTemplates.Add(lTemplateList(lName))
			Next

			Return lReportTemplates
		End Function

		''' <summary>
		''' Returns the first element that matches the code and is of type T, searching top-level
		''' elements before grouped ones. A matching code on another type is skipped, and Nothing is
		''' returned when no element fits.
		''' </summary>
		Friend Function GetElementByCode(Of T As ReportElement)(pCode As String) As T
			For Each lElementInfo In GetAllElementInfos()
				If lElementInfo.Element.Code = pCode AndAlso TypeOf lElementInfo.Element Is T Then Return DirectCast(lElementInfo.Element, T)
			Next

			Return Nothing
		End Function

		''' <summary>
		''' There is no type filter here, so the first element with the code wins, and the result
		''' also tells which group holds it, if any.
		''' </summary>
		Friend Function GetElementInfoByCode(pCode As String) As ReportElementInformation
			For Each lElementInfo In GetAllElementInfos()
				If lElementInfo.Element.Code = pCode Then Return lElementInfo
			Next

			Return Nothing
		End Function

		''' <summary>
		''' Builds a fresh list on each call: top-level elements come first with a Nothing group,
		''' then each group's elements in group order.
		''' </summary>
		Private Function GetAllElementInfos() As IEnumerable(Of ReportElementInformation)
			Dim lElementInfos As New List(Of ReportElementInformation)()

			For Each lElement In Elements
				lElementInfos.Add(New ReportElementInformation(Nothing, lElement))
			Next

			For Each lGroup In ElementGroups
				For Each lElement In lGroup.Elements
					lElementInfos.Add(New ReportElementInformation(lGroup, lElement))
				Next
			Next

			Return lElementInfos
		End Function

		Friend Class ReportElementInformation
			Friend Sub New(pGroup As ReportElementGroup, pElement As ReportElement)
				_Group = pGroup
				_Element = pElement
			End Sub

			Friend ReadOnly Property Group As ReportElementGroup

			Friend ReadOnly Property Element As ReportElement
		End Class

		''' <summary>
		''' Splits the code from the parameters inside every phrase; a parameter that contains this
		''' character would come apart when parsed.
		''' </summary>
		Protected Shared ReadOnly Property ReportElementPhrasePartSeparator As Char = "☼"c

		Protected Shared ReadOnly Property VisualizationReportElementPhrasePrefix As String = "%%"
		Protected Shared ReadOnly Property VisualizationReportElementPhraseSuffix As String = "%%"
		''' <summary>
		''' The lazy .*? stops each match at the first following suffix, so two phrases on one line
		''' are found separately.
		''' </summary>
		Friend Shared ReadOnly Property VisualizationReportElementPhrasePattern As String = RegularExpressionSupporter.Escape(VisualizationReportElementPhrasePrefix) & ".*?" & RegularExpressionSupporter.Escape(VisualizationReportElementPhraseSuffix)

		Protected Shared ReadOnly Property RepeaterReportElementPhrasePrefix As String = "{{"
		Protected Shared ReadOnly Property RepeaterReportElementPhraseSuffix As String = "}}"
		Protected Shared ReadOnly Property RepeaterReportElementPhraseCloser As String = "/"
		Friend Shared ReadOnly Property RepeaterReportElementPhrasePattern As String = RegularExpressionSupporter.Escape(RepeaterReportElementPhrasePrefix) & ".*?" & RegularExpressionSupporter.Escape(RepeaterReportElementPhraseSuffix)

		Protected Shared ReadOnly Property ConditionReportElementPhrasePrefix As String = "[["
		Protected Shared ReadOnly Property ConditionReportElementPhraseSuffix As String = "]]"
		Protected Shared ReadOnly Property ConditionReportElementPhraseCloser As String = "/"
		Friend Shared ReadOnly Property ConditionReportElementPhrasePattern As String = RegularExpressionSupporter.Escape(ConditionReportElementPhrasePrefix) & ".*?" & RegularExpressionSupporter.Escape(ConditionReportElementPhraseSuffix)

		Friend Shared Function GetVisualizationReportElementCode(pPhrase As String) As String
			' Strips the prefix and suffix by length only and keeps the text before the first
			' separator; for example '%%Chart1☼a☼b%%' gives 'Chart1'. A phrase shorter than the
			' prefix and suffix together makes Substring throw.
			Return pPhrase.Substring(VisualizationReportElementPhrasePrefix.Length, pPhrase.Length - VisualizationReportElementPhrasePrefix.Length - VisualizationReportElementPhraseSuffix.Length).Split(ReportElementPhrasePartSeparator).First()
		End Function

		Friend Shared Function GetVisualizationReportElementParameters(pPhrase As String) As String()
			Dim lTextParts As String() = Nothing
			Dim lParameters As New List(Of String)()

			' Every part after the code is a parameter: '%%Chart1☼a☼b%%' gives {'a','b'}, and a
			' phrase with no separator gives an empty array.
			lTextParts = pPhrase.Substring(VisualizationReportElementPhrasePrefix.Length, pPhrase.Length - VisualizationReportElementPhrasePrefix.Length - VisualizationReportElementPhraseSuffix.Length).Split(ReportElementPhrasePartSeparator)

			For lCounter = 1 To lTextParts.Count - 1
				lParameters.Add(lTextParts(lCounter))
			Next

			Return lParameters.ToArray()
		End Function

		''' <summary>
		''' Reverses the two parsers above: code 'Chart1' with parameters 'a' and 'b' yields
		''' '%%Chart1☼a☼b%%'.
		''' </summary>
		Friend Shared Function GetVisualizationReportElementPhrase(pCode As String, ParamArray pParameters As String()) As String
			Dim lPhraseParts As New List(Of String)

			lPhraseParts.Add(pCode)
			lPhraseParts.AddRange(pParameters)

			Return VisualizationReportElementPhrasePrefix & String.Join(ReportElementPhrasePartSeparator, lPhraseParts) & VisualizationReportElementPhraseSuffix
		End Function

		''' <summary>
		''' The closer goes right after the prefix: ('Rows', True) yields '{{/Rows}}', and ('Rows',
		''' False, 'x') yields '{{Rows☼x}}'.
		''' </summary>
		Friend Shared Function GetRepeaterReportElementPhrase(pCode As String, pClosingPhrase As Boolean, ParamArray pParameters As String()) As String
			Dim lPhraseParts As New List(Of String)

			lPhraseParts.Add(pCode)
			lPhraseParts.AddRange(pParameters)

			Return RepeaterReportElementPhrasePrefix & If(pClosingPhrase, RepeaterReportElementPhraseCloser, String.Empty) & String.Join(ReportElementPhrasePartSeparator, lPhraseParts) & RepeaterReportElementPhraseSuffix
		End Function

		Friend Shared Function GetRepeaterReportElementCode(pPhrase As String) As String
			Dim lInnerPhrase As String = String.Empty

			lInnerPhrase = pPhrase.Substring(RepeaterReportElementPhrasePrefix.Length, pPhrase.Length - RepeaterReportElementPhrasePrefix.Length - RepeaterReportElementPhraseSuffix.Length).Split(ReportElementPhrasePartSeparator).First()

			' The closer is stripped, so '{{/Rows}}' and '{{Rows☼x}}' both give 'Rows' and the two
			' phrases can be paired.
			If lInnerPhrase.StartsWith(RepeaterReportElementPhraseCloser) Then
				Return lInnerPhrase.Substring(RepeaterReportElementPhraseCloser.Length)
			Else
				Return lInnerPhrase
			End If
		End Function

		Friend Shared Function GetRepeaterReportElementParameters(pPhrase As String) As String()
			Dim lTextParts As String() = Nothing
			Dim lParameters As New List(Of String)()

			lTextParts = pPhrase.Substring(RepeaterReportElementPhrasePrefix.Length, pPhrase.Length - RepeaterReportElementPhrasePrefix.Length - RepeaterReportElementPhraseSuffix.Length).Split(ReportElementPhrasePartSeparator)

			For lCounter = 1 To lTextParts.Count - 1
				lParameters.Add(lTextParts(lCounter))
			Next

			Return lParameters.ToArray()
		End Function

		Friend Shared Function IsRepeaterReportElementClosingPhrase(pPhrase As String) As Boolean
			If pPhrase.Substring(RepeaterReportElementPhrasePrefix.Length, pPhrase.Length - RepeaterReportElementPhrasePrefix.Length - RepeaterReportElementPhraseSuffix.Length).StartsWith(RepeaterReportElementPhraseCloser) Then
				Return True
			Else
				Return False
			End If
		End Function

		''' <summary>
		''' Uses the same layout as repeater phrases but with [[ and ]]; for example ('Cond', True)
		''' yields '[[/Cond]]'.
		''' </summary>
		Friend Shared Function GetConditionReportElementPhrase(pCode As String, pClosingPhrase As Boolean, ParamArray pParameters As String()) As String
			Dim lPhraseParts As New List(Of String)

			lPhraseParts.Add(pCode)
			lPhraseParts.AddRange(pParameters)

			Return ConditionReportElementPhrasePrefix & If(pClosingPhrase, ConditionReportElementPhraseCloser, String.Empty) & String.Join(ReportElementPhrasePartSeparator, lPhraseParts) & ConditionReportElementPhraseSuffix
		End Function

		Friend Shared Function GetConditionReportElementCode(pPhrase As String) As String
			Dim lInnerPhrase As String = String.Empty

			lInnerPhrase = pPhrase.Substring(ConditionReportElementPhrasePrefix.Length, pPhrase.Length - ConditionReportElementPhrasePrefix.Length - ConditionReportElementPhraseSuffix.Length).Split(ReportElementPhrasePartSeparator).First()

			If lInnerPhrase.StartsWith(ConditionReportElementPhraseCloser) Then
				Return lInnerPhrase.Substring(ConditionReportElementPhraseCloser.Length)
			Else
				Return lInnerPhrase
			End If
		End Function

		Friend Shared Function GetConditionReportElementParameters(pPhrase As String) As String()
			Dim lTextParts As String() = Nothing
			Dim lParameters As New List(Of String)()

			lTextParts = pPhrase.Substring(ConditionReportElementPhrasePrefix.Length, pPhrase.Length - ConditionReportElementPhrasePrefix.Length - ConditionReportElementPhraseSuffix.Length).Split(ReportElementPhrasePartSeparator)

			For lCounter = 1 To lTextParts.Count - 1
				lParameters.Add(lTextParts(lCounter))
			Next

			Return lParameters.ToArray()
		End Function

		Friend Shared Function IsConditionReportElementClosingPhrase(pPhrase As String) As Boolean
			If pPhrase.Substring(ConditionReportElementPhrasePrefix.Length, pPhrase.Length - RepeaterReportElementPhrasePrefix.Length - ConditionReportElementPhraseSuffix.Length).StartsWith(ConditionReportElementPhraseCloser) Then
				Return True
			Else
				Return False
			End If
		End Function

	End Class
End Namespace
