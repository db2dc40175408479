/*
 * Adapts a MySQL data-access base class to SingleStore by overriding a set of its hooks. Column
 * metadata from the base class gets a second pass that reads the table's keys with SHOW KEYS and
 * rewrites the matching column descriptions. CREATE TABLE statements are rebuilt through a dialect
 * adapter built from rebuildOptions, and every other statement goes back to the base class. A
 * fixed list of type descriptions pairs SingleStore type names with System.Data.DbType values.
 * Merges are written as one INSERT ... SELECT ... ON DUPLICATE KEY UPDATE statement, which
 * BuildMergeSql returns as text and ApplyMerge builds and runs itself.
 */
using System;
using System.Data;
using System.Data.Common;
using EvdeFen.Sql;

namespace SqlNormalization
{
    /// <summary>
    /// Inherits connection handling, query execution, identifier quoting and table-name building
    /// from MySqlDataAccess; the overrides below change only metadata, type lists, statement
    /// rebuilding and merging.
    /// </summary>
    internal class SingleStoreProvider : MySqlDataAccess
    {
        public SingleStoreProvider(IDataConnection connection) : base(connection)
        {
        }

        /// <summary>
        /// Starts from the options the base class produces and changes only IsRealDb, so any other
        /// option the MySQL layer sets is kept.
        /// </summary>
        public override RealDbOption GetRealDbOptions()
        {
            RealDbOption options = base.GetRealDbOptions();
            options.IsRealDb = true;
            return options;
        }

        public override void Connect()
        {
            base.Connect();
        }

        /// <summary>
        /// The base call runs first because this method does not build column descriptions itself;
        /// it only revisits the array the base returns and replaces entries in place.
        /// </summary>
        public override ColumnInfo[] GetColumns(string catalog, string schema, string tableName, string columnName)
        {
            ColumnInfo[] columns = base.GetColumns(catalog, schema, tableName, columnName);
            // The table name goes through the same SqlTable builder and BuildTableName used
            // elsewhere, so the SHOW KEYS target is quoted the way the rest of the provider quotes
            // tables.
            string query = "SHOW KEYS FROM " + BuildTableName(EvdeFen.Sql.SqlTable.CreateBuilder(catalog, schema, tableName).Build());
            TableRecord record = ExecuteSimpleQuery(query, null);
            // SHOW KEYS returns one row per column per index, so a column in two indexes, or in a
            // composite key, is matched once per row; each match yields the same replacement, so
            // repeats change nothing. A table with no keys returns no rows and the base columns
            // come back unchanged.
            while (record.Read())
            {
                string keyColumn = record.GetString("COLUMN_NAME");
                // Every key row is checked against every column, so the cost is rows times
                // columns; no break follows a match, so every column for which IsKeyMatch returns
                // true is replaced.
                for (int i = 0; i < columns.Length; i++)
                {
                    EvdeFen.Sql.ColumnInfo column = columns[i];
                    // The replacement copies every value from the original column except one: the
                    // argument between GetIsReadonly and GetIsAutoIncrement is passed as true.
                    if (StringHelper.IsKeyMatch(keyColumn, column.GetColumnName()))
                        columns[i] = EvdeFen.Sql.ColumnInfo.CreateFrom(column, column.GetOrdinal(), column.GetCatalogName(), column.GetSchemaName(), column.GetTableName(), column.GetTableAlias(), column.GetColumnName(), column.GetColumnAlias(), column.GetDataType(), column.GetBinaryDataType(), column.GetColumnSize(), column.GetPrecision(), column.GetScale(), column.GetIsDbGenerated(), column.GetIsOwnedByDB(), column.GetIsHidden(), column.GetIsNullable(), column.GetIsReadonly(), true, column.GetIsAutoIncrement(), column.GetDescription(), column.GetReference());
                }
            }
            return columns;
        }

        /// <summary>
        /// GetProviderName returns "SingleStore" and GetDataAccessName returns
        /// "SingleStoreDataAccess", both fixed strings.
        /// </summary>
        public override string GetProviderName()
        {
            return "SingleStore";
        }

        public override string GetDataAccessName()
        {
            return "SingleStoreDataAccess";
        }

        /// <summary>
        /// Whatever providerName, connectionString and properties hold, the result comes from
        /// ConnectionTypeInfo.Q with the same provider string that IsSingleStoreType compares
        /// against.
        /// </summary>
        protected internal override ConnectionTypeInfo CreateSqlDialect(string providerName, string connectionString, KeyedMap<string, string> properties)
        {
            return ConnectionTypeInfo.Q("System.Data.CData.SingleStore");
        }

