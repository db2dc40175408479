/*
 * Ordered map whose keys are compared through their own gs method with the query context, exposing
 * its keys and values as collections.
 */
namespace SqlNormalization {
    using System;
    using System.Collections.Generic;
    using EvdeFen.Sql;

    internal class SortedSearchMap<TKey, TValue> : OrderedStoreBase<TKey, TValue>, IBidirectionalMap<TKey, TValue> where TKey : IExpressionSeq {
        public SortedSearchMap(IQueryContext rs) : base(new KeyComparer(rs)) {
        }

        public ICollection<TKey> GetKeyCollection() {
            return Keys;
        }

        public ICollection<TValue> GetValueCollection() {
            return Values;
        }

        public sealed class KeyComparer : IComparer<TKey> {
            private IQueryContext context;

            public KeyComparer(IQueryContext rs) {
                context = rs;
            }

            public int Compare(TKey x, TKey y) {
                // A null left key sorts before any non-null key, and two nulls are equal. A
                // non-null left key is always decided by its gs method, even against null.
                return x == null
                    ? y == null ? 0 : -Int32.MaxValue
                    : x.gs(y, context);
            }
        }
    }
}
