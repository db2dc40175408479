/*
 * Visitor base that holds an inner visitor target and hands each non-null evaluator node to the
 * subclass's Accept. Null nodes are skipped, and exceptions from Accept propagate unchanged.
 */
using System;
using EvdeFen.Sql;

namespace SqlNormalization
{
    internal abstract class DelegatingVisitor<WC> : IVisitorTarget<WC>
    {
        private IVisitorTarget<WC> m_awc;

        public DelegatingVisitor(IVisitorTarget<WC> awc)
        {
            m_awc = awc;
        }

        public void VisitNode<Q>(IEvaluator<Q, WC> awf)
        {
            try
            {
                if (awf == null) return;
                Accept(awf);
            }
            catch (Exception)
            {
                throw;
            }
        }
        protected abstract void Accept<N>(IEvaluator<N, WC> awf);

        /// <summary>
        /// Returns the target given to the constructor, unchecked and possibly null.
        /// </summary>
        public IVisitorTarget<WC> GetInner()
        {
            return m_awc;
        }
    }
}
