/*
 * Caches per-column metadata rows in a SQL table. The constructor defines 26 columns and prepares
 * a select of 23 of them, a delete with no criteria and an insert with placeholders; QueryColumns
 * and DeleteColumns reuse parts of these in new statements filtered by catalog, schema and table.
 * ReadColumnInfos turns query rows into ColumnInfo objects by position, first checking the cache
 * age, so it depends on the column order of the select. ToDataTable goes the other way, laying
 * ColumnInfo objects out as rows in the full 26-column shape.
 */
namespace SqlNormalization
{
    using EvdeFen.Sql;
    using System;
    using System.Data;

    internal class ColumnsTable : CacheTable
    {
        /// <summary>
        /// Built once with no criteria and no ordering; QueryColumns takes its table, column list
        /// and ordering from here.
        /// </summary>
        protected internal SqlSelectStatement SelectStatement;
        /// <summary>
        /// Holds the table with no criteria; DeleteColumns starts from it.
        /// </summary>
        protected internal SqlDeleteStatement TableDeleteStatement;
        protected internal SqlInsertStatement InsertStatement;

        /// <summary>
        /// Runs only the base constructor, so Version and Edition are read but Initialize is not
        /// called and no statements are prepared.
        /// </summary>
        protected internal ColumnsTable()
        {
        }

