/*
 * Stores distinct value nodes ordered by KeyComparer, and is itself a value node, so a whole set
 * can be passed where a single value is expected. For data type 16, TryAdd and ContainsKeyValue
 * convert non-null values to their string form through the query context cache before lookup.
 * CompositeKeySet skips that conversion and matches keys as given.
 */
using System.Collections.Generic;

namespace SqlNormalization
{
    internal class KeySet : OrderedStoreBase<IValueNode, object>, IValueNode
    {
        private int dataType;
        private IQueryContext queryContext;
        public KeySet(int dataTypeId, IQueryContext dbMgr) : base(new KeyComparer(dbMgr))
        {
            this.dataType = dataTypeId;
            queryContext  = dbMgr;
        }

        public virtual bool ContainsKeyValue(IValueNode nos)
        {
            if (this.dataType == 16 && !nos.IsNull())
            {
                nos = new DataValueWrapper(queryContext.GetCache(false).ConvertToString(nos.GetValue()));
            }
            return ContainsKey(nos);
        }

        public bool TryAdd(IValueNode nos)
        {
            if (this.dataType == 16 && !nos.IsNull())
            {
                nos = new DataValueWrapper(queryContext.GetCache(false).ConvertToString(nos.GetValue()));
            }
            // A duplicate returns false and leaves the set unchanged. Each new key stores the one
            // static object b as its value.
            if (ContainsKeyValue(nos))
            {
                return false;
            }
            oX(nos, b);
            return true;
        }

        #region methods implemented for interface IValueNode

        public object GetValue()
        {
            return null;
        }

        public void SetOwner(object o) { }

        public void SetTag(object o) { }

        public int GetSortOrder()
        {
            return ConfigRoot.Hf.J.Xh();
        }

        public bool IsNull()
        {
            // The set counts as null when f() returns 0.
            return f() == 0;
        }

        public int CompareWith(IValueNode o, IQueryContext dbm)
        {
            return 0;
        }

        public int GetSentinel()
        {
            return -99;
        }

        #endregion
        
        private static object b = new object();

        #region innerclasses

        public sealed class KeyComparer : IComparer<IValueNode>
        {
            private IQueryContext context;

            public KeyComparer(IQueryContext ab)
            {
                context = ab;
            }

            public int Compare(IValueNode o1, IValueNode o2)
            {
                // Nulls sort before every value. Null against null gives 0, null against a value
                // gives -2147483647, and a value against null gives 2147483647. Only two non-null
                // nodes reach CompareWith.
                return o1.IsNull() ? (o2.IsNull() ? 0 : -2147483647) : (o2.IsNull() ? 2147483647 : o1.CompareWith(o2, context));
            }
        }
        #endregion
    }

    internal sealed class CompositeKeySet : KeySet
    {

        /// <summary>
        /// With -99 as the type, the type-16 conversion in TryAdd never applies.
        /// </summary>
        public CompositeKeySet(IQueryContext dbm) : base(-99, dbm) { }

        public override bool ContainsKeyValue(IValueNode nos)
        {
            return ContainsKey(nos);
        }
    }

}
