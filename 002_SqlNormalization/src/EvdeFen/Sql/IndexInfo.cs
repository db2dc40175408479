/*
 * Describes one column's place in one index of a table: the catalog, schema, table and index
 * names, the column, its sort order, unique and primary flags, an index type code, an ordinal and
 * a list of extra info. Every field is public readonly and set only by the constructor. The
 * CreateFrom methods and Clone build new instances from an existing one, and extra-info lookups go
 * through InfoUtilities.
 */
using System.Collections;
using System.Collections.Generic;

namespace EvdeFen.Sql {

	public sealed class IndexInfo : IExtraInfo {

		#region INDEX_TYPE_DEF

		/// <summary>
		/// Values for the type argument, returned by GetType.
		/// </summary>
		public const int INDEX_TYPE_STATISTIC = 0;
		public const int INDEX_TYPE_CLUSTERED = 1;
		public const int INDEX_TYPE_HASHED = 2;
		public const int INDEX_TYPE_OTHER = 3;

		#endregion INDEX_TYPE_DEF

		///
		/// read only members
		/// 
		public readonly string _catalogName;
		public readonly string _schemaName;
		public readonly string _tableName;
		public readonly string _indexName;
		public readonly string _columnName;
		public readonly string _sortOrder;
		public readonly bool _isUnique;
		public readonly bool _isPrimary;
		public readonly int _Type;
		public readonly int _ordinal;

		/// <summary>
		/// A flat list alternating name and value. readonly fixes only the reference, and instances
		/// made by Clone or by the first CreateFrom share the same list object.
		/// </summary>
		public readonly IList<string> _extraInfo;

		public IndexInfo(string catalogName, string schemaName, 
										 string tableName, string indexName, 
										 string columnName, bool isUnique, 
										 bool isPrimary, int type, string sortOrder, 
										 int ordinal, IList<string> extraInfo) {

			this._catalogName = catalogName;
			this._schemaName = schemaName;
			this._tableName = tableName;
			this._indexName = indexName;
			this._columnName = columnName;
			this._isUnique = isUnique;
			this._isPrimary = isPrimary;
			this._Type = type;
			this._sortOrder = sortOrder;
			this._ordinal = ordinal;
			this._extraInfo = extraInfo;
		}

		/// <summary>
		/// Replaces every descriptive field but reuses baseInfo's extra-info list by reference.
		/// </summary>
		public static IndexInfo CreateFrom(IndexInfo baseInfo,
							string catalogName, string schemaName, 
							string tableName, string indexName, 
							string columnName, bool isUnique, bool isPrimary, 
							int type, string sortOrder, int ordinal) {

							return new IndexInfo(catalogName, schemaName, 
				                      tableName, indexName, 
				                      columnName, isUnique, isPrimary, 
				                      type, sortOrder, ordinal, baseInfo._extraInfo);
      
    }

		/// <summary>
		/// Keeps every field and merges extraInfo into a new list: a name already present, compared
		/// ignoring case, gets the new value in place, and other names are appended.
		/// </summary>
		public static IndexInfo CreateFrom(IndexInfo baseInfo, Hashtable extraInfo) {

							return new IndexInfo(baseInfo._catalogName, baseInfo._schemaName, 
				                      baseInfo._tableName, baseInfo._indexName, 
				                      baseInfo._columnName, baseInfo._isUnique, baseInfo._isPrimary, 
				                      baseInfo._Type, baseInfo._sortOrder, baseInfo._ordinal, 
				                      InfoUtilities.CreateExtraInfo(baseInfo._extraInfo, extraInfo));
      
    }

		public string GetCatalogName() {
			return this._catalogName;
		}

		public string GetSchemaName() {
			return this._schemaName;
		}

		public string GetTableName() {
			return this._tableName;
		}

		public string GetIndexName() {
			return this._indexName;
		}

		public string GetColumnName() {
			return this._columnName;
		}

		/// <summary>
		/// Has the same signature as object.GetType and hides it, so calls through an IndexInfo
		/// reference get the int type, while calls through object get the runtime Type.
		/// </summary>
		public int GetType() {
			return this._Type;
		}

		public string GetSortOrder() {
			return this._sortOrder;
		}

		public bool GetIsUnique() {
			return this._isUnique;
		}

		public bool GetIsprimary() {
			return this._isPrimary;
		}

		public int GetOrdinal() {
			return this._ordinal;
		}

    /// <summary>
    /// Matches the name ignoring case, then retries with an "OTHER:" prefix.
    /// </summary>
    public string GetExtraInfo(string infoName) {
      return InfoUtilities.GetExtraInfo(this._extraInfo, infoName);
    }

    public string[] ListExtraInfoNames() {
      return InfoUtilities.ListExtraInfoNames(this._extraInfo);
    }

    /// <summary>
    /// Builds a new instance over the same extra-info list rather than a copy of it.
    /// </summary>
    public IndexInfo Clone() {
      return new IndexInfo(this._catalogName, this._schemaName, this._tableName, this._indexName, 
                    this._columnName, this._isUnique, this._isPrimary, 
                    this._Type, this._sortOrder, this._ordinal, 
                    this._extraInfo);
    }
	}
}