        public ColumnsTable(SqlTable table) : this()
        {
            // 0x1a is 26, the number of definitions added below; Initialize has to come first
            // because it creates the collection they go into.
            base.Initialize(table, 0x1a);
            base.ColumnDefinitions.Add(base.BuildColumnDefinition("Index", "INTEGER", "10"));
            base.ColumnDefinitions.Add(base.BuildColumnDefinition("Ordinal", "INTEGER", "10"));
            base.ColumnDefinitions.Add(base.BuildColumnDefinition("CatalogName", "VARCHAR", "512"));
            base.ColumnDefinitions.Add(base.BuildColumnDefinition("SchemaName", "VARCHAR", "512"));
            base.ColumnDefinitions.Add(base.BuildColumnDefinition("TableName", "VARCHAR", "512"));
            base.ColumnDefinitions.Add(base.BuildColumnDefinition("ColumnName", "VARCHAR", "512"));
            base.ColumnDefinitions.Add(base.BuildColumnDefinition("ColumnSize", "INTEGER", "10"));
            base.ColumnDefinitions.Add(base.BuildColumnDefinition("Precision", "INTEGER", "10"));
            base.ColumnDefinitions.Add(base.BuildColumnDefinition("Scale", "INTEGER", "10"));
            base.ColumnDefinitions.Add(base.BuildColumnDefinition("DataType", "INTEGER", "10"));
            base.ColumnDefinitions.Add(base.BuildColumnDefinition("BinaryDataType", "INTEGER", "10"));
            base.ColumnDefinitions.Add(base.BuildColumnDefinition("IsDbGenerated", "BIT", "5"));
            base.ColumnDefinitions.Add(base.BuildColumnDefinition("IsOwnedByDB", "BIT", "512"));
            base.ColumnDefinitions.Add(base.BuildColumnDefinition("IsHidden", "BIT", "5"));
            base.ColumnDefinitions.Add(base.BuildColumnDefinition("IsNullable", "BIT", "5"));
            base.ColumnDefinitions.Add(base.BuildColumnDefinition("IsReadonly", "BIT", "5"));
            base.ColumnDefinitions.Add(base.BuildColumnDefinition("IsKey", "BIT", "5"));
            base.ColumnDefinitions.Add(base.BuildColumnDefinition("IsAutoIncrement", "BIT", "5"));
            base.ColumnDefinitions.Add(base.BuildColumnDefinition("DataTypeName", "VARCHAR", "512"));
            base.ColumnDefinitions.Add(base.BuildColumnDefinition("Description", "TEXT", "5000"));
            base.ColumnDefinitions.Add(base.BuildColumnDefinition("Reference", "VARCHAR", "2000"));
            base.ColumnDefinitions.Add(base.BuildColumnDefinition("ExtraInfo", "TEXT", "10000"));
            base.ColumnDefinitions.Add(base.BuildColumnDefinition("TableType", "VARCHAR", "50"));
            base.ColumnDefinitions.Add(base.BuildColumnDefinition("CreateTime", "TIMESTAMP", null));
            base.ColumnDefinitions.Add(base.BuildColumnDefinition("Version", "VARCHAR", "50"));
            base.ColumnDefinitions.Add(base.BuildColumnDefinition("Edition", "VARCHAR", "50"));
            // The positions in this list are the indexes ReadColumnInfos reads: Ordinal is 0,
            // ExtraInfo 19, CreateTime 20, Version 21, Edition 22. Index, DataTypeName and
            // TableType are defined in the table but not selected.
            this.SelectStatement = base.BuildSelect(new string[] { "Ordinal", "CatalogName", "SchemaName", "TableName", "ColumnName", "ColumnSize", "Precision", "Scale", "DataType", "BinaryDataType", "IsDbGenerated", "IsOwnedByDB", "IsHidden", "IsNullable", "IsReadonly", "IsKey", "IsAutoIncrement", "Description", "Reference", "ExtraInfo", "CreateTime", "Version", "Edition" }, null, null, null);
            this.TableDeleteStatement = base.BuildDelete(null, null);
            // @p0 to @p20 stand for Ordinal through CreateTime in list order, so callers bind 21
            // values; Version and Edition go in as string literals of this object's settings, or
            // as SQL NULL when a setting is null.
            this.InsertStatement = base.BuildInsert(new string[] { 
                "Ordinal", "CatalogName", "SchemaName", "TableName", "ColumnName", "ColumnSize", "Precision", "Scale", "DataType", "BinaryDataType", "IsDbGenerated", "IsOwnedByDB", "IsHidden", "IsNullable", "IsReadonly", "IsKey", "IsAutoIncrement", "Description", "Reference", "ExtraInfo", 
                "CreateTime", "Version", "Edition"
             }, new object[] { 
                new SqlValueExpression("@p0"), new SqlValueExpression("@p1"), new SqlValueExpression("@p2"), new SqlValueExpression("@p3"), new SqlValueExpression("@p4"), new SqlValueExpression("@p5"), new SqlValueExpression("@p6"), new SqlValueExpression("@p7"), new SqlValueExpression("@p8"), new SqlValueExpression("@p9"), 
                new SqlValueExpression("@p10"), new SqlValueExpression("@p11"), new SqlValueExpression("@p12"), new SqlValueExpression("@p13"), new SqlValueExpression("@p14"), new SqlValueExpression("@p15"), new SqlValueExpression("@p16"), new SqlValueExpression("@p17"), new SqlValueExpression("@p18"), new SqlValueExpression("@p19"), 
                new SqlValueExpression("@p20"), this.Version, this.Edition
             });
        }

        public MetadataQuery QueryColumns(string catalogName, string schemaName, string tableName)
        {
            SqlSelectStatement statement = new SqlSelectStatement(null);
            statement.SetTable(this.SelectStatement.GetTable());
            statement.SetColumns(this.SelectStatement.GetColumns());
            QueryParameterCollection parameters = new QueryParameterCollection();
            ItemCollection<SqlConditionNode> nodes = new ItemCollection<SqlConditionNode>();
            if (!(catalogName == null))
            {
                nodes.Add(new SqlCriteria(new SqlGeneralColumn("CatalogName"), ComparisonType.EQUAL, new SqlValueExpression("@CatalogName")));
                parameters.Add(new QueryParameter("CatalogName", catalogName));
            }
            if (!(schemaName == null))
            {
                nodes.Add(new SqlCriteria(new SqlGeneralColumn("SchemaName"), ComparisonType.EQUAL, new SqlValueExpression("@SchemaName")));
                parameters.Add(new QueryParameter("SchemaName", schemaName));
            }
            if (!(tableName == null))
            {
                nodes.Add(new SqlCriteria(new SqlGeneralColumn("TableName"), ComparisonType.EQUAL, new SqlValueExpression("@TableName")));
                parameters.Add(new QueryParameter("TableName", tableName));
            }
            if (nodes.GetCount() > 0)
            {
                statement.SetCriteria(SqlUtilities.JoinConditions(nodes, SqlLogicalOperator.And));
            }
            statement.SetOrderBy(this.SelectStatement.GetOrderBy());
            // CollectParameters reads the placeholders back from the criteria, so the parameters
            // passed on follow the order of the criteria.
            return new MetadataQuery(new SqlParser(statement), base.CollectParameters(statement, parameters));
        }

