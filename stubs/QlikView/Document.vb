' Part of the stand-in for the QlikView desktop program (see Application.vb): the open document.
' The document file is JSON:
'   { "rows": [ { "Region": "North", "Amount": 10 }, ... ],
'     "tags": { "Date": [ "$date" ] },
'     "sheets": [ { "id": "SH01", "name": "Main", "objects": [ { "id": "CH01", "type": "StraightTable",
'       "caption": "Sales", "dimensions": [ "Region" ], "expressions": [ { "label": "Total",
'       "function": "Sum", "field": "Amount" } ] }, ... ] } ],
'     "variables": { "vYear": "2024" }, "bookmarks": { "North": { "Region": [ "North" ] } },
'     "reports": [ { "id": "RP01", "name": "Overview" } ], "users": [ { "user": "u", "password": "p" } ],
'     "selections": { "Region": [ "North" ] } }
' Object types: TableBox (fields), StraightTable, PivotTable and the charts (dimensions and
' expressions), Text (text), Button (select, as a bookmark), Container (objects: contained ids).
' Selections follow the program's rules: a row is possible when each other field's selection holds
' its value; a field's alternative values are those possible under the other fields' selections
' but not selected, and the rest are excluded.
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json.Linq

Namespace QlikView.StandIn

  Public Class DocumentObject
    Inherits ComObject

    Protected Friend Overrides ReadOnly Property InterfaceNames As String() = {"Document", "Doc"}

    Friend ReadOnly Application As QlikViewApplication
    Friend ReadOnly Path As String
    Private Root As JObject
    Friend FieldNames As New List(Of String)
    Friend Rows As New List(Of Object())
    Private ReadOnly Tags As New Dictionary(Of String, List(Of String))
    Friend ReadOnly Selections As New Dictionary(Of String, List(Of Object))
    Private ReadOnly LockedFields As New HashSet(Of String)
    Private ReadOnly OneAndOnlyOneFields As New HashSet(Of String)
    Friend ReadOnly Sheets As New List(Of QvSheet)
    Friend CurrentSheet As QvSheet
    Private ReadOnly Variables As New Dictionary(Of String, String)
    Private Closed As Boolean

    Private Sub New(pApplication As QlikViewApplication, pPath As String)
      Application = pApplication
      Path = pPath
    End Sub

    Friend Shared Function Load(pApplication As QlikViewApplication, pPath As String) As DocumentObject
      Dim lDocument As New DocumentObject(pApplication, pPath)
      lDocument.Root = JObject.Parse(File.ReadAllText(pPath))
      lDocument.LoadData()
      For Each lSheet As JObject In If(lDocument.Root("sheets"), New JArray())
        lDocument.Sheets.Add(New QvSheet(lDocument, lSheet))
      Next
      For Each lVariable As JProperty In If(lDocument.Root("variables"), New JObject()).Children(Of JProperty)
        lDocument.Variables(lVariable.Name) = lVariable.Value.ToString()
      Next
      lDocument.ApplySelections(TryCast(lDocument.Root("selections"), JObject))
      lDocument.CurrentSheet = lDocument.Sheets.FirstOrDefault()
      Return lDocument
    End Function

    Private Sub LoadData()
      FieldNames = New List(Of String)
      Dim lRows As JArray = If(TryCast(Root("rows"), JArray), New JArray())
      For Each lRow As JObject In lRows
        For Each lProperty In lRow.Properties()
          If Not FieldNames.Contains(lProperty.Name) Then FieldNames.Add(lProperty.Name)
        Next
      Next
      Rows = lRows.Select(Function(pRow) FieldNames.Select(Function(pName) ToValue(pRow(pName))).ToArray()).ToList()
      Tags.Clear()
      For Each lTag As JProperty In If(Root("tags"), New JObject()).Children(Of JProperty)
        Tags(lTag.Name) = lTag.Value.Values(Of String)().ToList()
      Next
    End Sub

    Friend Shared Function ToValue(pToken As JToken) As Object
      If pToken Is Nothing OrElse pToken.Type = JTokenType.Null Then Return Nothing
      If pToken.Type = JTokenType.Integer OrElse pToken.Type = JTokenType.Float Then Return pToken.Value(Of Double)()
      Return pToken.ToString()
    End Function

    Friend Function GrantsAccess(pUser As String, pPassword As String) As Boolean
      Dim lUsers As JArray = TryCast(Root("users"), JArray)
      If lUsers Is Nothing Then Return True
      Return lUsers.Any(Function(pUser2) String.Equals(CStr(pUser2("user")), pUser, StringComparison.OrdinalIgnoreCase) AndAlso CStr(pUser2("password")) = pPassword)
    End Function

    Private Sub CheckOpen()
      Application.CheckRunning()
      If Closed Then Throw New COMException("The document has been closed.")
    End Sub

