/*
 * Turns relative date keywords into concrete DATETIME bounds and rewrites parsed SQL statement
 * trees in normalization passes. Each RelativeDateRange subclass pairs a key with start and end
 * values snapped to a day, week, month, quarter or year boundary and rendered through the
 * connection's view commands. StatementHandler chains handlers: Process runs one handler's Handle,
 * records its exception, then passes the same statement, metadata and scope to the next.
 * NormalizationStep subclasses build these chains, gated by ShouldApply, to fill default catalog
 * and schema, prefix nested-table aliases and generate computed-column aliases;
 * ColumnAliasResolver maps HAVING references to aliased select columns.
 */
using EvdeFen;
using EvdeFen.Sql;
using System;
using System.Runtime.CompilerServices;

namespace SqlNormalization
{
    /// <summary>
    /// Covers 90 days starting at the day boundary of the DateValue built in each method; unlike
    /// NextNDaysRange the length is fixed and Count is not read.
    /// </summary>
    internal sealed class Next90DaysRange : RelativeDateRange
    {
        public Next90DaysRange(ConnectionBase connection) : base(connection)
        {
        }

        public override string GetKey() => "NEXT_90_DAYS";

        public override SqlValueExpression BuildStartValue()
        {
            DateValue date = new();
            // Rebuilding from year, month and day with zero time fields drops the time of day, so
            // the bound falls exactly on a day boundary.
            date = new(date.Year(), date.Month(), date.Day(), 0, 0, 0);
            // The date is turned into a dialect string by the connection's view commands and
            // wrapped as a DATETIME literal expression.
            SqlValueExpression result = new(SqlValueType.DATETIME, ((DataConnection)Connection).GetViewCommands().ConvertToString(date));
            return result;
        }

        public override SqlValueExpression BuildEndValue()
        {
            DateValue date = new();
            // The 90-day offset is applied before the fields are read, so the end is the day
            // boundary 90 days after the start's day.
            date.AddDays(90);
            date = new(date.Year(), date.Month(), date.Day(), 0, 0, 0);
            SqlValueExpression result = new(SqlValueType.DATETIME, Connection.GetViewCommands().ConvertToString(date));
            return result;
        }
    }

    /// <summary>
    /// Same shape as Next90DaysRange but the end offset is the inherited Count; with Count 7 the
    /// bounds are day D and day D+7, both at zero time.
    /// </summary>
    internal sealed class NextNDaysRange : RelativeDateRange
    {
        public NextNDaysRange(ConnectionBase connection) : base(connection)
        {
        }

        public override string GetKey() => "NEXT_N_DAYS";

        public override SqlValueExpression BuildStartValue()
        {
            DateValue date = new();
            date = new(date.Year(), date.Month(), date.Day(), 0, 0, 0);
            SqlValueExpression result = new(SqlValueType.DATETIME, Connection.GetViewCommands().ConvertToString(date));
            return result;
        }

        public override SqlValueExpression BuildEndValue()
        {
            DateValue date = new();
            // With Count 0 the end equals the start.
            date.AddDays(Count);
            date = new(date.Year(), date.Month(), date.Day(), 0, 0, 0);
            SqlValueExpression result = new(SqlValueType.DATETIME, Connection.GetViewCommands().ConvertToString(date));
            return result;
        }
    }

    /// <summary>
    /// Mirror of NextNDaysRange: the start moves back Count days and the end is the current day
    /// boundary, so Count 3 on day D gives D-3 to D.
    /// </summary>
    internal sealed class LastNDaysRange : RelativeDateRange
    {
        public LastNDaysRange(ConnectionBase connection) : base(connection)
        {
        }

        public override string GetKey() => "LAST_N_DAYS";

        public override SqlValueExpression BuildStartValue()
        {
            DateValue date = new();
            // Negates Count; a negative Count would move the start forward past the end.
            date.AddDays(-1 * Count);
            date = new(date.Year(), date.Month(), date.Day(), 0, 0, 0);
            SqlValueExpression result = new(SqlValueType.DATETIME, Connection.GetViewCommands().ConvertToString(date));
            return result;
        }

        public override SqlValueExpression BuildEndValue()
        {
            DateValue date = new();
            date = new(date.Year(), date.Month(), date.Day(), 0, 0, 0);
            SqlValueExpression result = new(SqlValueType.DATETIME, Connection.GetViewCommands().ConvertToString(date));
            return result;
        }
    }

    /// <summary>
    /// Aligns both bounds to the week boundary derived from DayOfWeek and spans 7 * Count days
    /// beginning at the next boundary.
    /// </summary>
    internal sealed class NextNWeeksRange : RelativeDateRange
    {
        public NextNWeeksRange(ConnectionBase connection) : base(connection)
        {
        }

