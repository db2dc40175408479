/*
 * Holds SQL query handling for a data provider. It turns a parsed statement into a bag of
 * column-to-value parameters, supplies key columns from table metadata, reads rows from an
 * in-memory list, records query evaluation results, and requests and saves a license file.
 * QueryParameterBuilder does most of the work: BuildParameters picks an operation code from the
 * statement type. It then walks the statement's column list and WHERE criteria, converting each
 * bound or literal value to text through the connection's converters. Each value is stored in the
 * PropertyBag under a normalized or mapped key. The other types are independent of it and of each
 * other.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using EvdeFen.Sql;

namespace SqlNormalization {
    /// <summary>
    /// Stores the pieces of an evaluation result in fields. Each setter keeps the reference it is
    /// given, and each getter returns that same reference, or null if its setter was never called.
    /// </summary>
    internal class QueryEvaluationResult : IQueryEvaluationResult {
        private ResultInfo resultInfo;
        private ItemCollection<object> unsupportedElements;
        private KeyedMap<OperationRank, ItemCollection<object>> unsupportedOperations;
        private KeyedMap<object, object> executionTips;
        public QueryEvaluationResult(ResultInfo info) {
            resultInfo = info;
        }
        /// <summary>
        /// The current state blocks some changes. With the state at None, a Partial request is
        /// ignored. With the state at None or Partial, a Complete request is ignored. Any other
        /// request overwrites the state. For example, Complete followed by Partial leaves Partial,
        /// but Partial followed by Complete stays Partial.
        /// </summary>
        public void SetResultInfo(ResultInfo info) {
            if (info == ResultInfo.Partial) {
                if (resultInfo == ResultInfo.None) {
                    return;
                }
            } else if (info == ResultInfo.Complete && (resultInfo == ResultInfo.None || resultInfo == ResultInfo.Partial)) {
                return;
            }
            resultInfo = info;
        }

        public void SetUnsupportedElements(ItemCollection<object> elements) {
            unsupportedElements = elements;
        }

        public void SetUnsupportedOperations(KeyedMap<OperationRank, ItemCollection<object>> operations) {
            unsupportedOperations = operations;
        }

        public void SetExecutionTips(KeyedMap<object, object> tips) {
            executionTips = tips;
        }

        public ResultInfo GetResultInfo() {
            return resultInfo;
        }

        public SQLQuery GetExecutableQuery() {
            SQLQuery result = null;
            return result;
        }

        public ItemCollection<object> GetUnsupportedElements() {
            return unsupportedElements;
        }

        public KeyedMap<OperationRank, ItemCollection<object>> GetUnsupportedOperations() {
            return unsupportedOperations;
        }

        public KeyedMap<object, object> GetExecutionTips() {
            return executionTips;
        }
    }

    /// <summary>
    /// Builds the column list from the metadata of the statement's table, using its catalog, schema
    /// and name. Only columns flagged as keys are included, in metadata order. A table with no key
    /// columns yields an empty collection.
    /// </summary>
    internal class ColumnCollectionBuilder : IColumnResolver {
        public virtual SqlCollection<SqlColumn> BuildColumns(ConnectionBase connection, IDataMetadata metadata, SqlStatement statement) {
            SqlCollection<SqlColumn> sqlCollection = new SqlCollection<SqlColumn>();
            SqlTable table = statement.GetTable();
            ColumnInfo[] columnMetadata = metadata.GetColumnMetadata(table.GetCatalog(), table.GetSchema(), table.GetName());
            ColumnInfo[] array = columnMetadata;
            foreach (ColumnInfo columnInfo in array) {
                String columnName = columnInfo.GetColumnName();
                if (!columnInfo.GetIsKey()) {
                    continue;
                }
                // The metadata column name is passed as both constructor arguments of
                // SqlGeneralColumn.
                sqlCollection.Add(new SqlGeneralColumn(columnName, columnName));
            }
            return sqlCollection;
        }
    }

    /// <summary>
    /// Forward-only reader contract: callers advance with MoveNext and then read cells of the
    /// current row by zero-based index.
    /// </summary>
    public abstract class DataReaderBase {
        public abstract bool MoveNext();

        public abstract String[] GetColumnNames();

        public abstract String[] GetColumnTypes();

        public abstract int GetOrdinal(String name);

        public abstract int FieldCount();

        public abstract bool IsNull(int index);

        public abstract String GetString(int index);

        public abstract int GetBytes(int index, byte[] buffer, int offset, int length);

        public abstract void Close();
    }

    /// <summary>
    /// Reads rows from an IList whose entries are expected to be IPropertyBag rows, with cells
    /// fetched by index from the current row.
    /// </summary>
    internal sealed class ListDataReader<TList> : DataReaderBase where TList : IList {
        private TList list;
        private PropertyBag columnIndexes;
        private int position;
        private IPropertyBag currentRow;
        private int rowCount;
        private String[] columnNames;
        /// <summary>
        /// Returns -1 when there is no index table or when neither lookup finds the name.
        /// </summary>
        public override int GetOrdinal(String name) {
            if (this.columnIndexes == null) {
                return -1;
            }

            if (this.columnIndexes.ContainsKey(name)) {
                return (int)this.columnIndexes.I(name);
            }

            // The name is tried exactly first and then in lowercase, so lowercase keys in
            // columnIndexes also match mixed-case requests.
            String lowerName = name.ToLower();
            if (this.columnIndexes.ContainsKey(lowerName)) {
                return (int)this.columnIndexes.I(lowerName);
            }

            return -1;
        }

        /// <summary>
        /// The position is advanced before it is checked against rowCount. Once the end is reached,
        /// MoveNext returns false without clearing currentRow, so the last row stays readable.
        /// </summary>
        public override bool MoveNext() {
            this.position++;
            if (this.position < this.rowCount) {
                this.currentRow = this.GetRow(this.position);
                return true;
            }

            return false;
        }

        public override String[] GetColumnNames() {
            return columnNames;
        }

        public override String[] GetColumnTypes() {
            return null;
        }

        public override int FieldCount() {
            return this.columnNames == null ? 0 : this.columnNames.Length;
        }

        /// <summary>
        /// A cell counts as null when there is no current row, when its value is null, or when it
        /// is the same reference as NullMarkers.l. The check uses reference identity, not string
        /// equality.
        /// </summary>
        public override bool IsNull(int index) {
            String value;
            if (this.currentRow != null) {
                value = this.currentRow.jl(index);
                if (value != null && !object.ReferenceEquals(NullMarkers.l, value)) {
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Returns null when there is no current row or when the cell is the NullMarkers.l
        /// reference. Any other value, including null, is returned as it is.
        /// </summary>
        public override String GetString(int index) {
            String value;
            if (this.currentRow != null) {
                value = this.currentRow.jl(index);
                String candidate = value;
                if (!object.ReferenceEquals(NullMarkers.l, candidate)) {
                    return value;
                }

                return null;
            }

            return null;
        }

        public override int GetBytes(int index, byte[] buffer, int offset, int length) {
            throw DriverExceptionFactory.CreateDriverException(ErrorSource.CORE, "Not Implemented.");
        }

        /// <summary>
        /// The `as` cast yields null for entries that are not IPropertyBag, and IsNull and
        /// GetString then treat every cell of such a row as null.
        /// </summary>
        private IPropertyBag GetRow(int index) {
            return list[index] as IPropertyBag;
        }

        /// <summary>
        /// Drops the list reference; rowCount and currentRow are left unchanged.
        /// </summary>
        public override void Close() {
            list = default(TList);
        }
    }

    /// <summary>
    /// Plain mutable option set. Caching, input validation and change tracking default to on; the
    /// other four flags default to off.
    /// </summary>
    public class ConnectionFlags {
        public bool UseCache = true;

        public bool ValidateInput = true;

        public bool TrackChanges = true;

        public bool LogErrors = false;

        public bool AllowRetry = false;

        public bool CompressOutput = false;

        public bool ForceRefresh = false;
    }

    /// <summary>
    /// Plain mutable option set. Streaming and value trimming default to on; every other flag
    /// defaults to off.
    /// </summary>
    public class ExecutionFlags {
        public bool EnableStreaming = true;

        public bool UseSsl = false;

        public bool IgnoreCase = false;

        public bool TrimValues = true;

        public bool LogQueries = false;

        public bool ReadOnly = false;

        public bool StrictMode = false;

        public bool ShowWarnings = false;
    }

    /// <summary>
    /// Collects the values that a parsed INSERT, UPSERT, UPDATE, DELETE or GETDELETED statement
    /// binds to columns, keyed by column name. It does this for the SET or insert columns and for
    /// the WHERE criteria. The result is returned as a PropertyBag.
    /// </summary>
    internal class QueryParameterBuilder {
        private DataConnection connection;

        private SqlParser parser;

        /// <summary>
        /// Counter for UseMappedInput keys. It starts at 1 on each BuildParameters call and grows
        /// by one per stored value.
        /// </summary>
        private int mappedIndex;

        /// <summary>
        /// Lazily filled per-table column metadata keyed by lowercase table name. It is built once
        /// per instance and BuildParameters does not reset it.
        /// </summary>
        private KeyedMap<String, ColumnCollection> tableColumns;

        private PropertyBag parameters = new PropertyBag();

        /// <summary>
        /// When true, AddColumnValue only handles columns whose metadata carries a non-empty
        /// "info:value" entry.
        /// </summary>
        private bool looseCriteria = false;
        public QueryParameterBuilder(DataConnection connection) {
            this.connection = connection;
        }

        public void SetLooseCriteria(bool value) {
            looseCriteria = value;
        }

        /// <summary>
        /// Stored procedures, by command type or by the parser, return an empty bag. Otherwise the
        /// statement type selects the operation code, and the statement's columns and criteria fill
        /// the bag.
        /// </summary>
        public PropertyBag BuildParameters(SQLQuery query, QueryParameterCollection queryParameters) {
            parser = query.GetQuery();
            mappedIndex = 1;
            // Parser, counter and bag are reset here, so each call returns a new bag and earlier
            // results are not modified.
            this.parameters = new PropertyBag();
            int operation = 0;
            if (query.GetCommandType() != CommandType.STORED_PROCEDURE && !parser.IsStoredProcedure()) {
                // An unparsed statement is rejected unless the connection treats the query as
                // pass-through and the ParseSql option is off; only that combination lets it
                // through.
                if (parser.GetStatementType() == StatementType.UNPARSED && !(ConnectionHelpers.IsPassThroughQuery(connection, query) && !DataProvider.OptionBuilder.GetConfigAsBoolean(DbOptions.ParseSql, true))) {
                    throw DriverExceptionFactory.CreateDriverException(ErrorSource.RSB, "Invalid statement for the command type specified.");
                }

                // Operation codes are 2 for UPDATE, 1 for INSERT or UPSERT, 3 for DELETE and 4 for
                // GETDELETED. Any other type keeps 0, which skips the column loop but still
                // collects criteria.
                if (parser.GetStatementType() == StatementType.UPDATE) {
                    operation = 2;
                }
                else if (parser.GetStatementType() == StatementType.INSERT || parser.GetStatementType() == StatementType.UPSERT) {
                    operation = 1;
                }
                else if (parser.GetStatementType() == StatementType.DELETE) {
                    operation = 3;
                }
                else if (parser.GetStatementType() == StatementType.GETDELETED) {
                    operation = 4;
                }

                if (parser.GetStatement() != null) {
                    CollectStatementParameters(parameters, parser.GetStatement(), queryParameters, operation);
                }
            }

            return parameters;
        }

        /// <summary>
        /// Adds values from the statement's column list and then from its criteria into target.
        /// Which criteria walk runs depends on the connection property
        /// EnableLooseCriteriaEvaluation.
        /// </summary>
        private void CollectStatementParameters(PropertyBag target, SqlStatement statement, QueryParameterCollection queryParameters, int operation) {
            bool flag = statement is SqlInsertStatement && ((SqlInsertStatement)statement).GetSelect() != null;
            bool flag2 = statement is SqlUpdateStatement && ((SqlUpdateStatement)statement).GetSelect() != null;
            bool flag3 = statement is SqlDeleteStatement && ((SqlDeleteStatement)statement).GetSelect() != null;
            // Statements whose INSERT, UPDATE or DELETE carries a SELECT contribute nothing at
            // all, neither columns nor criteria.
            if (flag || flag2 || flag3) {
                return;
            }
            if (statement.GetColumns() != null && operation != 0) {
                ColumnCollection tableInfo = null;
                using (SqlCollectionEnum<SqlColumn> sqlCollectionEnum = statement.GetColumns().GetEnumerator()) {
                    while (sqlCollectionEnum.MoveNext()) {
                        SqlColumn sqlColumn = sqlCollectionEnum.Current;
                        // For UPDATE without the FlexibleSchema option, every column is checked
                        // against table metadata. The metadata is fetched only once per statement,
                        // at the first column that needs it.
                        if (operation == 2 && !DataProvider.OptionBuilder.GetConfigAsBoolean(DbOptions.FlexibleSchema, false)) {
                            if (tableInfo == null) {
                                SqlTable table = statement.GetTable();
                                tableInfo = connection.GetMetadata(table.GetCatalog(), table.GetSchema(), table.GetName(), false, true);
                            }

                            ValidateUpdateColumn(connection, sqlColumn, tableInfo);
                        }

                        // Only general columns add values. allowMultiple is true here, so a column
                        // named twice accumulates both values instead of the last one winning.
                        if (sqlColumn is SqlGeneralColumn) {
                            AddColumnValue(target, (SqlGeneralColumn)sqlColumn, null, queryParameters, true);
                        }
                    }
                }
            }

            if (statement.GetCriteria() != null) {
                // The loose walk takes every comparison, whatever its operator. The strict walk
                // below takes only equality and stops at non-AND logic.
                if (connection.GetBoolProperty("EnableLooseCriteriaEvaluation", false)) {
                    CollectLooseCriteria(target, statement.GetCriteria(), queryParameters);
                    return;
                }

                this.CollectStrictCriteria(target, statement.GetCriteria(), queryParameters);
            }
        }

        /// <summary>
        /// Recurses through NOT and through both sides of any logical condition. Every comparison
        /// whose left side is a general column adds its right side as the value.
        /// </summary>
        private void CollectLooseCriteria(PropertyBag target, SqlExpression expression, QueryParameterCollection queryParameters) {
            if (expression is SqlConditionNot) {
                CollectLooseCriteria(target, ((SqlConditionNot)expression).GetCondition(), queryParameters);
            }
            else if (expression is SqlCriteria) {
                if (((SqlCriteria)expression).GetLeft() is SqlGeneralColumn) {
                    AddColumnValue(target, (SqlGeneralColumn)((SqlCriteria)expression).GetLeft(), ((SqlCriteria)expression).GetRight(), queryParameters, false);
                }
            }
            else if (expression is SqlCondition) {
                CollectLooseCriteria(target, ((SqlCondition)expression).GetLeft(), queryParameters);
                CollectLooseCriteria(target, ((SqlCondition)expression).GetRight(), queryParameters);
            }
        }

        /// <summary>
        /// Walks an AND tree and adds each column = value comparison. The return value is false
        /// once a non-AND condition is met, and the recursion stops there.
        /// </summary>
        private bool CollectStrictCriteria(PropertyBag target, SqlExpression expression, QueryParameterCollection queryParameters) {
            if (expression is SqlCriteria) {
                SqlCriteria sqlCriteria = (SqlCriteria)expression;
                // Comparisons using any operator other than EQUAL, or whose left side is not a
                // general column, are skipped but still count as success.
                if (sqlCriteria.GetOperator() == ComparisonType.EQUAL && sqlCriteria.GetLeft() is SqlGeneralColumn) {
                    AddColumnValue(target, (SqlGeneralColumn)((SqlCriteria)expression).GetLeft(), ((SqlCriteria)expression).GetRight(), queryParameters, false);
                }
            }
            else {
                // Expressions that are neither a comparison nor a logical condition are ignored
                // and let the walk continue.
                if (!(expression is SqlCondition)) {
                    return true;
                }

                SqlCondition sqlCondition = (SqlCondition)expression;
                // Any OR or other non-AND operator empties the whole target bag, including column
                // values collected before the criteria walk. For example, a = 1 OR b = 2 yields an
                // empty result.
                if (sqlCondition.GetLogicOp() != SqlLogicalOperator.And) {
                    target.Clear();
                    return false;
                }

                if (!this.CollectStrictCriteria(target, sqlCondition.GetLeft(), queryParameters)) {
                    return false;
                }

                if (!this.CollectStrictCriteria(target, sqlCondition.GetRight(), queryParameters)) {
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Converts one column's value expression to text and stores it with AddParameter. The
        /// expression can be a bound parameter, a value list, or a literal.
        /// </summary>
        private void AddColumnValue(PropertyBag target, SqlGeneralColumn column, SqlExpression valueExpression, QueryParameterCollection queryParameters, bool allowMultiple) {
            string tableName = parser.GetStatement().GetTableName().ToLower();
            string columnName = column.GetColumnName();
            // A null valueExpression means the call came from the column list, so the column's own
            // value expression (the SET or insert value) is used.
            if (valueExpression == null) {
                valueExpression = column.GetValueExpr();
            }

            string parameterName = columnName;
            // With UseInternalName, the key becomes the metadata "internalcolumnname" entry for
            // the normalized column name. If that lookup finds no column or yields an empty value,
            // the plain column name is used again.
            if (DataProvider.OptionBuilder.GetConfigAsBoolean(DbOptions.UseInternalName)) {
                ColumnCollection tableInfo = connection.GetMetadata((string)null, (string)null, tableName, false, true);
                String lookupName = NormalizeColumnName(columnName);
                if (tableInfo.ContainsName(lookupName)) {
                    parameterName = tableInfo.GetExtraInfoByName(lookupName, "internalcolumnname");
                }

                if (parameterName == null || parameterName.Length <= 0) {
                    parameterName = columnName;
                }
            }

            // Three converters from the connection are used throughout: textConverter parses
            // strings, numberConverter parses numeric literals, and formatConverter turns the
            // parsed object back into text.
            ValueConverter2 formatConverter = connection.GetViewCommands();
            ValueConverter2 textConverter = connection.GetTableCommands();
            ValueConverter2 numberConverter = connection.GetProcCommands();
            ColumnCollection columns = null;
            // Metadata is looked up by the column's own table when it names one, otherwise by the
            // statement's lowercase table name.
            if (column.GetTable() != null) {
                columns = this.GetTableColumns().v(column.GetTable().GetValidName().ToLower());
            }
            else {
                columns = this.GetTableColumns().v(tableName);
            }

            // This default ColumnInfo is used when metadata lacks the column, so the data type
            // tests below then see its data type rather than a real one.
            ColumnInfo columnInfo = new ColumnInfo(column.GetColumnName(), 16, 2000);
            if (columns != null && columns.ContainsName(column.GetColumnName())) {
                columnInfo = columns.ColumnByName(column.GetColumnName());
            }

            // With looseCriteria off, this gate always passes. With it on, only columns having
            // "info:value" metadata get a value.
            if (!looseCriteria || !StringHelper.IsNullOrEmpty(columnInfo.GetExtraInfo("info:value"))) {
                if (SqlTableParser.S(valueExpression)) {
                    // In this branch the expression is cast to SqlValueExpression and its
                    // parameter name is resolved against queryParameters.
                    QueryParameter queryParameter = FindParameter(queryParameters, ((SqlValueExpression)valueExpression).GetParameterName());
                    // A missing parameter, a null original value, or a column name already present
                    // in target leaves the bag unchanged.
                    if (queryParameter != null && queryParameter.GetOriginalValue() != null && !target.ContainsKey(columnName)) {
                        object originalValue = queryParameter.GetOriginalValue();
                        String value;
                        if (originalValue is string) {
                            // For string values on columns of data type 7, 8, 15, 6 or 5, the text
                            // is parsed with the column's type and scale and then re-rendered by
                            // formatConverter. Other types keep the original text unchanged.
                            if (7 == columnInfo.GetDataType() || 8 == columnInfo.GetDataType() || 15 == columnInfo.GetDataType() || 6 == columnInfo.GetDataType() || 5 == columnInfo.GetDataType()) {
                                object converted = textConverter.ConvertToObject((String)originalValue, columnInfo.GetDataType(), columnInfo.GetScale());
                                value = formatConverter.ConvertToString(converted);
                            }
                            else {
                                value = (String)originalValue;
                            }
                        }
                        else {
                            value = formatConverter.ConvertToString(queryParameter.GetOriginalValue());
                        }

                        if (value != null) {
                            this.AddParameter(target, parameterName, value, allowMultiple);
                        }
                    }
                }
                else if (valueExpression is SqlExpressionList) {
                    // Builds a parenthesized, comma-separated list from each element of the
                    // expression list. A parameter that cannot be resolved contributes an empty
                    // entry, so an IN list with one missing parameter renders as "(1,)".
                    SqlTextBuilder listBuilder = new SqlTextBuilder();
                    SqlExpression[] exprList = ((SqlExpressionList)valueExpression).GetExprList();
                    foreach (SqlExpression expression in exprList) {
                        if (listBuilder.P() > 0) {
                            listBuilder.Append(",");
                        }

                        SqlValueType sqlValueType = SqlValueType.UNKNOWN;
                        string text = "";
                        if (SqlTableParser.S(expression)) {
                            QueryParameter queryParameter2 = FindParameter(queryParameters, ((SqlValueExpression)expression).GetParameterName());
                            // The list element's type comes from the column's data type through
                            // MapSqlValueType. That type decides the quoting below.
                            if (queryParameter2 != null && queryParameter2.GetOriginalValue() != null && !target.ContainsKey(columnName)) {
                                sqlValueType = ConnectionHelpers.MapSqlValueType(columnInfo.GetDataType());
                                object originalValue2 = queryParameter2.GetOriginalValue();
                                if (originalValue2 is string) {
                                    if (7 == columnInfo.GetDataType() || 8 == columnInfo.GetDataType() || 15 == columnInfo.GetDataType() || 6 == columnInfo.GetDataType() || 5 == columnInfo.GetDataType()) {
                                        object value2 = textConverter.ConvertToObject((String)originalValue2, columnInfo.GetDataType(), columnInfo.GetScale());
                                        text = formatConverter.ConvertToString(value2);
                                    }
                                    else {
                                        text = (string)originalValue2;
                                    }
                                }
                                else {
                                    text = formatConverter.ConvertToString(originalValue2);
                                }
                            }
                        }
                        else {
                            // Literal elements keep their own value type. Numbers are reparsed for
                            // the column's type and scale, and every other literal is used as its
                            // plain string.
                            SqlValue sqlValue = expression.Evaluate();
                            sqlValueType = sqlValue.GetValueType();
                            string valueAsString = sqlValue.GetValueAsString("");
                            if (SqlValueType.NUMBER == sqlValueType) {
                                object value3 = numberConverter.ConvertToObject(valueAsString, columnInfo.GetDataType(), columnInfo.GetScale());
                                text = formatConverter.ConvertToString(value3);
                            }
                            else {
                                text = valueAsString;
                            }
                        }

                        // Only STRING and DATETIME entries are wrapped in single quotes. The text
                        // inside is inserted as it is, without escaping.
                        if (sqlValueType == SqlValueType.STRING || sqlValueType == SqlValueType.DATETIME) {
                            listBuilder.Append("'").Append(text).Append("'");
                        }
                        else {
                            listBuilder.Append(text);
                        }
                    }

                    // For example, literals 1 and 2 give "(1,2)", and string literals x and y give
                    // "('x','y')".
                    this.AddParameter(target, parameterName, "(" + listBuilder.ToString() + ")", allowMultiple);
                }
                else {
                    // Expressions other than a value expression, such as a column reference or a
                    // function, add nothing.
                    if (!(valueExpression is SqlValueExpression)) {
                        return;
                    }

                    SqlValue sqlValue2 = ((valueExpression != null) ? valueExpression.Evaluate() : null);
                    // A SQL NULL literal adds no entry, so it is not stored as an empty string.
                    if (sqlValue2 == null || sqlValue2.GetValueType() == SqlValueType.NULL) {
                        return;
                    }

                    String value;
                    // For types 7, 8 and 15, numeric literals go through numberConverter and
                    // everything else goes through textConverter. Both results are then
                    // re-rendered by formatConverter.
                    if (7 == columnInfo.GetDataType() || 8 == columnInfo.GetDataType() || 15 == columnInfo.GetDataType()) {
                        if (sqlValue2.GetValueType() == SqlValueType.NUMBER) {
                            object value4 = numberConverter.ConvertToObject(sqlValue2.GetValueAsString((string)null), columnInfo.GetDataType(), columnInfo.GetScale());
                            value = formatConverter.ConvertToString(value4);
                        }
                        else {
                            object value4 = textConverter.ConvertToObject(sqlValue2.GetValueAsString((string)null), columnInfo.GetDataType(), columnInfo.GetScale());
                            value = formatConverter.ConvertToString(value4);
                        }
                    }
                    else if (6 == columnInfo.GetDataType() || 5 == columnInfo.GetDataType()) {
                        // For types 6 and 5, a text that fails conversion is kept raw when the
                        // SupportsDateLiterals option is on. When that option is off, the
                        // CodedException is rethrown.
                        String valueAsString3 = sqlValue2.GetValueAsString((string)null);
                        object value4;
                        try {
                            value4 = textConverter.ConvertToObject(valueAsString3, columnInfo.GetDataType(), columnInfo.GetScale());
                        }
                        catch (CodedException) {
                            if (connection.GetDbOptionBool(DbOptions.SupportsDateLiterals, false)) {
                                value4 = valueAsString3;
                            }
                            else {
                                throw;
                            }
                        }

                        value = formatConverter.ConvertToString(value4);
                    }
                    else {
                        // All other data types store the literal's string form unconverted.
                        value = sqlValue2.GetValueAsString((string)null);
                    }

                    if (value != null) {
                        this.AddParameter(target, parameterName, value, allowMultiple);
                    }
                }
            }
        }

        /// <summary>
        /// Metadata comes from the connection's statement cache on first use. Any exception leaves
        /// an empty map, and lookups then fall back to the default ColumnInfo.
        /// </summary>
        private KeyedMap<String, ColumnCollection> GetTableColumns() {
            if (this.tableColumns == null) {
                this.tableColumns = new KeyedMap<String, ColumnCollection>();
                if (parser.GetStatement() != null) {
                    try {
                        this.tableColumns = connection.ExecuteStatementCache(parser.GetStatement());
                    }
                    catch (Exception) {
                    }
                }
            }

            return this.tableColumns;
        }

        /// <summary>
        /// Throws when the table metadata has no column of that name, or when the column is
        /// read-only. The read-only check is skipped when the allowreadonlycolumnsinupdate
        /// connection property is true.
        /// </summary>
        private static void ValidateUpdateColumn(DataConnection connection, SqlColumn column, ColumnCollection tableInfo) {
            if (!tableInfo.ContainsName(column.GetColumnName())) {
                throw DriverExceptionFactory.CreateDriverException(ErrorSource.RSB, "The column [{0}] does not exist", column.GetColumnName());
            }

            if (!connection.GetBoolProperty("allowreadonlycolumnsinupdate", false)) {
                if (tableInfo.IsReadonlyOf(column.GetColumnName())) {
                    throw DriverExceptionFactory.CreateDriverException(ErrorSource.RSB, "Column [{0}] could not be updated. This column is read-only.", column.GetColumnName());
                }
            }
        }

        private static QueryParameter FindParameter(QueryParameterCollection queryParameters, String name) {
            return ConnectionHelpers.FindParameterByName(queryParameters, name);
        }

        /// <summary>
        /// Names without '#' are returned unchanged. Otherwise the StringSlicer.n result up to the
        /// first '#' is used, and if that is empty, the StringHelper.Qy result with "#" and "_" is
        /// used instead.
        /// </summary>
        private static String NormalizeColumnName(String name) {
            String result;
            if (name.Contains("#")) {
                String text = StringSlicer.n(name, 0, name.IndexOf('#'));
                if (StringHelper.IsNullOrEmpty(text)) {
                    text = StringHelper.Qy(name, "#", "_");
                }

                result = text;
            }
            else {
                result = name;
            }

            return result;
        }

        /// <summary>
        /// Stores one value under its final key. With allowMultiple, repeated keys turn into a list
        /// of all values in arrival order.
        /// </summary>
        private void AddParameter(PropertyBag target, string name, string value, bool allowMultiple) {
            // Unless the FlexibleSchema option is on, the key passes through NormalizeColumnName,
            // so a name that contains '#' is normalized before it is used.
            string key = (DataProvider.OptionBuilder.GetConfigAsBoolean(DbOptions.FlexibleSchema) ? name : NormalizeColumnName(name));
            // With UseMappedInput, the real key goes under "map:mappedname" plus the counter, and
            // the value goes under "mappedname" plus the counter. For example, with mappedIndex at
            // 1, key id is recorded under map:mappedname1 and the value under mappedname1, and the
            // next value uses 2. Mapped keys never repeat, so they never merge.
            if (DataProvider.OptionBuilder.GetConfigAsBoolean(DbOptions.UseMappedInput)) {
                target.H("map:mappedname" + mappedIndex, key);
                key = "mappedname" + mappedIndex++;
            }

            // A second value turns the existing string into an ItemCollection holding the old and
            // new values. Later values are added to that collection.
            if (target.ContainsKey(key) && allowMultiple) {
                object existing = target.I(key);
                if (existing is ItemCollection<String>) {
                    ((ItemCollection<string>)existing).Add(value);
                    return;
                }

                string item = (string)existing;
                target.Remove(key);
                ItemCollection<String> values = new ItemCollection<String>();
                values.Add(item);
                values.Add(value);
                target.H(key, values);
            }
            else {
                // Without allowMultiple, or for a new key, the value goes to H directly with no
                // merging.
                target.H(key, value);
            }
        }
    }

    /// <summary>
    /// Requests a license or trial license over HTTP and saves the returned text as a license file
    /// in a given directory.
    /// </summary>
    internal sealed class LicenseActivator : AuthRequest {
        public String GetEmptyAuthToken() {
            return null;
        }

        /// <summary>
        /// Passes the settings keyed Name, Email, ProductKey and FileLocation on to
        /// ActivateLicense.
        /// </summary>
        public void ReadSettings(IDocumentStore settings) {
            ActivateLicense(settings.jk("Name"), settings.jk("Email"), settings.jk("ProductKey"), settings.jk("FileLocation"));
        }

        public void ActivateLicense(string name, string email, string productKey, string fileLocation) {
            // An empty product key selects the trial path. Name and email are required only when a
            // product key is given.
            bool flag = StringHelper.IsNullOrEmpty(productKey);
            if (!flag) {
                if (StringHelper.IsNullOrEmpty(name)) {
                    throw DriverExceptionFactory.CreateDriverException(ErrorSource.CORE, "The 'Name' is required.");
                }

                if (StringHelper.IsNullOrEmpty(email)) {
                    throw DriverExceptionFactory.CreateDriverException(ErrorSource.CORE, "The 'Email' is required.");
                }
            }

            // FileLocation is always required and must pass both the existence check and the
            // directory check before any request is sent.
            if (StringHelper.IsNullOrEmpty(fileLocation)) {
                throw DriverExceptionFactory.CreateDriverException(ErrorSource.CORE, "The 'FileLocation' is required.");
            }

            if (!StringHelper.W(fileLocation)) {
                throw DriverExceptionFactory.CreateDriverException(ErrorSource.IllegalArgument, "The location doesn't exist. '{0}'", fileLocation);
            }

            if (!StringHelper.fU(fileLocation)) {
                throw DriverExceptionFactory.CreateDriverException(ErrorSource.CORE, "The FileLocation should be a directory name.");
            }

            String providerCode = ConnectionSettings2.ProviderCode;
            String buildNumber = ConnectionSettings2.BuildNumber;
            String providerNamespace = ConnectionSettings2.ProviderNamespace;
            String text = ConnectionSettings2.GetSetting("Lang");
            // A non-empty Lang setting that does not match "en" adds the language as a path
            // segment after the host.
            String licenseHost = ((!StringHelper.IsNullOrEmpty(text) && !StringHelper.IsKeyMatch("en", text)) ? ("lic.example/" + text) : "lic.example");
            // This label is used only in error messages, to tell trial from full license failures.
            String text2 = (flag ? "trial license" : "license");
            String nodeId = MachineIdProvider.O();
            SqlTextBuilder sb = new SqlTextBuilder();
            // The query string carries the provider code, node id, build number, and fixed c and
            // setup flags. The user-supplied parts below are appended unchanged, without escaping.
            sb.Ug("").Ug(licenseHost).Ug("/lic/")
                .Ug("?prod=")
                .Ug(providerCode)
                .Ug("&nodeid=")
                .Ug(nodeId)
                .Ug("")
                .Ug(buildNumber)
                .Ug("&c=")
                .Ug("1")
                .Ug("&setup=")
                .Ug("true");
            // The trial path adds its own action and an exp value of 0. The keyed path adds the
            // product key and a different action.
            if (flag) {
                sb.Ug("&a=").Ug("itrial");
                sb.Ug("&exp=").Ug("0");
            }
            else {
                sb.Ug("&sno=").Ug(productKey);
                sb.Ug("").Ug("true");
                sb.Ug("&a=").Ug("xset");
            }

            // Name and email are sent only as a pair; if either is missing, neither is sent.
            if (!StringHelper.IsNullOrEmpty(name) && !StringHelper.IsNullOrEmpty(email)) {
                sb.Ug("&name=").Ug(name);
                sb.Ug("&email=").Ug(email);
                sb.Ug("&canemail=").Ug("0");
            }

            string text3 = DownloadLicense(sb.ToString(), text2);
            // A response that does not start with "REGEDIT4" is rejected, and the response text is
            // quoted in the error.
            if (!text3.StartsWith("REGEDIT4")) {
                throw DriverExceptionFactory.CreateDriverException(ErrorSource.IllegalArgument, "Invalid {0} data: {1}", text2, text3);
            }

            // The file name is the provider namespace plus ".lic", combined with fileLocation.
            // Write failures are rethrown as wrapped driver exceptions.
            string text4 = StringHelper.O(fileLocation, providerNamespace + ".lic");
            try {
                TextProcessor.e(FileUtilityProvider.F, text3, text4, 2, false);
            }
            catch (Exception ex) {
                throw DriverExceptionFactory.WrapDriverException(ErrorSource.IllegalArgument, ex, "Unable to write {0} file: {1}", text2, StringHelper.GetMessage(ex));
            }
        }

        /// <summary>
        /// Configures an HttpDownloader with several option calls, then sends the request. Any
        /// failure during setup or transfer is wrapped as an "Unable to download" error naming the
        /// description.
        /// </summary>
        private string DownloadLicense(string url, string description) {
            HttpDownloader downloader = new HttpDownloader((BufferedListener)null, this);
            try {
                downloader.nS("EncodeURL=true");
                downloader.bw(1);
                downloader.Dc("x-skip-download: true");
                downloader.De(true);
                downloader.nS("RaiseProxyReadErrors=false");
                downloader.nu(url.ToString());
            }
            catch (Exception ex) {
                throw DriverExceptionFactory.WrapDriverException(ErrorSource.IllegalArgument, ex, "Unable to download {0} file: {1}", description, StringHelper.GetMessage(ex));
            }

            // The downloader's result passes through StringHelper.pc before it is returned for the
            // REGEDIT4 check.
            String text = StringHelper.pc(downloader.gu());
            return text;
        }
    }
}
