' Lists the kinds of expression the designer tells apart, stored as Byte values that run from 0 to
' 13 without gaps.
Namespace Data
Friend Enum ExpressionType As Byte
    DefaultDynamic = 0
    ReportParameter = 1
    FilterValue = 2
    DataTableCellStyleProperty = 3
    CultureName = 4
    GlobalVariable = 5
    CustomDataTableCellValue = 6
    DataTableCellSelectorCondition = 7
    DataTableColumnWidth = 8
    DataTableColumnSelector = 9
    DataTableRowHeight = 10
    HubInputFieldCustomValue = 11
    DataTablePostProcessor = 12
    RepeatedFilterValues = 13
End Enum
End Namespace