        /// <summary>
        /// Only statements whose runtime type is SqlCreateTableStatement take the local path; this
        /// includes subclasses of that type, since the test uses "is".
        /// </summary>
        public override string RebuildSql(EvdeFen.Sql.SqlStatement statement)
        {
            if (statement is EvdeFen.Sql.SqlCreateTableStatement)
            {
                EvdeFen.Sql.SqlParser parser = new EvdeFen.Sql.SqlParser(statement);
                // queryModifier is optional; when it is null, the parser is created but left as it
                // is.
                if (queryModifier != null)
                    queryModifier.Modify(parser);
                // The adapter and the builder receive the same rebuildOptions object, so both read
                // the same settings when the statement is turned back into text.
                EvdeFen.Sql.SqlBuilder builder = EvdeFen.Sql.SqlBuilder.CreateBuilder(new DialectAdapter(rebuildOptions));
                builder.SetBuildOptions(rebuildOptions);
                return builder.Build(statement);
            }
            return base.RebuildSql(statement);
        }

        /// <summary>
        /// Any call to this method throws CodedException, so a connection string for this provider
        /// has to come from somewhere other than this override.
        /// </summary>
        protected internal override string BuildConnectionString(KeyedMap<string, string> properties)
        {
            throw new CodedException("SingleStore", "The SingleStore could not invoked this method.");
        }

