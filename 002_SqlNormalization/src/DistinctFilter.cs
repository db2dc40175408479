/*
 * Wraps an expression under the DISTINCT label and drops repeated row values as rows are produced.
 * Each row node is turned into an expression tree using the query context saved by Evaluate, and
 * its value becomes a key in a hash set. A repeated or null row is replaced by the shared empty
 * result. Boolean operands get no set and pass through untouched. When the bound source is the
 * literal star, rows are collected into a list instead of being filtered.
 */
using System;
using System.Collections.Generic;
using EvdeFen.Sql;

namespace SqlNormalization
{

	internal class DistinctFilter : DelegatingWrapper
	{
        private HashSet<object> m_hDistinctSet;
        private IQueryContext m_metadataProvider;
        private bool m_bCountStar;

		public DistinctFilter(SqlFormulaColumn sqlColumn, IExpressionBase fc) : base("DISTINCT", fc)
		{
            if (!(fc is IBoolOperand)) m_hDistinctSet = new HashSet<object>();
            SetItem(sqlColumn);
		}

        internal bool IsStarArgument()
        {
            return m_bCountStar;
        }

        public override void BindArguments(IOperand dest, IOperand src)
        {
            // Recomputed on every bind, case-insensitively, so a later non-star source clears the
            // flag.
            m_bCountStar = src != null && src is IJoinCondition && StringComparisons.EqualsIgnoreCase(((IJoinCondition)src).GetValue(), "*");
            base.BindArguments(dest, src);
        }

        public override void Evaluate(IQueryContext mdp)
        {
            base.Evaluate(mdp);
            m_metadataProvider = mdp;
        }

        public override void SetIndex(int type)
        {
            if (GetDAObject() != null)
            {
                GetDAObject().SetIndex(type);
            }
        }

        protected override IValueNode ComputeRows(IExpressionCollection o)
        {
            return m_bCountStar ? m_prepareArray(o) : base.ComputeRows(o);
        }

        protected override IValueNode WrapRowNode(IValueNode o)
        {
            if (m_hDistinctSet == null) return o;
            if (o == null || o.IsNull()) return dummyDao;
            IValueNode oTestObj = o;
            try
            {
                // If conversion throws, the original node remains the key.
                oTestObj = ConfigRoot.ToExpressionTree(o, o.GetSortOrder(), o.GetSentinel(), m_metadataProvider);
            }
            catch (Exception){}
            // Keys use the set's default equality, so two rows count as duplicates only when their
            // values are equal by Equals.
            if (m_hDistinctSet.Contains(oTestObj.GetValue())) return dummyDao;
            m_hDistinctSet.Add(oTestObj.GetValue());
            return o;
        }

        private IValueNode m_prepareArray(IExpressionCollection o)
        {
            // Uses the context stored by Evaluate; before Evaluate runs, this is null.
            RowList retObj = new RowList(m_metadataProvider);
            foreach (IValueNode oChild in o)
            {
                retObj.Add(oChild);
            }
            return retObj;
        }

        protected override IValueNode WrapKeyNode(IValueNode o)
        {
            return o;
        }

        private static IValueNode dummyDao = EmptyResult.Instance;

        private sealed class RowList : RowBuilder, IResultRows, IExpressionCollection, IList<IValueNode>
        {
            public RowList(IQueryContext context) : base(context)
            {
            }

            /// <summary>
            /// Returns the list instance itself as its key.
            /// </summary>
            public override object GetKey()
            {
                return this;
            }
        }
    }
}