#Region "Selections"

    Friend Function FieldIndex(pName As String) As Integer
      Return FieldNames.IndexOf(pName)
    End Function

    ''' <summary>The rows that the selections of all fields but pExceptField allow.</summary>
    Friend Function GetRows(Optional pExceptField As String = Nothing) As IEnumerable(Of Object())
      Dim lFilters = Selections.Where(Function(pEntry) pEntry.Key <> pExceptField AndAlso pEntry.Value.Count > 0).Select(Function(pEntry) New With {.Index = FieldIndex(pEntry.Key), .Values = pEntry.Value}).ToList()
      Return Rows.Where(Function(pRow) lFilters.All(Function(pFilter) pFilter.Values.Contains(pRow(pFilter.Index))))
    End Function

    Friend Function GetDistinctValues(pField As String, pRows As IEnumerable(Of Object())) As List(Of Object)
      Dim lIndex As Integer = FieldIndex(pField)
      Return pRows.Select(Function(pRow) pRow(lIndex)).Where(Function(pValue) pValue IsNot Nothing).Distinct().ToList()
    End Function

    Friend Function GetSelected(pField As String) As List(Of Object)
      Dim lSelected As List(Of Object) = Nothing
      Return If(Selections.TryGetValue(pField, lSelected), lSelected, New List(Of Object))
    End Function

    Friend Function IsLocked(pField As String) As Boolean
      Return LockedFields.Contains(pField)
    End Function

    Friend Function SetSelection(pField As String, pValues As IEnumerable(Of Object)) As Boolean
      If IsLocked(pField) Then Return False
      Dim lAll As List(Of Object) = GetDistinctValues(pField, Rows)
      Dim lValues As List(Of Object) = lAll.Where(Function(pValue) pValues.Contains(pValue)).ToList()
      If OneAndOnlyOneFields.Contains(pField) AndAlso lValues.Count <> 1 Then Return False
      Selections(pField) = lValues
      Return True
    End Function

    Friend Sub SetLocked(pField As String, pLocked As Boolean)
      If pLocked Then LockedFields.Add(pField) Else LockedFields.Remove(pField)
    End Sub

    Friend Function GetOneAndOnlyOne(pField As String) As Boolean
      Return OneAndOnlyOneFields.Contains(pField)
    End Function

    Friend Sub SetOneAndOnlyOne(pField As String, pValue As Boolean)
      If pValue Then OneAndOnlyOneFields.Add(pField) Else OneAndOnlyOneFields.Remove(pField)
    End Sub

    Friend Sub ApplySelections(pSelections As JObject)
      If pSelections Is Nothing Then Return
      For Each lField As JProperty In pSelections.Properties()
        If FieldIndex(lField.Name) >= 0 Then SetSelection(lField.Name, lField.Value.Select(Function(pToken) ToValue(pToken)).ToList())
      Next
    End Sub

#End Region

#Region "Document"

    Public Sub Activate()
      CheckOpen()
    End Sub

    Public ReadOnly Property ActiveSheet As Object
      Get
        CheckOpen()
        Return CurrentSheet
      End Get
    End Property

    Public Sub CloseDoc()
      Closed = True
    End Sub

    Public Sub SaveAs(pPath As String, pFormat As Integer)
      CheckOpen()
      Save(pPath, Rows)
    End Sub

    ''' <summary>Keeps only the rows that the current selections allow.</summary>
    Public Sub ReduceAndSaveAs(pPath As String, pState As Object, pOptions As Object)
      CheckOpen()
      Save(pPath, GetRows().ToList())
    End Sub

    Private Sub Save(pPath As String, pRows As List(Of Object()))
      Dim lRoot As JObject = DirectCast(Root.DeepClone(), JObject)
      lRoot("rows") = New JArray(pRows.Select(Function(pRow) New JObject(FieldNames.Select(Function(pName, pIndex) New JProperty(pName, pRow(pIndex))))))
      lRoot("sheets") = New JArray(Sheets.Select(Function(pSheet) pSheet.Json))
      lRoot("variables") = New JObject(Variables.Select(Function(pEntry) New JProperty(pEntry.Key, pEntry.Value)))
      lRoot("selections") = New JObject(Selections.Where(Function(pEntry) pEntry.Value.Count > 0).Select(Function(pEntry) New JProperty(pEntry.Key, New JArray(pEntry.Value))))
      File.WriteAllText(pPath, lRoot.ToString())
    End Sub

    ''' <summary>Reads the data of the document file again; 0 is success.</summary>
    Public Function ReloadEx(pErrorMode As Integer, pMode As Integer) As Integer
      CheckOpen()
      Try
        Root("rows") = JObject.Parse(File.ReadAllText(Path))("rows")
        LoadData()
        Return 0
      Catch lException As Exception When TypeOf lException Is IOException OrElse TypeOf lException Is Newtonsoft.Json.JsonException
        Return 1
      End Try
    End Function

    Public Function Evaluate(pExpression As String) As String
      Return FieldValue.FromValue(EvaluateValue(pExpression)).Text
    End Function

    Public Function EvaluateEx(pExpression As String) As FieldValue
      CheckOpen()
      Return FieldValue.FromValue(EvaluateValue(pExpression))
    End Function

    ''' <summary>Literals, variables, a field's only value, and Sum/Count/Min/Max/Avg/Only of a field.</summary>
    Friend Function EvaluateValue(pExpression As String) As Object
      Dim lText As String = pExpression.Trim()
      If lText.StartsWith("=") Then lText = lText.Substring(1).Trim()
      Dim lNumber As Double
      If Double.TryParse(lText, NumberStyles.Float, CultureInfo.InvariantCulture, lNumber) Then Return lNumber
      Dim lMatch As Match = Regex.Match(lText, "^'((?:[^']|'')*)'$")
      If lMatch.Success Then Return lMatch.Groups(1).Value.Replace("''", "'")
      lMatch = Regex.Match(lText, "^(\w+)\s*\(\s*(?:""([^""]+)""|\[([^\]]+)\]|(\w+))\s*\)$")
      If lMatch.Success Then Return Aggregate(lMatch.Groups(1).Value, lMatch.Groups(2).Value & lMatch.Groups(3).Value & lMatch.Groups(4).Value, GetRows())
      lMatch = Regex.Match(lText, "^(?:""([^""]+)""|\[([^\]]+)\]|\$\((\w+)\)|(\w+))$")
      If lMatch.Success Then
        Dim lName As String = lMatch.Groups(1).Value & lMatch.Groups(2).Value & lMatch.Groups(3).Value & lMatch.Groups(4).Value
        Dim lContent As String = Nothing
        If Variables.TryGetValue(lName, lContent) Then
          If lContent.TrimStart().StartsWith("=") Then Return EvaluateValue(lContent)
          Return If(Double.TryParse(lContent, NumberStyles.Float, CultureInfo.InvariantCulture, lNumber), CObj(lNumber), lContent)
        End If
        If FieldIndex(lName) >= 0 Then Return Aggregate("Only", lName, GetRows())
      End If
      Throw New COMException($"The QlikView stand-in cannot evaluate the expression '{pExpression}'.")
    End Function

    Friend Function Aggregate(pFunction As String, pField As String, pRows As IEnumerable(Of Object())) As Object
      If FieldIndex(pField) < 0 Then Throw New COMException($"The field '{pField}' does not exist.")
      Dim lIndex As Integer = FieldIndex(pField)
      Dim lValues As List(Of Object) = pRows.Select(Function(pRow) pRow(lIndex)).Where(Function(pValue) pValue IsNot Nothing).ToList()
      Dim lNumbers As List(Of Double) = lValues.OfType(Of Double)().ToList()
      Select Case pFunction.ToLowerInvariant()
        Case "sum" : Return lNumbers.Sum()
        Case "count" : Return CDbl(lValues.Count)
        Case "min" : Return If(lNumbers.Count = 0, Nothing, CObj(lNumbers.Min()))
        Case "max" : Return If(lNumbers.Count = 0, Nothing, CObj(lNumbers.Max()))
        Case "avg" : Return If(lNumbers.Count = 0, Nothing, CObj(lNumbers.Average()))
        Case "only" : Return If(lValues.Distinct().Count() = 1, lValues.First(), Nothing)
        Case Else : Throw New COMException($"The QlikView stand-in does not know the function '{pFunction}'.")
      End Select
    End Function