        public override string GetKey() => "NEXT_N_WEEKS";

        public override SqlValueExpression BuildStartValue()
        {
            DateValue date = new();
            // 7 - DayOfWeek() reaches the next boundary: DayOfWeek 3 adds 4 days, and if DayOfWeek
            // returns 0 a full 7 days are added, so the current week is not included.
            date.AddDays(7 - date.DayOfWeek());
            date = new(date.Year(), date.Month(), date.Day(), 0, 0, 0);
            SqlValueExpression result = new(SqlValueType.DATETIME, Connection.GetViewCommands().ConvertToString(date));
            return result;
        }

        public override SqlValueExpression BuildEndValue()
        {
            DateValue date = new();
            // Same base offset plus 7 * Count: DayOfWeek 3 and Count 2 give 4 + 14 = 18 days, two
            // whole weeks after the start.
            date.AddDays(7 - date.DayOfWeek() + 7 * Count);
            date = new(date.Year(), date.Month(), date.Day(), 0, 0, 0);
            SqlValueExpression result = new(SqlValueType.DATETIME, Connection.GetViewCommands().ConvertToString(date));
            return result;
        }
    }

    /// <summary>
    /// Counts back from the current week boundary: the end is DayOfWeek days back and the start a
    /// further 7 * Count days back.
    /// </summary>
    internal sealed class LastNWeeksRange : RelativeDateRange
    {
        public LastNWeeksRange(ConnectionBase connection) : base(connection)
        {
        }

        public override string GetKey() => "LAST_N_WEEKS";

        public override SqlValueExpression BuildStartValue()
        {
            DateValue date = new();
            // DayOfWeek 3 and Count 2 give -(3 + 14) = -17 days, while the end moves -3, leaving a
            // 14-day span that leaves out the current partial week.
            date.AddDays(-1 * (date.DayOfWeek() + 7 * Count));
            date = new(date.Year(), date.Month(), date.Day(), 0, 0, 0);
            SqlValueExpression result = new(SqlValueType.DATETIME, Connection.GetViewCommands().ConvertToString(date));
            return result;
        }

        public override SqlValueExpression BuildEndValue()
        {
            DateValue date = new();
            date.AddDays(-1 * date.DayOfWeek());
            date = new(date.Year(), date.Month(), date.Day(), 0, 0, 0);
            SqlValueExpression result = new(SqlValueType.DATETIME, Connection.GetViewCommands().ConvertToString(date));
            return result;
        }
    }

    /// <summary>
    /// Spans Count whole months starting on the first day of the next month.
    /// </summary>
    internal sealed class NextNMonthsRange : RelativeDateRange
    {
        public NextNMonthsRange(ConnectionBase connection) : base(connection)
        {
        }

        public override string GetKey() => "NEXT_N_MONTHS";

        public override SqlValueExpression BuildStartValue()
        {
            DateValue date = new();
            date.AddMonths(1);
            // Day is forced to 1 after the month shift, so the start is the first of the month
            // after the base date whatever its day was.
            date = new(date.Year(), date.Month(), 1, 0, 0, 0);
            SqlValueExpression result = new(SqlValueType.DATETIME, Connection.GetViewCommands().ConvertToString(date));
            return result;
        }

        public override SqlValueExpression BuildEndValue()
        {
            DateValue date = new();
            // Shifting by 1 + Count puts the end on the first of the month Count months after the
            // start; Count 3 on a May date gives June 1 to September 1.
            date.AddMonths(1 + Count);
            date = new(date.Year(), date.Month(), 1, 0, 0, 0);
            SqlValueExpression result = new(SqlValueType.DATETIME, Connection.GetViewCommands().ConvertToString(date));
            return result;
        }
    }

    /// <summary>
    /// Covers the Count whole months before the current month, ending on the first day of the
    /// current month.
    /// </summary>
    internal sealed class LastNMonthsRange : RelativeDateRange
    {
        public LastNMonthsRange(ConnectionBase connection) : base(connection)
        {
        }

        public override string GetKey() => "LAST_N_MONTHS";

        public override SqlValueExpression BuildStartValue()
        {
            DateValue date = new();
            // Count 2 on a May date gives March 1 as start, against an end of May 1.
            date.AddMonths(-1 * Count);
            date = new(date.Year(), date.Month(), 1, 0, 0, 0);
            SqlValueExpression result = new(SqlValueType.DATETIME, Connection.GetViewCommands().ConvertToString(date));
            return result;
        }

        public override SqlValueExpression BuildEndValue()
        {
            DateValue date = new();
            date = new(date.Year(), date.Month(), 1, 0, 0, 0);
            SqlValueExpression result = new(SqlValueType.DATETIME, Connection.GetViewCommands().ConvertToString(date));
            return result;
        }
    }

