/*
 * Static helpers that map source column metadata onto database types and then stage and move data
 * through tables. CreateTempTable turns a ColumnInfo array, such as the one ResolveColumnTypes
 * returns, into a CREATE TABLE statement. CopyTableData, MergeTableData, ClearTable, RenameTable
 * and DropTable each build one statement, parse it into an SQLQuery and run it on a new statement
 * object that is closed in a finally block. MergeTableData and IsMergeKeyColumn both choose key
 * columns from LoadOptions.KeyMode and KeyColumns. The Begin, Commit and RollbackDdlTransaction
 * methods use the verify flag, the temporary-table mode flag and the database's
 * SupportDDLInTransaction option to decide what to do with the connection's transaction, and they
 * log each choice. The class keeps no state, so every method works only on its arguments.
 */
using System;
using System.Collections.Generic;
using System.IO;
using EvdeFen.Sql;
using System.Linq;

namespace SqlNormalization
{
    internal class SqlSchemaHelper
    {
        /// <summary>
        /// Compares with exact ordinal equality when caseSensitive is true, and otherwise through
        /// StringHelper.IsKeyMatch.
        /// </summary>
        public static bool NamesEqual(string first, string second, bool caseSensitive) { return caseSensitive ? string.Equals(first, second)
                : StringHelper.IsKeyMatch(first, second); }
        /// <summary>
        /// Returns a new array with one rebuilt ColumnInfo per input column, in the same order; the
        /// input array is left as it is. Each output carries normalized table and column names, a
        /// data type resolved through dataAccess.FindDataType, and size, precision and scale taken
        /// from the type arguments built for that type.
        /// </summary>
        public static ColumnInfo[] ResolveColumnTypes(ColumnInfo[] columns, RealDbDataAccess dataAccess)
        {
            ColumnInfo[] result = new ColumnInfo[columns.Length];
            for (int i = 0; i < columns.Length; i++)
            {
                ColumnInfo column = columns[i];
                // The alias wins over the real name whenever it is non-null, so an aliased column
                // is renamed to its alias in the result.
                string columnName = dataAccess.NormalizeIdentifier(column.GetColumnAlias() == null ? column.GetColumnName() : column.GetColumnAlias());
                string tableName = dataAccess.NormalizeIdentifier(column.GetTableAlias() == null ? column.GetTableName() : column.GetTableAlias());
                int columnSize = column.GetColumnSize();
                string nativeTypeName = null;
                // Unless the column's data type was specified explicitly, an extended type code
                // stored in the extra info takes priority over GetDataType; -1 is the default and
                // means that no extended code was stored.
                if (!StringHelper.ToBool(column.GetExtraInfo("IsSpecifiedColumnDataType"), false))
                {
                    int extendDataType = StringHelper.ToInt(column.GetExtraInfo("RealDbExtendDataType"), -1);
                    nativeTypeName = extendDataType == -1 ? RealDbDataAccess.GetNativeTypeName(column.GetDataType()) : RealDbDataAccess.GetNativeTypeName(extendDataType);
                }
                else
                    nativeTypeName = RealDbDataAccess.GetNativeTypeName(column.GetDataType());
                bool isUnsigned = StringHelper.ToBool(column.GetExtraInfo("IsUnsigned"), false);
                // FindDataType receives the original column size, precision, scale and unsigned
                // flag, so the match can depend on those values as well as on the name.
                DataTypeInfo2 typeInfo = dataAccess.FindDataType(nativeTypeName, columnSize, column.GetPrecision(), column.GetScale(), isUnsigned);
                string[] typeArguments = RealDbDataAccess.BuildTypeArguments(typeInfo, columnSize, column.GetPrecision(), column.GetScale());
                int size, precision, scale;
                // A "MAX" length marks every dimension as unbounded with -1. Otherwise size and
                // precision are both parsed from the second type argument, and an empty third
                // argument gives scale -1.
                if (StringHelper.IsKeyMatch("MAX", typeArguments[1]))
                {
                    size = -1;
                    precision = -1;
                    scale = -1;
                }
                else
                {
                    size = StringHelper.ToInt(typeArguments[1], -1);
                    precision = StringHelper.ToInt(typeArguments[1], -1);
                    scale = StringHelper.IsNullOrEmpty(typeArguments[2]) ? -1 : StringHelper.ToInt(typeArguments[2], -1);
                }
                // For type code 7 the column may be redirected to another type. Precision of zero
                // or less gives VARCHAR(129). If precision is at least the scale but above
                // maxPrecision (38 by default), the result is VARCHAR of |precision|+2. If
                // precision is below the scale, it gives FLOAT when under 7, DOUBLE from 7 to 14,
                // and VARCHAR of |scale|+2 from 15 up. For example, precision 40 and scale 2 give
                // VARCHAR(42), and precision 5 and scale 8 give FLOAT.
                if (typeInfo.DataTypeCode == 7)
                {
                    int maxScale = StringHelper.ToInt(typeInfo.MaxScale, 38);
                    int maxPrecision = StringHelper.ToInt(typeInfo.MaxPrecision, 38);
                    string replacementTypeName = null;
                    // These tests use the source column's precision and scale, not the values just
                    // parsed from the type arguments.
                    if (column.GetPrecision() <= 0)
                    {
                        replacementTypeName = "VARCHAR";
                        size = 128 + 1;
                    }
                    else if (column.GetPrecision() >= column.GetScale())
                    {
                        if (column.GetPrecision() <= maxPrecision)
                        { }
                        else
                        {
                            replacementTypeName = "VARCHAR";
                            size = System.Math.Abs(column.GetPrecision()) + 2;
                        }
                    }
                    else if (column.GetPrecision() <= column.GetScale())
                    {
                        if (column.GetPrecision() >= 7)
                        {
                            if (column.GetPrecision() >= 15)
                            {
                                replacementTypeName = "VARCHAR";
                                size = System.Math.Abs(column.GetScale()) + 2;
                            }
                            else
                            {
                                replacementTypeName = "DOUBLE";
                            }
                        }
                        else
                        {
                            replacementTypeName = "FLOAT";
                        }
                    }
                    // The replacement type name is looked up again and its arguments are parsed
                    // again. FLOAT and DOUBLE are looked up with the size parsed earlier, because
                    // only the VARCHAR branches change it.
                    if (replacementTypeName != null)
                    {
                        typeInfo = dataAccess.FindDataType(replacementTypeName, size, column.GetPrecision(), column.GetScale(), isUnsigned);
                        typeArguments = RealDbDataAccess.BuildTypeArguments(typeInfo, size, column.GetPrecision(), column.GetScale());
                        if (StringHelper.IsKeyMatch("MAX", typeArguments[1]))
                        {
                            size = -1;
                            precision = -1;
                            scale = -1;
                        }
                        else
                        {
                            size = StringHelper.ToInt(typeArguments[1], -1);
                            precision = StringHelper.ToInt(typeArguments[1], -1);
                            scale = StringHelper.IsNullOrEmpty(typeArguments[2]) ? -1 : StringHelper.ToInt(typeArguments[2], -1);
                        }
                    }
                }
                // Extra info is a flat list of alternating key and value entries. The unsigned
                // flag is written as the text of a bool, "True" or "False", based on the resolved
                // type code rather than on the source column's flag.
                ItemCollection<string> extraInfo = new ItemCollection<string>();
                extraInfo.Add("SystemDataType");
                extraInfo.Add(typeInfo.TypeName);
                extraInfo.Add("IsUnsigned");
                extraInfo.Add($"{RealDbDataAccess.IsUnsignedType(typeInfo.DataTypeCode)}");
                result[i] = new ColumnInfo(column.GetOrdinal(), column.GetCatalogName(), column.GetSchemaName(), tableName,
                columnName, typeInfo.GetDataType(), column.GetBinaryDataType(), size, precision, scale, column.GetIsDbGenerated(), column.GetIsOwnedByDB(), column.GetIsHidden(), column.GetIsNullable(),
                column.GetIsReadonly(), column.GetIsKey(), column.GetIsAutoIncrement(), column.GetDescription(), column.GetReference(), (IList<string>)extraInfo);
            }
            return result;
        }
        /// <summary>
        /// A null value gives an empty string. A DateTime uses dateFormat with the given culture,
        /// other IFormattable values use their default format with that culture, and anything else
        /// falls back to ToString.
        /// </summary>
        public static string FormatValue(object value, System.Globalization.CultureInfo culture, string dateFormat) { return value == null ? "" : value is DateTime ? ((DateTime)value).ToString(dateFormat, culture) : value is IFormattable ? ((IFormattable)value).ToString(null, culture) : value.ToString(); }
        /// <summary>
        /// Returns the zero-based position of the first column that matches name, or -1 when none
        /// matches. A column that has an alias is matched only on the alias, never on its
        /// underlying name.
        /// </summary>
        public static int FindColumnIndex(ColumnInfo[] columns, string name, bool caseSensitive)
        {
            int index = 0;
            foreach (var column in columns)
            {
                if (column.GetColumnAlias() != null)
                {
                    if (NamesEqual(name, column.GetColumnAlias(), caseSensitive))
                        return index;
                }
                else if (NamesEqual(name, column.GetColumnName(), caseSensitive)) return index;
                ++index;
            }
            return -1;
        }
        /// <summary>
        /// Builds the CREATE TABLE text with the builder created for "Sqlite", parses it back into
        /// an SQLQuery and executes it with no parameters. Every column is made nullable, and in
        /// update mode 1 no column is marked as a key.
        /// </summary>
        public static void CreateTempTable(IRealDbDataAccess dataAccess, SqlTable table, ColumnInfo[] columns, string tableType, string commitType, LoadOptions options)
        {
            SqlCollection<SqlColumnDefinition> definitions = new SqlCollection<SqlColumnDefinition>();
            for (int i = 0; i < columns.Length; i++)
            {
                ColumnInfo column = columns[i];
                SqlColumnDefinition definition = ColumnDefinitionFactory.Create(column);
                definition.IsNullable = true; // Avoid the error "Cannot insert the value NULL into column". Because a driver determines that a column is NOT NULL based on IsNullable value.                                                         
                if (options.UpdateMode == 1)
                    definition.IsKey = false; // Avoid the error "A table can only have one primary or unique key." in BEGIN UPDATE.
                definitions.Add(definition);
            }
            SqlCreateTableStatement createStatement = new SqlCreateTableStatement();
            createStatement.SetTable(table);
            createStatement.SetTableType(tableType);
            createStatement.SetCommitType(commitType);
            createStatement.SetColumnDefinition(definitions);
            SqlBuilder builder = SqlBuilder.CreateBuilder("Sqlite");
            SQLQuery query = new SQLQuery(SqlParser.Parse(builder.Build(createStatement)), 1);
            IDataStatement statement = null;
            IResultSet resultSet = null;
            try
            {
                statement = dataAccess.CreateStatement(query);
                resultSet = dataAccess.ExecuteQuery(statement, new QueryParameterCollection(), 0);
            }
            finally
            {
                // Errors raised while closing are swallowed, so an exception thrown by execution
                // is not replaced by a close failure.
                if (resultSet != null)
                    try { resultSet.Close(); } catch (Exception) { };
                if (statement != null)
                    try { statement.Close(); } catch (Exception) { };
            }
        }
        /// <summary>
        /// Treats the table as present only if GetColumns returns at least one column. Any
        /// exception during that lookup, as well as a null or empty result, counts as absent.
        /// </summary>
        public static bool TableExists(IDataAccess dataAccess, SqlTable table)
        {
            ColumnInfo[] columns;
            try { columns = dataAccess.GetColumns(table.GetCatalog(), table.GetSchema(), table.GetName(), null); }
            catch (Exception) { return false; }
            if (columns != null && columns.Length > 0) return true;
            return false;
        }
        public static void DropTable(IDataAccess dataAccess, SqlTable table)
        {
            SqlDropStatement dropStatement = new SqlDropStatement();
            dropStatement.SetTable(table);
            // Uses the parameterless CreateBuilder with SetStatement, unlike CreateTempTable,
            // which passes a name and hands the statement to Build.
            SqlBuilder builder = SqlBuilder.CreateBuilder();
            builder.SetStatement(dropStatement);
            SQLQuery query = new SQLQuery(SqlParser.Parse(builder.Build()), 1);
            IDataStatement statement = null;
            IResultSet resultSet = null;
            try
            {
                statement = dataAccess.CreateStatement(query);
                resultSet = dataAccess.ExecuteQuery(statement, new QueryParameterCollection(), 0);
            }
            finally
            {
                if (resultSet != null)
                    try { resultSet.Close(); } catch (Exception) { };
                if (statement != null)
                    try { statement.Close(); } catch (Exception) { };
            }
        }
        /// <summary>
        /// When the new schema is null or matches the connection's current schema, the rename
        /// target is reduced to the bare table name. Otherwise the schema-qualified table is passed
        /// through as it is.
        /// </summary>
        public static void RenameTable(RealDbDataAccess dataAccess, SqlTable table, SqlTable newTable)
        {
            SqlTable targetTable = null;
            string currentSchema = dataAccess.GetSchemaProperty();
            if (newTable.GetSchema() == null || StringHelper.IsKeyMatch(currentSchema, newTable.GetSchema()))
            {
                string newName = newTable.GetName();
                targetTable = SqlTable.CreateBuilder(newName).Build();
            }
            else targetTable = newTable;
            SqlAlterTableStatement alterStatement = new SqlAlterTableStatement();
            ReNameTableAction renameAction = new ReNameTableAction(targetTable);
            alterStatement.SetAlterTableAction(renameAction);
            alterStatement.SetTable(table);
            SqlBuilder builder = SqlBuilder.CreateBuilder();
            builder.SetStatement(alterStatement);
            SQLQuery query = new SQLQuery(SqlParser.Parse(builder.Build()), 1);
            IDataStatement statement = null;
            IResultSet resultSet = null;
            try
            {
                statement = dataAccess.CreateStatement(query);
                resultSet = dataAccess.ExecuteQuery(statement, new QueryParameterCollection(), 0);
            }
            finally
            {
                // Unlike the other helpers here, close calls are not wrapped in try/catch, so a
                // failure while closing propagates to the caller.
                if (resultSet != null)
                    resultSet.Close();
                if (statement != null)
                    statement.Close();
            }
        }
        /// <summary>
        /// Issues a DELETE with no condition, which removes every row of the table while keeping
        /// its definition.
        /// </summary>
        public static void ClearTable(RealDbDataAccess dataAccess, SqlTable table)
        {
            SqlDeleteStatement deleteStatement = new SqlDeleteStatement();
            deleteStatement.SetTable(table);
            SqlBuilder builder = SqlBuilder.CreateBuilder();
            builder.SetStatement(deleteStatement);
            SQLQuery query = new SQLQuery(SqlParser.Parse(builder.Build()), 1);
            IDataStatement statement = null;
            IResultSet resultSet = null;
            try
            {
                statement = dataAccess.CreateStatement(query);
                resultSet = dataAccess.ExecuteQuery(statement, new QueryParameterCollection(), 0);
            }
            finally
            {
                if (resultSet != null)
                    try { resultSet.Close(); } catch (Exception) { };
                if (statement != null)
                    try { statement.Close(); } catch (Exception) { };
            }
        }
        /// <summary>
        /// Produces INSERT INTO target (cols) SELECT cols FROM source, with the column list read
        /// from the database's metadata for the source table. The same names are used on both
        /// sides, so the target needs a column for each source column name.
        /// </summary>
        public static void CopyTableData(RealDbDataAccess dataAccess, SqlTable sourceTable, SqlTable targetTable)
        {
            ColumnInfo[] sourceColumns = dataAccess.GetColumns(sourceTable.GetCatalog(), sourceTable.GetSchema(), sourceTable.GetName(), null);
            SqlCollection<SqlColumn> columns = new SqlCollection<SqlColumn>();
            for (int i = 0; i < sourceColumns.Length; i++)
            {
                ColumnInfo sourceColumn = sourceColumns[i];
                SqlGeneralColumn column = new SqlGeneralColumn(sourceColumn.GetColumnName());
                columns.Add(column);
            }
            SqlSelectStatement selectStatement = new SqlSelectStatement();
            selectStatement.SetColumns(columns);
            selectStatement.SetTable(sourceTable);
            SqlInsertStatement insertStatement = new SqlInsertStatement();
            insertStatement.SetTable(targetTable);
            insertStatement.SetColumns(columns);
            insertStatement.SetSelect(selectStatement);
            SqlBuilder builder = SqlBuilder.CreateBuilder();
            builder.SetStatement(insertStatement);
            SQLQuery query = new SQLQuery(SqlParser.Parse(builder.Build()), 1);
            IDataStatement statement = null;
            IResultSet resultSet = null;
            try
            {
                statement = dataAccess.CreateStatement(query);
                resultSet = dataAccess.ExecuteQuery(statement, new QueryParameterCollection(), 0);
            }
            finally
            {
                if (resultSet != null)
                    try { resultSet.Close(); } catch (Exception) { };
                if (statement != null)
                    try { statement.Close(); } catch (Exception) { };
            }
        }
        /// <summary>
        /// Generates a MERGE statement as raw text with the target aliased D and the source S. For
        /// example, with columns id (a key) and name, it produces ON (D.id=S.id) WHEN MATCHED THEN
        /// UPDATE SET D.name=S.name WHEN NOT MATCHED THEN INSERT (id, name) VALUES (S.id, S.name),
        /// with names quoted by QuoteIdentifier.
        /// </summary>
        public static void MergeTableData(RealDbDataAccess dataAccess, SqlTable sourceTable, ColumnInfo[] columns, SqlTable targetTable, LoadOptions options)
        {
            string sourceName = dataAccess.BuildTableName(sourceTable);
            string sourceAlias = "S";
            string targetName = dataAccess.BuildTableName(targetTable);
            string targetAlias = "D";
            SqlTextBuilder keyCondition = new SqlTextBuilder(), otherCondition = new SqlTextBuilder(), updateSet = new SqlTextBuilder(), insertColumns = new SqlTextBuilder(), insertValues = new SqlTextBuilder();
            bool isKey = false;
            for (int i = 0; i < columns.Length; i++)
            {
                ColumnInfo column = columns[i];
                string sourceColumn = dataAccess.QuoteIdentifier(column.GetColumnName());
                string targetColumn = sourceColumn;
                isKey = false;
                // Key columns go into the ON condition and non-key columns into a fallback
                // condition and the UPDATE SET list. Every column appears in the INSERT lists.
                if (IsMergeKeyColumn(column, options))
                {
                    if (keyCondition.GetLength() > 0)
                        keyCondition.Append(" AND ");
                    keyCondition.Append(targetAlias).Append(".").Append(targetColumn);
                    keyCondition.Append("=");
                    keyCondition.Append(sourceAlias).Append(".").Append(sourceColumn);
                    isKey = true;
                }
                else
                {
                    if (otherCondition.GetLength() > 0)
                        otherCondition.Append(" AND ");
                    otherCondition.Append(targetAlias).Append(".").Append(targetColumn);
                    otherCondition.Append("=");
                    otherCondition.Append(sourceAlias).Append(".").Append(sourceColumn);
                }
                if (!isKey)
                {
                    if (updateSet.GetLength() > 0)
                        updateSet.Append(", ");
                    updateSet.Append(targetAlias).Append(".").Append(targetColumn);
                    updateSet.Append("=");
                    updateSet.Append(sourceAlias).Append(".").Append(sourceColumn);
                }
                if (insertColumns.GetLength() > 0)
                    insertColumns.Append(", ");
                insertColumns.Append(targetColumn);
                if (insertValues.GetLength() > 0)
                    insertValues.Append(", ");
                insertValues.Append(sourceAlias).Append(".").Append(sourceColumn);
            }
            // In key mode 1 the ON condition is rebuilt from the configured KeyColumns names in
            // the order given, even if some of them are not in columns.
            if (options.KeyMode == 1 && options.KeyColumns != null)
            {
                string[] keyColumns = options.KeyColumns;
                keyCondition = new SqlTextBuilder();
                foreach (string keyColumn in keyColumns)
                {
                    string sourceColumn = dataAccess.QuoteIdentifier(keyColumn);
                    string targetColumn = sourceColumn;
                    if (keyCondition.GetLength() > 0)
                        keyCondition.Append(" AND ");
                    keyCondition.Append(targetAlias).Append(".").Append(targetColumn);
                    keyCondition.Append("=");
                    keyCondition.Append(sourceAlias).Append(".").Append(sourceColumn);
                }
            }
            SqlTextBuilder mergeText = new SqlTextBuilder();
            // With no key columns, rows match only when every column is equal. When every column
            // is a key, the SET list is empty and the WHEN MATCHED clause is left out, so matched
            // rows are left untouched.
            mergeText.Append("MERGE INTO ").Append(targetName).Append(" AS ").Append(targetAlias).Append(" USING ").Append(" ").Append(sourceName).Append(" AS ").Append(sourceAlias).Append(" ON (").Append(keyCondition.GetLength() > 0 ? keyCondition : otherCondition)
            .Append(")").Append(updateSet.GetLength() > 0 ? $" WHEN MATCHED THEN UPDATE SET {updateSet}" : "")
            .Append(" WHEN NOT MATCHED THEN").Append(" INSERT (").Append(insertColumns).Append(")").Append(" VALUES (").Append(insertValues).Append(");");
            SQLQuery query = new SQLQuery(SqlParser.Parse(mergeText.ToString()), 1);
            IDataStatement statement = null;
            IResultSet resultSet = null;
            try
            {
                statement = dataAccess.CreateStatement(query);
                resultSet = dataAccess.ExecuteQuery(statement, new QueryParameterCollection(), 0);
            }
            finally
            {
                if (resultSet != null)
                    try { resultSet.Close(); } catch (Exception) { };
                if (statement != null)
                    try { statement.Close(); } catch (Exception) { };
            }
        }
        /// <summary>
        /// Returns the columns in the order of indexes and skips entries of -1. A repeated index
        /// includes the same column twice, and any other out-of-range index throws from the array
        /// access.
        /// </summary>
        public static ColumnInfo[] SelectColumns(ColumnInfo[] columns, int[] indexes)
        {
            ItemCollection<ColumnInfo> selected = new ItemCollection<ColumnInfo>();
            for (int i = 0; i < indexes.Length; i++)
            {
                if (indexes[i] == -1)
                    continue;
                selected.Add(columns[indexes[i]]);
            }
            return selected.ToArray();
        }
        /// <summary>
        /// Maps 14 and 1014 to 10, 10 and 1010 to 11, and 11, 1011 and 1012 to 12. Every other
        /// code, 12 included, is returned unchanged.
        /// </summary>
        public static int MapDbTypeCode(int typeCode)
        {
            switch (typeCode)
            {
                case 14:
                case 1014:
                    return 10;
                case 10:
                case 1010:
                    return 11;
                case 11:
                case 1011:
                    return 12;
                case 1012:
                    return 12;
                default:
                    return typeCode;
            }
        }
        /// <summary>
        /// In key mode 1 a column is a key only if its name matches one of the configured
        /// KeyColumns, so a null list means no keys and the column's own IsKey flag is ignored. In
        /// any other mode the column's IsKey flag decides.
        /// </summary>
        public static bool IsMergeKeyColumn(ColumnInfo column, LoadOptions options)
        {
            if (options.KeyMode == 1)
            {
                string columnName = column.GetColumnName();
                if (options.KeyColumns != null)
                {
                    foreach (string keyColumn in options.KeyColumns)
                    {
                        if (StringHelper.IsKeyMatch(columnName, keyColumn))
                            return true;
                    }
                }
                return false;
            }
            return column.GetIsKey();
        }
        /// <summary>
        /// Without verify it only logs and returns. In temporary-table mode, a database that
        /// supports DDL in transactions gets a transaction opened if none is open. Otherwise any
        /// open transaction is committed and no new one is started. Outside that mode a transaction
        /// is opened if none is open.
        /// </summary>
        public static void BeginDdlTransaction(RealDbDataAccess dataAccess, bool continueOnTemporaryTableSupportMode, bool verify, ILogger logger)
        {
            if (!verify)
            {
                if (logger != null)
                    logger.Log(RealDbDataAccess.InfoLogLevel, LogModule.SqlBulk.WithConnId(dataAccess.GetUserConnectionId()).WithCode("[Temporary Table Mode]"), "Skin verify.");
                return;
            }
            bool isCommited = false;
            if (continueOnTemporaryTableSupportMode)
            {
                if (dataAccess.GetRealDbOptions().SupportDDLInTransaction)
                {
                    if (dataAccess.GetDbTransaction() == null)
                        dataAccess.BeginTransaction();
                }
                else
                {
                    if (dataAccess.GetDbTransaction() != null)
                        dataAccess.CommitTransaction();
                    isCommited = true;
                }
            }
            else
            {
                if (dataAccess.GetDbTransaction() == null)
                    dataAccess.BeginTransaction();
            }
            if (logger != null)
                logger.Log(RealDbDataAccess.InfoLogLevel, LogModule.SqlBulk.WithConnId(dataAccess.GetUserConnectionId()).WithCode("[Table ContainsDDL]"), isCommited ? "Commit and skip begin transaction." : "Verify and begin transaction.");
        }
        /// <summary>
        /// Without verify it only logs and returns. Otherwise it commits an open transaction in the
        /// default path and when DDL is supported in transactions. For the unsupported case in
        /// temporary-table mode it logs the skip message.
        /// </summary>
        public static void CommitDdlTransaction(RealDbDataAccess dataAccess, bool continueOnTemporaryTableSupportMode, bool verify, ILogger logger)
        {
            if (!verify)
            {
                if (logger != null)
                    logger.Log(RealDbDataAccess.InfoLogLevel, LogModule.SqlBulk.WithConnId(dataAccess.GetUserConnectionId()).WithCode("[Table ContainsDDL]"), "Skin verify.");
                return;
            }
            bool isCommited = false;
            if (continueOnTemporaryTableSupportMode)
            {
                if (dataAccess.GetRealDbOptions().SupportDDLInTransaction)
                {
                    if (dataAccess.GetDbTransaction() != null)
                        dataAccess.CommitTransaction();
                }
                else
                {
                    if (dataAccess.GetDbTransaction() == null)
                        dataAccess.CommitTransaction();
                    isCommited = true;
                }
            }
            else
            {
                if (dataAccess.GetDbTransaction() != null)
                    dataAccess.CommitTransaction();
            }
            if (logger != null)
                logger.Log(RealDbDataAccess.InfoLogLevel, LogModule.SqlBulk.WithConnId(dataAccess.GetUserConnectionId()).WithCode("[Table ContainsDDL]"), isCommited ? "Skip commit transaction" : "Commit transaction.");
        }
        public static void RollbackDdlTransaction(RealDbDataAccess dataAccess, bool continueOnTemporaryTableSupportMode, bool verify, ILogger logger, Exception error)
        {
            // The incoming error is logged first, even when verify is off and nothing is rolled
            // back.
            if (logger != null)
                logger.Log(RealDbDataAccess.ErrorLogLevel, LogModule.SqlBulk.WithConnId(dataAccess.GetUserConnectionId()).WithCode("[Table ContainsDDL]"), StringHelper.GetMessage(error));
            if (!verify)
            {
                if (logger != null)
                    logger.Log(RealDbDataAccess.InfoLogLevel, LogModule.SqlBulk.WithConnId(dataAccess.GetUserConnectionId()).WithCode("[Table ContainsDDL]"), "Skin verify.");
                return;
            }
            bool isRollbacked = false;
            // Rollback failures are caught and logged instead of rethrown, so this method never
            // throws an exception that would hide the error passed in.
            try
            {
                if (continueOnTemporaryTableSupportMode)
                {
                    if (dataAccess.GetRealDbOptions().SupportDDLInTransaction)
                    {
                        if (dataAccess.GetDbTransaction() != null)
                            dataAccess.RollbackTransaction();
                    }
                    else
                    {
                        if (dataAccess.GetDbTransaction() == null)
                            dataAccess.RollbackTransaction();
                        isRollbacked = true;
                    }
                }
                else
                {
                    if (dataAccess.GetDbTransaction() != null)
                        dataAccess.RollbackTransaction();
                }
                if (logger != null)
                    logger.Log(RealDbDataAccess.InfoLogLevel, LogModule.SqlBulk.WithConnId(dataAccess.GetUserConnectionId()).WithCode("[Table ContainsDDL]"), isRollbacked ? "Skip rollback transaction" : "Rollback transaction.");
            }
            catch (Exception e)
            {
                if (logger != null)
                    logger.Log(RealDbDataAccess.ErrorLogLevel, LogModule.SqlBulk.WithConnId(dataAccess.GetUserConnectionId()).WithCode("[Table ContainsDDL]"), $"Unable to rollback transaction. Error: {StringHelper.GetMessage(e)}");
            }
        }
        public static void NoOperation(RealDbDataAccess dataAccess, bool locked)
        {
        }
        // Converts a trailing offset such as +9 or +0930 into the +09:00 form, keeping the text before it.
        public static string NormalizeUtcOffset(string csTimeZone)
        {
            if (csTimeZone == null)
            {
                return null;
            }
            // A '+' anywhere in the text takes precedence, and only when none exists is the first
            // '-' used, so a hyphen in the leading name would be taken as the sign. For example,
            // "UTC-5" becomes "UTC-05:00" and "Asia+9" becomes "Asia+09:00".
            int signIndex = csTimeZone.IndexOf('+') != -1 ? csTimeZone.IndexOf('+') : csTimeZone.IndexOf('-');
            if (signIndex == -1)
            {
                return csTimeZone;
            }
            string timezone = csTimeZone.Substring(signIndex);
            // Any colon after the sign leaves the whole input unchanged.
            if (timezone.IndexOf(':') != -1)
            {
                return csTimeZone; // This is a valid timezone.
            }
            string city = csTimeZone.Substring(0, signIndex);
            // A sign with no digits after it is dropped, and only the leading text is returned.
            if (timezone.Length == 1)
            {
                return city;
            }
            char offsetSign = timezone[0];
            // When more than three characters follow, counting the sign, the first two digits are
            // the hours and the rest are the minutes, so "+0930" becomes "+09:30". Shorter offsets
            // get minutes "00", and a single hour digit is zero-padded.
            string hours = timezone.Length > 3 ? timezone.Substring(1, 2) : timezone.Substring(1);
            if (hours.Length == 1)
            {
                hours = "0" + hours;
            }
            string minutes = "00";
            if (timezone.Length > 3)
            {
                minutes = timezone.Substring(3);
            }

            return $"{city}{offsetSign}{hours}:{minutes}";
        }
    }
}
