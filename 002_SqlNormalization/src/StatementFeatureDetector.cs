/*
 * Records whether a parsed statement uses DISTINCT, an EXISTS condition or an IN-subquery
 * condition. Analyze runs the base modifier's traversal over the statement. The overrides set one
 * flag per feature as nodes pass through, and the Has… getters read those flags afterwards. The
 * flags are never cleared, so reusing one instance adds up results across statements.
 */
using System;

namespace SqlNormalization
{
	/// <summary>
	/// Detects DISTINCT, EXISTS and IN-subquery usage in a statement.
	/// </summary>
	internal sealed class StatementFeatureDetector : EvdeFen.Sql.SqlModifier
	{
		/// <summary>
		/// Any exception from the traversal is rethrown as whatever DriverErrors.ToOmException
		/// returns for it.
		/// </summary>
		public void Analyze(EvdeFen.Sql.SqlStatement statement)
		{
			try
			{
				Modify(statement);
			}
			catch (Exception ex)
			{
				throw DriverErrors.ToOmException(ex);
			}
		}

		protected override bool Modify(EvdeFen.Sql.SqlStatement statement)
		{
			if (statement is EvdeFen.Sql.SqlQueryStatement && ((EvdeFen.Sql.SqlQueryStatement)statement).IsDistinct())
			{
				hasDistinct = true;
			}

			base.Modify(statement);

			// The statement is only inspected and never rewritten, so this always reports false.
			return false;
		}

		protected override EvdeFen.Sql.SqlConditionNode Visit(EvdeFen.Sql.SqlConditionNode condition)
		{
			if (condition is EvdeFen.Sql.SqlConditionExists)
			{
				hasExists = true;
			}

			if (condition is EvdeFen.Sql.SqlConditionInSelect)
			{
				hasInSelect = true;
			}

			return base.Visit(condition);
		}

		public bool HasExistsCondition()
		{
			return hasExists;
		}

		public bool HasInSelectCondition()
		{
			return hasInSelect;
		}

		public bool HasDistinct()
		{
			return hasDistinct;
		}

		private bool hasExists = false;
		private bool hasInSelect = false;
		private bool hasDistinct = false;
	}
}
