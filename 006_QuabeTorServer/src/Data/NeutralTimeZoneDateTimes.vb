Namespace Data

    ''' <summary>
    ''' Represents the neutral date and time (without any time zone information) in which the <see cref="TimeSpan" /> of the system time zone as stored in persistency is neutralized. 
    ''' </summary>
    ''' <remarks></remarks>
    Friend Structure NeutralDateTime

        ''' <summary>
        ''' The raw value is kept, and the neutral conversion is applied on every read of Value.
        ''' </summary>
        Private Property UnderlyingValue As Date

        Friend ReadOnly Property Value As Date
            Get
                ' Date.MaxValue skips the conversion and comes back unchanged, so comparisons
                ' against Date.MaxValue still match. A default instance holds Date.MinValue, which
                ' is not exempted.
                If Me.UnderlyingValue = Date.MaxValue Then
                    Return Date.MaxValue

                Else
                    Return DateTimeSupporter.GetNeutralDateTime(Me.UnderlyingValue)

                End If

            End Get

        End Property

        Friend Sub New(ByVal pValue As Date)
            Me.UnderlyingValue = pValue

        End Sub

        Public Shared Widening Operator CType(ByVal pValue As Date) As NeutralDateTime
            Return New NeutralDateTime With {.UnderlyingValue = pValue}

        End Operator

        ''' <summary>
        ''' This returns the converted Value, not the stored one, so a round trip through this type
        ''' can change the date.
        ''' </summary>
        Public Shared Widening Operator CType(ByVal pValue As NeutralDateTime) As Date
            Return pValue.Value

        End Operator

    End Structure

    ''' <summary>
    ''' Represents the neutral date and time (without any time zone information) at the minute level in which both the <see cref="TimeSpan" /> of the system time zone as stored in persistency and also the additional <see cref="TimeSpan" /> because of specified day and time savings are neutralized. 
    ''' </summary>
    ''' <remarks></remarks>
    Friend Structure NeutralMinuteDateTime

        Private Property UnderlyingValue As Date

        Friend ReadOnly Property Value As Date
            Get
                ' Date.MaxValue skips both steps and comes back unchanged.
                If Me.UnderlyingValue = Date.MaxValue Then
                    Return Date.MaxValue

                Else
                    ' Reduction to minute level happens before neutralizing, not after.
                    Return DateTimeSupporter.GetNeutralDateTime(DateTimeSupporter.GetMinuteDateTime(Me.UnderlyingValue))

                End If

            End Get

        End Property

        Friend Sub New(ByVal pValue As Date)
            Me.UnderlyingValue = pValue

        End Sub

        Public Shared Widening Operator CType(ByVal pValue As Date) As NeutralMinuteDateTime
            Return New NeutralMinuteDateTime With {.UnderlyingValue = pValue}

        End Operator

        ''' <summary>
        ''' This returns the converted Value, so a round trip can change the date.
        ''' </summary>
        Public Shared Widening Operator CType(ByVal pValue As NeutralMinuteDateTime) As Date
            Return pValue.Value

        End Operator

    End Structure

    ''' <summary>
    ''' Represents the neutral date and time (without any time zone information) at the day level in which both the <see cref="TimeSpan" /> of the system time zone as stored in persistency and also the additional <see cref="TimeSpan" /> because of specified day and time savings are neutralized. 
    ''' </summary>
    ''' <remarks></remarks>
    Friend Structure NeutralDayDateTime

        Private Property UnderlyingValue As Date

        Friend ReadOnly Property Value As Date
            Get
                ' Date.MaxValue skips both steps and comes back unchanged.
                If Me.UnderlyingValue = Date.MaxValue Then
                    Return Date.MaxValue

                Else
                    ' Reduction to day level happens before neutralizing, in the same order as for
                    ' the minute variant.
                    Return DateTimeSupporter.GetNeutralDateTime(DateTimeSupporter.GetDayDateTime(Me.UnderlyingValue))

                End If

            End Get

        End Property

        Friend Sub New(ByVal pValue As Date)
            Me.UnderlyingValue = pValue

        End Sub

        Public Shared Widening Operator CType(ByVal pValue As Date) As NeutralDayDateTime
            Return New NeutralDayDateTime With {.UnderlyingValue = pValue}

        End Operator

        ''' <summary>
        ''' This returns the converted Value, so a round trip can change the date.
        ''' </summary>
        Public Shared Widening Operator CType(ByVal pValue As NeutralDayDateTime) As Date
            Return pValue.Value

        End Operator

    End Structure

End Namespace
