/*
 * Rewrites a two-table SELECT so that its tables trade places, using the table pair carried by the
 * exception that asked for the inversion. Modify swaps the first two entries of a multi-table list
 * in place. Otherwise it lets the base visitor walk the join chain, where each table of the pair
 * is rebuilt from the other and LEFT and RIGHT joins flip. Afterwards any bare * in the root
 * statement is split into one wildcard per table.
 */
#pragma warning disable 1591

using System;
using EvdeFen.Sql;

namespace SqlNormalization {
	sealed class JoinInversionModifier : EvdeFen.Sql.SqlModifier {

		private static bool IsSameTable(EvdeFen.Sql.SqlTable a, EvdeFen.Sql.SqlTable c)
		{
			return StringComparisons.EqualsIgnoreCase(a.GetName(), c.GetName());
		}

		private EvdeFen.Sql.SqlSelectStatement statement;

		private EvdeFen.Sql.SqlTable leftTable;
		private EvdeFen.Sql.SqlTable rightTable;



		public JoinInversionModifier(EvdeFen.Sql.SqlStatement q, QueryModificationException error, IStatementLogger logger)
		{
			logger.LogOperation("2-tables join inversion required to proceed with optimization.", LogLevel.Debug);


			// The payload must be a TablePair; any other payload type makes this cast throw before
			// the checks below run.
			TablePair pair = (TablePair)error.GetPayload();
			this.leftTable = pair.GetLeftTable();
			this.rightTable = pair.GetRightTable();

			// Rejects a non-SELECT statement, a missing table, or a pair whose left table's name
			// differs from the statement's main table, compared without regard to case.
			if(!(q is EvdeFen.Sql.SqlSelectStatement) || this.leftTable == null  || this.rightTable == null || !IsSameTable(q.GetTable(), this.leftTable))
				throw DriverErrors.CreateFromRecord(new EvdeFen.Sql.ErrorRecord("Internal join modification error."));
			
			statement = (EvdeFen.Sql.SqlSelectStatement)q;
		}

		/// <summary>
		/// LEFT and RIGHT swap because their operands swap places, INNER and FULL give the same
		/// result either way, and any other join type is refused.
		/// </summary>
		private JoinType InvertJoinType(JoinType joinType)
		{
			if (joinType == JoinType.RIGHT)
				return JoinType.LEFT;
			else if (joinType == JoinType.LEFT)
				return JoinType.RIGHT;
			else if(joinType == JoinType.INNER || joinType == JoinType.FULL) {
				return joinType;
			}
			else {
				throw DriverErrors.CreateFromRecord(new EvdeFen.Sql.ErrorRecord("Internal join modification error."));
			}
		}

		/// <summary>
		/// Replaces the first unqualified * with a wildcard for leftTable and inserts one for
		/// rightTable at the same index, then stops. It returns whether a replacement happened, so
		/// the caller can repeat until none is found.
		/// </summary>
		private bool ExpandWildcard(EvdeFen.Sql.SqlCollection<SqlColumn> columns)
		{
            bool fInitAllCloned = false;

			for (int i = 0; i < columns.Size(); ++i)
			{
				SqlColumn column = columns.Get(i);

				EvdeFen.Sql.SqlTable table = column.GetTable();

				if (table == null && column.GetColumnName().Equals("*"))
				{
					SqlWildcardColumn wc1 = new SqlWildcardColumn(this.rightTable);
					SqlWildcardColumn wc2 = new SqlWildcardColumn(this.leftTable);

					columns.Set(i, wc2);
					columns.Add(i, wc1);

                    fInitAllCloned = true;
                    break;
				}

			}

            return fInitAllCloned;
		}

		protected override bool Modify(SqlStatement st)
		{
			bool modified = false;

			if((st is SqlSelectStatement)) {
				EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlTable> tables = ((SqlSelectStatement)st).GetTables();
				if (tables.Size() > 1) {
					 EvdeFen.Sql.SqlTable r = tables.Get(0), t = tables.Get(1);
					 tables.Set(0, t);
					 tables.Set(1, r);
					 // The fields follow the swap, so a bare * still expands in the original order.
					 this.leftTable = t;
					 this.rightTable = r;
					 modified = true;
				}
			}

			if(!modified)
				modified = base.Modify(st);


			// Wildcards are expanded only for the statement given to the constructor, not for
			// nested statements the base visitor may reach.
			if (modified == true) {
				if (st == statement) {
					EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn> k = statement.GetColumns();

					while (true) {
						if (!ExpandWildcard(k)) break;						
					}
				}
			}

			return modified;
		}

		protected override EvdeFen.Sql.SqlJoin Visit(EvdeFen.Sql.SqlJoin x)
		{

			if(x == null) 
				return null;

			EvdeFen.Sql.SqlConditionNode condition = x.GetCondition();
			return new EvdeFen.Sql.SqlJoin(this.InvertJoinType(x.GetJoinType()), Visit(x.GetTable()), condition, x.IsEach(), x.HasOuter());
		}

		protected override EvdeFen.Sql.SqlTable Visit(EvdeFen.Sql.SqlTable table)
		{
			EvdeFen.Sql.SqlTable result, replacement;

			if (table == this.leftTable) {

				// The nested join is visited before leftTable is reassigned, so a right table
				// reached inside it is still rebuilt from the original left table.
				replacement = new EvdeFen.Sql.SqlTable.Builder(this.rightTable).SetJoin(Visit(table.GetJoin())).Build();

				this.leftTable = replacement;
				
				result = replacement;

			}
			else if (table == this.rightTable)
			{
				EvdeFen.Sql.SqlTable r = new EvdeFen.Sql.SqlTable.Builder(this.leftTable).SetJoin(Visit(table.GetJoin())).Build();

				this.rightTable = r;

				result = r;
			}
			else
				result = table;

			return result;
		}
	}




	sealed class TablePair {
		EvdeFen.Sql.SqlTable left;
		EvdeFen.Sql.SqlTable right;
		
		public TablePair(EvdeFen.Sql.SqlTable a, EvdeFen.Sql.SqlTable e)
		{
			left = a;
			right = e;
		}

		public EvdeFen.Sql.SqlTable GetLeftTable() { return left; }
		public EvdeFen.Sql.SqlTable GetRightTable() { return right; }
	}
}
