/*
 * Walks the table references of a statement and reports each visited table to the listener through
 * Filter(null, table) before the base SqlModifier continues into it. A select visits its table
 * list; any other statement visits its single table, if it has one.
 */
using EvdeFen.Sql;

namespace SqlNormalization {
	internal sealed class TableReferenceVisitor : SqlModifier {
		private IJoinListener listener;
		
		public TableReferenceVisitor(IJoinListener collector) {
			listener = collector;
		}
		
		public void VisitStatement(SqlStatement query) {
			this._clause = CLAUSE_TYPE.TABLE;
			
			if (query is SqlSelectStatement) {
				SqlSelectStatement select = (SqlSelectStatement) query;
				this.Visit<SqlTable>(select.GetTables());
			}
			else if (query.GetTable() != null) {
				this.Visit(query.GetTable());
			}
		}
		
		protected override SqlTable Visit(SqlTable node) {
			listener.Filter(null, node);
			
			return base.Visit(node);
		}
	}
}