#End Region

#Region "Fields"

    Public Function GetField(pName As String, pState As Object) As FieldObject
      CheckOpen()
      Return If(FieldIndex(pName) < 0, Nothing, New FieldObject(Me, pName))
    End Function

    Public Function GetFieldDescriptions() As ComList
      CheckOpen()
      Return New ComList({"IArrayOfFieldDescription"}, FieldNames.Select(Function(pName) GetFieldDescription(pName)))
    End Function

    Public Function GetFieldDescription(pName As String) As FieldDescription
      CheckOpen()
      If FieldIndex(pName) < 0 Then Return Nothing
      Dim lValues As List(Of Object) = GetDistinctValues(pName, Rows)
      Dim lTags As New List(Of String)
      If lValues.Count > 0 AndAlso lValues.All(Function(pValue) TypeOf pValue Is Double) Then
        lTags.Add("$numeric")
        If lValues.All(Function(pValue) Math.Floor(CDbl(pValue)) = CDbl(pValue)) Then lTags.Add("$integer")
      ElseIf lValues.Count > 0 Then
        lTags.Add("$text")
      End If
      Dim lGiven As List(Of String) = Nothing
      If Tags.TryGetValue(pName, lGiven) Then lTags.AddRange(lGiven.Except(lTags))
      Return New FieldDescription With {.Name = pName, .IsNumeric = lTags.Contains("$numeric"), .Tags = lTags.Cast(Of Object).ToArray()}
    End Function

    Public Sub ClearAll(pLockedAlso As Boolean, pState As Object)
      CheckOpen()
      For Each lField In Selections.Keys.ToList()
        If pLockedAlso OrElse Not IsLocked(lField) Then Selections.Remove(lField)
      Next
      If pLockedAlso Then LockedFields.Clear()
    End Sub

    Public Function GetCurrentSelections(pState As Object) As CurrentSelections
      CheckOpen()
      Return New CurrentSelections With {.VarId = Selections.Where(Function(pEntry) pEntry.Value.Count > 0).Select(Function(pEntry) CObj(pEntry.Key)).ToArray()}
    End Function

