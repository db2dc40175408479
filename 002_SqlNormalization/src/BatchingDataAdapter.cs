/*
 * Translates parsed EvdeFen.Sql expression trees into ColumnMapping evaluator objects, resolves
 * columns against a fixed alias array, and drives batched updates for an ADO.NET DbDataAdapter.
 * ExpressionBuilder.Translate checks the runtime type of each expression and recurses into its
 * operands; formulas, criteria and CASE go to helper methods. MetadataExpressionBuilder checks a
 * set of formula names first and hands every other name to the base builder. BatchingDataAdapter
 * implements DbDataAdapter's batching hooks: AddToBatch creates a batch manager from the first
 * command's parsed statement and feeds it each command, ExecuteBatch runs the batch and raises the
 * first per-command error as a DbException, and TerminateBatching drops the manager so the next
 * session builds a new one. Update derives UpdateBatchSize from connection options unless
 * SetBatchSize was called, and opens a closed connection only for the duration of the call.
 */
namespace SqlNormalization
{
    /// <summary>
    /// Base for objects that map a column reference within a table to the ColumnInfo used to
    /// describe it.
    /// </summary>
    abstract class ColumnResolver
    {
        public abstract EvdeFen.Sql.ColumnInfo FindColumnInfo(EvdeFen.Sql.SqlTable table, EvdeFen.Sql.SqlColumn column);
    }

    /// <summary>
    /// Resolves columns by a linear scan of the alias array. The first matching entry wins, so a
    /// duplicate alias name always resolves to the earlier entry.
    /// </summary>
    sealed class ArrayColumnResolver : ColumnResolver
    {
        /// <summary>
        /// This is the caller's array reference, not a copy, so later changes the caller makes to
        /// its elements are seen here.
        /// </summary>
        ColumnAlias[] aliases;
        internal ArrayColumnResolver(ColumnAlias[] columnAliases)
        {
            aliases = columnAliases;
        }

