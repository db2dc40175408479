' Stand-in for a Qlik Sense engine (a host program, not to be had here): the app that the engine
' opens. An app is a JSON file of our own format:
'   id, title, stream         the app's document id (what OpenDoc is called with), title, stream
'   fields                    the field names of the one data table
'   rows                      the data rows; a value is a number, a string, null, or
'                             {"text": ..., "num": ...} for a dual value such as a date
'   variables                 [{"name", "definition"}]; a definition starting with "=" is evaluated
'   bookmarks                 [{"id", "title", "selections": {"Field": [values]}}]
'   objects                   generic object properties as the engine stores them (qInfo,
'                             qMetaDef, qHyperCubeDef, cells of a sheet, master objects, ...)
'   themes                    {"themeId": {theme.json content}}
'   oneAndOnlyOne             {"Field": value}: fields with "always one selected value", and the
'                             value selected at the start
' See Sample/Sales.json.
Namespace QlikEngine.StandIn

  ''' <summary>A value with a text and a number (NaN for text only); Nothing stands for null.</summary>
  Public Class Dual
    Public ReadOnly Property Text As String
    Public ReadOnly Property Num As Double

    Public Sub New(pText As String, pNum As Double)
      Text = pText
      Num = pNum
    End Sub

    Public ReadOnly Property IsNumeric As Boolean
      Get
        Return Not Double.IsNaN(Num)
      End Get
    End Property

    Public Shared Function FromNumber(pNum As Double) As Dual
      Return New Dual(Expression.FormatAuto(pNum), pNum)
    End Function

    Public Shared Function FromText(pText As String) As Dual
      Return New Dual(pText, Double.NaN)
    End Function

    Public Shared Function FromToken(pToken As JToken) As Dual
      If pToken Is Nothing OrElse pToken.Type = JTokenType.Null Then Return Nothing
      Select Case pToken.Type
        Case JTokenType.Integer, JTokenType.Float
          Return FromNumber(pToken.Value(Of Double))
        Case JTokenType.Object
          Dim lNum As JToken = pToken("num")
          Return New Dual(CStr(pToken("text")), If(lNum Is Nothing OrElse lNum.Type = JTokenType.Null, Double.NaN, lNum.Value(Of Double)))
        Case JTokenType.Boolean
          Return FromText(pToken.ToString.ToLower)
        Case Else
          Return FromText(pToken.ToString)
      End Select
    End Function

    Public Function Key() As String
      Return Text & ChrW(1) & Num.ToString("R", CultureInfo.InvariantCulture)
    End Function
  End Class

  ''' <summary>A field: its distinct values in load order and, per data row, the index of its value.</summary>
  Public Class EngineField
    Public ReadOnly Property Name As String
    Public ReadOnly Property Values As New List(Of Dual)
    Public ReadOnly Property RowValueIndexes As New List(Of Integer)
    Private ReadOnly IndexesByKey As New Dictionary(Of String, Integer)

    Public Sub New(pName As String)
      Name = pName
    End Sub

    Friend Sub AddRowValue(pValue As Dual)
      If pValue Is Nothing Then
        RowValueIndexes.Add(-1)
        Return
      End If
      Dim lIndex As Integer
      If Not IndexesByKey.TryGetValue(pValue.Key, lIndex) Then
        lIndex = Values.Count
        Values.Add(pValue)
        IndexesByKey.Add(pValue.Key, lIndex)
      End If
      RowValueIndexes.Add(lIndex)
    End Sub

    ''' <summary>Value indexes that match a requested value by its number (when numeric) or its text.</summary>
    Friend Function FindValues(pText As String, pNumber As Double, pIsNumeric As Boolean) As IEnumerable(Of Integer)
      Dim lResult As New List(Of Integer)
      For lIndex As Integer = 0 To Values.Count - 1
        If pIsNumeric AndAlso Values(lIndex).IsNumeric AndAlso Values(lIndex).Num = pNumber Then
          lResult.Add(lIndex)
        ElseIf Not pIsNumeric AndAlso String.Equals(Values(lIndex).Text, pText, StringComparison.OrdinalIgnoreCase) Then
          lResult.Add(lIndex)
        End If
      Next
      Return lResult
    End Function
  End Class

  ''' <summary>One app read from its file.</summary>
  Public Class EngineApp
    Public ReadOnly Property Id As String
    Public ReadOnly Property Title As String
    Public ReadOnly Property Stream As String
    Public ReadOnly Property Fields As New List(Of EngineField)
    Public ReadOnly Property RowCount As Integer
    Public ReadOnly Property Objects As New List(Of JObject)
    Public ReadOnly Property Variables As New List(Of JObject)
    Public ReadOnly Property Bookmarks As New List(Of JObject)
    Public ReadOnly Property Themes As JObject
    Public ReadOnly Property OneAndOnlyOne As New Dictionary(Of String, JToken)

    Public Sub New(pFilePath As String)
      Dim lFile As JObject = JObject.Parse(File.ReadAllText(pFilePath))
      Id = If(CStr(lFile("id")), Path.GetFileNameWithoutExtension(pFilePath))
      Title = If(CStr(lFile("title")), Id)
      Stream = If(CStr(lFile("stream")), String.Empty)
      For Each lName As JToken In If(lFile("fields"), New JArray)
        Fields.Add(New EngineField(CStr(lName)))
      Next
      For Each lRow As JToken In If(lFile("rows"), New JArray)
        For lIndex As Integer = 0 To Fields.Count - 1
          Fields(lIndex).AddRowValue(Dual.FromToken(If(lIndex < lRow.Count, lRow(lIndex), Nothing)))
        Next
        _RowCount += 1
      Next
      For Each lObject As JObject In If(lFile("objects"), New JArray)
        Objects.Add(lObject)
      Next
      For Each lVariable As JObject In If(lFile("variables"), New JArray)
        Variables.Add(lVariable)
      Next
      For Each lBookmark As JObject In If(lFile("bookmarks"), New JArray)
        Bookmarks.Add(lBookmark)
      Next
      Themes = If(TryCast(lFile("themes"), JObject), New JObject)
      For Each lProperty In If(TryCast(lFile("oneAndOnlyOne"), JObject), New JObject).Properties
        OneAndOnlyOne.Add(lProperty.Name, lProperty.Value)
      Next
    End Sub

    Public Function FindField(pName As String) As Integer
      For lIndex As Integer = 0 To Fields.Count - 1
        If Fields(lIndex).Name = pName Then Return lIndex
      Next
      Return -1
    End Function

    Public Function FindObject(pId As String) As JObject
      Return Objects.FirstOrDefault(Function(o) CStr(o.SelectToken("qInfo.qId")) = pId)
    End Function
  End Class

End Namespace
