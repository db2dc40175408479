''' <summary>
''' Contract for report structures that carry a culture name held as an expression structure rather
''' than as a plain string.
''' </summary>
Public Interface ICultureAwareReportStructure

    Property CultureName As ExpressionStructure

End Interface
