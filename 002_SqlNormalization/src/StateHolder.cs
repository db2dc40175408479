/*
 * Keeps a counter starting at zero and three list fields in public mutable fields, each list
 * allocated afresh for every instance.
 */
using System.Data.Common;
using System.Security;

namespace SqlNormalization
{
    internal sealed class StateHolder : StateBase
    {
        #region Fields
        public int Count;
        public AttributeList Config = new AttributeList();
        public ItemList FirstItems = new ItemList();
        public ItemList SecondItems = new ItemList();
        #endregion

        public StateHolder()
        {
            this.Count = 0;
        }
    }
}
