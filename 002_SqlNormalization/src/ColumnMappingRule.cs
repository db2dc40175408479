/*
 * Abstract base for ColumnMapping2 whose virtual members by default map and rewrite no column, so
 * subclasses override only the cases they handle.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
	internal abstract class ColumnMappingRule : ColumnMapping2
	{
		public virtual SqlExpression MapColumnExpression(SqlColumn col)
		{
			return null;
		}

		public virtual bool IsMappedColumn(SqlColumn col)
		{
			return false;
		}

		public virtual SqlExpression RewriteColumn(SqlColumn col, ColumnMappingContext context)
		{
			return null;
		}

		/// <summary>
		/// Returning false here matches the null that RewriteColumn returns by default.
		/// </summary>
		public virtual bool CanRewriteColumn(SqlColumn col, ColumnMappingContext context)
		{
			return false;
		}
	}
}