    /// <summary>
    /// Quarters here are three-month blocks starting in months 1, 4, 7 and 10; the range starts at
    /// the next block boundary and spans Count blocks.
    /// </summary>
    internal sealed class NextNQuartersRange : RelativeDateRange
    {
        public NextNQuartersRange(ConnectionBase connection) : base(connection)
        {
        }

        public override string GetKey() => "NEXT_N_QUARTERS";

        public override SqlValueExpression BuildStartValue()
        {
            DateValue date = new();
            // (Month - 1) % 3 is the position inside the quarter, 0 to 2, so 3 minus it reaches
            // the next quarter start: month 5 gives 3 - 1 = 2 months forward to July, month 1
            // gives 3 forward to April.
            date.AddMonths(3 - (date.Month() - 1) % 3);
            date = new(date.Year(), date.Month(), 1, 0, 0, 0);
            SqlValueExpression result = new(SqlValueType.DATETIME, Connection.GetViewCommands().ConvertToString(date));
            return result;
        }

        public override SqlValueExpression BuildEndValue()
        {
            DateValue date = new();
            // Adds 3 * Count more months to the start offset; month 5 with Count 2 gives 2 + 6 = 8
            // months, landing on the first of the following January.
            date.AddMonths(3 - (date.Month() - 1) % 3 + 3 * Count);
            date = new(date.Year(), date.Month(), 1, 0, 0, 0);
            SqlValueExpression result = new(SqlValueType.DATETIME, Connection.GetViewCommands().ConvertToString(date));
            return result;
        }
    }

    /// <summary>
    /// Covers the Count whole quarters before the current one, ending on the first day of the
    /// current quarter.
    /// </summary>
    internal sealed class LastNQuartersRange : RelativeDateRange
    {
        public LastNQuartersRange(ConnectionBase connection) : base(connection)
        {
        }

        public override string GetKey() => "LAST_N_QUARTERS";

        public override SqlValueExpression BuildStartValue()
        {
            DateValue date = new();
            // Steps back to the current quarter start and then 3 * Count months further: month 5
            // with Count 1 gives -(1 + 3) = -4, January 1, against an end of April 1.
            date.AddMonths(-1 * ((date.Month() - 1) % 3 + 3 * Count));
            date = new(date.Year(), date.Month(), 1, 0, 0, 0);
            SqlValueExpression result = new(SqlValueType.DATETIME, Connection.GetViewCommands().ConvertToString(date));
            return result;
        }

        public override SqlValueExpression BuildEndValue()
        {
            DateValue date = new();
            // Only the in-quarter position is subtracted, so the end is the first day of the
            // current quarter; month 6 moves back 2 months to April.
            date.AddMonths(-1 * ((date.Month() - 1) % 3));
            date = new(date.Year(), date.Month(), 1, 0, 0, 0);
            SqlValueExpression result = new(SqlValueType.DATETIME, Connection.GetViewCommands().ConvertToString(date));
            return result;
        }
    }

    /// <summary>
    /// Spans Count whole calendar years beginning on January 1 of the next year.
    /// </summary>
    internal sealed class NextNYearsRange : RelativeDateRange
    {
        public NextNYearsRange(ConnectionBase connection) : base(connection)
        {
        }

        public override string GetKey() => "NEXT_N_YEARS";

        public override SqlValueExpression BuildStartValue()
        {
            DateValue date = new();
            date.AddYears(1);
            date = new(date.Year(), 1, 1, 0, 0, 0);
            SqlValueExpression result = new(SqlValueType.DATETIME, Connection.GetViewCommands().ConvertToString(date));
            return result;
        }

        public override SqlValueExpression BuildEndValue()
        {
            DateValue date = new();
            // 1 + Count years forward, then January 1: Count 2 in year Y gives Y+1 to Y+3.
            date.AddYears(1 + Count);
            date = new(date.Year(), 1, 1, 0, 0, 0);
            SqlValueExpression result = new(SqlValueType.DATETIME, Connection.GetViewCommands().ConvertToString(date));
            return result;
        }
    }

    /// <summary>
    /// Spans the Count calendar years before the current one: Count 2 in year Y gives January 1 of
    /// Y-2 to January 1 of Y.
    /// </summary>
    internal sealed class LastNYearsRange : RelativeDateRange
    {
        public LastNYearsRange(ConnectionBase connection) : base(connection)
        {
        }

        public override string GetKey() => "LAST_N_YEARS";

