using System;
using System.Collections;
using System.Xml.Serialization;
namespace SqlNormalization {
    /// <summary>
    /// Resolves a result column's type, size and source table, using formula evaluation for
    /// computed columns and the virtual-table map for plain ones.
    /// </summary>
    internal class ColumnMetadataResolver : ColumnResolver {
        //==================================================================================
        //== Private members
        //==================================================================================
        private EvdeFen.Sql.SqlStatement          stmtSql;
        private EvdeFen.Sql.SqlTable        tableRoot;
        private KeyedMap<string, ColumnCollection> mapVirtualTables;
        private ExpressionBuilder         builder;
        private EvdeFen.Sql.FormulaEvaluationContext context;
        private bool                 showTableAlias;

        public ColumnMetadataResolver(ConnectionBase conn, EvdeFen.Sql.SqlStatement _stmtSql, KeyedMap<string, ColumnCollection> _mapVirtualTables, bool _showTableAlias) {
            stmtSql        = _stmtSql; 
            mapVirtualTables = _mapVirtualTables;
            builder          = new ExpressionBuilder();
            tableRoot        = _stmtSql.GetTable();
            // The formula context shares the connection, statement, root table and virtual-table
            // map, so computed columns see the same tables as plain ones.
            context          = new FormulaContextImpl(conn, _stmtSql, tableRoot, _mapVirtualTables);
            showTableAlias   = _showTableAlias;
        }

        /// <summary>
        /// Order matters only if one of these column kinds derives from another; anything not
        /// matched here is treated as a plain table column.
        /// </summary>
        public override EvdeFen.Sql.ColumnInfo FindColumnInfo(EvdeFen.Sql.SqlTable curTable, EvdeFen.Sql.SqlColumn sqlColumn) {
            if (sqlColumn is EvdeFen.Sql.SqlFormulaColumn) {
                return GetColumnInfo((EvdeFen.Sql.SqlFormulaColumn)sqlColumn);
            } else if (sqlColumn is EvdeFen.Sql.SqlDistinctFromColumn) {
                return GetColumnInfo((EvdeFen.Sql.SqlDistinctFromColumn)sqlColumn);
            } else if(sqlColumn is EvdeFen.Sql.SqlConstantColumn) {
                return GetColumnInfo((EvdeFen.Sql.SqlConstantColumn)sqlColumn);
            } else if(sqlColumn is EvdeFen.Sql.SqlOperationColumn) {
                return GetColumnInfo((EvdeFen.Sql.SqlOperationColumn)sqlColumn);
            } else {
                return GetRegularColumnInfo(curTable, sqlColumn);
            }
        }

        //==================================================================================
        //== Private methods
        //==================================================================================
        private EvdeFen.Sql.ColumnInfo GetColumnInfo(EvdeFen.Sql.SqlConstantColumn constColumn) {
            EvdeFen.Sql.SqlValue sqlv = constColumn.Evaluate();
            // The size is computed first because the precision call takes it as an input.
            int cdt = ColumnSizeCalculator.f(sqlv.GetDataType());
            int ps = ColumnSizeCalculator.B(sqlv.GetDataType(), cdt);
            int scale = ColumnSizeCalculator.B(sqlv.GetDataType());
            // A constant has no source table, so catalog, schema and table stay empty and the
            // ordinal is -1.
            return new EvdeFen.Sql.ColumnInfo(-1, "", "", null, null, constColumn.GetColumnName(), constColumn.GetAlias(), sqlv.GetDataType(), 0, cdt, ps, scale, false, false, false, true, true, false, false, null, null, (System.Collections.Hashtable)null);
        }
        /// <summary>
        /// Distinct-from, operation and formula columns all share the generic path that translates
        /// the column and evaluates its result type.
        /// </summary>
        private EvdeFen.Sql.ColumnInfo GetColumnInfo(EvdeFen.Sql.SqlDistinctFromColumn disColumn) {
            return GetColumnInfo((EvdeFen.Sql.SqlColumn) disColumn);
        }
        private EvdeFen.Sql.ColumnInfo GetColumnInfo(EvdeFen.Sql.SqlOperationColumn opColumn) {
            return GetColumnInfo((EvdeFen.Sql.SqlColumn) opColumn);
        }
        private EvdeFen.Sql.ColumnInfo GetColumnInfo(EvdeFen.Sql.SqlFormulaColumn formulaColumn) {
            return GetColumnInfo((EvdeFen.Sql.SqlColumn) formulaColumn);
        }
        private EvdeFen.Sql.ColumnInfo GetColumnInfo(EvdeFen.Sql.SqlColumn column) {
            ColumnMapping ft = builder.Translate(column);
            EvdeFen.Sql.ResultDataType    resultType = ft.XU(context);
            // Unsigned result types are reported as their signed equivalents, so callers never see
            // an unsigned type from this path.
            return new EvdeFen.Sql.ColumnInfo(-1, "", "", null, null, column.GetColumnName(), column.GetAlias(), EvdeFen.Sql.UnsignedDataTypes.ConvertToSignedDataType(resultType.DataType), 0, resultType.ColumnSize, resultType.Precision, resultType.Scale, false, false, false, true, true, false, false, null, null, (System.Collections.Hashtable)null);
        }

