using System.Collections.Generic;

namespace SqlNormalization
{
    /// <summary>
    /// A map that keeps its keys in the order they were first added.
    /// </summary>
    public class KeyedMap<K, V> : Dictionary<K, V>
    {
        private readonly List<K> order = new List<K>();

        public new void Add(K key, V value)
        {
            base.Add(key, value);
            order.Add(key);
        }

        /// <summary>
        /// The value under the key, or the default (null) when there is none.
        /// </summary>
        public V v(K key)
        {
            V value;
            return TryGetValue(key, out value) ? value : default(V);
        }

        public void v(K key, V value)
        {
            if (!ContainsKey(key)) order.Add(key);
            base[key] = value;
        }

        public ICollection<K> P()
        {
            return order.AsReadOnly();
        }

        public IEnumerable<object> x()
        {
            foreach (K key in order) yield return key;
        }

        public object this[object key]
        {
            get { return base[(K)key]; }
        }
    }
}
