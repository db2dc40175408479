using System.Collections;
using System.Collections.Generic;

namespace SqlNormalization
{
    /// <summary>
    /// Enumerates an ItemCollection from its first item to its last.
    /// </summary>
    public class ItemEnumerator<T> : IEnumerator<T>
    {
        private readonly ItemCollection<T> items;
        private int index = -1;

        public ItemEnumerator(ItemCollection<T> items)
        {
            this.items = items;
        }

        public T Current
        {
            get { return items[index]; }
        }

        object IEnumerator.Current
        {
            get { return Current; }
        }

        public bool MoveNext()
        {
            if (index + 1 >= items.Count) return false;
            index++;
            return true;
        }

        public void Reset()
        {
            index = -1;
        }

        public void Dispose() { }
    }
}
