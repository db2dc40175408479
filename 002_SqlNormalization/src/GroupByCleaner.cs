using System;
using EvdeFen.Sql;

/// <summary>
/// GroupByCleaner removes GROUP BY clauses that contain only an empty expression list.
/// </summary>
namespace SqlNormalization
{
	/// <summary>
	/// Removes a GROUP BY clause whose only entry is an empty expression list. Unions are handled
	/// by recursing into both sides.
	/// </summary>
	internal sealed class GroupByCleaner : StatementHandler
	{
		public GroupByCleaner(StatementHandler parent, ItemCollection<System.Exception> errors) : base(parent, errors)
		{
		}

		public override void Handle(SqlStatement statement, IDataMetadata metadata, CommonTableScope scope)
		{
			// Normalize query statement.
			if (statement is SqlQueryStatement)
			{
				// Normalize SqlSelectUnionStatement.
				if (statement is SqlSelectUnionStatement)
				{
				    Handle(((SqlSelectUnionStatement) statement).GetLeft(), metadata, scope);
				    Handle(((SqlSelectUnionStatement) statement).GetRight(), metadata, scope);
				}
				else
				{
				    var select = (SqlSelectStatement) statement;
                    var modifier = new MetadataModifier(this, this.Errors, metadata, scope);
					// Metadata modification runs before the check, so the check sees the modified
					// clause.
					modifier.ModifySafely(select);

					// Clear group by clause which contains only an empty expression list.
					if (select.GetGroupBy() != null && select.GetGroupBy().Size() == 1 && select.GetGroupBy().Get(0) is SqlExpressionList && (((SqlExpressionList) select.GetGroupBy().Get(0)).GetExprList().Length == 0))
                    {
                        SqlCollection<SqlExpression> groupBy = select.GetGroupBy();
						// Clears the shared collection in place, which leaves the statement with
						// no GROUP BY entries.
						groupBy.Clear();
					}
				}
			}
		}
	}
}