        public override SqlValueExpression BuildStartValue()
        {
            DateValue date = new();
            date.AddYears(-1 * Count);
            date = new(date.Year(), 1, 1, 0, 0, 0);
            SqlValueExpression result = new(SqlValueType.DATETIME, Connection.GetViewCommands().ConvertToString(date));
            return result;
        }

        public override SqlValueExpression BuildEndValue()
        {
            DateValue date = new();
            date = new(date.Year(), 1, 1, 0, 0, 0);
            SqlValueExpression result = new(SqlValueType.DATETIME, Connection.GetViewCommands().ConvertToString(date));
            return result;
        }
    }

    /// <summary>
    /// Replaces unqualified column references in a HAVING clause that name a select-list alias with
    /// a column rebuilt from the aliased select column.
    /// </summary>
    internal sealed class ColumnAliasResolver : SqlModifier
    {
        /// <summary>
        /// Holds only the aliased columns from the constructor's list; it stays null when none has
        /// an alias, which Visit checks first to skip all work.
        /// </summary>
        private SqlCollection<SqlColumn> aliasedColumns;

        private readonly SqlCollection<SqlColumn> columns;

        public ColumnAliasResolver(SqlCollection<SqlColumn> columns)
        {
            this.columns = columns;
            using SqlCollectionEnum<SqlColumn> sqlCollectionEnum = this.columns.GetEnumerator();
            // Scanned once at construction into a separate collection, so later changes to the
            // columns collection do not reach Visit.
            while (sqlCollectionEnum.MoveNext())
            {
                SqlColumn column = sqlCollectionEnum.Current;
                if (column.HasAlias())
                {
                    if (aliasedColumns is null)
                    {
                        aliasedColumns = new();
                    }
                    aliasedColumns.Add(column);
                }
            }
        }

        protected override SqlColumn Visit(SqlColumn column)
        {
            if (aliasedColumns is null)
            {
                return column;
            }
            // Proceeds only when _statuses.W() holds or the Clause of _statuses.Q() is NONE;
            // otherwise the column is returned untouched.
            if (!(_statuses.W() || _statuses.Q().Clause == CLAUSE_TYPE.NONE))
            {
                return column;
            }
            // Only HAVING references are resolved; the same name in any other clause stays as
            // written.
            if (_clause != CLAUSE_TYPE.HAVING)
            {
                return column;
            }
            // Columns other than SqlGeneralColumn are handed to base.Visit instead of being
            // matched by name here.
            if (column is not SqlGeneralColumn)
            {
                return base.Visit(column);
            }
            // A table-qualified reference such as t.total names a real column rather than an
            // alias, so it is left alone.
            if (column.GetTable() is not null)
            {
                return column;
            }
            SqlColumn match = null;
            using (SqlCollectionEnum<SqlColumn> sqlCollectionEnum = aliasedColumns.GetEnumerator())
            {
                while (sqlCollectionEnum.MoveNext())
                {
                    SqlColumn candidate = sqlCollectionEnum.Current;
                    // Compares with StringHelper.IsKeyMatch and stops at the first hit, so with
                    // duplicate aliases the earliest column in select order wins.
                    if (StringHelper.IsKeyMatch(candidate.GetAlias(), column.GetColumnName()))
                    {
                        match = candidate;
                        break;
                    }
                }
            }
            if (match is not null)
            {
                // ColumnRebuilder builds the replacement from the matched column instead of
                // inserting the select-list instance into the HAVING tree.
                column = new ColumnRebuilder().SetColumn(match).BuildColumn();
            }
            return column;
        }
    }

    /// <summary>
    /// Base of a handler chain: each handler rewrites the statement in Handle and Process forwards
    /// the same statement to Next, so handlers run in construction order over one shared tree.
    /// </summary>
    internal abstract class StatementHandler : HandlerBase
    {
        /// <summary>
        /// Next handler in the chain, or null for the last one.
        /// </summary>
        protected internal readonly StatementHandler Next;

        /// <summary>
        /// Shared sink for exceptions raised by Handle; when null they are dropped.
        /// </summary>
        protected internal readonly ItemCollection<Exception> Errors;

        public abstract void Handle(SqlStatement statement, IDataMetadata metadata, CommonTableScope scope);

        protected internal StatementHandler(StatementHandler next, ItemCollection<Exception> errors)
        {
            Next = next;
            Errors = errors;
        }

        public void Process(SqlStatement statement, IDataMetadata metadata, CommonTableScope scope)
        {
            Exception error = null;
            // Exceptions thrown by Handle are caught, recorded in Errors when present and not
            // rethrown, so a failing handler does not abort its caller.
            try
            {
                Handle(statement, metadata, scope);
            }
            catch (Exception ex)
            {
                error = ex;
                if (Errors is not null)
                {
                    Errors.Add(ex);
                }
            }
            finally
            {
                // error is null after a successful Handle; passing it to
                // QueryNormalizer.IsKnownError lets a known error stop the rest of the chain while
                // other outcomes let later handlers run.
                if (Next is not null && !QueryNormalizer.IsKnownError(error))
                {
                    Next.Process(statement, metadata, scope);
                }
            }
        }
    }

