/*
 * A ColumnInfo that also carries a table alias and a column alias alongside the column's own
 * names. The constructor hands every other value to ColumnInfo and keeps only the two aliases. The
 * CreateFrom overloads and Clone derive new instances from an existing column. The first two
 * CreateFrom overloads give the result its own copy of the extra-info list. Clone and the options
 * overload keep the same list object.
 */
using System;
using System.Collections;
using System.Collections.Generic;

namespace EvdeFen.Sql {

	public class MetaInfo : ColumnInfo {

		string _tableAlias;
		string _columnAlias;

		public MetaInfo(Int32 ordinal, string catalogName, string schemaName,
										string tableName, string tableAlias,
										string columnName, string columnAlias,
										Int32 dataType,
            Int32 binaryDataType,
										Int32 columnSize, Int32 precision, Int32 scale,
										bool isDbGenerated, bool isOwnedByDB,
										bool isHidden, bool isNullable, bool isReadonly, 
										bool isKey, bool isAutoIncrement,
										string description, string reference, 
										IList<string> extraInfo) : base (
										ordinal, catalogName, schemaName, tableName, columnName, 
										dataType, binaryDataType, columnSize, precision, scale, 
										isDbGenerated, isOwnedByDB, isHidden, isNullable, 
										isReadonly, isKey, isAutoIncrement, description, reference, extraInfo) {

			this._tableAlias = tableAlias;
			this._columnAlias = columnAlias;
		}

		/// <summary>
		/// Takes the ordinal, names and aliases from the arguments and every other value from
		/// baseInfo, so baseInfo's own aliases are dropped. Extra info is rebuilt with
		/// CloneExtraInfo, so later changes to one list don't show in the other.
		/// </summary>
		public static MetaInfo CreateFrom(Int32 ordinal, string tableName, string tableAlias, string columnName, string columnAlias,
                                              ColumnInfo baseInfo) {
			return new MetaInfo(ordinal,
                          baseInfo.GetCatalogName(), 
                          baseInfo.GetSchemaName(), 
                          tableName, 
                          tableAlias, 
                          columnName, 
                          columnAlias,
                          baseInfo.GetDataType(), 
                          baseInfo.GetBinaryDataType(), 
                          baseInfo.GetColumnSize(), 
                          baseInfo.GetPrecision(), 
                          baseInfo.GetScale(), 
                          baseInfo.GetIsDbGenerated(), 
                          baseInfo.GetIsOwnedByDB(), 
                          baseInfo.GetIsHidden(), 
                          baseInfo.GetIsNullable(), 
                          baseInfo.GetIsReadonly(), 
                          baseInfo.GetIsKey(), 
                          baseInfo.GetIsAutoIncrement(), 
                          baseInfo.GetDescription(),
                          baseInfo.GetReference(),
                          InfoUtilities.CloneExtraInfo(baseInfo));
		}

		/// <summary>
		/// Renumbers a MetaInfo, keeping its names and aliases and copying its extra info into a
		/// new list.
		/// </summary>
		public static MetaInfo CreateFrom(Int32 ordinal, MetaInfo baseInfo) {
			return new MetaInfo(ordinal, baseInfo.GetCatalogName(), 
                               baseInfo.GetSchemaName(), 
                               baseInfo.GetTableName(), baseInfo.GetTableAlias(), 
                               baseInfo.GetColumnName(), baseInfo.GetColumnAlias(),
                               baseInfo.GetDataType(), baseInfo.GetBinaryDataType(), 
                               baseInfo.GetColumnSize(), baseInfo.GetPrecision(), baseInfo.GetScale(), 
                               baseInfo.GetIsDbGenerated(), baseInfo.GetIsOwnedByDB(), 
                               baseInfo.GetIsHidden(), baseInfo.GetIsNullable(), 
                               baseInfo.GetIsReadonly(), baseInfo.GetIsKey(), baseInfo.GetIsAutoIncrement(), 
                               baseInfo.GetDescription(),
                               baseInfo.GetReference(),
                               InfoUtilities.CloneExtraInfo(baseInfo));
		}

		/// <summary>
		/// Null gives null and options 0 gives Clone. For any other value, bit 0 decides the names.
		/// When it is set, all four names and both aliases are upper-cased under the current
		/// culture. When it is clear, all six are null. For example, options 2 gives a copy with no
		/// names, and options 3 acts like 1. Types, flags, description, reference and the
		/// extra-info list object carry over in every case.
		/// </summary>
		public static MetaInfo CreateFrom(MetaInfo baseItem, Int32 options) {
			if (baseItem == null) {
				return null;
			}
			else if (options == 0) {
				return (MetaInfo) baseItem.Clone();
			}
			else {
				string catalogName = null, schemaName = null, tableName = null, tableAlias = null, columnName = null, columnAlias = null;
				if (( (options & 1) > 0 )) {
					catalogName = baseItem.GetCatalogName();
					schemaName = baseItem.GetSchemaName();
					tableName = baseItem.GetTableName();
					tableAlias = baseItem.GetTableAlias();
					columnName = baseItem.GetColumnName();
					columnAlias = baseItem.GetColumnAlias();

					/* convert to upper cases */
					if (catalogName != null) { catalogName = catalogName.ToUpper(); }
					if (schemaName != null) { schemaName = schemaName.ToUpper(); }
					if (tableName != null) { tableName = tableName.ToUpper(); }
					if (tableAlias != null) { tableAlias = tableAlias.ToUpper(); }
					if (columnName != null) { columnName = columnName.ToUpper(); }
					if (columnAlias != null) { columnAlias = columnAlias.ToUpper(); }
				}
         return new MetaInfo(baseItem._ordinal, catalogName, schemaName, tableName, tableAlias, 
                               columnName, columnAlias,
                               baseItem._dataType, baseItem._binaryDataType, baseItem._columnSize, baseItem._precision, baseItem._scale, 
                               baseItem.GetIsDbGenerated(), baseItem.GetIsOwnedByDB(), 
                               baseItem.GetIsHidden(), baseItem.GetIsNullable(), 
                               baseItem.GetIsReadonly(), baseItem.GetIsKey(), baseItem.GetIsAutoIncrement(), 
                               baseItem._description, baseItem._reference, baseItem._extraInfo);
			}
		}

		///
		/// 'TABLE_ALIAS' instance accessors.
		///
		public override string GetTableAlias() {
			return _tableAlias;
		}

		///
		/// 'COLUMN_ALIAS' instance accessors.
		///
		public override string GetColumnAlias() {
			return _columnAlias;
		}

    /// <summary>
    /// Copies every field into a new MetaInfo but passes the same extra-info list, so both
    /// instances see changes to it. The return type is ColumnInfo, hence the cast in CreateFrom.
    /// </summary>
    public ColumnInfo Clone() {
      return new MetaInfo(this._ordinal, this._catalogName, 
                          this._schemaName, 
                          this._tableName, this._tableAlias, 
                          this._columnName, this._columnAlias,
                          this._dataType, this._binaryDataType, 
                          this._columnSize, this._precision, this._scale, 
                          this.GetIsDbGenerated(), this.GetIsOwnedByDB(), 
                          this.GetIsHidden(), this.GetIsNullable(), 
                          this.GetIsReadonly(), this.GetIsKey(), this.GetIsAutoIncrement(), 
                          this._description, this._reference,
                          this._extraInfo);
    }
	}
}
