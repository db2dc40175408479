/*
 * Sorted map from key vectors to row chains that accepts null keys by substituting a shared
 * placeholder key. Inserting keeps the first row stored for a key. Lookups return null for absent
 * keys. Removal takes either a list of keys or null, which clears the whole map.
 */
namespace SqlNormalization {
    using EvdeFen.Sql;

    internal class NullKeyMap : SortedSearchMap<IExpressionVector, IExpressionChain>, IScopeTable {
        public NullKeyMap(IQueryContext rs) : base(rs) {
        }

        public void AddIfAbsent(IExpressionVector key, IExpressionChain row) {
            if (key == null) {
                // Null keys map to the static placeholder, so all null inserts and lookups hit the
                // same entry.
                key = NullKey;
            }

            // An existing entry is never replaced, so a second row for the same key is dropped.
            if (!ContainsKey(key)) {
                Add(key, row);
            }
        }

        public IExpressionChain FindValue(IExpressionVector key) {
            IExpressionChain result;
            if (key == null) {
                key = NullKey;
            }

            result = !ContainsKey(key) ? null : NN(key);
            return result;
        }

        public void RemoveKeys(ItemCollection<IExpressionVector> uiKeys) {
            // A null list clears every entry instead of removing nothing.
            if (null == uiKeys) {
                Clear();
            } else {
                using (ItemEnumerator<IExpressionVector> keys = uiKeys.GetItemEnumerator()) {
                    while (keys.MoveNext()) {
                        IExpressionVector key = keys.Current;
                        Remove(key);
                    }
                }
            }
        }

        public bool IsEmpty() {
            return Count == 0;
        }

        /// <summary>
        /// Static, so every map instance uses the same placeholder for null keys.
        /// </summary>
        private static IKeyGroup NullKey = new PseudoNullKey();

        private sealed class PseudoNullKey : IKeyGroup {
            public PseudoNullKey() : base("pseudonull", null) {
            }

            /// <summary>
            /// Every placeholder instance hashes to 0.
            /// </summary>
            public override int GetHashCode() {
                return 0;
            }
        }
    }
}
