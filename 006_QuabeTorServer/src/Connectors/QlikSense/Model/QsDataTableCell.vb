' Describes one cell of a data table: its type, its dual value, a null flag, its attribute
' expressions and the dimension or measure that produced it. Every field is set once in the
' constructor. The other members derive from these fields, either by testing for emptiness or by
' narrowing the provider to a dimension or a measure.
Namespace Connectors.QlikSense.Model

  Friend Class QsDataTableCell

#Region "Instance Variables"

    Private _Type As QsDataTableCellType = QsDataTableCellType.Filler
    Private _Value As QsDual = Nothing
    Private _IsNull As Boolean = False
    Private _Attributes As QsAttributeExpressionCollection = Nothing
    Private _ValueProvider As QsValueProvider = Nothing

#End Region

#Region "Instance Properties"

    Friend ReadOnly Property Type As QsDataTableCellType
      Get
        Return _Type
      End Get
    End Property

    Friend ReadOnly Property Value As QsDual
      Get
        Return _Value
      End Get
    End Property

    Friend ReadOnly Property IsNull As Boolean
      Get
        Return _IsNull
      End Get
    End Property

    Friend ReadOnly Property IsEmpty As Boolean
      Get
        ' A cell is empty when it is flagged null, or when its number is NaN and its text is
        ' empty. So (NaN, "") is empty, but (0, "") and (NaN, "x") are not. Value must be set
        ' whenever IsNull is False, because it is read in that case.
        Return If(Me.IsNull, True, If(Double.IsNaN(Me.Value.Number) AndAlso Me.Value.Text = String.Empty, True, False))
      End Get
    End Property

    Friend ReadOnly Property Attributes As QsAttributeExpressionCollection
      Get
        Return _Attributes
      End Get
    End Property

    ''' <summary>
    ''' Being the default property, cell(2) is shorthand for Attributes.HasAttribute(2).
    ''' </summary>
    Default Friend ReadOnly Property HasAttribute(ByVal pIndex As Integer) As Boolean
      Get
        Return Me.Attributes.HasAttribute(pIndex)
      End Get
    End Property

    Friend ReadOnly Property Dimension As QsDimension
      Get
        ' Gives Nothing when the provider is a measure or is missing, so callers test the result
        ' instead of handling a failed cast.
        Return If(TypeOf Me.ValueProvider Is QsDimension, DirectCast(Me.ValueProvider, QsDimension), Nothing)
      End Get
    End Property

    Friend ReadOnly Property Measure As QsMeasure
      Get
        ' The mirror of Dimension: Nothing unless the provider is a QsMeasure.
        Return If(TypeOf Me.ValueProvider Is QsMeasure, DirectCast(Me.ValueProvider, QsMeasure), Nothing)
      End Get
    End Property

    Friend ReadOnly Property ValueProvider As QsValueProvider
      Get
        Return _ValueProvider
      End Get
    End Property

#End Region

#Region "Constructors"

    Friend Sub New(ByVal pType As QsDataTableCellType, ByVal pValue As QsDual, ByVal pIsNull As Boolean, ByVal pAttributes As QsAttributeExpressionCollection, ByVal pValueProvider As QsValueProvider)

      _Type = pType
      _Value = pValue
      _IsNull = pIsNull
      _Attributes = pAttributes
      _ValueProvider = pValueProvider

    End Sub

#End Region

  End Class
End Namespace
