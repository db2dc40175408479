using System;

using EvdeFen.Sql;

namespace SqlNormalization.PowerBIXMLA
{
    /// <summary>
    /// Merges redundant range bounds on the same column inside a WHERE clause built only from AND
    /// or only from OR. Lower bounds (&gt; and &gt;=) and upper bounds (&lt; and &lt;=) are merged
    /// in two separate passes.
    /// </summary>
    internal class RangeBoundMerger : lcH
    {
        private readonly SqlStatement sourceStatement;
        
        /// <summary>
        /// When true, comparisons use the column's declared data type from metadata. Otherwise both
        /// literals are inspected, and the sentinel -99 asks RangeComparer to detect their type.
        /// </summary>
        private readonly bool useColumnTypes;

        public RangeBoundMerger(lcH parent, lDT<Exception> errors, SqlStatement statement) : this(parent, errors, statement, false)
        {
        }

        public RangeBoundMerger(lcH parent, lDT<Exception> errors, SqlStatement statement, bool useTypes) : base(parent, errors)
        {
            sourceStatement = statement;
            useColumnTypes = useTypes;
        }
        
        /// <summary>
        /// Unions are handled per branch. For a single SELECT, nested parts are visited first, and
        /// then the top-level criteria are merged.
        /// </summary>
        public override void dz(SqlStatement query, IDataMetadata metadata)
        {
            if (!(query is SqlQueryStatement))
            {
                return;
            }
            if (query is SqlSelectUnionStatement)
            {
                dz(((SqlSelectUnionStatement) query).GetLeft(), metadata);
                dz(((SqlSelectUnionStatement) query).GetRight(), metadata);
            }
            else
            {
                SqlSelectStatement select = (SqlSelectStatement) query;
                lJE visitor = new lJE(this, I, metadata);
                select.Accept(visitor);
                SqlConditionNode criteria = select.GetCriteria();
                // A lone SqlCriteria has nothing to merge with, so it is left as it is.
                if (criteria == null || criteria is SqlCriteria)
                {
                    return;
                }
                // Mixed AND/OR trees are skipped, because dropping a bound is only valid when
                // every condition is combined by the same operator.
                SqlLogicalOperator logicOperator = SqlLogicalOperator.Unknown;
                if (UsesOnlyOperator(criteria, SqlLogicalOperator.And))
                {
                    logicOperator = SqlLogicalOperator.And;
                }
                else if (UsesOnlyOperator(criteria, SqlLogicalOperator.Or))
                {
                    logicOperator = SqlLogicalOperator.Or;
                }
                if (logicOperator != SqlLogicalOperator.Unknown)
                {
                    lDT<CriterionEntry> entries = new lDT<CriterionEntry>();
                    lDT<ComparisonType> operators = new lDT<ComparisonType>();
                    operators.Add(ComparisonType.BIGGER);
                    operators.Add(ComparisonType.BIGGER_EQUAL);
                    bool changed = false;
                    // Lower bounds are merged first. The rebuilt criteria then become the input
                    // for the upper-bound pass, so both passes apply to one tree.
                    if (MergeCriteria(criteria, operators, new LowerBoundComparer(), entries, logicOperator, metadata))
                    {
                        criteria = JoinCriteria(entries, logicOperator);
                        changed = true;
                    }
                    // The same entry and operator lists are reused for the second pass, so they
                    // must be cleared first. Otherwise lower-bound entries would be joined twice.
                    entries.Clear();
                    operators.Clear();
                    operators.Add(ComparisonType.SMALLER);
                    operators.Add(ComparisonType.SMALLER_EQUAL);
                    if (MergeCriteria(criteria, operators, new UpperBoundComparer(), entries, logicOperator, metadata))
                    {
                        criteria = JoinCriteria(entries, logicOperator);
                        changed = true;
                    }
                    // The tree is only replaced when a merge happened, so an unchanged query keeps
                    // its original node structure.
                    if (changed)
                    {
                        select.SetCriteria(criteria);
                    }
                }
            }
        }
        
        /// <summary>
        /// Returns true only when every SqlCondition in the subtree uses the given operator. Leaf
        /// criteria do not affect the result; any other kind of operand makes it false.
        /// </summary>
        private bool UsesOnlyOperator(SqlConditionNode node, SqlLogicalOperator logicOperator)
        {
            if (node is SqlCondition)
            {
                SqlCondition condition = (SqlCondition) node;
                if (logicOperator != condition.GetLogicOp())
                {
                    return false;
                }
                SqlExpression left = condition.GetLeft();
                if (!(left is SqlConditionNode))
                {
                    return false;
                }
                else
                {
                    if (!UsesOnlyOperator((SqlConditionNode) left, logicOperator))
                    {
                        return false;
                    }
                }
                SqlExpression right = condition.GetRight();
                if (!(right is SqlConditionNode))
                {
                    return false;
                }
                else
                {
                    if (!UsesOnlyOperator((SqlConditionNode) right, logicOperator))
                    {
                        return false;
                    }
                }
            }
            else if (!(node is SqlCriteria))
            {
                return false;
            }
            return true;
        }
        
