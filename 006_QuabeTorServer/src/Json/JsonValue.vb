' Wraps a single JSON scalar (boolean, number or string) as a JsonNode. Instances are built
' through FromValue, which turns .NET values into one of four stored types: Boolean, Decimal,
' Double or String. ToJsonString writes that stored value as JSON text, and the Get* overrides
' convert it back on read with System.Convert.
Namespace Json
    Friend Class JsonValue
        Inherits JsonNode

#Region "Properties"

        Private _Value As Object = Nothing
        Friend ReadOnly Property Value As Object
            Get
                Return _Value
            End Get
        End Property

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Private, so instances come only from FromValue. The check keeps the stored value
        ''' non-null and one of the four types that ToJsonString can write.
        ''' </summary>
        Private Sub New(pValue As Object)
            If pValue Is Nothing Then Throw New Exception("A JSON value cannot contain null.")
            If TypeOf pValue Is Boolean = False AndAlso TypeOf pValue Is Decimal = False AndAlso TypeOf pValue Is Double = False AndAlso TypeOf pValue Is String = False Then Throw New Exception("A JSON value cannot be of type '" & pValue.GetType.Name & ".")

            _Value = pValue
        End Sub

#End Region

#Region "Methods"

        ''' <summary>
        ''' Returns Nothing, not a JsonValue, for null and DBNull, so callers must handle a missing
        ''' node. NaN and infinities become strings because JSON has no number literal for them.
        ''' </summary>
        Friend Shared Function FromValue(pValue As Object) As JsonValue
            If pValue Is Nothing Then
                Return Nothing
            ElseIf IsDBNull(pValue) Then
                Return Nothing
            ElseIf TypeOf pValue Is JsonValue Then
                Return New JsonValue(DirectCast(pValue, JsonValue).Value)
            ElseIf TypeOf pValue Is Double AndAlso Double.IsNaN(pValue) Then
                Return FromValue("NaN")
            ElseIf TypeOf pValue Is Double AndAlso Double.IsInfinity(pValue) Then
                ' Invariant formatting makes Double.PositiveInfinity the string "Infinity", which
                ' is stored and later written as a quoted string.
                Return FromValue(DirectCast(pValue, Double).ToString(Globalization.CultureInfo.InvariantCulture))
            Else
                Select Case pValue.GetType
                    Case GetType(Boolean)
                        Return New JsonValue(System.Convert.ToBoolean(pValue))
                    ' Every listed integer width is stored as Decimal, so Int32 42 is written as
                    ' 42 by the Decimal branch. SByte and the unsigned types fall to Else and
                    ' throw.
                    Case GetType(Byte), GetType(Int16), GetType(Int32), GetType(Int64)
                        Return New JsonValue(System.Convert.ToDecimal(pValue))
                    Case GetType(Single)
                        ' Passing the value back into FromValue as a Double sends a NaN or
                        ' infinite Single down the same string path.
                        Return FromValue(System.Convert.ToDouble(pValue))
                    Case GetType(Double)
                        Return New JsonValue(DirectCast(pValue, Double))
                    Case GetType(Decimal)
                        Return New JsonValue(DirectCast(pValue, Decimal))
                    Case GetType(String)
                        Return New JsonValue(DirectCast(pValue, String))
                    Case GetType(Guid)
                        Return New JsonValue(DirectCast(pValue, Guid).ToString)
                    Case Else
                        Throw New Exception("JSON values cannot be constructed from values of type '" & pValue.GetType.Name & "'.")
                End Select
            End If
        End Function

        ''' <summary>
        ''' Numbers use the invariant culture, so the decimal separator is always a point and never
        ''' a locale comma that JSON would reject.
        ''' </summary>
        Friend Overrides Sub ToJsonString(pJson As System.Text.StringBuilder)
            Select Case Value.GetType
                Case GetType(Boolean)
                    If DirectCast(Value, Boolean) Then
                        pJson.Append("true")
                    Else
                        pJson.Append("false")
                    End If
                Case GetType(Double)
                    pJson.Append(DirectCast(Value, Double).ToString("G25", Globalization.CultureInfo.InvariantCulture))
                Case GetType(Decimal)
                    pJson.Append(DirectCast(Value, Decimal).ToString("G29", Globalization.CultureInfo.InvariantCulture))
                Case GetType(String)
                    pJson.Append(JsonSupporter.GetStringLiteral(DirectCast(Value, String)))
                Case Else
                    Throw New Exception("The JSON value type '" & Me.Value.GetType.Name & "' is not supported.")
            End Select
        End Sub

        Friend Overrides Function GetValue() As Object
            Return Value
        End Function

        ''' <summary>
        ''' Getters follow System.Convert rules. A Decimal 2.5 read through GetInt32 rounds to even
        ''' and gives 2, and a string read through GetBoolean must be "True" or "False" in any
        ''' letter case.
        ''' </summary>
        Friend Overrides Function GetBoolean() As Boolean
            Return System.Convert.ToBoolean(GetValue())
        End Function

        Friend Overrides Function GetByte() As Byte
            Return System.Convert.ToByte(GetValue())
        End Function

        Friend Overrides Function GetInt16() As Int16
            Return System.Convert.ToInt16(GetValue())
        End Function

        Friend Overrides Function GetInt32() As Int32
            Return System.Convert.ToInt32(GetValue())
        End Function

        Friend Overrides Function GetInt64() As Int64
            Return System.Convert.ToInt64(GetValue())
        End Function

        Friend Overrides Function GetSingle() As Single
            Return System.Convert.ToSingle(GetValue())
        End Function

        Friend Overrides Function GetDouble() As Double
            Return System.Convert.ToDouble(GetValue())
        End Function

        Friend Overrides Function GetDecimal() As Decimal
            Return System.Convert.ToDecimal(GetValue())
        End Function

        Friend Overrides Function GetString() As String
            Return System.Convert.ToString(GetValue())
        End Function

        ''' <summary>
        ''' Parses the string form, so a value created from a Guid round-trips, while a non-GUID
        ''' string throws a FormatException.
        ''' </summary>
        Friend Overrides Function GetGuid() As Guid
            Return New Guid(GetString())
        End Function

#End Region

    End Class

End Namespace
