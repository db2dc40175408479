using System;
using EvdeFen.Sql;

namespace SqlNormalization
{
    /// <summary>
    /// The validator for this driver.
    /// </summary>
	internal class XmlaQueryValidator : QueryEvaluator
    {

        /// <summary>
        /// Determines whether this driver can execute this query. End point of the driver.
        /// </summary>
        /// <param name="statement">The statement to check</param>
        /// <returns>Whether the driver can execute this statement/return the result</returns>
        public override IQueryEvaluationResult CanExecute(IDataStatement statement)
        {
            // *** If the statement is not an sql query just return the result the parent class gets--it expects it this way ***
            IQueryEvaluationResult iqeresult = base.CanExecute(statement);

            if (pendingError != null)
            {
                throw pendingError;
            }

            return (iqeresult);
        } // End virtual function CanExecute()



        /// <summary>
        /// Determines whether the SqlExpression is valid. It must be either a criteria or a condition.
        /// </summary>
        /// <param name="expression">The expression to check</param>
        /// <param name="resolver">The function resolver.</param>
        /// <returns>See method title.</returns>
        private bool AreOperandsSupported(SqlExpression expression, IFunctionResolver resolver)
        {
            // *** Determine whether this is a column, then return its condition results as it calls back this method ***
            if (expression is SqlColumn)
            {
                return (IsColumnSupported((SqlColumn)expression, resolver));
            }
            // *** If the expression is condition call this method for the left and right expressions ***
            else if (expression is SqlCondition)
            {
                SqlCondition condition = (SqlCondition)expression;
                return (AreOperandsSupported(condition.GetLeft(), resolver) && AreOperandsSupported(condition.GetRight(), resolver));
            }
            // *** If the expression is criteria call this method for the left and right expressions ***
            else if (expression is SqlCriteria)
            {
                SqlCriteria criteria = (SqlCriteria)expression;
                return (AreOperandsSupported(criteria.GetLeft(), resolver) && AreOperandsSupported(criteria.GetRight(), resolver));
            }
            
            // *** The criteria is valid for the where operation ***
            return (true);
        } // End bool method AreOperandsSupported()



        /// <summary>
        /// Checks whether the column is supported.
        /// </summary>
        /// <param name="column">The sqlcolumn to check</param>
        /// <param name="resolver">The function resolver.</param>
        /// <returns>Whether the column is valid.</returns>
        protected internal override bool IsColumnSupported(SqlColumn column, IFunctionResolver resolver)
        {
            // *** Valididate the parameters of a formula column ***
            if (column is SqlFormulaColumn)
            {
                SqlFormulaColumn formula = (SqlFormulaColumn)column;
                SqlCollection<SqlExpression> parameters = formula.GetParameters();
                for (int index = 0; index < parameters.Size(); index++)
                {
                    SqlExpression expr = parameters.Get(index);
                    if (expr is SqlCondition || expr is SqlCriteria && (AreOperandsSupported(expr, resolver) == false))
                    {
                        return (false);
                    }
                    else if (expr is SqlColumn && IsColumnSupported((SqlColumn)expr, resolver) == false)
                    {
                        return (false);
                    }
                }
                // *** Determine whether this is a formula that can be evaluated remotely ***
                string[] strFuncList = (string[])Connection.GetDbOption(DbOptions.ServerSideFunctions);
                foreach (string strFunc in strFuncList)
                {
                    if (StringHelper.IsKeyMatch(formula.GetColumnName(), strFunc))
                    {
                        return (true);
                    }
                }
                return (false);
            }
            else if (column is SqlDistinctFromColumn)
            {
                return (false);
            }
            return (true);
        } // End bool method IsColumnSupported()



        /// <summary>
        /// Validates a join. Only LEFT, INNER and CROSS joins are supported.
        /// </summary>
        /// <param name="join">Given from the query processor.</param>
        /// <param name="resolver">Function Resolver, unused.</param>
        /// <returns>Whether the join is supported.</returns>
        protected internal override bool IsJoinSupported(SqlJoin join, IFunctionResolver resolver)
        {            
            if (pendingError != null)
            {
                return (false);
            }
            
            JoinType jtJoinType = join.GetJoinType();
            if (jtJoinType != JoinType.INNER && jtJoinType != JoinType.LEFT && jtJoinType != JoinType.CROSS)
            {
                pendingError = DriverErrors.CreateFromRecord(new ErrorRecord(ErrorSource.SQL, ErrorCodes.SQL_QUERY_NOT_SUPPORTED, "Invalid join used. Only LEFT, INNER, and CROSS joins are supported."));
                return (false);
            }

            if (join.GetCondition() != null)
            {
                return (ValidateJoinCondition(join.GetCondition()));
            }
            return (true);
        } // End bool method IsJoinSupported()



