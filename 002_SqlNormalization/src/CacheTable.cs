/*
 * Base for tables that cache metadata in a SQL store. A subclass calls Initialize with its table
 * and a column count, fills ColumnDefinitions, then uses the Build helpers once to prepare its
 * select, delete and insert statements. GetCreateTableQuery and GetDeleteQuery wrap the prepared
 * create and delete statements in MetadataQuery objects with empty parameters. Version and Edition
 * are read from connection settings at construction and shared with subclasses. The read helpers
 * fall back to defaults for missing values, ValidateNotExpired rejects stale rows using
 * CacheDuration, and CollectParameters picks out the caller parameters that a statement's criteria
 * refer to.
 */
namespace SqlNormalization
{
    using System;
    using EvdeFen.Sql;

    internal abstract class CacheTable
    {
        /// <summary>
        /// Read once in the constructor from connection settings; ColumnsTable writes them into
        /// every inserted row and every DataTable row, so rows carry the settings current when this
        /// object was built.
        /// </summary>
        protected internal readonly string Version;
        protected internal readonly string Edition;
        /// <summary>
        /// Assigned only by Initialize, and every Build helper copies it into its statement, so
        /// Initialize must run before any of them.
        /// </summary>
        protected internal SqlTable Table;
        /// <summary>
        /// Created by Initialize with the given count as capacity; subclasses add their definitions
        /// after Initialize returns, and the order of adding is the column order used wherever the
        /// definitions are walked.
        /// </summary>
        protected internal SqlCollection<SqlColumnDefinition> ColumnDefinitions;
        protected internal SqlDeleteStatement DeleteStatement;
        protected internal SqlCreateTableStatement CreateTableStatement;
        /// <summary>
        /// Zero or negative turns expiry checks off in ValidateNotExpired; a positive value is
        /// added to a DateValue.GetTime result, so it must be in the same units.
        /// </summary>
        protected internal long CacheDuration;

        protected internal CacheTable()
        {
            this.Version = ConnectionSettings2.GetSetting("Version");
            this.Edition = ConnectionSettings2.GetSetting("Edition");
        }

        public void SetCacheDuration(long duration)
        {
            this.CacheDuration = duration;
        }

        public SqlTable GetTable()
        {
            return this.Table;
        }

        /// <summary>
        /// Each call wraps the same prepared create statement in a new parser with an empty
        /// parameter collection, so every returned query can be executed and closed on its own.
        /// </summary>
        public MetadataQuery GetCreateTableQuery()
        {
            return new MetadataQuery(new SqlParser(this.CreateTableStatement), new QueryParameterCollection());
        }

        /// <summary>
        /// Wraps the delete statement from Initialize, which is given a table and no criteria here.
        /// </summary>
        public MetadataQuery GetDeleteQuery()
        {
            return new MetadataQuery(new SqlParser(this.DeleteStatement), new QueryParameterCollection());
        }

        /// <summary>
        /// Builds a SELECT over Table listing columnNames in order. When criteria are given, each
        /// criteria column gets an equality test: a string value becomes a string literal, an
        /// SqlExpression such as a placeholder is used as is, and any other value, null included,
        /// adds no condition. criteriaValues must be at least as long as criteriaColumns. Each
        /// order column sorts ascending.
        /// </summary>
        protected internal SqlSelectStatement BuildSelect(string[] columnNames, string[] criteriaColumns, object[] criteriaValues, string[] orderColumns)
        {
            SqlSelectStatement statement = new SqlSelectStatement(null);
            statement.SetTable(this.Table);
            SqlCollection<SqlColumn> columns = new SqlCollection<SqlColumn>(columnNames.Length);
            for (int index = 0; index < columnNames.Length; index++)
            {
                columns.Add(new SqlGeneralColumn(columnNames[index]));
            }
            statement.SetColumns(columns);
            if ((criteriaColumns != null) && (criteriaColumns.Length > 0))
            {
                ItemCollection<SqlConditionNode> nodes = new ItemCollection<SqlConditionNode>();
                for (int index = 0; index < criteriaColumns.Length; index++)
                {
                    object value = criteriaValues[index];
                    if (value is string)
                    {
                        nodes.Add(new SqlCriteria(new SqlGeneralColumn(criteriaColumns[index]), ComparisonType.EQUAL, new SqlValueExpression(SqlValueType.STRING, (string)value)));
                    }
                    else if (value is SqlExpression)
                    {
                        nodes.Add(new SqlCriteria(new SqlGeneralColumn(criteriaColumns[index]), ComparisonType.EQUAL, (SqlExpression)value));
                    }
                }
                // The tests are joined with AND: columns A and B with values "x" and "y" amount to
                // A = 'x' AND B = 'y'.
                statement.SetCriteria(SqlUtilities.JoinConditions(nodes, SqlLogicalOperator.And));
            }
            if ((orderColumns != null) && (orderColumns.Length > 0))
            {
                SqlCollection<SqlOrderSpec> specs = new SqlCollection<SqlOrderSpec>();
                for (int index = 0; index < orderColumns.Length; index++)
                {
                    specs.Add(new SqlOrderSpec(new SqlGeneralColumn(orderColumns[index]), SortOrder.Asc, false, false));
                }
                statement.SetOrderBy(specs);
            }
            return statement;
        }