    /// <summary>
    /// Fills in missing catalog and schema names on the tables of a statement, taking defaults from
    /// the metadata.
    /// </summary>
    internal class DefaultSchemaQualifier : StatementHandler
    {
        public DefaultSchemaQualifier(StatementHandler next, ItemCollection<Exception> errors) : base(next, errors)
        {
        }

        public override void Handle(SqlStatement statement, IDataMetadata metadata, CommonTableScope scope)
        {
            if (statement is SqlQueryStatement)
            {
                // A union is handled by recursing into both sides with the same metadata and
                // scope; nothing is done on the union node itself.
                if (statement is SqlSelectUnionStatement)
                {
                    Handle(((SqlSelectUnionStatement)statement).GetLeft(), metadata, scope);
                    Handle(((SqlSelectUnionStatement)statement).GetRight(), metadata, scope);
                    return;
                }
                SqlSelectStatement select = (SqlSelectStatement)statement;
                // MetadataModifier runs with this handler before the null-metadata check, so it
                // runs even when no defaults are available.
                new MetadataModifier(this, Errors, metadata, scope).ModifySafely(statement);
                if (metadata is null)
                {
                    return;
                }
                SqlTable sqlTable = select.GetTable();
                // Selects without a table, or whose table is a function-value table, are left as
                // they are.
                if (sqlTable is null || sqlTable.IsFunctionValueTable())
                {
                    return;
                }
                // The base table is qualified first; its join chain is then walked, and any joined
                // table that changed is swapped in with a new SqlJoin carrying the old type,
                // condition and flags.
                SqlTable sqlTable2 = QualifyTable(sqlTable, metadata);
                SqlJoin sqlJoin = sqlTable2.GetJoin();
                while (sqlJoin is not null)
                {
                    SqlTable sqlTable3 = QualifyTable(sqlJoin.GetTable(), metadata);
                    // Reference comparison: QualifyTable returns the same instance when it had
                    // nothing to change, so unchanged joins are not rebuilt.
                    if (sqlTable3 != sqlJoin.GetTable())
                    {
                        SqlJoin newJoin = new(sqlJoin.GetJoinType(), sqlTable3, sqlJoin.GetCondition(), sqlJoin.IsEach(), sqlJoin.HasOuter());
                        sqlTable2 = NormalizationHelper.ReplaceJoin(sqlTable2, sqlJoin, newJoin);
                    }
                    // The walk continues from the qualified table's join, which the builder copied
                    // from the old table, so the chain is followed through the new nodes.
                    sqlJoin = sqlTable3.GetJoin();
                }
                // The rebuilt chain is written back only at the end; until then the statement
                // still holds the old table.
                select.SetTable(sqlTable2);
            }
            else if (statement is SqlXsertStatement or SqlUpdateStatement or SqlDeleteStatement)
            {
                statement.SetTable(QualifyTable(statement.GetTable(), metadata));
                // Picks GetSelect() from whichever of SqlXsertStatement, SqlUpdateStatement or
                // SqlDeleteStatement this is and, when present, qualifies it through the query
                // branch.
                SqlQueryStatement sqlQueryStatement = ((!(statement is SqlXsertStatement xsert)) ? ((!(statement is SqlUpdateStatement update)) ? ((SqlDeleteStatement)statement).GetSelect() : update.GetSelect()) : xsert.GetSelect());
                if (sqlQueryStatement is not null)
                {
                    Handle(sqlQueryStatement, metadata, scope);
                }
            }
        }