        /// <summary>
        /// Checks whether a order by spec is supported.
        /// </summary>
        /// <param name="spec">The order spec to check.</param>
        /// <param name="resolver">Unused function resolver.</param>
        /// <returns>Whether the ordering can be handled.</returns>
        protected internal override bool IsOrderSpecSupported(SqlOrderSpec spec, IFunctionResolver resolver)
        {
            SqlExpression expr = spec.GetExpr();
            if (expr is SqlFormulaColumn)
            {
                return (MdxQueryBuilder.IsAggregateFormula((SqlFormulaColumn)expr));
            }

            return (true);
        }
        


        /// <summary>
        /// Checks whether a grouping expression is supported by the query processor.
        /// </summary>
        /// <param name="expression">The expression to check.</param>
        /// <param name="resolver">Unused resolver.</param>
        /// <returns>Whether the expression is a general column.</returns>
        protected internal override bool IsGroupingSupported(SqlExpression expression, IFunctionResolver resolver)
        {
            if (expression is SqlGeneralColumn)
            {
                return (true);
            }

            return (false);
        }



        protected internal override bool IsHavingSupported(SqlConditionNode node, IFunctionResolver resolver)
        {
            if (node is SqlCriteria)
            {
                SqlCriteria criteria = (SqlCriteria)node;
                if (criteria.GetLeft() is SqlFormulaColumn)
                {
                    SqlFormulaColumn formula = (SqlFormulaColumn)criteria.GetLeft();
                    if (StringHelper.IsKeyMatch(formula.GetColumnName(), "COUNT"))
                    {
                        foreach (SqlExpression expr in formula.GetParameters())
                        {
                            if (expr is SqlValueExpression)
                            {
                                return (false);
                            }
                        }
                    }
                }
            }

            return true;
        } // End IsHavingSupported()



        /// <summary>
        /// Evaluates the filter expressions of the query once and records them as partially supported.
        /// </summary>
        /// <param name="expression">The expression to check.</param>
        /// <param name="resolver">Unused resolver.</param>
        /// <returns>Whether the conditions are supported.</returns>
        protected internal override bool IsConditionSupported(SqlExpression expression, IFunctionResolver resolver)
        {
            if (conditionsEvaluated == false)
            {
                try
                {
                    queryBuilder.PrepareMetadata(new ItemCollection<LevelMembers>());
                    for (int index = 0; index < queryBuilder.PostFilterExpressions.GetCount(); index++)
                    {
                        SetResultInfo(ResultInfo.Partial);
                        RecordCriteria(queryBuilder.PostFilterExpressions.ItemAt(index), OperationRank.Where);
                    }
                }
                catch (Exception)
                {
                    conditionsSupported = false;
                }
                finally
                {
                    conditionsEvaluated = true;
                }
            }

            return (conditionsSupported);
        }



        /// <summary>
        /// Records every criteria of an expression tree as unsupported for the given rank.
        /// </summary>
        /// <param name="expression">The expression to walk.</param>
        /// <param name="rank">The operation rank.</param>
        private void RecordCriteria(SqlExpression expression, OperationRank rank)
        {
            if (expression == null)
            {
                return;
            }

            if (expression is SqlCondition)
            {
                RecordCriteria(((SqlCondition)expression).GetLeft(), rank);
                RecordCriteria(((SqlCondition)expression).GetRight(), rank);
            }
            else if (expression is SqlConditionNot)
            {
                RecordCriteria(((SqlConditionNot)expression).GetCondition(), rank);
            }
            else if (expression is SqlCriteria)
            {
                if (expression is SqlConditionInSelect && ((SqlConditionInSelect)expression).GetRightQuery() != null)
                {
                    RecordUnsupported(((SqlConditionInSelect)expression).GetRight(), rank);
                }
                else
                {
                    RecordUnsupported((SqlCriteria)expression, rank);
                }
            }
        }