        /// <summary>
        /// Entries are appended in the order shown and a new list is built on each call. Some type
        /// names occur twice: LONGTEXT follows both VARCHAR and CHAR, with f set to "VARCHAR" in
        /// one and "CHAR" in the other. LONGBLOB follows both binary types, with f set to "BINARY"
        /// and "VARBINARY".
        /// </summary>
        protected internal override DataTypeList GetDefaultDataTypes()
        {
            DataTypeList types = new DataTypeList();
            DataTypeInfo2 varcharType = new DataTypeInfo2();
            varcharType.N = "VARCHAR";
            varcharType.q = (int)System.Data.DbType.String;
            varcharType.A = 255;
            // The {0} placeholder in "VARCHAR({0})" lines up with the single name "length" set on
            // the next line; CHAR uses the same pattern.
            varcharType.t = "VARCHAR({0})";
            varcharType.L = "length";
            varcharType.f = "VARCHAR";
            varcharType.v = false;
            varcharType.u = true;
            varcharType.B = null;
            varcharType.p = null;
            types.Add(varcharType);
            DataTypeInfo2 longTextType = new DataTypeInfo2();
            longTextType.N = "LONGTEXT";
            longTextType.q = (int)System.Data.DbType.String;
            longTextType.A = System.Int32.MaxValue;
            longTextType.t = "LONGTEXT";
            longTextType.L = null;
            longTextType.f = "VARCHAR";
            longTextType.v = true;
            longTextType.u = true;
            longTextType.B = null;
            longTextType.p = null;
            types.Add(longTextType);
            DataTypeInfo2 charType = new DataTypeInfo2();
            charType.N = "CHAR";
            charType.q = (int)System.Data.DbType.StringFixedLength;
            charType.A = 255;
            charType.t = "CHAR({0})";
            charType.L = "length";
            charType.f = "CHAR";
            charType.v = false;
            charType.u = true;
            charType.B = null;
            charType.p = null;
            types.Add(charType);
            // This entry also sets F to DbType.String. The unsigned integer entries and the UUID
            // entry set F as well, while the other entries leave F as it is.
            DataTypeInfo2 longTextCharType = new DataTypeInfo2();
            longTextCharType.N = "LONGTEXT";
            longTextCharType.F = (int)System.Data.DbType.String;
            longTextCharType.q = (int)System.Data.DbType.StringFixedLength;
            longTextCharType.A = System.Int32.MaxValue;
            longTextCharType.t = "LONGTEXT";
            longTextCharType.L = null;
            longTextCharType.f = "CHAR";
            longTextCharType.v = true;
            longTextCharType.u = true;
            longTextCharType.B = null;
            longTextCharType.p = null;
            types.Add(longTextCharType);
            DataTypeInfo2 bitType = new DataTypeInfo2();
            bitType.N = "BIT";
            bitType.q = (int)System.Data.DbType.Boolean;
            bitType.A = 5;
            bitType.t = "BIT";
            bitType.L = null;
            bitType.f = "BIT";
            bitType.v = true;
            bitType.u = true;
            bitType.B = null;
            bitType.p = null;
            types.Add(bitType);
            DataTypeInfo2 binaryType = new DataTypeInfo2();
            binaryType.N = "LONGBLOB";
            binaryType.q = (int)System.Data.DbType.Binary;
            binaryType.A = System.Int32.MaxValue;
            binaryType.t = "LONGBLOB";
            binaryType.L = null;
            binaryType.f = "BINARY";
            binaryType.v = true;
            binaryType.u = true;
            binaryType.B = null;
            binaryType.p = null;
            types.Add(binaryType);
            DataTypeInfo2 varbinaryType = new DataTypeInfo2();
            varbinaryType.N = "LONGBLOB";
            varbinaryType.q = (int)System.Data.DbType.Binary;
            varbinaryType.A = System.Int32.MaxValue;
            varbinaryType.t = "LONGBLOB";
            varbinaryType.L = null;
            varbinaryType.f = "VARBINARY";
            varbinaryType.v = true;
            varbinaryType.u = true;
            varbinaryType.B = null;
            varbinaryType.p = null;
            types.Add(varbinaryType);
            DataTypeInfo2 bigIntType = new DataTypeInfo2();
            bigIntType.N = "BIGINT";
            bigIntType.q = (int)System.Data.DbType.Int64;
            bigIntType.A = 19;
            bigIntType.t = "BIGINT";
            bigIntType.L = null;
            bigIntType.f = "BIGINT";
            bigIntType.v = true;
            bigIntType.u = true;
            bigIntType.B = null;
            bigIntType.p = null;
            types.Add(bigIntType);
            DataTypeInfo2 intType = new DataTypeInfo2();
            intType.N = "INT";
            intType.q = (int)System.Data.DbType.Int32;
            intType.A = 10;
            intType.t = "INT";
            intType.L = null;
            intType.f = "INTEGER";
            intType.v = true;
            intType.u = true;
            intType.B = null;
            intType.p = null;
            types.Add(intType);
            DataTypeInfo2 smallIntType = new DataTypeInfo2();
            smallIntType.N = "SMALLINT";
            smallIntType.q = (int)System.Data.DbType.Int16;
            smallIntType.A = 5;
            smallIntType.t = "SMALLINT";
            smallIntType.L = null;
            smallIntType.f = "SMALLINT";
            smallIntType.v = true;
            smallIntType.u = true;
            smallIntType.B = null;
            smallIntType.p = null;
            types.Add(smallIntType);
            DataTypeInfo2 floatType = new DataTypeInfo2();
            floatType.N = "FLOAT";
            floatType.q = (int)System.Data.DbType.Single;
            floatType.A = 24;
            floatType.t = "FLOAT";
            floatType.L = null;
            floatType.f = "FLOAT";
            floatType.v = true;
            floatType.u = true;
            floatType.B = null;
            floatType.p = null;
            types.Add(floatType);
            DataTypeInfo2 doubleType = new DataTypeInfo2();
            doubleType.N = "DOUBLE";
            doubleType.q = (int)System.Data.DbType.Double;
            doubleType.A = 53;
            doubleType.t = "DOUBLE";
            doubleType.L = null;
            doubleType.f = "DOUBLE";
            doubleType.v = true;
            doubleType.u = true;
            doubleType.B = null;
            doubleType.p = null;
            types.Add(doubleType);
            DataTypeInfo2 decimalType = new DataTypeInfo2();
            decimalType.N = "DECIMAL";
            decimalType.q = (int)System.Data.DbType.Decimal;
            decimalType.A = 65;
            // Two placeholders go with "precision, scale": {0} for precision and {1} for scale. B
            // and p carry "30" and "0" here, and only this entry sets them to non-null values.
            decimalType.t = "DECIMAL({0}, {1})";
            decimalType.L = "precision, scale";
            decimalType.f = "DECIMAL";
            decimalType.v = true;
            decimalType.u = false;
            decimalType.B = "30";
            decimalType.p = "0";
            types.Add(decimalType);
            DataTypeInfo2 dateType = new DataTypeInfo2();
            dateType.N = "DATE";
            dateType.q = (int)System.Data.DbType.Date;
            dateType.A = 3;
            dateType.t = "DATE";
            dateType.L = null;
            dateType.f = "DATE";
            dateType.v = true;
            dateType.u = true;
            dateType.B = null;
            dateType.p = null;
            types.Add(dateType);
            DataTypeInfo2 timeType = new DataTypeInfo2();
            timeType.N = "TIME";
            timeType.q = (int)System.Data.DbType.Time;
            timeType.A = 5;
            timeType.t = "TIME";
            timeType.L = null;
            timeType.f = "TIME";
            timeType.v = true;
            timeType.u = true;
            timeType.B = null;
            timeType.p = null;
            types.Add(timeType);
            DataTypeInfo2 dateTimeType = new DataTypeInfo2();
            dateTimeType.N = "DATETIME";
            dateTimeType.q = (int)System.Data.DbType.DateTime;
            dateTimeType.A = 6;
            // DATETIME is the only entry that sets bsn, to a one-element array holding "DATETIME",
            // and its template takes a single "precision" placeholder.
            dateTimeType.t = "DATETIME({0})";
            dateTimeType.L = "precision";
            dateTimeType.f = "TIMESTAMP";
            dateTimeType.v = true;
            dateTimeType.u = true;
            dateTimeType.B = null;
            dateTimeType.p = null;
            dateTimeType.bsn = new string[] { "DATETIME" };
            types.Add(dateTimeType);
            DataTypeInfo2 unsignedTinyIntType = new DataTypeInfo2();
            unsignedTinyIntType.N = "UNSIGNED TINYINT";
            unsignedTinyIntType.q = 1014;
            unsignedTinyIntType.F = (int)System.Data.DbType.SByte;
            unsignedTinyIntType.A = 3;
            unsignedTinyIntType.t = "UNSIGNED TINYINT";
            unsignedTinyIntType.L = null;
            unsignedTinyIntType.f = "UNSIGNED TINYINT";
            unsignedTinyIntType.v = true;
            unsignedTinyIntType.u = true;
            unsignedTinyIntType.B = null;
            unsignedTinyIntType.p = null;
            types.Add(unsignedTinyIntType);
            DataTypeInfo2 unsignedSmallIntType = new DataTypeInfo2();
            unsignedSmallIntType.N = "UNSIGNED SMALLINT";
            unsignedSmallIntType.q = 1010;
            unsignedSmallIntType.F = (int)System.Data.DbType.Int16;
            unsignedSmallIntType.A = 5;
            unsignedSmallIntType.t = "UNSIGNED SMALLINT";
            unsignedSmallIntType.L = null;
            unsignedSmallIntType.f = "UNSIGNED SMALLINT";
            unsignedSmallIntType.v = true;
            unsignedSmallIntType.u = true;
            unsignedSmallIntType.B = null;
            unsignedSmallIntType.p = null;
            types.Add(unsignedSmallIntType);
            DataTypeInfo2 unsignedIntType = new DataTypeInfo2();
            unsignedIntType.N = "UNSIGNED INT";
            unsignedIntType.q = 1011;
            unsignedIntType.F = (int)System.Data.DbType.Int32;
            unsignedIntType.A = 10;
            unsignedIntType.t = "UNSIGNED INT";
            unsignedIntType.L = null;
            unsignedIntType.f = "UNSIGNED INTEGER";
            unsignedIntType.v = true;
            unsignedIntType.u = true;
            unsignedIntType.B = null;
            unsignedIntType.p = null;
            types.Add(unsignedIntType);
            DataTypeInfo2 unsignedBigIntType = new DataTypeInfo2();
            unsignedBigIntType.N = "UNSIGNED BIGINT";
            unsignedBigIntType.q = 1012;
            unsignedBigIntType.F = (int)System.Data.DbType.Int64;
            unsignedBigIntType.A = 19;
            unsignedBigIntType.t = "UNSIGNED BIGINT";
            unsignedBigIntType.L = null;
            unsignedBigIntType.f = "UNSIGNED BIGINT";
            unsignedBigIntType.v = true;
            unsignedBigIntType.u = true;
            unsignedBigIntType.B = null;
            unsignedBigIntType.p = null;
            types.Add(unsignedBigIntType);
            DataTypeInfo2 uuidType = new DataTypeInfo2();
            // The UUID entry uses the text "VARCHAR(36)" as its name, with A set to 36, and pairs
            // DbType.Guid with DbType.String.
            uuidType.N = "VARCHAR(36)";
            uuidType.q = (int)System.Data.DbType.Guid;
            uuidType.F = (int)System.Data.DbType.String;
            uuidType.A = 36;
            uuidType.t = "VARCHAR({0})";
            uuidType.L = null;
            uuidType.f = "UUID";
            uuidType.v = false;
            uuidType.u = false;
            uuidType.B = null;
            uuidType.p = null;
            types.Add(uuidType);
            return types;
        }

