' Builds cell values from the engine's JSON for both table cells and pivot value points, each with
' its text, number, null flag and attribute-expression values. The two factories differ in how
' they default qNum and derive the null flag, and both pass the qAttrExps/qValues array to
' GetAttributes.
Imports QuabeTor.Server.Json

Namespace Connectors.QlikSense.Model
  Friend Class QsNxCell

#Region "Properties"
    Private _Text As String = String.Empty
    Friend ReadOnly Property Text As String
      Get
        Return _Text
      End Get
    End Property

    Private _Number As Double = Double.MinValue
    Friend ReadOnly Property [Number] As Double
      Get
        Return _Number
      End Get
    End Property

    Private _IsNull As Boolean = False
    Friend ReadOnly Property IsNull As Boolean
      Get
        Return _IsNull
      End Get
    End Property
    Friend ReadOnly Property IsNumeric As Boolean
      Get
        ' A number counts as present unless it is NaN; a table cell without qNum gets NaN and so
        ' is not numeric.
        If Double.IsNaN([Number]) Then Return False Else Return True
      End Get
    End Property

    Private _Attributes As QsAttributeExpressionCollection = Nothing
    Friend ReadOnly Property Attributes As QsAttributeExpressionCollection
      Get
        Return _Attributes
      End Get
    End Property
#End Region

#Region "Construction"
    Friend Sub New(ByVal pText As String, ByVal pNumber As Double, ByVal pIsNull As Boolean, ByVal pAttributes As QsAttributeExpressionCollection)
      _Text = pText
      _Number = pNumber
      _IsNull = pIsNull
      _Attributes = pAttributes
    End Sub
#End Region

#Region "Methods"
    Friend Shared Function FromNxCellJsonObject(ByVal pObject As JsonObject, ByVal pMaximumIndex As Integer) As QsNxCell
      Return New QsNxCell(pObject.GetString("qText", ""), pObject.GetDouble("qNum", Double.NaN), pObject.GetBoolean("qIsNull", False), GetAttributes(pObject, pMaximumIndex))
    End Function

    Friend Shared Function FromNxPivotValuePointJsonObject(ByVal pObject As JsonObject) As QsNxCell
      ' Pivot points default qNum to 0, so they always read as numeric. Their null flag comes from
      ' qType being "u" in any case.
      Return New QsNxCell(pObject.GetString("qText", ""), pObject.GetDouble("qNum", 0), (pObject.GetString("qType", "").ToLower = "u"), GetAttributes(pObject, Integer.MaxValue))
    End Function

    Private Shared Function GetAttributes(ByVal pObject As JsonObject, ByVal pMaximumIndex As Integer) As QsAttributeExpressionCollection
      Dim lAttributes As New List(Of QsDual)
      Dim lValues As JsonArray = Nothing : lValues = pObject.GetArray("qAttrExps/qValues", Nothing) : If lValues IsNot Nothing Then
        For lIndex As Integer = 0 To lValues.Count - 1
          ' pMaximumIndex is inclusive: with 2, values 0, 1 and 2 are kept and the loop stops at
          ' index 3. Integer.MaxValue keeps them all.
          If lIndex > pMaximumIndex Then Exit For
          With lValues(lIndex)
            lAttributes.Add(New QsDual(.GetDouble("qNum", 0), .GetString("qText", "")))
          End With
        Next
      End If
      ' Without qValues, the collection is built from an empty array rather than Nothing.
      Return New QsAttributeExpressionCollection(lAttributes.ToArray())
    End Function
#End Region

  End Class
End Namespace