#End Region

#Region "Sheets"

    Public Function CreateSheet() As QvSheet
      CheckOpen()
      Dim lNumber As Integer = Sheets.Count + 1
      While Sheets.Any(Function(pSheet) pSheet.Id = "SH" & lNumber.ToString("00"))
        lNumber += 1
      End While
      Dim lSheet As New QvSheet(Me, New JObject(New JProperty("id", "SH" & lNumber.ToString("00")), New JProperty("name", "Sheet" & lNumber.ToString()), New JProperty("objects", New JArray())))
      Sheets.Add(lSheet)
      CurrentSheet = lSheet
      Return lSheet
    End Function

    Public Function NoOfSheets() As Integer
      CheckOpen()
      Return Sheets.Count
    End Function

    Public Function GetSheet(pNameOrNumber As String) As QvSheet
      CheckOpen()
      Dim lIndex As Integer
      If Integer.TryParse(pNameOrNumber, lIndex) Then Return If(lIndex >= 0 AndAlso lIndex < Sheets.Count, Sheets(lIndex), Nothing)
      Return Sheets.FirstOrDefault(Function(pSheet) pSheet.Name = pNameOrNumber)
    End Function

    Public Function GetSheetById(pSheetId As String) As QvSheet
      CheckOpen()
      Return Sheets.FirstOrDefault(Function(pSheet) pSheet.Id = pSheetId)
    End Function

    Public Function GetSheetObject(pObjectId As String) As QvSheetObject
      CheckOpen()
      Return Sheets.SelectMany(Function(pSheet) pSheet.Objects).FirstOrDefault(Function(pObject) pObject.Id = pObjectId)
    End Function

#End Region

