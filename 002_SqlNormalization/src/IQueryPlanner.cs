/*
 * Planner contract. It holds per-level table lists, the node graph and branch collections, join
 * resolver setup, table mappings and per-table queries, and pivot building. It also covers
 * sources, sequence and depth counters, table registration and keys, per-statement execution
 * contexts, select columns, extra joins and merge strategy creation.
 */
using EvdeFen.Sql;
namespace SqlNormalization
{
    internal interface IQueryPlanner
    {
        bool GetKeepAliasCase();

        /// <summary>
        /// The tables for each level have a getter and a setter keyed by an int level.
        /// </summary>
        ItemCollection<SqlTable> GetTablesAtLevel(int level);

        ItemCollection<IExpressionBase> BuildNodeGraph();

        ItemCollection<IExpressionBase> GetMergeTargets();

        ItemCollection<IExpressionBase> GetLeftBranch();

        ItemCollection<IExpressionBase> GetRightBranch();

        ItemCollection<ItemCollection<IExpressionBase>> GetGroupedPaths();

        int GetPendingJoinCount();

        IQueryContext GetContext();

        ItemCollection<IJoinCondition> GetColumnsForAlias(string alias);

        void InitializeJoinResolver(int level, int count);

        KeyedSet GetTableMapping(SqlTable table, int level);

        IParserSet BuildTableQuery(bool includeFilter, bool includeOrder, SqlTable table);

        SqlQueryStatement BuildPivotStatement(SqlQueryStatement statement, SqlTable table, string[] columns);

        void SetTablesAtLevel(int level, ItemCollection<SqlTable> tables);

        void SetKeepAliasCase(bool keepCase);

        /// <summary>
        /// SetSources takes an ordered store of IPageState keyed by string, plus a reset flag.
        /// </summary>
        void SetSources(OrderedStoreBase<string, IPageState> sources, bool reset);

        void ApplyTableJoins(SqlTable table, ItemCollection<SqlTable> tables, KeyedMap<string, ItemCollection<ColumnInfo>> columns, ColumnInfo[] columnInfos, int level);

        /// <summary>
        /// The sequence number and the depth level each have a plain getter and setter pair.
        /// </summary>
        void SetSequenceNumber(int sequence);

        int GetSequenceNumber();

        void SetDepthLevel(int depth);

        int GetDepthLevel();

        void RegisterTable(SqlTable table);

        bool CanMergeTable(SqlTable table);

        /// <summary>
        /// Execution contexts are stored and fetched by SqlQueryStatement.
        /// </summary>
        void RegisterStatementContext(SqlQueryStatement statement, ExecutionContext context);

        ExecutionContext GetStatementContext(SqlQueryStatement statement);

        void SetTableKey(SqlTable table, string key);

        bool IsTableIndependent(SqlTable table);

        void SetSelectColumns(SqlCollection<SqlColumn> columns);

        void SetExtraTables(ItemCollection<IConditionJoin> joins);

        void ResetAllNodes();

        int GetJoinMethod(EvdeFen.Sql.JoinType joinType);

        void LoadNativeOrderFlag();

        /// <summary>
        /// Builds an IJoinResolver for a table from an IJoinOperator.
        /// </summary>
        IJoinResolver CreateMergeStrategy(SqlTable table, IJoinOperator joinOperator);
    }
}
