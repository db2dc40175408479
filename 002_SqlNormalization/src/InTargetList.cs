/*
 * Holds the target items of an IN clause and converts them into SQL expressions, rejecting any
 * item that is not a join condition. SetKey keeps a key only while IsConstant() holds, and
 * CreateMultiRow switches to a list builder once oX() exceeds one.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
    internal sealed class InTargetList : ClauseBuilder
    {
        private IValueNode lastKey;
        public InTargetList(IExpressionBase innerCond) : base("IN(targets)", innerCond, true)
        {
        }

        public SqlExpression[] ToExpressions(IStatementLogger stmt)
        {
            // The array is sized by oX() before reading. It is filled in the order the enumerator
            // from e() yields items, and i always points at the next free slot.
            SqlExpression[] all        = new SqlExpression[oX()];
            int i                      = 0;
            using (ItemEnumerator<IValueNode> items = e())
            {
                while (items.MoveNext())
                {
                    IValueNode obj = items.Current;
                    // An item that is not an IJoinCondition is logged at error level and then
                    // thrown as a syntax error, so no partly filled array is returned.
                    if (!(obj is IJoinCondition))
                    {
                        string text        = "Unsupported expression is used as an argument of the [IN (SELECT ] criteria.";
                        stmt.LogOperation(text, LogLevel.Error);
                        throw DriverErrors.CreateFromRecord(new ErrorRecord(ErrorCodes.SQL_SYNTAX_ERROR, text));
                    }
                    all[i++] = ((IJoinCondition)obj).Eb();
                }
            }
            return all;
        }

        public override bool IsTerminal()
        {
            return true;
        }

        public override bool IsRooted()
        {
            // This walks the Mk() chain to its topmost node. The result is true only when that
            // node is a different object and reports IsOptional, so a node with no Mk() is never
            // rooted.
            IExpressionBase dt       = this;
            while (dt.Mk() != null)
            {
                dt = dt.Mk();
            }
            return (object)dt != this && dt.IsOptional();
        }

        public override bool HasNestedItem()
        {
            foreach (IOperand pq in this.GetChildRows())
            {
                if (pq.Ma())
                {
                    return true;
                }
            }
            return false;
        }
        
        public override IExpressionSeq CreateMultiRow(bool b)
        {
            // More than one target gets a ListBuilder; one or none uses the base behaviour.
            return oX() > 1 ? (IExpressionSeq)new ListBuilder() : base.CreateMultiRow(b);
        }

        protected override void SetKey(IValueNode o)
        {
            // When IsConstant() is false, lastKey keeps its previous value, which starts as null.
            if (!IsConstant())
            {
                return;
            }
            lastKey = o;
        }

        protected override IValueNode GetLastKey()
        {
            return lastKey;
        }
    }
}