#Region "Reports, variables and bookmarks"

    Private Function GetReports() As List(Of ReportObject)
      Return If(TryCast(Root("reports"), JArray), New JArray()).Select(Function(pReport) New ReportObject With {.Id = CStr(pReport("id")), .Name = CStr(pReport("name"))}).ToList()
    End Function

    Public Function GetDocReports() As ComList
      CheckOpen()
      Return New ComList({"IArrayOfReport"}, GetReports())
    End Function

    Public Function GetDocReport(pReportId As String) As ReportObject
      CheckOpen()
      Dim lReport As ReportObject = GetReports().FirstOrDefault(Function(pReport) pReport.Id = pReportId)
      If lReport Is Nothing Then Throw New COMException($"The report '{pReportId}' does not exist.")
      Return lReport
    End Function

    Public Sub PrintReport(pReportId As String, pPrinter As String, pShowDialog As Boolean)
      CheckOpen()
      Throw New NotSupportedException("The QlikView stand-in has no printer to print the report '" & pReportId & "' on.")
    End Sub

    Public Function GetVariable(pName As String) As VariableObject
      CheckOpen()
      Return If(Variables.ContainsKey(pName), New VariableObject With {.Document = Me, .Name = pName}, Nothing)
    End Function

    Friend Sub SetVariable(pName As String, pContent As String)
      Variables(pName) = pContent
    End Sub

    Public Function GetVariableDescriptions() As ComList
      CheckOpen()
      Return New ComList({"IArrayOfVariableDescription"}, Variables.Keys.Select(Function(pName) New VariableObject With {.Document = Me, .Name = pName}))
    End Function

    Public Function CreateVariable(pName As String) As VariableObject
      CheckOpen()
      If Not Variables.ContainsKey(pName) Then Variables(pName) = String.Empty
      Return GetVariable(pName)
    End Function

    Public Function GetDocBookmarkNames() As Object
      CheckOpen()
      Return If(TryCast(Root("bookmarks"), JObject), New JObject()).Properties().Select(Function(pBookmark) CObj(pBookmark.Name)).ToArray()
    End Function

    Public Sub RecallDocBookmark(pName As String)
      CheckOpen()
      Dim lBookmark As JObject = TryCast(Root("bookmarks")?(pName), JObject)
      If lBookmark Is Nothing Then Throw New COMException($"The bookmark '{pName}' does not exist.")
      ClearAll(False, Nothing)
      ApplySelections(lBookmark)
    End Sub