        public override EvdeFen.Sql.ColumnInfo FindColumnInfo(EvdeFen.Sql.SqlTable table, EvdeFen.Sql.SqlColumn column)
        {
            for (int i = 0; i < aliases.Length; i++)
            {
                ColumnAlias alias = aliases[i];
                // A column's alias, when it has one, is matched instead of its real name. For
                // example, `price AS p` matches only an alias entry named p.
                if (StringHelper.IsKeyMatch(column.HasAlias() ? column.GetAlias() : column.GetColumnName(), alias.Name))
                {
                    // Its first three elements fill the three size slots of the ColumnInfo built
                    // on the next line.
                    int[] sizes = ColumnSizeCalculator.Q(alias.Ordinal, "0", "0");
                    // The alias name fills both name slots and the alias ordinal fills the ordinal
                    // slot. The fixed -1, empty strings and flags are the same for every alias.
                    EvdeFen.Sql.ColumnInfo info = new EvdeFen.Sql.ColumnInfo(-1, "", "", "", "", alias.Name, alias.Name, alias.Ordinal, 0, sizes[0], sizes[1], sizes[2], false, false, false, true, true, false, false, null, null, null);
                    return info;
                }
            } // for

            // Reached when no entry matches, including when the array is empty. The column's
            // string form is placed in the message.
            throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.CORE, "Could not find the \"" + column + "\".");
        }
    }

    /// <summary>
    /// Stateless translator. Default is a shared instance, and subclasses change behaviour through
    /// the virtual TranslateConstant and TranslateFormula hooks.
    /// </summary>
    class ExpressionBuilder : ILogSettings
    {
        public static ExpressionBuilder Default = new ExpressionBuilder();

        /// <summary>
        /// Branches are tested in order, so an expression that matches several type tests takes the
        /// first one; SqlConditionNot, for example, is tested before SqlCondition. A null expr
        /// fails every `is` test, so it reaches the null check near the end and yields null instead
        /// of the exception.
        /// </summary>
        public ColumnMapping Translate(EvdeFen.Sql.SqlExpression expr)
        {
            if (expr is EvdeFen.Sql.SqlValueExpression)
            {
                return new ValueExpression(expr.Evaluate());
            }
            else if (expr is EvdeFen.Sql.SqlOperationExpression)
            {
                EvdeFen.Sql.SqlOperationExpression sqlOp = (EvdeFen.Sql.SqlOperationExpression)expr;
                // Operands are translated left before right. Recursion depth follows the depth of
                // the expression tree.
                ColumnMapping di = Translate(sqlOp.GetLeft());
                EvdeFen.Sql.SqlOperationType op = sqlOp.GetOperator();
                ColumnMapping df = Translate(sqlOp.GetRight());
                return new ArithmeticOperation(di, op, df);
            }
            else if (expr is EvdeFen.Sql.SqlCriteria)
            {
                return TranslateCriteria((EvdeFen.Sql.SqlCriteria)expr);
            }
            else if (expr is EvdeFen.Sql.SqlDistinctFromColumn)
            {
                return TranslateDistinctFrom((EvdeFen.Sql.SqlDistinctFromColumn)expr);
            }
            else if (expr is EvdeFen.Sql.SqlFormulaColumn)
            {
                return TranslateFormula((EvdeFen.Sql.SqlFormulaColumn)expr);
            }
            else if (expr is EvdeFen.Sql.SqlGeneralColumn)
            {
                EvdeFen.Sql.SqlGeneralColumn gc = (EvdeFen.Sql.SqlGeneralColumn)expr;
                return new ColumnExpression(gc);
            }
            else if (expr is EvdeFen.Sql.SqlConstantColumn)
            {
                return TranslateConstant((EvdeFen.Sql.SqlConstantColumn)expr);
            }
            else if (expr is EvdeFen.Sql.SqlOperationColumn)
            {
                // An operation column is unwrapped and only its inner expression is translated, so
                // no wrapper mapping is created for it.
                return Translate(((EvdeFen.Sql.SqlOperationColumn)expr).GetExpr());
            }
            else if (expr is EvdeFen.Sql.SqlConditionNot)
            {
                return new NotOperation(Translate(((EvdeFen.Sql.SqlConditionNot)expr).GetCondition()));
            }
            else if (expr is EvdeFen.Sql.SqlCondition)
            {
                EvdeFen.Sql.SqlCondition cond = (EvdeFen.Sql.SqlCondition)expr;
                ColumnMapping di = Translate(cond.GetLeft());
                EvdeFen.Sql.SqlLogicalOperator op = cond.GetLogicOp();
                ColumnMapping df = Translate(cond.GetRight());
                return new LogicalOperation(di, op, df);
            }
            else if (expr is EvdeFen.Sql.SqlSubQueryColumn)
            {
                return new SubQueryColumn((EvdeFen.Sql.SqlSubQueryColumn)expr);
            }
            else if (expr is EvdeFen.Sql.SqlSubQueryExpression)
            {
                // A bare subquery expression is wrapped in a SqlSubQueryColumn so that it becomes
                // the same SubQueryColumn as the previous branch.
                return new SubQueryColumn(new EvdeFen.Sql.SqlSubQueryColumn((EvdeFen.Sql.SqlSubQueryExpression)expr));
            }
            else if (expr is EvdeFen.Sql.SqlIntervalExpression && DataProvider.OptionBuilder.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.SupportIntervalExpressions, false))
            {
                return new IntervalExpressionFilter((EvdeFen.Sql.SqlIntervalExpression)expr);
            }
            else if (expr is EvdeFen.Sql.SqlLiteralExpression)
            {
                return new ConstantStringColumn(((EvdeFen.Sql.SqlLiteralExpression)expr).GetLiteralValue());
            }
            else if (expr is EvdeFen.Sql.SqlConditionExists)
            {
                // EXISTS is rewrapped twice, first as a subquery expression and then as a subquery
                // column, so it can be held by a ColumnExpression like a general column.
                EvdeFen.Sql.SqlStatement subQuery = ((EvdeFen.Sql.SqlConditionExists)expr).GetSubQuery();
                EvdeFen.Sql.SqlSubQueryExpression sqlSubExpr = new EvdeFen.Sql.SqlSubQueryExpression(subQuery);
                EvdeFen.Sql.SqlSubQueryColumn sqlSub = new EvdeFen.Sql.SqlSubQueryColumn(sqlSubExpr);
                return new ColumnExpression(sqlSub);
            }
            else if (expr == null)
            {
                return null;
            }
            else
            {
                throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.SQL, "Unsupported expression.");
            }
        }

        /// <summary>
        /// Parameter layout: index 0 is the optional base operand, then WHEN/THEN pairs, then an
        /// optional ELSE as the last element. With 6 parameters [base,w1,t1,w2,t2,e] the loop reads
        /// the pairs at 1–2 and 3–4 and stops at index 5, and 5 &lt; 6 makes e the ELSE. With 5
        /// parameters there is no ELSE.
        /// </summary>
        protected internal ColumnMapping TranslateCase(EvdeFen.Sql.SqlFormulaColumn fc)
        {
            EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlExpression> parameters = fc.GetParameters();
            // An empty list cannot even hold the base slot, so it is rejected before index 0 is
            // read.
            if (parameters.Size() == 0)
            {
                throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.SQL, "Invalid CASE clause.");
            }

            ColumnMapping baseForExprCond = null;
            // The capacity is the number of pairs; for example, 6 parameters give (6-1)/2 = 2.
            ItemCollection<ConditionalValueExpression> whenList = new ItemCollection<ConditionalValueExpression>((parameters.Size() - 1) / 2);
            EvdeFen.Sql.SqlExpression term = parameters.Get(0);
            // A null at position 0 marks a CASE without a base operand, and baseForExprCond then
            // stays null.
            if (term != null)
            {
                baseForExprCond = Translate(term);
            }

            ColumnMapping elseResult = null;
            int index = 1;
            // The loop stops while at most one parameter is left unread; that leftover, if any, is
            // the ELSE.
            while (index < parameters.Size() - 1)
            {
                term = parameters.Get(index++);
                ColumnMapping condition = Translate(term);
                if (index < parameters.Size())
                {
                    ColumnMapping result = Translate(parameters.Get(index++));
                    whenList.Add(new ConditionalValueExpression(condition, result));
                }
                else
                {
                    throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.SQL, "It expects the THEN clause.");
                }
            }

            if (index < parameters.Size())
            {
                ColumnMapping result = Translate(parameters.Get(index));
                // ELSE is stored as a conditional whose condition is always true, so it has the
                // same shape as the WHEN entries.
                elseResult = new ConditionalValueExpression(ValueExpression.TrueValue, result);
            }

            return new CaseFunctionColumn(fc, baseForExprCond, whenList, elseResult);
        }

        /// <summary>
        /// Virtual so that subclasses can evaluate constants differently; the base evaluates the
        /// constant once, here.
        /// </summary>
        protected internal virtual ColumnMapping TranslateConstant(EvdeFen.Sql.SqlConstantColumn scc)
        {
            return new ValueExpression(scc.Evaluate());
        }

        /// <summary>
        /// CASE is checked before any parameters are translated, because TranslateCase reads its
        /// pairs itself. For every other name, all parameters are translated in order, and then the
        /// name picks a mapping class. Names not listed fall through to the generic FunctionColumn
        /// with the column name.
        /// </summary>
        protected internal virtual ColumnMapping TranslateFormula(EvdeFen.Sql.SqlFormulaColumn fc)
        {
            string name = fc.GetColumnName();
            if (StringHelper.IsKeyMatch("CASE", name))
            {
                return TranslateCase(fc);
            }

            EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlExpression> parameters = fc.GetParameters();
            ItemCollection<ColumnMapping> parameterEvaluators = new ItemCollection<ColumnMapping>(parameters.Size());
            for (int i = 0; i < parameters.Size(); i++)
            {
                parameterEvaluators.Add(Translate(parameters.Get(i)));
            }

            if (StringHelper.IsKeyMatch("CAST", name))
            {
                return new CastFunctionColumn(fc, parameterEvaluators);
            }
            else if (StringHelper.IsKeyMatch("GREATEST", name))
            {
                return new GreatestFunction(fc, parameterEvaluators);
            }
            else if (StringHelper.IsKeyMatch("LEAST", name))
            {
                return new LeastFunction(fc, parameterEvaluators);
            }
            else if (StringHelper.IsKeyMatch("ABS", name))
            {
                return new AbsFunctionColumn(fc, parameterEvaluators);
            }
            else if (StringHelper.IsKeyMatch("POWER", name))
            {
                return new PowerColumn(fc, parameterEvaluators);
            }
            else if (StringHelper.IsKeyMatch("EXPR", name))
            {
                return new FormulaColumnExpression(fc, parameterEvaluators);
            }
            else if (StringHelper.IsKeyMatch("ISNULL", name))
            {
                return new IsNullFunction2(fc, parameterEvaluators);
            }
            else if (StringHelper.IsKeyMatch("SUM", name))
            {
                return new SumColumn(fc, parameterEvaluators);
            }
            else if (StringHelper.IsKeyMatch("AVG", name))
            {
                return new AvgFunctionColumn(fc, parameterEvaluators);
            }
            else if (StringHelper.IsKeyMatch("NEGATE", name))
            {
                return new NegateFunction(fc, parameterEvaluators);
            }
            else if (StringHelper.IsKeyMatch("_ROW_NUMBER_", name))
            {
                return new RowNumberColumn2(fc, parameterEvaluators);
            }
            else if (StringHelper.IsKeyMatch("MOD", name))
            {
                return new ModFunction(fc, parameterEvaluators);
            }
            else if (StringHelper.IsKeyMatch("JSON_EXTRACT", name) || StringHelper.IsKeyMatch("JSON_COUNT", name) || StringHelper.IsKeyMatch("JSON_SUM", name) || StringHelper.IsKeyMatch("JSON_MIN", name) || StringHelper.IsKeyMatch("JSON_MAX", name))
            {
                return new ExpressionFunction(fc, name, parameterEvaluators);
            }
            else
            {
                return new FunctionColumn(fc, fc.GetColumnName(), parameterEvaluators);
            }
        }

        /// <summary>
        /// A FALSE operator returns a constant boolean FALSE without translating either operand.
        /// IN, NOT IN and the DISTINCT FROM forms go to the list/row form, and every other operator
        /// becomes a binary comparison.
        /// </summary>
        private ColumnFormulaBase TranslateCriteria(EvdeFen.Sql.SqlCriteria criteria)
        {
            EvdeFen.Sql.SqlCriteria ec = criteria;
            if (ec.GetOperator() == EvdeFen.Sql.ComparisonType.FALSE)
            {
                return new ValueExpression(new EvdeFen.Sql.SqlValue(EvdeFen.Sql.SqlValueType.BOOLEAN, "FALSE"));
            }

            EvdeFen.Sql.SqlExpression leftExpr = criteria.GetLeft();
            EvdeFen.Sql.SqlExpression rightExpr = criteria.GetRight();
            EvdeFen.Sql.ComparisonType op = criteria.GetOperator();

            if (op == EvdeFen.Sql.ComparisonType.IN || op == EvdeFen.Sql.ComparisonType.NOT_IN || op == EvdeFen.Sql.ComparisonType.DISTINCT_FROM || op == EvdeFen.Sql.ComparisonType.NOT_DISTINCT_FROM)
            {
                return TranslateComparison(leftExpr, rightExpr, op);
            }

            ColumnMapping left = Translate(leftExpr);
            ColumnMapping right = Translate(rightExpr);
            return new ComparisonExpression(left, op, right);
        }

        /// <summary>
        /// The single IsNotDistinct flag picks between the two DISTINCT FROM operators, and both
        /// take the list/row path.
        /// </summary>
        private ComparisonExpression TranslateDistinctFrom(EvdeFen.Sql.SqlDistinctFromColumn column)
        {
            EvdeFen.Sql.SqlExpression leftExpr = column.GetLeft();
            EvdeFen.Sql.SqlExpression rightExpr = column.GetRight();
            EvdeFen.Sql.ComparisonType op = column.IsNotDistinct() ? EvdeFen.Sql.ComparisonType.NOT_DISTINCT_FROM : EvdeFen.Sql.ComparisonType.DISTINCT_FROM;
            return TranslateComparison(leftExpr, rightExpr, op);
        }

        /// <summary>
        /// The left side becomes a flat list of values and the right side a list of rows, so both
        /// scalar and row-value comparisons fit one shape.
        /// </summary>
        private ComparisonExpression TranslateComparison(EvdeFen.Sql.SqlExpression leftExpr, EvdeFen.Sql.SqlExpression rightExpr, EvdeFen.Sql.ComparisonType op)
        {
            ItemCollection<ColumnMapping> left = TranslateList(leftExpr);
            ItemCollection<ItemCollection<ColumnMapping>> right = TranslateRows(rightExpr);
            return new ComparisonExpression(left, op, right);
        }

        /// <summary>
        /// A SqlExpressionList is translated element by element, and any other expression becomes a
        /// one-element list. For example, (a, b) gives two entries and a alone gives one.
        /// </summary>
        private ItemCollection<ColumnMapping> TranslateList(EvdeFen.Sql.SqlExpression expr)
        {
            if (expr is EvdeFen.Sql.SqlExpressionList)
            {
                EvdeFen.Sql.SqlExpression[] expressions = ((EvdeFen.Sql.SqlExpressionList)expr).GetExprList();
                ItemCollection<ColumnMapping> vvList = new ItemCollection<ColumnMapping>(expressions.Length);
                for (int i = 0; i < expressions.Length; i++)
                {
                    vvList.Add(Translate(expressions[i]));
                }

                return vvList;
            }
            else
            {
                ItemCollection<ColumnMapping> vvList = new ItemCollection<ColumnMapping>(1);
                vvList.Add(Translate(expr));
                return vvList;
            }
        }

        /// <summary>
        /// Three input shapes are handled. A non-list x gives [[x]]. A list whose first element is
        /// itself a list gives one row per element, so ((1,2),(3,4)) gives two rows. A flat list
        /// such as (1,2,3) gives a single row of three.
        /// </summary>
        private ItemCollection<ItemCollection<ColumnMapping>> TranslateRows(EvdeFen.Sql.SqlExpression expr)
        {
            ItemCollection<ItemCollection<ColumnMapping>> evList = new ItemCollection<ItemCollection<ColumnMapping>>();
            if (!(expr is EvdeFen.Sql.SqlExpressionList))
            {
                ItemCollection<ColumnMapping> evList1 = new ItemCollection<ColumnMapping>(1);
                evList1.Add(Translate(expr));
                evList.Add(evList1);
                return evList;
            }
            else
            {
                EvdeFen.Sql.SqlExpression[] expressions = ((EvdeFen.Sql.SqlExpressionList)expr).GetExprList();
                // Only the first element decides the row form. Later non-list elements are still
                // wrapped by TranslateList as one-element rows.
                if (expressions.Length > 0 && expressions[0] is EvdeFen.Sql.SqlExpressionList)
                {
                    for (int i = 0; i < expressions.Length; i++)
                    {
                        evList.Add(TranslateList(expressions[i]));
                    }

                    return evList;
                }
                else
                {
                    evList.Add(TranslateList(expr));
                    return evList;
                }
            }
        }
    }

    /// <summary>
    /// Recognises a fixed set of metadata formula names before the base rules. Any other name,
    /// including CASE and the known functions, goes to the base TranslateFormula, so those still
    /// work here.
    /// </summary>
    sealed class MetadataExpressionBuilder : ExpressionBuilder
    {
        protected internal override ColumnMapping TranslateFormula(EvdeFen.Sql.SqlFormulaColumn fc)
        {
            string name = fc.GetColumnName();
            if (StringHelper.IsKeyMatch(name, "MODEFORMULA"))
            {
                return new ParameterModeColumn();
            }
            else if (StringHelper.IsKeyMatch(name, "TABLETYPEFORMULA"))
            {
                return new TableTypeColumn();
            }
            else if (StringHelper.IsKeyMatch(name, "METADATACOLUMNNUMERICPRECISION"))
            {
                return new NumericPrecisionColumn();
            }
            else if (StringHelper.IsKeyMatch(name, "METADATACOLUMNNUMERICSCALE"))
            {
                return new DateTimeScaleColumn();
            }
            else if (StringHelper.IsKeyMatch(name, "METADATACOLUMNDATETIMEPRECISION"))
            {
                return new DecimalScaleColumn();
            }
            else if (StringHelper.IsKeyMatch(name, "METADATAPROCEDUREPARAMETERNUMERICPRECISION"))
            {
                return new PrecisionColumn();
            }
            else if (StringHelper.IsKeyMatch(name, "METADATAPROCEDUREPARAMETERNUMERICSCALE"))
            {
                return new NumericScaleColumn();
            }
            else if (StringHelper.IsKeyMatch(name, "METADATAPROCEDUREPARAMETERDATETIMEPRECISION"))
            {
                return new ScaleColumn();
            }
            else if (StringHelper.IsKeyMatch(name, "METADATACHARACTERMAXIMUMLENGTH"))
            {
                return new CharacterMaxLengthColumn();
            }
            else if (StringHelper.IsKeyMatch(name, "METADATACHARACTERSETNAME"))
            {
                return new CharacterSetColumn();
            }
            else
            {
                return base.TranslateFormula(fc);
            }
        }
    }

    /// <summary>
    /// Immutable event payload: the code and message are set once in the constructor and exposed
    /// read-only.
    /// </summary>
    public class StatusEventArgs : System.EventArgs
    {
        private int code;
        private string message;

        public StatusEventArgs(int code, string message)
        {
            this.code = code;
            this.message = message;
        }

        public int Code
        {
            get
            {
                return this.code;
            }
        }

        public string Message
        {
            get
            {
                return message;
            }
        }
    }

    public class StatementFactory : StatementFactoryBase
    {
        /// <summary>
        /// Set at construction and handed on unchanged to each settings object passed to
        /// ApplySettings.
        /// </summary>
        private ILogSink logSink;
        public StatementFactory(ILogSink sink)
        {
            logSink = sink;
        }

        public ConnectionSettings CreateStatement(string connectionString)
        {
            return new ConnectionSettings(connectionString);
        }

        public void ApplySettings(ConnectionSettings settings)
        {
            settings.EJ(logSink);
        }
    }
}

