/*
 * Replaces an IS test against null on a key column that the metadata marks as non-nullable with
 * the constant false criterion, since such a test can never match. Other condition nodes go to the
 * base visitor, while criteria that do not qualify are returned unchanged. Nullability is read
 * from the metadata of the column's own table, with the statement's main table as a fallback.
 */
using System;
using EvdeFen.Sql;
namespace SqlNormalization {
	// This class is designed to modify SQL conditions by replacing conditions of a certain type with constant values
	internal class KeyNullCriteriaRemover : SqlModifier
	{
		private IDataMetadata metadata;
		public KeyNullCriteriaRemover(IDataMetadata dataMetadata)
		{
			this.metadata = dataMetadata;
		}
		protected override SqlConditionNode Visit(SqlConditionNode a)
		{
			SqlConditionNode result;
			bool flag = !(a is SqlCriteria);
			if (flag)
			{
				result = base.Visit(a);
			}
			else
			{
				SqlCriteria sqlCriteria = (SqlCriteria)a;
				ComparisonType @operator = sqlCriteria.GetOperator();
				// Only an IS comparison whose right side evaluates to null qualifies; IS NOT and
				// every other operator are kept.
				flag = (@operator != ComparisonType.IS || !sqlCriteria.GetRight().Evaluate().IsNull());
				if (flag)
				{
					result = a;
				}
				else
				{
					flag = (sqlCriteria.GetLeft() is SqlGeneralColumn);
					if (flag)
					{
						SqlGeneralColumn sqlGeneralColumn = (SqlGeneralColumn)sqlCriteria.GetLeft();
						flag = this.IsNonNullableKey(sqlGeneralColumn);
						if (flag)
						{
							result = SqlCriteria.FALSE_CRITERIA;
						}
						else
						{
							result = a;
						}
					}
					else
					{
						result = a;
					}
				}
			}
			return result;
		}
		/// <summary>
		/// The column's own table is tried first. Next the statement's main table is tried, unless
		/// it matches the column's table by catalog, schema and name and so was already checked.
		/// Example: a column with no table falls through to the main table.
		/// </summary>
		private bool IsNonNullableKey(SqlGeneralColumn column)
		{
			string columnName = column.GetColumnName();
			SqlTable table = column.GetTable();
			bool flag = this.IsNonNullableKey(table, columnName);
			bool result;
			if (flag)
			{
				result = true;
			}
			else
			{
				SqlTable table2 = this._statement.GetTable();
				flag = (table2 == null);
				if (flag)
				{
					result = false;
				}
				else
				{
					flag = (table != null);
					if (flag)
					{
						flag = (StringHelper.IsKeyMatch(table2.GetCatalog(), table.GetCatalog()) && StringHelper.IsKeyMatch(table2.GetSchema(), table.GetSchema()) && StringHelper.IsKeyMatch(table2.GetName(), table.GetName()));
						if (flag)
						{
							result = false;
							return result;
						}
					}
					flag = this.IsNonNullableKey(table2, columnName);
					if (flag)
					{
						result = true;
					}
					else
					{
						result = false;
					}
				}
			}
			return result;
		}
		private bool IsNonNullableKey(SqlTable table, string columnName)
		{
			// Only source tables are checked; a metadata error or an empty column list gives
			// false.
			bool flag = table == null || !table.IsSourceTable();
			bool result;
			if (flag)
			{
				result = false;
			}
			else
			{
				ColumnInfo[] array = null;
				try
				{
					array = this.metadata.GetColumnMetadata(table.GetCatalog(), table.GetSchema(), table.GetName());
				}
				catch (Exception)
				{
				}
				flag = (array == null || !(array.Length > 0));
				if (flag)
				{
					result = false;
				}
				else
				{
					// The first metadata column whose name key-matches decides, giving true only
					// for a key that is not nullable; a name not found gives false.
					for (int i = 0; i < array.Length; i++)
					{
						flag = !StringHelper.IsKeyMatch(columnName, array[i].GetColumnName());
						if (!flag)
						{
							flag = (!array[i].GetIsKey() || array[i].GetIsNullable());
							if (flag)
							{
								result = false;
							}
							else
							{
								result = true;
							}
							return result;
						}
					}
					result = false;
				}
			}
			return result;
		}
	}
}