        /// <summary>
        /// Builds the merge text from columnNames alone. For columns id and name, targetTable t and
        /// sourceTable s, the result is INSERT INTO t(id,name) SELECT id,name FROM s AS B ON
        /// DUPLICATE KEY UPDATE id=VALUES(id),name=VALUES(name), with each name passed through
        /// QuoteIdentifier.
        /// </summary>
        protected internal override string BuildMergeSql(string targetTable, string sourceTable, ItemCollection<string> columnNames, int[] keyIndexes)
        {
            SqlTextBuilder columnList = new SqlTextBuilder();
            SqlTextBuilder updateList = new SqlTextBuilder();
            for (int i = 0; i < columnNames.GetCount(); i++)
            {
                string column = columnNames.ItemAt(i);
                // The separator test runs before anything for the current column is appended, and
                // a comma goes into both builders together, so the two lists stay in step.
                if (updateList.P() > 0)
                {
                    columnList.Append(",");
                    updateList.Append(",");
                }
                columnList.Append(QuoteIdentifier(column));
                // In SQL, VALUES(col) inside ON DUPLICATE KEY UPDATE refers to the value the
                // INSERT tried to write. When a row hits an existing unique or primary key, every
                // listed column is set from the incoming row instead of a duplicate being
                // inserted.
                updateList.Append(QuoteIdentifier(column)).Append("=").Append("VALUES(").Append(QuoteIdentifier(column)).Append(")");
            }
            // targetTable and sourceTable are placed into the text as given; only the column names
            // are quoted here.
            return "INSERT INTO " + targetTable + "(" + columnList + ") SELECT " + columnList.ToString() + " FROM " + sourceTable + " AS B ON DUPLICATE KEY UPDATE " + updateList.ToString();
        }