namespace SqlNormalization
{
    /// <summary>
    /// Tracks one batching session at a time. batchManager, commandCount and batchCommand are
    /// filled by AddToBatch, read by ExecuteBatch and the Get methods, and reset by ClearBatch and
    /// TerminateBatching.
    /// </summary>
    public abstract class BatchingDataAdapter : System.Data.Common.DbDataAdapter
    {
        /// <summary>
        /// Becomes true once SetBatchSize is called, and from then on Update no longer overwrites
        /// UpdateBatchSize from the connection options.
        /// </summary>
        private bool batchSizeSet = false;
        private int batchSize;
        /// <summary>
        /// Null until the first AddToBatch of a session, and set back to null by TerminateBatching,
        /// so each session builds its own manager from its first command.
        /// </summary>
        private EvdeFen.Sql.IBatchOperationMgr batchManager;

        /// <summary>
        /// True until the first successful ExecuteBatch after construction or TerminateBatching.
        /// Its value is passed to SetParameterizeValues, so only that first execution receives
        /// true.
        /// </summary>
        private bool firstBatch = true;
        /// <summary>
        /// Post-incremented by AddToBatch, so the identifiers it returns run 0, 1, 2 and so on;
        /// these are the commandIdentifier values later passed to GetBatchedParameter and
        /// GetBatchedRecordsAffected.
        /// </summary>
        private int commandCount;
        /// <summary>
        /// GetBatchedParameter reads this most recently added command, whichever identifier it is
        /// asked for.
        /// </summary>
        private System.Data.IDbCommand batchCommand;