        /// <summary>
        /// Validates the ON criteria of a join. Only '=' comparisons of the special join columns combined with AND are allowed.
        /// </summary>
        /// <param name="expression">The join condition.</param>
        /// <returns>Whether the join condition is valid.</returns>
        private bool ValidateJoinCondition(SqlExpression expression)
        {
            if (pendingError != null)
            {
                return (false);
            }

            if (expression is SqlCondition)
            {
                SqlCondition condition = (SqlCondition)expression;
                if (condition.GetLogicOp() != SqlLogicalOperator.And)
                {
                    pendingError = DriverErrors.CreateFromRecord(new ErrorRecord(ErrorSource.SQL, ErrorCodes.SQL_QUERY_NOT_SUPPORTED, "ON criteria for joins must be combined with an AND."));
                    return (false);
                }
                return (ValidateJoinCondition(condition.GetLeft()) && ValidateJoinCondition(condition.GetRight()));
            }
            else if (expression is SqlConditionNot)
            {
                pendingError = DriverErrors.CreateFromRecord(new ErrorRecord(ErrorSource.SQL, ErrorCodes.SQL_QUERY_NOT_SUPPORTED, "ON criteria for joins may not be done on a NOT condition."));
                return (false);
            }
            else if (expression is SqlFormulaColumn)
            {
                pendingError = DriverErrors.CreateFromRecord(new ErrorRecord(ErrorSource.SQL, ErrorCodes.SQL_QUERY_NOT_SUPPORTED, "ON criteria for joins may not include a formula."));
                return (false);
            }
            else if (expression is SqlCriteria)
            {
                SqlCriteria criteria = (SqlCriteria)expression;
                if (criteria.GetOperator() != ComparisonType.EQUAL)
                {
                    pendingError = DriverErrors.CreateFromRecord(new ErrorRecord(ErrorSource.SQL, ErrorCodes.SQL_QUERY_NOT_SUPPORTED, "ON criteria for joins must be done with an '='."));
                    return (false);
                }

                if (!(criteria.GetLeft() is SqlGeneralColumn && criteria.GetRight() is SqlGeneralColumn))
                {
                    pendingError = DriverErrors.CreateFromRecord(new ErrorRecord(ErrorSource.SQL, ErrorCodes.SQL_QUERY_NOT_SUPPORTED, "ON criteria for joins must use the special join columns."));
                    return (false);
                }

                SqlGeneralColumn leftColumn = (SqlGeneralColumn)criteria.GetLeft();
                SqlGeneralColumn rightColumn = (SqlGeneralColumn)criteria.GetRight();
                try
                {
                    SqlTable leftTable = statement.GetResolvedTable(leftColumn.GetTableName());
                    SqlTable rightTable = statement.GetResolvedTable(rightColumn.GetTableName());
                    ColumnCollection leftColumns = ConnectionHelpers.CreateColumnSet(Connection, leftTable.GetCatalog(), leftTable.GetSchema(), leftTable.GetName());
                    ColumnCollection rightColumns = ConnectionHelpers.CreateColumnSet(Connection, rightTable.GetCatalog(), rightTable.GetSchema(), rightTable.GetName());
                    ColumnInfo leftInfo = leftColumns.ColumnByName(leftColumn.GetColumnName());
                    ColumnInfo rightInfo = rightColumns.ColumnByName(rightColumn.GetColumnName());
                    if (!"EVDEFEN_REFERENCE".Equals(leftInfo.GetExtraInfo("other:leveluniquename")))
                    {
                        pendingError = DriverErrors.CreateFromRecord(new ErrorRecord(ErrorSource.SQL, ErrorCodes.SQL_QUERY_NOT_SUPPORTED, "ON criteria for joins must use the special join columns."));
                        return (false);
                    }
                    if (!"EVDEFEN_REFERENCE".Equals(rightInfo.GetExtraInfo("other:leveluniquename")))
                    {
                        pendingError = DriverErrors.CreateFromRecord(new ErrorRecord(ErrorSource.SQL, ErrorCodes.SQL_QUERY_NOT_SUPPORTED, "ON criteria for joins must use the special join columns."));
                        return (false);
                    }
                }
                catch (CodedException ex)
                {
                    pendingError = ex;
                    return (false);
                }
            }

            return (true);
        }



        /// <summary>
        /// Offsets are always supported.
        /// </summary>
        /// <param name="expression">The offset expression.</param>
        /// <returns>Always true.</returns>
        protected internal override bool IsOffsetSupported(SqlExpression expression)
        {
            return (true);
        }


        /// <summary>
        /// SQL Query statement.
        /// </summary>
        private EvdeFen.Sql.SqlQueryStatement statement;

        /// <summary>
        /// Creates the query builder from the information parsed by the query processor.
        /// </summary>
        /// <param name="query">SqlQuery Statement to parse</param>
        /// <returns>The evaluation result.</returns>        
        protected internal override IQueryEvaluationResult EvaluateQuery(EvdeFen.Sql.SqlQueryStatement query)
        {
            statement = query;
            queryBuilder = new MdxQueryBuilder(statement, Connection, new ItemCollection<LevelMembers>());
            IQueryEvaluationResult ret = base.EvaluateQuery(query);
            return (ret);
        }


        /// <summary>
        /// Criteria are never rewritten.
        /// </summary>
        /// <param name="criteria">SqlCriteria to check.</param>
        /// <param name="table">Table the criteria comes from.</param>
        /// <param name="columnName">Column name the criteria belongs to.</param>
        /// <returns>Always null.</returns>
        protected internal override object TryRewriteCriteria(EvdeFen.Sql.SqlCriteria criteria, EvdeFen.Sql.SqlTable table, string columnName)
        {
            object r = null;
            
            return (r);
        }


        // *** Variables pertaining to the tables and columns in a query           ***
        /// <summary>
        /// Executes evaluation of the queries.
        /// </summary>
        private MdxQueryBuilder queryBuilder = null;
        /// <summary>
        /// Whether the conditions were already evaluated.
        /// </summary>
        private bool conditionsEvaluated = false;
        // **********************************************
        // *** End Variables pertaining to the tables ***




        // *** Validation variables                                               ***
        /// <summary>
        /// Whether the conditions are supported.
        /// </summary>
        private bool conditionsSupported = true;

        // *** This is used when attempting to execute an unsupported type of join ***
        /// <summary>
        /// For handling exceptions.
        /// </summary>
        private CodedException pendingError = null;              
        // ***************************
        // *** End Holder Variables ***
    }
} // End Namespace