        /// <summary>
        /// Returns either the given instance, when nothing needed changing, or a rebuilt copy.
        /// </summary>
        private SqlTable QualifyTable(SqlTable table, IDataMetadata metadata)
        {
            SqlTable result;
            if (table.IsNestedJoinTable())
            {
                // A nested join is qualified by wrapping it in a temporary select with an empty
                // column list and a fresh scope, reusing Handle for its tables and joins.
                SqlSelectStatement nested = new((Dialect)null);
                nested.SetTable(table.GetNestedJoin());
                nested.SetColumns(new());
                Handle(nested, metadata, CommonTableScope.Create(nested));
                if (table.GetNestedJoin() != nested.GetTable())
                {
                    // Only when the inner chain changed is the outer table rebuilt, keeping its
                    // name, alias and outer join and taking the new nested join, with no catalog
                    // or schema of its own.
                    table = SqlTable.CreateBuilder(null, null, table.GetName()).SetAlias(table.GetAlias()).SetJoin(table.GetJoin()).SetNestedJoin(nested.GetTable()).SetQuery(null)
                        .SetTableValueFunction(null)
                        .Build();
                }

                result = table;
            }
            else
            {
                // Nested query tables are skipped and a table with both parts set is returned as
                // is; existing parts are kept and only null ones take the default, so a table with
                // a schema but no catalog gets only the default catalog.
                if (!table.IsNestedQueryTable() && (table.GetCatalog() is null || table.GetSchema() is null))
                {
                    string catalog = table.GetCatalog();
                    string schema = table.GetSchema();
                    if (catalog is null)
                    {
                        catalog = metadata.GetDefaultCatalog();
                    }
                    if (schema is null)
                    {
                        schema = metadata.GetDefaultSchema();
                    }
                    // The rebuild carries over alias, join, table-value function, cross apply and
                    // pivot alongside the new names.
                    table = SqlTable.CreateBuilder(catalog, schema, table.GetName()).SetAlias(table.GetAlias()).SetJoin(table.GetJoin()).SetTableValueFunction(table.GetTableValueFunction())
                        .SetCrossApply(table.GetCrossApply())
                        .SetPivot(table.GetPivot())
                        .Build();
                }
                result = table;
            }
            return result;
        }
    }

    /// <summary>
    /// Base for one optional normalization pass: an options flag, the metadata and error list it
    /// hands to its handlers, and a ShouldApply test run before Apply.
    /// </summary>
    internal abstract class NormalizationStep
    {
        /// <summary>
        /// Option that selects this step, set by each subclass constructor and exposed through
        /// GetOptions.
        /// </summary>
        protected internal readonly NormalizationOptions Options;

        protected internal readonly IDataMetadata Metadata;

        protected internal readonly ItemCollection<Exception> Errors;

        public abstract void Apply(SqlStatement statement, CommonTableScope scope);

        protected internal abstract bool ShouldApply(SqlStatement statement);

        protected internal NormalizationStep(NormalizationOptions options, IDataMetadata metadata, ItemCollection<Exception> errors)
        {
            Options = options;
            Metadata = metadata;
            Errors = errors;
        }

        /// <summary>
        /// Each run builds a new CommonTableScope from the statement, so no scope carries over
        /// between runs.
        /// </summary>
        public void Run(SqlStatement statement)
        {
            if (ShouldApply(statement))
            {
                Apply(statement, CommonTableScope.Create(statement));
            }
        }

        protected internal static bool IsSelectWithColumnsAndTable(SqlStatement statement)
        {
            // Requires a query with a non-empty column list and a non-null table.
            return (statement is SqlQueryStatement) && (statement.GetColumns().Size() != 0) && (statement.GetTable() != null);
        }

        protected internal static bool IsColumnStatementWithTable(SqlStatement statement)
        {
            // SqlXsertStatement, SqlUpdateStatement and SqlDeleteStatement need a table; a delete
            // passes with an empty column list while the other two need at least one column.
            return (statement is SqlXsertStatement || statement is SqlUpdateStatement || statement is SqlDeleteStatement) && (statement.GetColumns().Size() != 0 || statement is SqlDeleteStatement) && statement.GetTable() != null;
        }

        public NormalizationOptions GetOptions()
        {
            return Options;
        }
    }

    /// <summary>
    /// Runs DefaultSchemaQualifier alone, as a chain of one, on queries and on SqlXsertStatement,
    /// update or delete statements that have a table.
    /// </summary>
    internal sealed class TableNameAnnotator : NormalizationStep
    {
        public TableNameAnnotator(IDataMetadata metadata, ItemCollection<Exception> errors) : base(NormalizationOptions.AnnotateTableName, metadata, errors)
        {
        }

        public override void Apply(SqlStatement statement, CommonTableScope scope)
        {
            // Next is null, so Process stops after this handler; its errors go to the step's
            // shared list.
            DefaultSchemaQualifier handler = new(null, Errors);
            handler.Process(statement, Metadata, scope);
        }

        protected internal override bool ShouldApply(SqlStatement statement)
        {
            return NormalizationStep.IsSelectWithColumnsAndTable(statement) || NormalizationStep.IsColumnStatementWithTable(statement);
        }
    }

    /// <summary>
    /// Prefixes the aliases of nested-query and nested-join tables in each select, including join
    /// targets, with ANONYMOUSALIAS__.
    /// </summary>
    internal sealed class TableAliasNormalizer : StatementHandler
    {
        public TableAliasNormalizer(StatementHandler next, ItemCollection<Exception> errors) : base(next, errors)
        {
        }