        /// <summary>
        /// Walks the condition tree in order and appends each leaf to entries, so JoinCriteria can
        /// rebuild the tree from that list. A leaf of the form "column op literal", where op is in
        /// operators, is compared against the latest earlier mergeable entry on the same column.
        /// Either that entry is removed and the new leaf is added, or the new leaf is dropped.
        /// Returns true if any merge happened.
        /// </summary>
        private bool MergeCriteria(SqlExpression expression, lDT<ComparisonType> operators, RangeComparer comparer, lDT<CriterionEntry> entries, SqlLogicalOperator logicOperator, IDataMetadata metadata)
        {
            if (expression is SqlCriteria)
            {
                SqlCriteria criteria = (SqlCriteria) expression;
                ComparisonType comparison = criteria.GetOperator();
                string columnName = null;
                bool add = true;
                bool merged = false;
                CriterionEntry entry = null;
                if (ContainsOperator(comparison, operators))
                {
                    if (criteria.GetLeft() is SqlGeneralColumn)
                    {
                        SqlGeneralColumn column = (SqlGeneralColumn) criteria.GetLeft();
                        columnName = column.GetFullName();
                        SqlExpression value = criteria.GetRight();
                        if (value is SqlValueExpression && value.IsEvaluatable())
                        {
                            // Only leaves with a plain column on the left and an evaluable literal
                            // on the right are marked mergeable. Every other leaf is kept as it is
                            // and is never a merge target.
                            entry = new CriterionEntry(criteria, columnName, true);
                            // The scan runs backwards and stops at the first match. After any
                            // merge, at most one same-column bound of this kind remains in
                            // entries, so one comparison is enough.
                            for (int index = entries.rM() - 1; index >= 0; index--)
                            {
                                CriterionEntry existing = entries.eV(index);
                                if (existing.IsMergeable() && mc.rI(columnName, existing.GetColumnName()) && ContainsOperator(existing.GetCriteria().GetOperator(), operators))
                                {
                                    try
                                    {
                                        if (comparer.Replaces(criteria, existing.GetCriteria(), useColumnTypes ? GetColumnDataType(columnName, metadata) : -99, logicOperator))
                                        {
                                            // The candidate is the stricter bound (for AND) or the
                                            // looser bound (for OR), so the existing entry is
                                            // removed and the candidate is appended below.
                                            entries.I(index);
                                        }
                                        else
                                        {
                                            // The existing bound wins, so the candidate is
                                            // discarded and does not appear in the rebuilt tree.
                                            add = false;
                                        }
                                        merged = true;
                                    }
                                    catch (Exception)
                                    {
                                        continue;
                                    }
                                    break;
                                }
                            }
                        }
                    }
                }
                if (add)
                {
                    entries.Add((entry != null) ? entry : new CriterionEntry(criteria, columnName, false));
                }
                return merged;
            }
            else if (expression is SqlCondition)
            {
                SqlCondition condition = (SqlCondition) expression;
                bool leftMerged = MergeCriteria(condition.GetLeft(), operators, comparer, entries, logicOperator, metadata);
                bool rightMerged = MergeCriteria(condition.GetRight(), operators, comparer, entries, logicOperator, metadata);
                return leftMerged || rightMerged;
            }
            return false;
        }
        
        /// <summary>
        /// Looks up the column's data type in the source statement's table. Throws if the name is
        /// not found, and MergeCriteria's catch then treats the pair as not mergeable.
        /// </summary>
        private int GetColumnDataType(string columnName, IDataMetadata metadata)
        {
            SqlTable table = sourceStatement.GetTable();
            ColumnInfo[] columns = metadata.GetColumnMetadata(table.GetCatalog(), table.GetSchema(), table.GetName());
            for (int index = 0; index < columns.Length; index++)
            {
                ColumnInfo column = columns[index];
                if (mc.rI(columnName, column.GetColumnName()))
                {
                    int dataType = column.GetDataType();
                    return dataType;
                }
            }
            throw loJ.a("The column meta is not found!");
        }
        
        private bool ContainsOperator(ComparisonType comparison, lDT<ComparisonType> operators)
        {
            for (int index = 0; index < operators.rM(); index++)
            {
                if (comparison == operators.eV(index))
                {
                    return true;
                }
            }
            return false;
        }
        
