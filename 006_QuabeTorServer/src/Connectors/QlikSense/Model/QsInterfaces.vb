Namespace Connectors.QlikSense.Model

  ''' <summary>
  ''' An object of the Qlik engine that a handle refers to.
  ''' </summary>
  Friend Interface IQsEngineObject
    ReadOnly Property TypeIdentifier As String
    Sub Invalidate()
    Sub AssignNewHandle(pHandle As Integer)
  End Interface

  ''' <summary>
  ''' A generic object of a Qlik app, with its layout.
  ''' </summary>
  Friend Interface IQsGenericObject
    Inherits IQsEngineObject
    ReadOnly Property Layout As IQsGenericObjectLayout
    Sub ApplyPatches(pPatches As QsNxPatch())
    Sub ApplySoftPatches(pPatches As QsNxPatch())
  End Interface

  ''' <summary>
  ''' The layout of a generic object.
  ''' </summary>
  Friend Interface IQsGenericObjectLayout
  End Interface

  ''' <summary>
  ''' A generic object that holds other generic objects.
  ''' </summary>
  Friend Interface IQsGenericObjectContainer
    Function GetGenericObjectIdentifiers() As IEnumerable(Of QsGenericObjectIdentifier)
  End Interface

  ''' <summary>
  ''' The kind of a cell of a data table read from a hypercube.
  ''' </summary>
  Friend Enum QsDataTableCellType As Byte
    Data
    TopHeader
    DataTopHeader
    DataLeftHeader
    EmptyTopHeader
    EmptyLeftHeader
    SubTotal
    SubTotalsTopHeader
    SubTotalsLeftHeader
    Total
    TotalsTopHeader
    TotalsLeftHeader
    Filler
  End Enum

  ''' <summary>
  ''' The type of a Qlik number format (qType).
  ''' </summary>
  Friend Enum QsNumberFormatType As Byte
    UnknownType
    AsciiType
    IntegerType
    RealType
    FixType
    MoneyType
    DateType
    TimeType
    TimeStampType
    IntervalType
  End Enum

  ''' <summary>
  ''' The data type of a value read from a Qlik app.
  ''' </summary>
  Friend Enum QsDataType As Byte
    Unknown
    Text
    Number
    DateTime
  End Enum

  ''' <summary>
  ''' How a value shown as an image holds its image: as a label or as a URL.
  ''' </summary>
  Friend Enum QsImageRepresentationType As Byte
    None
    DataContainsLabel
    DataContainsUrl
  End Enum

  ''' <summary>
  ''' The mode of a hypercube (qMode).
  ''' </summary>
  Friend Enum QsHyperCubeMode As Byte
    Straight
    Pivot
    PivotStack
    Tree
    Dynamic
  End Enum

End Namespace
