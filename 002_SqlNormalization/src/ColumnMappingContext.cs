using EvdeFen.Sql;

namespace SqlNormalization
{
	/// <summary>
	/// Carries the clause being visited, so rules can rewrite differently in, say, WHERE versus
	/// SELECT.
	/// </summary>
	internal sealed class ColumnMappingContext
	{
		public CLAUSE_TYPE Clause;
	}
}