        /// <summary>
        /// Unlike QueryColumns, writes the filter values into the statement as string literals and
        /// passes no parameters. The criteria of TableDeleteStatement is placed first in the AND
        /// list, ahead of the catalog, schema and table tests.
        /// </summary>
        public MetadataQuery DeleteColumns(string catalogName, string schemaName, string tableName)
        {
            SqlDeleteStatement statement = new SqlDeleteStatement(null);
            statement.SetTable(this.TableDeleteStatement.GetTable());
            ItemCollection<SqlConditionNode> nodes = new ItemCollection<SqlConditionNode>();
            nodes.Add(this.TableDeleteStatement.GetCriteria());
            if (!(catalogName == null))
            {
                nodes.Add(new SqlCriteria(new SqlGeneralColumn("CatalogName"), ComparisonType.EQUAL, new SqlValueExpression(SqlValueType.STRING, catalogName)));
            }
            if (!(schemaName == null))
            {
                nodes.Add(new SqlCriteria(new SqlGeneralColumn("SchemaName"), ComparisonType.EQUAL, new SqlValueExpression(SqlValueType.STRING, schemaName)));
            }
            if (!(tableName == null))
            {
                nodes.Add(new SqlCriteria(new SqlGeneralColumn("TableName"), ComparisonType.EQUAL, new SqlValueExpression(SqlValueType.STRING, tableName)));
            }
            statement.SetCriteria(SqlUtilities.JoinConditions(nodes, SqlLogicalOperator.And));
            return new MetadataQuery(new SqlParser(statement), new QueryParameterCollection());
        }

        /// <summary>
        /// A new parser on each call around the shared insert statement.
        /// </summary>
        public SqlParser GetInsertQuery()
        {
            return new SqlParser(this.InsertStatement);
        }

