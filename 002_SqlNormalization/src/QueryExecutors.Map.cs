/*
 * Collects output column metadata while a MetaInfoReader visits the columns of a join. Each
 * AddColumnInfo call turns one table column into a MetaInfo and appends it to the list. The entry
 * uses the table alias and, for explicit columns, the select-list alias. When wildcard expansion
 * is on, a missing ColumnInfo is replaced by a placeholder, and COLUMN_NOT_FOUND errors are
 * reported to the caller through errorFlags. Exceptions raised while inspecting wildcard columns
 * are stored instead of thrown, and the caller reads them with GetError after the visit.
 */
using EvdeFen.Sql;
using System;

namespace SqlNormalization
{
	internal class MetaInfoCollector : IJoinVisitor
	{
		private System.Exception error = null;
		private ColumnCollection columns = new ColumnCollection();

		private bool columnRequired = false;
		private bool expandWildcards = false;
		/// <summary>
		/// An optional filter for pseudo columns; when it is null, no pseudo column is filtered.
		/// </summary>
		private PseudoColumnSet qualifiers = null;

		public MetaInfoCollector(bool wildcardExpansion)
		{
			columns = new ColumnCollection();
			this.expandWildcards = wildcardExpansion;
		}
		public void SetIncludeDetails(bool cloneMetadata)
		{
			this.columnRequired = cloneMetadata;
		}
		public void SetPseudoColumnFilter(PseudoColumnSet qualifiers)
		{
			this.qualifiers = qualifiers;
		}
		public void AddColumnInfo(MetaInfoReader loop, SqlTable tn, SqlColumn elem, ColumnInfo col)
		{
			if (expandWildcards)
			{
				string tableName = tn != null ? tn.GetName() : "";
				string columnName = elem.GetColumnName();

				// When the reader supplied no ColumnInfo, a placeholder named after the visited
				// table and column is used.
				if (col == null)
				{
					col = new ColumnInfo(
							-1, "", "", tableName, columnName, 16, 0, 2000, 0, 0,
							false, false, false, true, true, false, false, null, null, null);
				}
			}

			String tableAlias = col.GetTableName();
			String columnAlias = col.GetColumnName();
			// When a table reference is given, its alias replaces the column's own table name as
			// the table alias.
			if (tn != null)
			{
				tableAlias = tn.GetAlias();
			}

			bool addColumn = false;
			// Despite its name, addColumn = true leaves the column out. A wildcard column is
			// dropped if it is a pseudo column that does not match the filter, or if it is hidden.
			if (elem is SqlWildcardColumn)
			{
				try
				{
					bool isPseudoColumn = StringHelper.ToBool(col.GetExtraInfo("IsPseudoColumn"), false);
					if (isPseudoColumn && qualifiers != null && !qualifiers.Matches(tableAlias, columnAlias))
					{
						addColumn = true;
					}
					else if (col.GetIsHidden())
					{
						addColumn = true;
					}
				}
				catch (Exception e)
				{
					error = e;
				}
			}
			else
			{
				// Explicit columns use their select-list alias as the column alias.
				columnAlias = elem.GetAlias();
			}

			if (!addColumn)
			{
				// The index is the current count, so entries are numbered 0, 1, 2 and so on in
				// visiting order.
				this.columns.AddItem(CreateMetaInfo(this.columns.GetCount(), col, tableAlias, columnAlias));
			}
		}

		public void OnColumnsVisited(MetaInfoReader loop, SqlTable tn, SqlColumn elem, CodedException e, bool[] errorFlags)
		{
			if (expandWildcards)
			{
				// Only COLUMN_NOT_FOUND is flagged, by setting the first slot of errorFlags; any
				// other error is ignored here.
				if(StringHelper.IsKeyMatch(DriverErrors.GetErrorCode(null, e) , "COLUMN_NOT_FOUND"))
				{
					errorFlags[0] = true;
				}
			}
		}

		public ColumnCollection GetColumnList()
		{
			return columns;
		}

		public System.Exception GetError()
		{
			return error;
		}

		private MetaInfo CreateMetaInfo(int index, ColumnInfo col, string tableAlias, string columnAlias)
		{
			// In this mode every column is marked nullable, and the key and auto-increment flags
			// are cleared; otherwise they are copied from col.
			if (columnRequired)
			{
				return new MetaInfo(index, col.GetCatalogName(), col.GetSchemaName(), col.GetTableName(),
					tableAlias, columnAlias, columnAlias, col.GetDataType(), col.GetBinaryDataType(),
					col.GetColumnSize(), col.GetPrecision(), col.GetScale(),
					col.GetIsDbGenerated(), col.GetIsOwnedByDB(), col.GetIsHidden(), true, col.GetIsReadonly(),
					false, false, col.GetDescription(), col.GetReference(), InfoUtilities.CloneExtraInfo(col));
			}
			else
			{
				return new MetaInfo(index, col.GetCatalogName(), col.GetSchemaName(), col.GetTableName(),
					tableAlias, columnAlias, columnAlias, col.GetDataType(), col.GetBinaryDataType(),
					col.GetColumnSize(), col.GetPrecision(), col.GetScale(),
					col.GetIsDbGenerated(), col.GetIsOwnedByDB(), col.GetIsHidden(), col.GetIsNullable(),
					col.GetIsReadonly(), col.GetIsKey(), col.GetIsAutoIncrement(), col.GetDescription(), col.GetReference(),
					InfoUtilities.CloneExtraInfo(col));
			}
		}
	}
}
