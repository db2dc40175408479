' Keeps a cell's attribute values as an array of QsDual slots, where Nothing marks an absent
' attribute. HasAttribute tests a slot, and GetAttribute returns either the stored value or a NaN
' placeholder, so callers never receive Nothing.
Namespace Connectors.QlikSense.Model
  Friend Class QsAttributeExpressionCollection

#Region "Instance Variables"

    Private _Duals As QsDual() = Nothing

#End Region

#Region "Instance Properties"

    Private ReadOnly Property Duals As QsDual()
      Get
        Return _Duals
      End Get
    End Property

    Friend ReadOnly Property Count As Integer
      Get
        Return Duals.Length
      End Get
    End Property

#End Region

#Region "Constructors"

    Friend Sub New(ParamArray pValues As QsDual())

      Dim tValues As New List(Of QsDual)
      For i As Integer = 0 To pValues.Length - 1
        Dim tDual As QsDual = pValues(i)
        ' A numeric dual with empty text counts as missing: (5, "") becomes an empty slot, while
        ' (NaN, "") and (5, "x") are kept as given.
        If tDual.IsNumeric AndAlso tDual.Text = String.Empty Then
          tValues.Add(Nothing)
        Else
          tValues.Add(pValues(i))
        End If
        tDual = Nothing
      Next i
      _Duals = tValues.ToArray

    End Sub

#End Region

#Region "Instance Methods"

    Friend Function HasAttribute(ByVal pIndex As Integer) As Boolean

      ' Only the upper bound is checked, so index 3 in a three-slot array reports False rather
      ' than throwing.
      If pIndex > Me.Duals.Count - 1 Then
        Return False
      Else
        Return If(Me.Duals(pIndex) Is Nothing, False, True)
      End If

    End Function

    Friend Function GetAttribute(ByVal pIndex As Integer) As QsDual

      If Not Me.HasAttribute(pIndex) Then
        ' Absent attributes come back as a fresh (NaN, "") dual, whose IsNumeric is False.
        Return New QsDual(Double.NaN, String.Empty)
      Else
        Return Me.Duals(pIndex)
      End If

    End Function

#End Region

  End Class
End Namespace
