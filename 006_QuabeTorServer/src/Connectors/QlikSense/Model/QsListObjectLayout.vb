' Reads a list object's layout JSON into fixed values: the data size and how many field values sit
' in each selection state. The constructor hands the object and JSON to the base layout, then
' reads each number once by slash-separated path under qListObject, so later edits to the JSON are
' not reflected here. QsListObject.GetData uses Size.Columns with the locked, selected and
' optional counts to lay out consecutive pages, reading locked values first, then selected, then
' optional.
Imports QuabeTor.Server.Json

Namespace Connectors.QlikSense.Model

    Friend Class QsListObjectLayout : Inherits QsGenericObjectLayout

#Region "Member declarations"
        ''' <summary>
        ''' The Integer.MinValue defaults never survive, because the only constructor assigns every
        ''' field from the JSON, falling back to 0.
        ''' </summary>
        Private _Size As QsDataSize = Nothing
        Private _LockedValueCount As Integer = Integer.MinValue
        Private _SelectedValueCount As Integer = Integer.MinValue
        Private _OptionalValueCount As Integer = Integer.MinValue
        Private _DeselectedValueCount As Integer = Integer.MinValue
        Private _AlternativeValueCount As Integer = Integer.MinValue
        Private _ExcludedValueCount As Integer = Integer.MinValue
        Private _SelectedExcludedValueCount As Integer = Integer.MinValue
        Private _LockedExcludedValueCount As Integer = Integer.MinValue
#End Region 'Member declarations

#Region "Properties"
        Friend ReadOnly Property Size As QsDataSize
            Get
                Return Me._Size
            End Get
        End Property

        Friend ReadOnly Property LockedValueCount As Integer
            Get
                Return Me._LockedValueCount
            End Get
        End Property

        Friend ReadOnly Property SelectedValueCount As Integer
            Get
                Return Me._SelectedValueCount
            End Get
        End Property

        Friend ReadOnly Property OptionalValueCount As Integer
            Get
                Return Me._OptionalValueCount
            End Get
        End Property

        Friend ReadOnly Property DeselectedValueCount As Integer
            Get
                Return Me._DeselectedValueCount
            End Get
        End Property

        Friend ReadOnly Property AlternativeValueCount As Integer
            Get
                Return Me._AlternativeValueCount
            End Get
        End Property

        Friend ReadOnly Property ExcludedValueCount As Integer
            Get
                Return Me._ExcludedValueCount
            End Get
        End Property

        Friend ReadOnly Property SelectedExcludedValueCount As Integer
            Get
                Return Me._SelectedExcludedValueCount
            End Get
        End Property

        Friend ReadOnly Property LockedExcludedValueCount As Integer
            Get
                Return Me._LockedExcludedValueCount
            End Get
        End Property
#End Region 'Properties

#Region "Methods"
        Friend Sub New(pListObject As QsListObject, pLayoutJsonObject As JsonObject)
            MyBase.New(pListObject, pLayoutJsonObject)

            ' qcy is passed first and qcx second, so this order must match the parameter order of
            ' QsDataSize's constructor.
            Me._Size = New QsDataSize(pLayoutJsonObject.GetInt32("qListObject/qSize/qcy", 0), pLayoutJsonObject.GetInt32("qListObject/qSize/qcx", 0))

            ' A missing state count becomes 0, which gives a page of height 0 in GetData. Example:
            ' locked 2, selected 3, optional 5 gives pages starting at rows 0, 2 and 5 with
            ' heights 2, 3 and 5.
            Me._LockedValueCount = pLayoutJsonObject.GetInt32("qListObject/qDimensionInfo/qStateCounts/qLocked", 0)
            Me._SelectedValueCount = pLayoutJsonObject.GetInt32("qListObject/qDimensionInfo/qStateCounts/qSelected", 0)
            Me._OptionalValueCount = pLayoutJsonObject.GetInt32("qListObject/qDimensionInfo/qStateCounts/qOption", 0)
            Me._DeselectedValueCount = pLayoutJsonObject.GetInt32("qListObject/qDimensionInfo/qStateCounts/qDeselected", 0)
            Me._AlternativeValueCount = pLayoutJsonObject.GetInt32("qListObject/qDimensionInfo/qStateCounts/qAlternative", 0)
            Me._ExcludedValueCount = pLayoutJsonObject.GetInt32("qListObject/qDimensionInfo/qStateCounts/qExcluded", 0)
            Me._SelectedExcludedValueCount = pLayoutJsonObject.GetInt32("qListObject/qDimensionInfo/qStateCounts/qSelectedExcluded", 0)
            Me._LockedExcludedValueCount = pLayoutJsonObject.GetInt32("qListObject/qDimensionInfo/qStateCounts/qLockedExcluded", 0)

        End Sub
#End Region 'Methods

    End Class

End Namespace