        /// <summary>
        /// Same criteria rules as BuildSelect; with null or empty criteriaColumns no criteria is
        /// set at all.
        /// </summary>
        protected internal SqlDeleteStatement BuildDelete(string[] criteriaColumns, object[] criteriaValues)
        {
            SqlDeleteStatement statement = new SqlDeleteStatement(null);
            statement.SetTable(this.Table);
            if ((criteriaColumns != null) && (criteriaColumns.Length > 0))
            {
                ItemCollection<SqlConditionNode> nodes = new ItemCollection<SqlConditionNode>();
                for (int index = 0; index < criteriaColumns.Length; index++)
                {
                    object value = criteriaValues[index];
                    if (value is string)
                    {
                        nodes.Add(new SqlCriteria(new SqlGeneralColumn(criteriaColumns[index]), ComparisonType.EQUAL, new SqlValueExpression(SqlValueType.STRING, (string)value)));
                    }
                    else if (value is SqlExpression)
                    {
                        nodes.Add(new SqlCriteria(new SqlGeneralColumn(criteriaColumns[index]), ComparisonType.EQUAL, (SqlExpression)value));
                    }
                }
                statement.SetCriteria(SqlUtilities.JoinConditions(nodes, SqlLogicalOperator.And));
            }
            return statement;
        }

        /// <summary>
        /// Pairs each column name with the value at the same index: null becomes a SQL NULL value,
        /// a string becomes a string literal and an SqlValueExpression is used as is. A value of
        /// any other type leaves that column out of the insert, so values needs one of these three
        /// kinds for each name and must be at least as long as columnNames.
        /// </summary>
        protected internal SqlInsertStatement BuildInsert(string[] columnNames, object[] values)
        {
            SqlInsertStatement statement = new SqlInsertStatement(null);
            statement.SetTable(this.Table);
            SqlCollection<SqlColumn> columns = new SqlCollection<SqlColumn>(columnNames.Length);
            for (int index = 0; index < columnNames.Length; index++)
            {
                object value = values[index];
                if (value == null)
                {
                    columns.Add(new SqlGeneralColumn(columnNames[index], new SqlValueExpression(SqlValue.GetNullValueInstance())));
                }
                else if (value is string)
                {
                    columns.Add(new SqlGeneralColumn(columnNames[index], new SqlValueExpression(SqlValueType.STRING, (string)value)));
                }
                else if (value is SqlValueExpression)
                {
                    columns.Add(new SqlGeneralColumn(columnNames[index], (SqlValueExpression)value));
                }
            }
            statement.SetColumns(columns);
            return statement;
        }

        protected internal SqlColumnDefinition BuildColumnDefinition(string columnName, string dataType, string columnSize)
        {
            SqlColumnDefinition definition = new SqlColumnDefinition();
            definition.ColumnName = columnName;
            definition.DataType = dataType;
            definition.ColumnSize = columnSize;
            return definition;
        }

        /// <summary>
        /// Reads the value at index with the second argument as given and returns defaultValue only
        /// when the result is null; any non-string result fails the cast.
        /// </summary>
        protected internal string GetStringOrDefault(IResultSet resultSet, int index, string defaultValue)
        {
            string str = (string)resultSet.GetValue(index, 0x10);
            if (str == null)
            {
                return defaultValue;
            }
            return str;
        }

        /// <summary>
        /// Unlike the string reader, this one also treats DBNull as missing before casting.
        /// </summary>
        protected internal bool GetBoolOrDefault(IResultSet resultSet, int index, bool defaultValue)
        {
            object obj2 = resultSet.GetValue(index, 3);
            if ((obj2 == null) || (obj2 == DBNull.Value))
            {
                return defaultValue;
            }
            return (bool)obj2;
        }

        /// <summary>
        /// Same null and DBNull handling as GetBoolOrDefault; a value that is not a boxed int fails
        /// the cast.
        /// </summary>
        protected internal int GetIntOrDefault(IResultSet resultSet, int index, int defaultValue)
        {
            object obj2 = resultSet.GetValue(index, 0xb);
            if ((obj2 == null) || (obj2 == DBNull.Value))
            {
                return defaultValue;
            }
            return (int)obj2;
        }