        protected BatchingDataAdapter()
        {
        }

        /// <summary>
        /// Finalizer path: any exception from disposal is swallowed so that it cannot escape the
        /// finalizer thread.
        /// </summary>
        ~BatchingDataAdapter()
        {
            try
            {
                Dispose(true);
            }
            catch
            {
            }
        }

        /// <summary>
        /// Releases the resources associated with the object.
        /// </summary>
        protected sealed override void Dispose(bool disposing)
        {
            // Exceptions from ReleaseResources are swallowed so that base disposal still runs.
            // Base disposal receives true whatever disposing is, and SuppressFinalize then stops
            // the finalizer from running again.
            try
            {
                ReleaseResources();
            }
            catch
            {
            }

            base.Dispose(true);
            System.GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Releases the resources associated with the object.
        /// </summary>
        protected virtual void ReleaseResources()
        {
        }

        /// <summary>
        /// Returns the stored field, which is 0 until SetBatchSize is called; this is not
        /// UpdateBatchSize.
        /// </summary>
        internal int GetBatchSize()
        {
            return batchSize;
        }

        internal void SetBatchSize(int size)
        {
            // Negative sizes are rejected and zero is accepted. The exception names "value", not
            // the parameter name.
            if (0 > size)
            {
                throw new System.ArgumentOutOfRangeException("value");
            }

            this.batchSizeSet = true;
            batchSize = size;
        }

        /// <summary>
        /// Used by System.Data.Common.DbDataAdapter implementation.
        /// </summary>
        protected override void InitializeBatching()
        {
            // Resets only the per-batch counters; the manager and firstBatch are kept.
            this.commandCount = 0;
            this.batchCommand = null;
        }

        /// <summary>
        /// Used by System.Data.Common.DbDataAdapter implementation.
        /// </summary>
        protected override int AddToBatch(System.Data.IDbCommand command)
        {
            // In batching scenarios, we first store the batched command into a member to be used when the GetBatchedParameter method is called.
            this.batchCommand = command;
            // Every batched command must be a CommandWrapper, because any other type makes this
            // cast throw InvalidCastException.
            CommandWrapper wrapper = (CommandWrapper)command;
            EvdeFen.Sql.SqlParser parser = wrapper.GetSqlParser(command.CommandText);
            // The manager is created once per session, from the first command's parsed statement.
            // When GetConnection returns null, no manager is created.
            if (batchManager == null)
            {
                InitializeBatchManager(parser.GetStatement());
            }

            // On each add, all of the command's context variables are sent to the manager again.
            // Both keys and values are cast to string, so a non-string entry throws.
            System.Collections.Hashtable contextVariables = wrapper.GetContextVariables();
            System.Collections.ICollection keys = contextVariables.Keys;
            foreach (string key in keys)
            {
                string value = (string)contextVariables[key];
                batchManager.SetContextVariable(key, value);
            }

            // When the wrapper has no statement, null is passed in place of its coi member.
            EvdeFen.Sql.IDataStatement cds = wrapper.GetEvdeFenStatement() != null ? wrapper.GetEvdeFenStatement().coi : null;
            batchManager.AddBatch(cds, parser, wrapper.DeriveParameters());

            // Following ADO.Net spec
            return commandCount++;
        }

        /// <summary>
        /// Used by System.Data.Common.DbDataAdapter implementation.
        /// </summary>
        protected override void ClearBatch()
        {
            // Unlike TerminateBatching, this keeps the manager, so the next AddToBatch reuses it
            // without building a new one.
            this.commandCount = 0;
            this.batchCommand = null;

            if (batchManager != null)
            {
                batchManager.ClearBatch();
            }
        }

        /// <summary>
        /// Used by System.Data.Common.DbDataAdapter implementation.
        /// </summary>
        protected override int ExecuteBatch()
        {
            // records sums the affected rows. errors is a running position used to fetch the error
            // that matches each row count.
            int records = 0;
            int errors = 0;
            if (batchManager != null)
            {
                {
                    // Only the concrete BatchOperationManager receives the firstBatch flag; other
                    // IBatchOperationMgr implementations skip this step.
                    BatchOperationManager mgr = batchManager as BatchOperationManager;
                    if (mgr != null)
                    {
                        mgr.SetParameterizeValues(firstBatch);
                    }
                }

                int[] batchAffectedRows = batchManager.ExecuteBatch();
                // Cleared only after ExecuteBatch returns, so if that call throws, the next
                // attempt is still treated as the first.
                this.firstBatch = false;
                System.Exception batchException = null;
                // Each row count is paired with the error at the same position, and only the first
                // non-null error is kept. For example, counts [1,0,1] with an error at position 1
                // give records 2 and rethrow error 1, so that total is never returned.
                foreach (int rows in batchAffectedRows)
                {
                    records += rows;
                    System.Exception ex = batchManager.GetBatchError(errors);
                    errors++;
                    if (ex != null)
                    {
                        if (batchException == null)
                        {
                            batchException = ex;
                        }
                    }
                }

                if (batchException != null)
                {
                    // The failure is logged on the connection, when there is one, before the
                    // wrapped DbException is thrown; the original exception is the inner one.
                    AdoConnection connection = this.GetConnection();
                    if (connection != null)
                    {
                        connection.DataConnection.bl(1, LogModule.SqlBulk, "Executing batch failed. Error: " + StringHelper.GetMessage(batchException));
                    }

                    throw CreateDbException(batchException.ToString(), batchException);
                }
            }

            return records;
        }

        /// <summary>
        /// Used by System.Data.Common.DbDataAdapter implementation.
        /// </summary>
        protected override void TerminateBatching()
        {
            // Drops the manager and resets firstBatch, so the next session starts fresh from its
            // own first command.
            if (batchManager != null)
            {
                batchManager.ClearBatch();
                batchManager = null;
            }

            this.firstBatch = true;
            this.commandCount = 0;
            this.batchCommand = null;
        }

        /// <summary>
        /// Used by System.Data.Common.DbDataAdapter implementation.
        /// </summary>
        protected override System.Data.IDataParameter GetBatchedParameter(int commandIdentifier, int parameterIndex)
        {
            // The identifier must lie in [0, GetBatchCount()), and it is rejected when no manager
            // exists.
            ValidateCommandIdentifier(commandIdentifier);

            // With no stored command, or with no parameters, the count is 0, so any parameterIndex
            // throws.
            int parameterCount = (this.batchCommand != null) && (this.batchCommand.Parameters != null) ? this.batchCommand.Parameters.Count : 0;
            if ((parameterIndex < 0) || (parameterIndex >= parameterCount))
            {
                throw new System.ArgumentOutOfRangeException("parameterIndex");
            }

            return (System.Data.IDataParameter)this.batchCommand.Parameters[parameterIndex];
        }

        /// <summary>
        /// Used by System.Data.Common.DbDataAdapter implementation.
        /// </summary>
        protected override bool GetBatchedRecordsAffected(int commandIdentifier, out int recordsAffected, out System.Exception error)
        {
            // Without a manager it returns false, with 0 rows and no error. Otherwise both values
            // are read by identifier with no range check here.
            if (batchManager == null)
            {
                recordsAffected = 0;
                error = null;
                return false;
            }

            recordsAffected = batchManager.GetBatchAffectedRows(commandIdentifier);
            error = batchManager.GetBatchError(commandIdentifier);
            return true;
        }

        private void ValidateCommandIdentifier(int commandIdentifier)
        {
            if ((commandIdentifier < 0) || batchManager == null || (commandIdentifier >= batchManager.GetBatchCount()))
            {
                throw new System.ArgumentOutOfRangeException("commandIdentifier");
            }
        }

        /// <summary>
        /// Used by System.Data.Common.DbDataAdapter implementation.
        /// </summary>
        protected override int Update(System.Data.DataRow[] dataRows, System.Data.Common.DataTableMapping tableMapping)
        {
            AdoConnection conn = this.GetConnection();

            // Only when SetBatchSize was never called. When Dh returns true for
            // SourceResolvesBatchSize, UpdateBatchSize becomes 0, which DbDataAdapter takes as the
            // largest batch the server can handle. Otherwise it takes DU's result for "BatchSize",
            // with 0 as the second argument.
            if (conn != null && !this.batchSizeSet)
            {
                if (conn.DataConnection.Dh(EvdeFen.Sql.DbOptions.SourceResolvesBatchSize, false))
                {
                    UpdateBatchSize = 0;
                }
                else
                {
                    UpdateBatchSize = conn.DataConnection.DU("BatchSize", 0);
                }
            }

            // The connection is opened only if it is closed, and the finally block closes it only
            // in that case, so a connection the caller opened stays open.
            bool opened = false;
            try
            {
                if (conn.State == System.Data.ConnectionState.Closed)
                {
                    conn.Open();
                    opened = true;
                }

                // Each non-null command is prepared before base.Update runs, which in turn drives
                // the batching overrides above.
                if (InsertCommand != null)
                {
                    InsertCommand.Prepare();
                }

                if (UpdateCommand != null)
                {
                    UpdateCommand.Prepare();
                }

                if (DeleteCommand != null)
                {
                    DeleteCommand.Prepare();
                }

                return base.Update(dataRows, tableMapping);
            }
            finally
            {
                if (opened)
                {
                    conn.Close();
                }
            }
        }

        private void InitializeBatchManager(EvdeFen.Sql.SqlStatement sts)
        {
            // When GetConnection returns null, batchManager stays null.
            AdoConnection conn = this.GetConnection();
            if (conn != null)
            {
                batchManager = conn.DataConnection.EE(sts);
            }
        }

        /// <summary>
        /// Retrieves the connection.
        /// </summary>
        protected abstract AdoConnection GetConnection();

        /// <summary>
        /// CreateDbException
        /// </summary>
        protected abstract System.Data.Common.DbException CreateDbException(string message, System.Exception errorValue);
    }
}