        /// <summary>
        /// Does the same as BuildMergeSql but starts from SqlTable and ColumnInfo objects and runs
        /// the statement itself. The column list comes from sourceColumns alone, so every source
        /// column must also exist in the target.
        /// </summary>
        public override void ApplyMerge(EvdeFen.Sql.SqlTable source, EvdeFen.Sql.SqlTable target, EvdeFen.Sql.ColumnInfo[] sourceColumns, EvdeFen.Sql.ColumnInfo[] targetColumns, LoadOptions options)
        {
            // Both table names are first shortened with LimitTableNameTo using MaxIdentifierLength
            // and then quoted by BuildTableName, so the names in the statement match tables
            // created under the same limit.
            string sourceName = BuildTableName(RealDbDataAccess.LimitTableNameTo(source, MaxIdentifierLength));
            string targetName = BuildTableName(RealDbDataAccess.LimitTableNameTo(target, MaxIdentifierLength));
            SqlTextBuilder columnList = new SqlTextBuilder();
            SqlTextBuilder updateList = new SqlTextBuilder();
            for (int i = 0; i < sourceColumns.Length; i++)
            {
                string column = sourceColumns[i].GetColumnName();
                if (updateList.P() > 0)
                {
                    columnList.Append(",");
                    updateList.Append(",");
                }
                columnList.Append(QuoteIdentifier(column));
                updateList.Append(QuoteIdentifier(column)).Append("=").Append("VALUES(").Append(QuoteIdentifier(column)).Append(")");
            }
            string sql = "INSERT INTO " + targetName + "(" + columnList + ") SELECT " + columnList.ToString() + " FROM " + sourceName + " AS B ON DUPLICATE KEY UPDATE " + updateList.ToString();
            // The text is parsed with StatementType.UNKNOWN and sent through
            // ExecuteWithDefaultTimeout. Any error the database raises, such as a column missing
            // in the target, comes from that call.
            ExecuteWithDefaultTimeout(new EvdeFen.Sql.SQLQuery(new EvdeFen.Sql.SqlParser(sql, null, EvdeFen.Sql.StatementType.UNKNOWN), 1), null, 0);
        }

        public static bool IsSingleStoreType(string providerName)
        {
            // A null or empty name returns false before StringHelper.Qg is called; otherwise the
            // result is whatever Qg returns when given the name and the provider string.
            return !StringHelper.IsNullOrEmpty(providerName) && StringHelper.Qg(providerName, "System.Data.CData.SingleStore");
        }
    }
}
