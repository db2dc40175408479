/*
 * Generic map contract with add, lookup by key, both key and value collections, and clearing.
 * IScopeTable builds on it.
 */
using System.Collections.Generic;
namespace SqlNormalization
{
    internal interface IBidirectionalMap<TKey, TValue>
    {
        void Add(TKey key, TValue value);

        TValue Get(TKey key);

        ICollection<TValue> GetValueCollection();

        ICollection<TKey> GetKeyCollection();

        void Clear();
    }
}