        /// <summary>
        /// Rebuilds one condition from the surviving entries in list order, joined with the single
        /// operator found earlier.
        /// </summary>
        private SqlConditionNode JoinCriteria(lDT<CriterionEntry> entries, SqlLogicalOperator logicOperator)
        {
            lDT<SqlConditionNode> conditions = new lDT<SqlConditionNode>();
            for (int index = 0; index < entries.rM(); index++)
            {
                conditions.Add(entries.eV(index).GetCriteria());
            }
            return SqlUtilities.JoinConditions(conditions, logicOperator);
        }

        /// <summary>
        /// Records one leaf criterion along with its column name. The column name is null when the
        /// left side is not a plain column.
        /// </summary>
        internal sealed class CriterionEntry
        {
            private readonly SqlCriteria criteria;
            
            private string columnName;
            
            private readonly bool mergeable;
            
            public CriterionEntry(SqlCriteria criteria, string columnName, bool mergeable)
            {
                this.criteria = criteria;
                this.columnName = columnName;
                this.mergeable = mergeable;
            }

            public SqlCriteria GetCriteria()
            {
                return criteria;
            }

            public string GetColumnName()
            {
                return columnName;
            }

            public bool IsMergeable()
            {
                return mergeable;
            }
        }
        
        /// <summary>
        /// Decides, for two bounds of the same direction on one column, whether the candidate
        /// should replace the existing bound. The dataType value -99 means "detect the type from
        /// the literals".
        /// </summary>
        internal abstract class RangeComparer
        {
            public abstract bool Replaces(SqlCriteria candidate, SqlCriteria existing, int dataType, SqlLogicalOperator logicOperator);

            /// <summary>
            /// Falls back on the literals themselves: two numbers give 7 (decimal), two datetimes
            /// give 6 (date). If the strings parse as numbers, the result is 7; if they parse as
            /// dates, it is 6. Otherwise it throws.
            /// </summary>
            private int DetectDataType(SqlValue left, SqlValue right)
            {
                SqlValueType leftType = left.GetValueType();
                SqlValueType rightType = right.GetValueType();
                if (leftType == SqlValueType.NUMBER && rightType == SqlValueType.NUMBER)
                {
                    return 7;
                }
                if (leftType == SqlValueType.DATETIME && rightType == SqlValueType.DATETIME)
                {
                    return 6;
                }
                string leftText = left.GetValueAsString(null);
                string rightText = right.GetValueAsString(null);
                if (mc.WP(leftText, true) && mc.WP(rightText, true))
                {
                    return 7;
                }
                try
                {
                    wE.q(leftText);
                    wE.q(rightText);
                    return 6;
                }
                catch (Exception)
                {
                }
                throw loJ.a("The value can't be compared!");
            }
            
            /// <summary>
            /// Returns the sign of left compared with right, using the given type code. Throws for
            /// non-literals, for non-evaluable values, for NULL, and for type codes that are not
            /// handled.
            /// </summary>
            protected int Compare(SqlExpression left, SqlExpression right, int dataType)
            {
                if (!(left is SqlValueExpression && right is SqlValueExpression))
                {
                    throw loJ.a("Not a SqlValueExpresion!");
                }
                SqlValueExpression leftExpression = (SqlValueExpression) left;
                SqlValueExpression rightExpression = (SqlValueExpression) right;
                if (!leftExpression.IsEvaluatable() || !rightExpression.IsEvaluatable())
                {
                    throw loJ.a("The value can't be evaluated!");
                }
                SqlValue leftValue = leftExpression.Evaluate();
                SqlValue rightValue = rightExpression.Evaluate();
                if (leftValue.GetValueType() == SqlValueType.NULL || rightValue.GetValueType() == SqlValueType.NULL)
                {
                    throw loJ.a("NULL value can't be evaluated!");
                }
                // The type is only detected when no column type was supplied.
                if (dataType == -99)
                {
                    dataType = DetectDataType(leftValue, rightValue);
                }
                int result;
                switch (dataType)
                {
                    case 10:
                    case 11:
                    {
                        System.IComparable leftComparable = leftValue.GetValueAsInt(0);
                        System.IComparable rightComparable = rightValue.GetValueAsInt(0);
                        result = leftComparable.CompareTo(rightComparable);
                        break;
                    }
                    case 8:
                    {
                        System.IComparable leftComparable = leftValue.GetValueAsDouble(0);
                        System.IComparable rightComparable = rightValue.GetValueAsDouble(0);
                        result = leftComparable.CompareTo(rightComparable);
                        break;
                    }
                    case 15:
                    {
                        System.IComparable leftComparable = leftValue.GetValueAsFloat(0f);
                        System.IComparable rightComparable = rightValue.GetValueAsFloat(0f);
                        result = leftComparable.CompareTo(rightComparable);
                        break;
                    }
                    case 7:
                    {
                        System.IComparable leftComparable = mc.rX(leftValue.GetValueAsString(null), new decimal(0));
                        System.IComparable rightComparable = mc.rX(rightValue.GetValueAsString(null), new decimal(0));
                        result = leftComparable.CompareTo(rightComparable);
                        break;
                    }
                    case 5:
                    case 6:
                    case 17:
                    {
                        wE leftDate = leftValue.GetValueAsDate(null);
                        wE rightDate = rightValue.GetValueAsDate(null);
                        result = leftDate.qt(rightDate);
                        break;
                    }
                    default:
                        throw loJ.a("Not Supported!");
                }
                return result;
            }
        }

