/*
 * Builds sets of source-table columns that are tied together by equality conditions, for use in
 * propagating criteria. Construction runs Initialize, which passes one EqualityClasses through
 * CollectEqualities for each source table. That method first recurses into nested joins, then
 * reads the table's dependency terms from the condition builder. Sets holding a single column are
 * dropped afterwards, and the rest are logged unless the logger is a NullTraceWriter.
 * GetEqualities returns null when no set remains.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using SqlNormalization;
using EvdeFen.Sql;

namespace SqlNormalization
{
	/// <summary>
	/// Equalities between columns of the source tables, used to propagate criteria
	/// </summary>
	internal class CriteriaPropagator : ItemCollection<ColumnOptions2>
	{
		/// <summary>
		/// Equivalent columns relationships
		/// </summary>
		private EqualityClasses equalities;

		/// <summary>
		/// Initialize new instance with source tables
		/// </summary>
		public CriteriaPropagator(ItemCollection<SqlTable> objSource, ConditionBuilder objCondition, ColumnLookup objPlan, IStatementLogger options)
		{
			// When tracing is enabled, Initialize returns early, so equalities stays null.
			Initialize(objSource, objCondition, objPlan, options);
		}

		private EqualityClasses CollectEqualities(SqlTable objSource, ConditionBuilder objCondition, ColumnLookup objPlan, EqualityClasses objConnection)
		{

			if (objSource.IsNestedJoinTable())
			{
				objSource = objSource.GetNestedJoin();
				objConnection = CollectEqualities(objSource, objCondition, objPlan, objConnection);

				// After the nested join has been handled, processing continues with that join's
				// own table.
				objSource = objSource.GetJoin().GetTable();
			}

			ColumnOptions2 results = objCondition.Q(objSource, -1, ConditionKind.OperatorDependency, objPlan);
			if (results == null)
				return objConnection;

			foreach (ColumnRef key in results.Keys)
			{
				if (objConnection == null)
					objConnection = new EqualityClasses();

				// Each key gets a set even if it has no equal partner; RemoveTrivialClasses later
				// drops such singletons.
				objConnection.AddEquality(key, key);
				ConditionTree criteria = results.NN(key);
				foreach (TermGroup path in criteria)
				{
					foreach (ConditionTerm item in path)
					{
						ColumnRef dependent = item.m();
						if (dependent.P())
						{
							continue;
						}

						// Only EQUAL terms for which R returns nonzero merge the dependent column
						// into the key's set.
						if ((item.R()).Equals(ComparisonType.EQUAL) && key.R(dependent) != 0)
						{
							objConnection.AddEquality(dependent, key);
						}
					}
				}
			}

			return objConnection;
		}

		private void Initialize(ItemCollection<SqlTable> objSource, ConditionBuilder objCondition, ColumnLookup objPlan, IStatementLogger options)
		{
			// skip here
			if (ExecModel.TraceEnabled)
			{
				return;
			}

			// collect equalities over all of the source tables
			EqualityClasses equiConnection = null;
			foreach (SqlTable lhs in objSource)
			{
				equiConnection = CollectEqualities(lhs, objCondition, objPlan, equiConnection);
			}

			if (equiConnection != null)
			{
				equiConnection.RemoveTrivialClasses();

				if (!(options is NullTraceWriter))
				{
					if (equiConnection.GetCount() > 0)
					{
						TextBuilder diagnose = new TextBuilder("ON criteria propagation (equal source columns)");
						foreach (HashSet<ColumnRef> found in equiConnection)
						{
							TextBuilder diagnoseLine = new TextBuilder();
							// Despite its name, this flag becomes true after the first column, so
							// " == " goes between columns; {a.x, b.y} prints "a.x == b.y".
							bool first = false;

							foreach (ColumnRef column in found)
							{
								if (first)
									diagnoseLine.Append(" == ");

								diagnoseLine.Append(column.f()).Append(".").Append(column.K().iZ());

								first = true;
							}

							diagnose.Append("\n").Append(diagnoseLine);
						}

						options.LogOperation(diagnose.ToString(), MessageLevel.ON);
					}
				}
			}

			// An empty result is stored as null rather than as an empty collection.
			equalities = equiConnection == null || equiConnection.GetCount() == 0 ? null : equiConnection;
		}

		/// <summary>
		/// Equal column sets found for the tables of the query
		/// </summary>
		public EqualityClasses GetEqualities()
		{
			return equalities;
		}
	}
}
