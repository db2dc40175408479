/*
 * ColumnMappingRule is the base for mapping rules, and every member defaults to no mapping. Both
 * predicates return false and both mapping methods return null, so a subclass must override the
 * pair it relies on.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
	internal abstract class ColumnMappingRule : ColumnMapping2
	{
		public virtual SqlExpression MapColumnExpression(SqlColumn col)
		{
			SqlExpression ret = null;
			
			return ret;
		}

		public virtual bool IsMappedColumn(SqlColumn col)
		{
			bool ret = false;
			
			return ret;
		}

		public virtual SqlExpression RewriteColumn(SqlColumn col, ColumnMappingContext context)
		{
			SqlExpression ret = null;
			
			return ret;
		}

		public virtual bool CanRewriteColumn(SqlColumn col, ColumnMappingContext context)
		{
			bool ret = false;
			
			return ret;
		}
	}
}
