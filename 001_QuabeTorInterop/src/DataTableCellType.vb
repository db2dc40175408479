''' <summary>
''' Classifies table cells as data, total or subtotal cells, each of which also has a top header
''' form and a left header form, plus filler cells.
''' </summary>
Public Enum DataTableCellType As Byte
    DataTopHeader
    TotalsTopHeader
    SubTotalsTopHeader
    DataLeftHeader
    TotalsLeftHeader
    SubTotalsLeftHeader
    Data
    Total
    SubTotal
    Filler
End Enum