        public override void Handle(SqlStatement statement, IDataMetadata metadata, CommonTableScope scope)
        {
            if (statement is SqlQueryStatement)
            {
                if (statement is SqlSelectUnionStatement)
                {
                    Handle(((SqlSelectUnionStatement)statement).GetLeft(), metadata, scope);
                    Handle(((SqlSelectUnionStatement)statement).GetRight(), metadata, scope);
                    return;
                }
                new MetadataModifier(this, Errors, metadata, scope).ModifySafely(statement);
                SqlSelectStatement sqlSelectStatement = (SqlSelectStatement)statement;
                // Unlike DefaultSchemaQualifier there is no metadata check; renaming only needs
                // the table tree.
                if (sqlSelectStatement.GetTable() is not null)
                {
                    SqlTable sqlTable = ApplyAnonymousAlias(sqlSelectStatement.GetTable());
                    SqlJoin sqlJoin = sqlTable.GetJoin();
                    while (sqlJoin is not null)
                    {
                        SqlTable table = sqlJoin.GetTable();
                        SqlTable sqlTable2 = ApplyAnonymousAlias(table);
                        // Same identity test as in DefaultSchemaQualifier: a join is rebuilt only
                        // when ApplyAnonymousAlias returned a new table.
                        if (table != sqlTable2)
                        {
                            SqlJoin newJoin = new(sqlJoin.GetJoinType(), sqlTable2, sqlJoin.GetCondition(), sqlJoin.IsEach(), sqlJoin.HasOuter());
                            sqlTable = NormalizationHelper.ReplaceJoin(sqlTable, sqlJoin, newJoin);
                        }
                        sqlJoin = sqlTable2.GetJoin();
                    }
                    sqlSelectStatement.SetTable(sqlTable);
                }
            }
        }

        /// <summary>
        /// An aliased nested query table, such as (SELECT ...) AS t, becomes ANONYMOUSALIAS__t
        /// while keeping its query and join; catalog, schema and the other table parts are cleared.
        /// </summary>
        private SqlTable ApplyAnonymousAlias(SqlTable table)
        {
            if (table.IsNestedQueryTable() && !SqlTableParser.IsNullOrEmpty(table.GetAlias()))
            {
                table = SqlTable.CreateBuilder(null, null, table.GetName()).SetAlias(AnonymousAliasPrefix + table.GetAlias()).SetJoin(table.GetJoin()).SetNestedJoin(null).SetQuery(table.GetQuery())
                    .SetTableValueFunction(null)
                    .SetCrossApply(null)
                    .SetPivot(null)
                    .Build();
            }
            // A nested join table is rebuilt the same way but keeps its nested join instead of a
            // query; unaliased tables of either kind and plain tables are returned unchanged.
            if (table.IsNestedJoinTable() && !SqlTableParser.IsNullOrEmpty(table.GetAlias()))
            {
                table = SqlTable.CreateBuilder(null, null, table.GetName()).SetAlias(AnonymousAliasPrefix + table.GetAlias()).SetJoin(table.GetJoin()).SetNestedJoin(table.GetNestedJoin()).SetQuery(null)
                    .SetTableValueFunction(null)
                    .SetCrossApply(null)
                    .SetPivot(null)
                    .Build();
            }
            return table;
        }

        /// <summary>
        /// Prefix placed in front of the existing alias; the original alias text stays after it.
        /// </summary>
        private static readonly string AnonymousAliasPrefix = "ANONYMOUSALIAS__";
    }

    /// <summary>
    /// Chains TableAliasNormalizer then ColumnAliasAssigner2, so table aliases are prefixed first
    /// and the same statement then gets generated column aliases unless the first handler raised a
    /// known error.
    /// </summary>
    internal sealed class AnonymousAliasNormalizer : NormalizationStep
    {
        public AnonymousAliasNormalizer(IDataMetadata metadata, ItemCollection<Exception> errors) : base(NormalizationOptions.AnonymousAlias, metadata, errors)
        {
        }

        public override void Apply(SqlStatement statement, CommonTableScope scope)
        {
            TableAliasNormalizer handler = new(new ColumnAliasAssigner2(null, Errors), Errors);
            handler.Process(statement, Metadata, scope);
        }

        protected internal override bool ShouldApply(SqlStatement statement)
        {
            // Only queries with columns and a table qualify; other statement kinds are not
            // rewritten by this step.
            return NormalizationStep.IsSelectWithColumnsAndTable(statement);
        }
    }

    /// <summary>
    /// Gives generated aliases to unaliased computed columns in each select's column list.
    /// </summary>
    internal sealed class ColumnAliasAssigner2 : StatementHandler
    {
        public ColumnAliasAssigner2(StatementHandler next, ItemCollection<Exception> errors) : base(next, errors)
        {
        }

