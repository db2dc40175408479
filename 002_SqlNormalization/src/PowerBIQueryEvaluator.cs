/*
 * Decides which parts of a statement the native side can run and merges that with an earlier
 * evaluation. SqlSupportChecker accepts only SqlGeneralColumn columns and refuses every condition,
 * limit, offset, grouping, having, join, order spec and union; its table check mainly sets two
 * flags. CanExecute builds an EvaluationResult from the earlier result, the base result and those
 * flags. Combine then picks the final ResultInfo and, only when it is Partial, merges both inputs'
 * unsupported operations per rank.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
    /// <summary>
    /// Implements query evaluator for query support validation.
    /// </summary>
    internal sealed class SqlSupportChecker : QueryEvaluator
    {
        private IQueryEvaluationResult firstEvaluation;
        private bool partialDataSourceTable;
        /// <summary>
        /// Stays true until IsTableSupported is first called, for any table, and a true value makes
        /// EvaluationResult report ResultInfo.None. Neither flag is ever reset, so both carry over
        /// across CanExecute calls on the same instance.
        /// </summary>
        private bool executeStrictly = true;

        internal SqlSupportChecker(IQueryEvaluationResult first_evaluation)
        {
            this.firstEvaluation = first_evaluation;
        }

        /// <summary>
        /// Evaluates provided query.
        /// </summary>
        public override IQueryEvaluationResult CanExecute(IDataStatement statement)
        {
            // The flags passed below are read after base.CanExecute returns, so they reflect
            // whatever table and join checks ran by then.
            IQueryEvaluationResult tla = base.CanExecute(statement);

            return new EvaluationResult(this.firstEvaluation, tla, this.partialDataSourceTable, this.executeStrictly);
        }

        protected internal override bool IsColumnSupported(SqlColumn column, IFunctionResolver resolver)
        {
            return column is SqlGeneralColumn;
        }

        protected internal override bool IsTableSupported(SqlTable table)
        {
            this.executeStrictly = false;

            // A null table counts as unsupported but has still cleared executeStrictly above.
            bool r_val = (table != null) && ColumnFactory.f(table.GetCatalog(), table.GetSchema(), table.GetName());

            if (r_val)
            {
                this.partialDataSourceTable = true;
            }

            return r_val;
        }

        protected internal override bool IsConditionSupported(SqlExpression expression, IFunctionResolver resolver)
        {
            return false;
        }

        protected internal override bool IsLimitSupported(SqlExpression expression)
        {
            return false;
        }

        protected internal override bool IsOffsetSupported(SqlExpression expression)
        {
            return false;
        }

        protected internal override bool IsGroupingSupported(SqlExpression condition, IFunctionResolver resolver)
        {
            return false;
        }

        protected internal override bool IsHavingSupported(SqlConditionNode condition, IFunctionResolver resolver)
        {
            return false;
        }

        protected internal override bool IsJoinSupported(SqlJoin join, IFunctionResolver resolver)
        {
            // Called only for its effect on the two flags; the join itself is always refused.
            this.IsTableSupported(join.GetTable());

            return false;
        }

        protected internal override bool IsOrderSpecSupported(SqlOrderSpec specification, IFunctionResolver resolver)
        {
            return false;
        }

        protected internal override bool IsUnionSupported(SqlSelectUnionStatement statement)
        {
            return false;
        }
    }

    internal sealed class EvaluationResult : IQueryEvaluationResult
    {
        private bool partialDataSourceTable;
        private bool executeStrictly;
        private KeyedMap<object, object> executionTips = new KeyedMap<object, object>();
        private KeyedMap<OperationRank, ItemCollection<object>> unsupportedOperations = new KeyedMap<OperationRank, ItemCollection<object>>();
        private ResultInfo resultInfo = ResultInfo.Complete;

        /// <summary>
        /// Creates a result that combines the two given evaluation results.
        /// </summary>
        internal EvaluationResult(IQueryEvaluationResult first, IQueryEvaluationResult second, bool isPartialDataSourceTable, bool canExecuteQueryStrictly)
        {
            this.partialDataSourceTable = isPartialDataSourceTable;
            this.executeStrictly = canExecuteQueryStrictly;

            // Combine runs last because it reads both flags set just above.
            this.Combine(first, second);
        }

        /// <summary>
        /// If either input is None, the result is Partial when a partial data-source table was seen
        /// and Unexecutable otherwise. First Partial with second Unexecutable yields Complete when
        /// unsupportedOperations.S() is 0, a check made before any AddOperations call. Only a
        /// Partial outcome collects operations, first's before second's.
        /// </summary>
        private void Combine(IQueryEvaluationResult first, IQueryEvaluationResult second)
        {
            if (this.executeStrictly)
            {
                // No table was checked, so neither input is consulted and no operations are
                // collected.
                this.resultInfo = ResultInfo.None;
                return;
            }

            ResultInfo info_first = first.GetResultInfo();
            ResultInfo info_second = second.GetResultInfo();

            this.resultInfo = info_second;
            if ((info_first != ResultInfo.None) && (info_second != ResultInfo.None))
            {
                if ((info_second == ResultInfo.Unexecutable) && (info_first == ResultInfo.Partial))
                {
                    if (this.unsupportedOperations.S() == 0)
                    {
                        this.resultInfo = ResultInfo.Complete;
                    }
                }
            }
            else
            {
                this.resultInfo = this.partialDataSourceTable ? ResultInfo.Partial : ResultInfo.Unexecutable;
            }

            if (this.resultInfo == ResultInfo.Partial)
            {
                KeyedMap<OperationRank, ItemCollection<object>> first_ops = first.GetUnsupportedOperations();
                KeyedMap<OperationRank, ItemCollection<object>> second_ops = second.GetUnsupportedOperations();

                this.AddOperations(first_ops);
                this.AddOperations(second_ops);
            }
        }

        /// <summary>
        /// Appends each rank's entries to the list already held for that rank, creating the list if
        /// absent. A rank whose incoming list is null still ends up with an empty list, and a null
        /// map adds nothing.
        /// </summary>
        private void AddOperations(KeyedMap<OperationRank, ItemCollection<object>> operations)
        {
            if (operations == null)
                return;

            foreach (OperationRank rank in operations.P())
            {
                ItemCollection<object> local = this.unsupportedOperations.ContainsKey(rank) ? this.unsupportedOperations.v(rank) : null;
                if (local == null)
                    local = new ItemCollection<object>();

                ItemCollection<object> precious = operations.v(rank);
                if (precious != null)
                {
                    using (ItemEnumerator<object> entries = precious.GetItemEnumerator())
                    {
                        while (entries.MoveNext())
                        {
                            local.Add(entries.Current);
                        }
                    }
                }

                this.unsupportedOperations.v(rank, local);
            }
        }

        /// <summary>
        /// Gets the result's info.
        /// </summary>
        public ResultInfo GetResultInfo()
        {
            return this.resultInfo;
        }

        /// <summary>
        /// Get the query that can be run on the native data structures.
        /// </summary>
        public SQLQuery GetExecutableQuery()
        {
            // Always null, so callers get no executable query from this result.
            return null;
        }

        /// <summary>
        /// Get see the elements that cannot be run by native engine.
        /// </summary>
        public ItemCollection<object> GetUnsupportedElements()
        {
            // Always null.
            return null;
        }

        /// <summary>
        /// Get see the operations that cannot be run by native engine.
        /// </summary>
        public KeyedMap<OperationRank, ItemCollection<object>> GetUnsupportedOperations()
        {
            return this.unsupportedOperations;
        }

        /// <summary>
        /// Gets the execution tips that can improve the query 
        /// performance when running by native engine.
        /// </summary>
        public KeyedMap<object, object> GetExecutionTips()
        {
            // Returns the map created with this object; nothing in this class adds entries to it.
            return this.executionTips;
        }
    }
}
