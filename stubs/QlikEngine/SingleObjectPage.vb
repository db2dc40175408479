' Stand-in for a Qlik Sense engine: the client's single-object page (/single/?appid=…&obj=…
' [&identity=…]) that the server's graphic and text extractors load in the browser. It draws the
' object as the engine session of that identity sees it (its selections and patches, such as the
' shown title), else as a new session of the app does: a chart with dimensions as bars of its
' first measure, any other hypercube as a table, a text object as its text in the element
' "<id>_content", an empty hypercube as the no-data notice. The page's script then sets
' data-render-state="1" on the element "single-object" and hides the load indicator (class
' ng-hide): what the extractors wait for before they read the page and take its picture.
Imports System.Net

Namespace QlikEngine.StandIn

  Friend Module SingleObjectPage

    Private Const BarWidth As Integer = 200

    ''' <summary>The page of the object, or Nothing where the app has no such object.</summary>
    Friend Function Render(pSession As EngineSession, pObjectId As String) As String
      Dim lLayout As JObject = pSession.GetPageLayout(pObjectId)
      If lLayout Is Nothing Then Return Nothing
      Dim lTitle As String = pSession.EvaluateStringProperty(lLayout("title"), String.Empty)
      Dim lVisualization As String = If(CStr(lLayout("visualization")), String.Empty)
      Dim lHtml As New StringBuilder
      lHtml.Append("<!DOCTYPE html><html><head><meta charset=""utf-8""><title>" & WebUtility.HtmlEncode(lTitle) & "</title><style>")
      lHtml.Append("body{margin:0;padding:10px;font:13px sans-serif;background:#fff;color:#333} .ng-hide{display:none} h1{font-size:15px;margin:0 0 8px} ")
      lHtml.Append("table{border-collapse:collapse} th,td{padding:2px 8px;text-align:left;border-bottom:1px solid #ddd} .bar{height:14px;background:#4477aa}</style></head><body>")
      lHtml.Append("<div class=""single-load-indicator spinner""></div><div id=""single-object"" data-render-state=""0"">")
      If CBool(If(lLayout("showTitles"), False)) AndAlso lTitle <> String.Empty Then lHtml.Append("<h1>" & WebUtility.HtmlEncode(lTitle) & "</h1>")
      Dim lCube As JObject = TryCast(lLayout("qHyperCube"), JObject)
      Dim lRows As JArray = If(TryCast(lCube?.SelectToken("qDataPages[0].qMatrix"), JArray), New JArray)
      If lVisualization = "text-image" Then
        lHtml.Append("<div id=""" & WebUtility.HtmlEncode(pObjectId) & "_content"">" & WebUtility.HtmlEncode(pSession.EvaluateStringProperty(lLayout("markdown"), String.Empty)) & "</div>")
      ElseIf lRows.Count = 0 Then
        lHtml.Append("<span>ⓘ There is no data to display</span>")
      Else
        Dim lDimensions As Integer = CType(lCube("qDimensionInfo"), JArray).Count
        Dim lHeaders = CType(lCube("qDimensionInfo"), JArray).Concat(CType(lCube("qMeasureInfo"), JArray)).Select(Function(i) CStr(i("qFallbackTitle"))).ToList
        Dim lBars As Boolean = lVisualization.EndsWith("chart") AndAlso lDimensions > 0 AndAlso lHeaders.Count > lDimensions
        lHtml.Append("<table><tr>")
        For Each lHeader In If(lBars, {lHeaders(0), lHeaders(lDimensions), String.Empty}, lHeaders.ToArray)
          lHtml.Append("<th>" & WebUtility.HtmlEncode(lHeader) & "</th>")
        Next
        lHtml.Append("</tr>")
        Dim lMaximum As Double = lRows.Select(Function(r) Number(r(lDimensions))).DefaultIfEmpty(0).Max
        For Each lRow As JArray In lRows
          lHtml.Append("<tr>")
          For Each lCell In If(lBars, {lRow(0), lRow(lDimensions)}, lRow.ToArray)
            lHtml.Append("<td>" & WebUtility.HtmlEncode(CStr(lCell("qText"))) & "</td>")
          Next
          If lBars Then lHtml.Append("<td><div class=""bar"" style=""width:" & If(lMaximum > 0, CInt(Math.Max(0, Number(lRow(lDimensions))) / lMaximum * BarWidth), 0) & "px""></div></td>")
          lHtml.Append("</tr>")
        Next
        lHtml.Append("</table>")
      End If
      lHtml.Append("</div><script>document.getElementById('single-object').setAttribute('data-render-state', '1');")
      lHtml.Append("document.getElementsByClassName('single-load-indicator')[0].classList.add('ng-hide');</script></body></html>")
      Return lHtml.ToString
    End Function

    ''' <summary>A cell's number; 0 where it has none (text or null).</summary>
    Private Function Number(pCell As JToken) As Double
      Dim lNum As JToken = pCell("qNum")
      Return If(lNum IsNot Nothing AndAlso (lNum.Type = JTokenType.Float OrElse lNum.Type = JTokenType.Integer), lNum.Value(Of Double), 0)
    End Function

  End Module

End Namespace