        /// <summary>
        /// Returns null when no table can be found, when the table is not a virtual table, or when
        /// the column is missing and aliases are not shown.
        /// </summary>
        private EvdeFen.Sql.ColumnInfo GetRegularColumnInfo(EvdeFen.Sql.SqlTable _currentTable, EvdeFen.Sql.SqlColumn column) {
            //Find the table that this column belongs to
            EvdeFen.Sql.SqlTable table;
            if(column.GetTable() != null) {
                //This column specifies a table that it came from
                table = stmtSql.GetResolvedTable(column.GetTable().GetAlias());
            } else if(_currentTable != null) {
                //This column was an expansion of a wildcard column, and the wildcard specified the table
                table = stmtSql.GetResolvedTable(_currentTable.GetAlias());
            } else {
                //This column does not specify a table, so we'll use the root table
                table = tableRoot;
            }

            if(table == null) {
                return null;
            }

            //Lookup the virtual table's name in the named map
            string tableName = table.GetValidName();
            // Virtual-table keys are looked up in lower case, so table-name matching ignores case
            // as long as the map was filled with lower-case keys.
            string lowerCaseTableName = tableName.ToLower();
            if(mapVirtualTables.ContainsKey(lowerCaseTableName)) {
                //This is a virtual table, so we can attempt to find the column in the virtual table
                ColumnCollection virtualTable = mapVirtualTables.v(lowerCaseTableName);
                string columnName = column.GetColumnName();
                if(virtualTable != null && virtualTable.ContainsName(columnName)) {
                    //This column is in the virtual table, get the column info from it
                    EvdeFen.Sql.ColumnInfo virtualColumnInfo = virtualTable.ColumnByName(columnName);

                    // In a join the column info is rebuilt with ordinal -1 so each source keeps
                    // its own table name; for a single table the stored object is returned as is
                    // and shared with the map.
                    if(stmtSql != null && stmtSql.IsJoinQuery()) {
                        //Update the TableName if the query has multiple source tables.
                        return new EvdeFen.Sql.ColumnInfo(-1, virtualColumnInfo.GetCatalogName(), virtualColumnInfo.GetSchemaName(), virtualColumnInfo.GetTableName(), virtualColumnInfo.GetColumnName(), virtualColumnInfo.GetDataType(), 0, virtualColumnInfo.GetColumnSize(), virtualColumnInfo.GetPrecision(), virtualColumnInfo.GetScale(), false, false, false, true, false, false, false, virtualColumnInfo.GetDescription(), virtualColumnInfo.GetReference(), EvdeFen.Sql.InfoUtilities.CloneExtraInfo(virtualColumnInfo));
                    } else {
                        return virtualColumnInfo;
                    }
                } else if(showTableAlias) {
                    //As we do not actually have access to the Schema and we cannot use base driver, we will assume that the column is of Data Type string 
                    return new EvdeFen.Sql.ColumnInfo(-1, "", "", tableName, columnName, 16, 0, 2000, 0, 0, false, false, false, true, true, false, false, null, null, (System.Collections.Generic.IList<string>)null);
                } else {
                    //Nothing to take data from - ignore
                    return null;
                }
            }

            //Fallthrough: the column is somehow invalid or unknown
            return null;
        }
    }
} // END NAMESPACE
