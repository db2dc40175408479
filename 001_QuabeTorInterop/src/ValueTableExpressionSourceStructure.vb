''' <summary>
''' Expression source that refers to a value table, defaulting to Nothing.
''' </summary>
Public Class ValueTableExpressionSourceStructure
	Inherits ExpressionSourceStructure

	<InteropStructureProperty>
	Public Property ValueTable As ValueTableStructure = Nothing


End Class