#End Region

  End Class

  Public Class FieldObject
    Inherits ComObject

    Protected Friend Overrides ReadOnly Property InterfaceNames As String() = {"Field"}
    Private ReadOnly Document As DocumentObject

    Friend Sub New(pDocument As DocumentObject, pName As String)
      Document = pDocument
      Name = pName
    End Sub

    Public ReadOnly Property Name As String

    Private Shared Function ToArray(pValues As IEnumerable(Of Object), pMaxValues As Integer) As ComList
      Return New ComList({"IArrayOfFieldValue"}, pValues.Take(Math.Max(pMaxValues, 0)).Select(Function(pValue) FieldValue.FromValue(pValue)), True)
    End Function

    Private Function GetPossible() As List(Of Object)
      Return Document.GetDistinctValues(Name, Document.GetRows())
    End Function

    Private Function GetAlternative() As List(Of Object)
      Dim lSelected As List(Of Object) = Document.GetSelected(Name)
      If lSelected.Count = 0 Then Return New List(Of Object)
      Return Document.GetDistinctValues(Name, Document.GetRows(Name)).Except(lSelected).ToList()
    End Function

    Public Function GetPossibleValues(pMaxValues As Integer, pState As Boolean) As ComList
      Return ToArray(GetPossible(), pMaxValues)
    End Function

    Public Function GetSelectedValues(pMaxValues As Integer, pState As Boolean) As ComList
      Return ToArray(Document.GetSelected(Name), pMaxValues)
    End Function

    Public Function GetAlternativeValues(pMaxValues As Integer, pState As Boolean) As ComList
      Return ToArray(GetAlternative(), pMaxValues)
    End Function

    Public Function GetExcludedValues(pMaxValues As Integer, pState As Boolean) As ComList
      Return ToArray(Document.GetDistinctValues(Name, Document.Rows).Except(GetPossible()).Except(GetAlternative()), pMaxValues)
    End Function

    Public Function GetNoValues() As ComList
      Return ToArray({}, 0)
    End Function

    Public Function SelectValues(pValues As ComList, pToggleMode As Boolean, pSoftLock As Boolean) As Boolean
      Dim lValues As List(Of Object) = pValues.Items.Cast(Of FieldValue).Select(Function(pValue) pValue.ToValue()).ToList()
      If pToggleMode Then lValues = Document.GetSelected(Name).Except(lValues).Union(lValues.Except(Document.GetSelected(Name))).ToList()
      Return Document.SetSelection(Name, lValues)
    End Function

    ''' <summary>Toggles the values whose text fits the search; * and ? are wildcards.</summary>
    Public Function ToggleSelect(pSearch As String, pSoftLock As Boolean, pMode As Integer) As Boolean
      Dim lPattern As New Regex("^" & Regex.Escape(pSearch).Replace("\*", ".*").Replace("\?", ".") & "$", RegexOptions.IgnoreCase)
      Dim lMatches As List(Of Object) = Document.GetDistinctValues(Name, Document.Rows).Where(Function(pValue) lPattern.IsMatch(FieldValue.FromValue(pValue).Text)).ToList()
      Dim lSelected As List(Of Object) = Document.GetSelected(Name)
      Return Document.SetSelection(Name, lSelected.Except(lMatches).Union(lMatches.Except(lSelected)).ToList())
    End Function

    Public Function SelectPossible(pSoftLock As Boolean) As Boolean
      Return Document.SetSelection(Name, GetPossible())
    End Function

    Public Function SelectExcluded(pSoftLock As Boolean) As Boolean
      Return Document.SetSelection(Name, Document.GetDistinctValues(Name, Document.GetRows(Name)).Except(Document.GetSelected(Name)).ToList())
    End Function

    Public Function Clear() As Boolean
      Return Document.SetSelection(Name, {})
    End Function

    Public Function Lock() As Boolean
      Document.SetLocked(Name, True)
      Return True
    End Function

    Public Function Unlock() As Boolean
      Document.SetLocked(Name, False)
      Return True
    End Function

    Public Function GetProperties() As FieldProperties
      Return New FieldProperties With {.OneAndOnlyOne = Document.GetOneAndOnlyOne(Name)}
    End Function

    Public Sub SetProperties(pProperties As FieldProperties)
      Document.SetOneAndOnlyOne(Name, pProperties.OneAndOnlyOne)
    End Sub

  End Class

  Public Class FieldProperties
    Inherits ComObject
    Protected Friend Overrides ReadOnly Property InterfaceNames As String() = {"IFieldProperties"}
    Public Property OneAndOnlyOne As Boolean
  End Class

  Public Class FieldDescription
    Inherits ComObject
    Protected Friend Overrides ReadOnly Property InterfaceNames As String() = {"IFieldDescription"}
    Public Property Name As String
    Public Property IsNumeric As Boolean
    Public Property Tags As Object
  End Class

  Public Class FieldValue
    Inherits ComObject
    Protected Friend Overrides ReadOnly Property InterfaceNames As String() = {"IFieldValue"}
    Public Property IsNumeric As Boolean
    Public Property Number As Double = Double.NaN
    Public Property Text As String = String.Empty

    Friend Shared Function FromValue(pValue As Object) As FieldValue
      If TypeOf pValue Is Double Then Return New FieldValue With {.IsNumeric = True, .Number = CDbl(pValue), .Text = CDbl(pValue).ToString(CultureInfo.InvariantCulture)}
      Return New FieldValue With {.Text = If(pValue?.ToString(), String.Empty)}
    End Function

    Friend Function ToValue() As Object
      Return If(IsNumeric, CObj(Number), Text)
    End Function
  End Class

  Public Class CurrentSelections
    Inherits ComObject
    Protected Friend Overrides ReadOnly Property InterfaceNames As String() = {"IReturn5"}
    Public Property VarId As Object
  End Class

  Public Class ReportObject
    Inherits ComObject
    Protected Friend Overrides ReadOnly Property InterfaceNames As String() = {"IReport"}
    Public Property Id As String
    Public Property Name As String
  End Class

  Public Class VariableObject
    Inherits ComObject
    Protected Friend Overrides ReadOnly Property InterfaceNames As String() = {"Variable", "IVariableDescription"}
    Friend Document As DocumentObject
    Public Property Name As String

    Public Function SetContent(pContent As String, pUpdateMRU As Boolean) As Boolean
      Document.SetVariable(Name, pContent)
      Return True
    End Function
  End Class

  ''' <summary>A list the program hands out; Add appends an empty field value where allowed.</summary>
  Public Class ComList
    Inherits ComObject

    Private ReadOnly Names As String()
    Private ReadOnly CanAdd As Boolean
    Friend ReadOnly Items As List(Of Object)

    Friend Sub New(pNames As String(), pItems As IEnumerable(Of Object), Optional pCanAdd As Boolean = False)
      Names = pNames
      Items = pItems.ToList()
      CanAdd = pCanAdd
    End Sub

    Protected Friend Overrides ReadOnly Property InterfaceNames As String()
      Get
        Return Names
      End Get
    End Property

    Public ReadOnly Property Count As Integer
      Get
        Return Items.Count
      End Get
    End Property

    Default Public ReadOnly Property Item(pIndex As Integer) As Object
      Get
        Return Items(pIndex)
      End Get
    End Property

    Public Sub Add()
      If Not CanAdd Then Throw New NotSupportedException()
      Items.Add(New FieldValue())
    End Sub

  End Class

End Namespace