        /// <summary>
        /// Checks only when expiry is on and createTime is a DateValue; otherwise it returns
        /// quietly. A row is expired when createTime + CacheDuration is strictly less than now:
        /// created at 1000 with duration 500, now 1600 gives 1500 &lt; 1600 and throws a metadata
        /// driver exception, while now 1500 passes.
        /// </summary>
        protected internal void ValidateNotExpired(object createTime)
        {
            if (!((this.CacheDuration <= 0L) || !(createTime is DateValue)))
            {
                long num = DateValue.Now().GetTime();
                if (((DateValue)createTime).GetTime() + this.CacheDuration < num)
                {
                    throw DriverErrorFactory.CreateDriverException(new ErrorRecord(ErrorSource.METADATA, "Cache is expired"));
                }
            }
        }

        /// <summary>
        /// Returns a new collection holding only the caller parameters that the statement's
        /// criteria refer to, in the order they are met while walking the criteria; a null
        /// statement or null criteria gives an empty collection.
        /// </summary>
        protected internal QueryParameterCollection CollectParameters(SqlStatement statement, QueryParameterCollection parameters)
        {
            if ((statement == null) || (statement.GetCriteria() == null))
            {
                return new QueryParameterCollection(0);
            }
            QueryParameterCollection parameters2 = new QueryParameterCollection();
            this.CollectCriteriaParameters(statement.GetCriteria(), parameters, parameters2);
            return parameters2;
        }

        /// <summary>
        /// Recurses into both sides of each SqlCondition, left first. At an SqlCriteria it looks
        /// only at the right side, which counts when it is a single value expression or an
        /// expression list; any other node adds nothing.
        /// </summary>
        protected internal void CollectCriteriaParameters(SqlExpression expr, QueryParameterCollection parameters, QueryParameterCollection result)
        {
            if (expr is SqlCondition)
            {
                SqlCondition condition = (SqlCondition)expr;
                this.CollectCriteriaParameters(condition.GetLeft(), parameters, result);
                this.CollectCriteriaParameters(condition.GetRight(), parameters, result);
            }
            else if (expr is SqlCriteria)
            {
                SqlCriteria criteria = (SqlCriteria)expr;
                if (criteria.GetRight() is SqlValueExpression)
                {
                    SqlValueExpression right = (SqlValueExpression)criteria.GetRight();
                    string parameterName = right.GetParameterName();
                    // A leading '@' is dropped so the placeholder @CatalogName can match a
                    // parameter named CatalogName; a null or empty name is kept unchanged.
                    parameterName = StringHelper.IsNullOrEmpty(parameterName) ? parameterName : ((parameterName[0] == '@') ? StringSlicer.Substring(parameterName, 1) : parameterName);
                    // Only the first matching parameter is added per placeholder, and a
                    // placeholder with no match is skipped without error.
                    for (int num = 0; num < parameters.Size(); num++)
                    {
                        if (StringHelper.IsKeyMatch(parameterName, parameters.Get(num).GetName()))
                        {
                            result.Add(parameters.Get(num));
                            break;
                        }
                    }
                }
                else if (criteria.GetRight() is SqlExpressionList)
                {
                    // Each value expression in the list is matched the same way, so one list can
                    // pull in several parameters; other members are ignored.
                    SqlExpression[] exprList = ((SqlExpressionList)criteria.GetRight()).GetExprList();
                    for (int num = 0; num < exprList.Length; num++)
                    {
                        SqlExpression expression = exprList[num];
                        if (expression is SqlValueExpression)
                        {
                            SqlValueExpression expression2 = (SqlValueExpression)expression;
                            string str2 = expression2.GetParameterName();
                            str2 = StringHelper.IsNullOrEmpty(str2) ? str2 : ((str2[0] == '@') ? StringSlicer.Substring(str2, 1) : str2);
                            for (int num2 = 0; num2 < parameters.Size(); num2++)
                            {
                                if (StringHelper.IsKeyMatch(str2, parameters.Get(num2).GetName()))
                                {
                                    result.Add(parameters.Get(num2));
                                    break;
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Sets Table and a new ColumnDefinitions collection before building the create and delete
        /// statements, because both builders read those fields; reversing the order would hand the
        /// statements a null table or definitions.
        /// </summary>
        protected void Initialize(SqlTable table, int columnCount)
        {
            this.Table = table;
            this.ColumnDefinitions = new SqlCollection<SqlColumnDefinition>(columnCount);
            this.CreateTableStatement = this.NewCreateTableStatement();
            this.DeleteStatement = this.NewDeleteStatement();
        }

        /// <summary>
        /// Passes the definitions collection to the statement; the subclass adds the definitions
        /// after Initialize returns.
        /// </summary>
        private SqlCreateTableStatement NewCreateTableStatement()
        {
            SqlCreateTableStatement statement = new SqlCreateTableStatement(null);
            statement.SetTable(this.Table);
            statement.SetColumnDefinition(this.ColumnDefinitions);
            return statement;
        }

        private SqlDeleteStatement NewDeleteStatement()
        {
            SqlDeleteStatement statement = new SqlDeleteStatement(null);
            statement.SetTable(this.Table);
            return statement;
        }
    }
}