        public override void Handle(SqlStatement statement, IDataMetadata metadata, CommonTableScope scope)
        {
            if (statement is SqlQueryStatement)
            {
                if (statement is SqlSelectUnionStatement)
                {
                    Handle(((SqlSelectUnionStatement)statement).GetLeft(), metadata, scope);
                    Handle(((SqlSelectUnionStatement)statement).GetRight(), metadata, scope);
                    return;
                }
                new MetadataModifier(this, Errors, metadata, scope).ModifySafely(statement);
                SqlSelectStatement sqlSelectStatement = (SqlSelectStatement)statement;
                SqlCollection<SqlColumn> columns = sqlSelectStatement.GetColumns();
                SqlCollection<SqlColumn> source = new();
                // Counter shared by the three computed kinds in this select; it restarts at 0 on
                // every Handle call, so each side of a union numbers from c1.
                int generated = 0;
                using (SqlCollectionEnum<SqlColumn> sqlCollectionEnum = columns.GetEnumerator())
                {
                    while (sqlCollectionEnum.MoveNext())
                    {
                        SqlColumn current = sqlCollectionEnum.Current;
                        // Columns that already have an alias are kept as they are and do not
                        // advance the counter.
                        if (current.HasAlias())
                        {
                            source.Add(current);
                            continue;
                        }
                        // SqlAnalyticFormulaColumn is tested before SqlFormulaColumn, and its copy
                        // keeps parameters, over clause and null policy.
                        if (current is SqlAnalyticFormulaColumn)
                        {
                            generated++;
                            source.Add(new SqlAnalyticFormulaColumn(current.GetColumnName(), CreateAlias(generated), ((SqlAnalyticFormulaColumn)current).GetParameters(), true, ((SqlAnalyticFormulaColumn)current).GetOverClause(), ((SqlAnalyticFormulaColumn)current).GetNullPolicy()));
                            continue;
                        }
                        if (current is SqlFormulaColumn)
                        {
                            generated++;
                            source.Add(new SqlFormulaColumn(current.GetColumnName(), CreateAlias(generated), ((SqlFormulaColumn)current).GetParameters(), ((SqlFormulaColumn)current).GetOverClause()));
                            continue;
                        }
                        // Example: in [x AS a, SUM(y), z, f(w)], if SUM(y) and f(w) are formula
                        // columns they become SUM(y) AS c1 and f(w) AS c2, while z keeps no alias.
                        if (current is SqlDistinctFromColumn)
                        {
                            generated++;
                            SqlDistinctFromColumn distinctFrom = (SqlDistinctFromColumn)current;
                            source.Add(new SqlDistinctFromColumn(current.GetColumnName(), CreateAlias(generated), distinctFrom.GetLeft(), distinctFrom.GetRight(), distinctFrom.IsNotDistinct()));
                        }
                        else
                        {
                            // Plain columns and any other kind pass through without an alias.
                            source.Add(current);
                        }
                    }
                }
                // The column list is swapped only when something was generated; otherwise the
                // original collection stays in place.
                if (generated > 0)
                {
                    sqlSelectStatement.SetColumns(source);
                }
            }
        }

        /// <summary>
        /// Index 1 yields c1 and index 12 yields c12.
        /// </summary>
        private static string CreateAlias(int index)
        {
            return "c" + index;
        }
    }

    /// <summary>
    /// Runs ColumnResolver2 as a one-handler chain for the AppendNestedQueryTableName option.
    /// </summary>
    internal sealed class NestedTableNameAppender : NormalizationStep
    {
        public NestedTableNameAppender(IDataMetadata metadata, ItemCollection<Exception> errors) : base(NormalizationOptions.AppendNestedQueryTableName, metadata, errors)
        {
        }

        public override void Apply(SqlStatement statement, CommonTableScope scope)
        {
            StatementHandler handler = new ColumnResolver2(null, Errors);
            handler.Process(statement, Metadata, scope);
        }

        protected internal override bool ShouldApply(SqlStatement statement)
        {
            if (!NormalizationStep.IsSelectWithColumnsAndTable(statement))
            {
                return false;
            }
            SqlQueryStatement sqlQueryStatement = (SqlQueryStatement)statement;
            // A SqlSelectStatement reading exactly one table for which IsSourceTable holds is
            // skipped; every other query with columns and a table goes through.
            if (sqlQueryStatement is SqlSelectStatement && sqlQueryStatement.GetTable().IsSourceTable() && ((SqlSelectStatement)sqlQueryStatement).GetTables().Size() == 1)
            {
                return false;
            }
            return true;
        }
    }
}