        internal sealed class LowerBoundComparer : RangeComparer
        {
            /// <summary>
            /// For AND, the larger lower bound is stricter. For example, x &gt; 5 AND x &gt; 3
            /// keeps x &gt; 5. With equal values, &gt; is stricter than &gt;=. For OR, the smaller
            /// or more inclusive bound wins.
            /// </summary>
            public override bool Replaces(SqlCriteria candidate, SqlCriteria existing, int dataType, SqlLogicalOperator logicOperator)
            {
                int comparison = Compare(candidate.GetRight(), existing.GetRight(), dataType);
                if (logicOperator == SqlLogicalOperator.And)
                {
                    if (comparison > 0)
                    {
                        return true;
                    }
                    if (comparison == 0)
                    {
                        ComparisonType candidateOperator = candidate.GetOperator();
                        ComparisonType existingOperator = existing.GetOperator();
                        // With equal values, x > 5 AND x >= 5 reduces to x > 5.
                        if (candidateOperator == ComparisonType.BIGGER && existingOperator == ComparisonType.BIGGER_EQUAL)
                        {
                            return true;
                        }
                        if (candidateOperator == ComparisonType.BIGGER_EQUAL && existingOperator == ComparisonType.BIGGER)
                        {
                            return false;
                        }
                        return false;
                    }
                    return false;
                }
                if (logicOperator == SqlLogicalOperator.Or)
                {
                    if (comparison > 0)
                    {
                        return false;
                    }
                    if (comparison == 0)
                    {
                        ComparisonType candidateOperator = candidate.GetOperator();
                        ComparisonType existingOperator = existing.GetOperator();
                        if (candidateOperator == ComparisonType.BIGGER && existingOperator == ComparisonType.BIGGER_EQUAL)
                        {
                            return false;
                        }
                        if (candidateOperator == ComparisonType.BIGGER_EQUAL && existingOperator == ComparisonType.BIGGER)
                        {
                            return true;
                        }
                        return false;
                    }
                    return true;
                }
                throw loJ.a("Not Supported!");
            }
        }
        
        internal sealed class UpperBoundComparer : RangeComparer
        {
            /// <summary>
            /// This is the mirror of LowerBoundComparer. For AND the smaller upper bound wins: x
            /// &lt; 3 AND x &lt; 5 keeps x &lt; 3. For OR the larger or more inclusive bound wins.
            /// </summary>
            public override bool Replaces(SqlCriteria candidate, SqlCriteria existing, int dataType, SqlLogicalOperator logicOperator)
            {
                int comparison = Compare(candidate.GetRight(), existing.GetRight(), dataType);
                if (logicOperator == SqlLogicalOperator.And)
                {
                    if (comparison > 0)
                    {
                        return false;
                    }
                    if (comparison == 0)
                    {
                        ComparisonType candidateOperator = candidate.GetOperator();
                        ComparisonType existingOperator = existing.GetOperator();
                        // With equal values, x < 5 AND x <= 5 reduces to x < 5.
                        if (candidateOperator == ComparisonType.SMALLER && existingOperator == ComparisonType.SMALLER_EQUAL)
                        {
                            return true;
                        }
                        if (candidateOperator == ComparisonType.SMALLER_EQUAL && existingOperator == ComparisonType.SMALLER)
                        {
                            return false;
                        }
                        return false;
                    }
                    return true;
                }
                if (logicOperator == SqlLogicalOperator.Or)
                {
                    if (comparison > 0)
                    {
                        return true;
                    }
                    if (comparison == 0)
                    {
                        ComparisonType candidateOperator = candidate.GetOperator();
                        ComparisonType existingOperator = existing.GetOperator();
                        if (candidateOperator == ComparisonType.SMALLER && existingOperator == ComparisonType.SMALLER_EQUAL)
                        {
                            return false;
                        }
                        if (candidateOperator == ComparisonType.SMALLER_EQUAL && existingOperator == ComparisonType.SMALLER)
                        {
                            return true;
                        }
                        return false;
                    }
                    return false;
                }
                throw loJ.a("Not Supported!");
            }
        }
    }
}