        /// <summary>
        /// Builds one ColumnInfo per row, reading each field by its position in SelectStatement's
        /// column list. Only the first row's CreateTime at position 20 is checked against the cache
        /// duration, and an expired row throws before any ColumnInfo is built. Version and Edition
        /// are selected but not read here. An empty result set gives an empty array.
        /// </summary>
        public ColumnInfo[] ReadColumnInfos(IResultSet resultSet)
        {
            ItemCollection<ColumnInfo> nodes = new ItemCollection<ColumnInfo>();
            ValueConverter4 converter = new ValueConverter4();
            bool firstRow = true;
            while (resultSet.Next())
            {
                if (firstRow)
                {
                    base.ValidateNotExpired(resultSet.GetValue(20, 6));
                    firstRow = false;
                }
                // These direct casts need non-null values in the integer, string and bit positions
                // they read; the base class's OrDefault readers are not used here.
                int num = (int)resultSet.GetValue(0, 11);
                string catalogName = (string)resultSet.GetValue(1, 0x10);
                string schemaName = (string)resultSet.GetValue(2, 0x10);
                string tableName = (string)resultSet.GetValue(3, 0x10);
                string columnName = (string)resultSet.GetValue(4, 0x10);
                int columnSize = (int)resultSet.GetValue(5, 11);
                int precision = (int)resultSet.GetValue(6, 11);
                int scale = (int)resultSet.GetValue(7, 11);
                int dataType = (int)resultSet.GetValue(8, 11);
                int binaryDataType = (int)resultSet.GetValue(9, 11);
                bool isDbGenerated = (bool)resultSet.GetValue(10, 3);
                bool isOwnedByDB = (bool)resultSet.GetValue(11, 3);
                bool isHidden = (bool)resultSet.GetValue(12, 3);
                bool isNullable = (bool)resultSet.GetValue(13, 3);
                bool isReadonly = (bool)resultSet.GetValue(14, 3);
                bool isKey = (bool)resultSet.GetValue(15, 3);
                bool isAutoIncrement = (bool)resultSet.GetValue(0x10, 3);
                string description = (string)resultSet.GetValue(0x11, 0x10);
                string reference = (string)resultSet.GetValue(0x12, 0x10);
                string extraInfo = (string)resultSet.GetValue(0x13, 0x10);
                // ColumnInfo takes dataType and binaryDataType before columnSize, precision and
                // scale, which is not the order of the reads above. The ExtraInfo text goes
                // through the converter's ParseExtraInfo before it is stored.
                nodes.Add(new ColumnInfo(num, catalogName, schemaName, tableName, columnName, dataType, binaryDataType, columnSize, precision, scale, isDbGenerated, isOwnedByDB, isHidden, isNullable, isReadonly, isKey, isAutoIncrement, description, reference, converter.ParseExtraInfo(extraInfo)));
            }
            return nodes.ToArray();
        }

        /// <summary>
        /// Creates one DataColumn for each of the 26 definitions, typed by mapping the definition's
        /// data type name through ColumnFactory and ColumnSizeCalculator, then adds one row per
        /// ColumnInfo. Index, DataTypeName and TableType are never assigned, so they stay DBNull.
        /// CreateTime is the local time at which each row is built, not a value from the
        /// ColumnInfo.
        /// </summary>
        public DataTable ToDataTable(ColumnInfo[] columns)
        {
            DataTable table = new DataTable();
            for (int index = 0; index < base.ColumnDefinitions.Count; index++)
            {
                SqlColumnDefinition definition = base.ColumnDefinitions[index];
                table.Columns.Add(new DataColumn(definition.ColumnName, ColumnSizeCalculator.ToClrType(ColumnFactory.ToTypeCode(definition.DataType))));
            }
            ValueConverter4 converter = new ValueConverter4();
            for (int index = 0; index < columns.Length; index++)
            {
                ColumnInfo info = columns[index];
                DataRow row = table.NewRow();
                row["Ordinal"] = info.GetOrdinal();
                row["CatalogName"] = info.GetCatalogName();
                row["SchemaName"] = info.GetSchemaName();
                row["TableName"] = info.GetTableName();
                row["ColumnName"] = info.GetColumnName();
                row["ColumnSize"] = info.GetColumnSize();
                row["Precision"] = info.GetPrecision();
                row["Scale"] = info.GetScale();
                row["DataType"] = info.GetDataType();
                row["BinaryDataType"] = info.GetBinaryDataType();
                row["IsDbGenerated"] = info.GetIsDbGenerated();
                row["IsOwnedByDB"] = info.GetIsOwnedByDB();
                row["IsHidden"] = info.GetIsHidden();
                row["IsNullable"] = info.GetIsNullable();
                row["IsReadonly"] = info.GetIsReadonly();
                row["IsKey"] = info.GetIsKey();
                row["IsAutoIncrement"] = info.GetIsAutoIncrement();
                row["Description"] = info.GetDescription();
                row["Reference"] = info.GetReference();
                // The whole ColumnInfo goes to the converter's FormatExtraInfo to produce this
                // value, rather than a single getter.
                row["ExtraInfo"] = converter.FormatExtraInfo(info);
                row["CreateTime"] = DateTime.Now;
                row["Version"] = this.Version;
                row["Edition"] = this.Edition;
                table.Rows.Add(row);
            }
            return table;
        }
    }
}
