/*
 * Wraps a List<T> so it can be used through the generic and non-generic list interfaces and a set
 * of named helper methods, all of which forward to one inner list. The inner list can be shared:
 * the implicit conversion from List<T> and SetList adopt the caller's list, and ToList hands the
 * same list back, so changes made through either side are seen by both. Clone copies the items
 * into a new collection.
 */
using System;
using System.Collections;
using System.Collections.Generic;

namespace SqlNormalization {
	public class ItemCollection<T> : IList<T>, IList, ICloneable {
		private List<T> inner;

		public ItemCollection() {
			inner = new List<T>();
		}
		
		public ItemCollection(int capacity) {
			inner = new List<T>(capacity);
		}
		
		public ItemCollection(IEnumerable<T> collection) {
			inner = new List<T>(collection);
		}
		
		/// <summary>
		/// Returns null for a null list; otherwise wraps that list itself through SetList without
		/// copying it, so later Adds through either object change the same items.
		/// </summary>
		public static implicit operator ItemCollection<T>(List<T> source) {
			ItemCollection<T> v;
			if (source == null) {
				v = null;
			}
			else {
				ItemCollection<T> b = new ItemCollection<T>();
				b.SetList(source);
				v = b;
			}
			return v;
		}
		
		/// <summary>
		/// Returns the wrapped list itself, not a copy.
		/// </summary>
		public static implicit operator List<T>(ItemCollection<T> source) {
			return source.ToList();
		}
		
		public void SetCapacity(int capacity) {
			inner.Capacity = capacity;
		}
		
		public virtual void Add(T item) {
			inner.Add(item);
		}
		
		public void InsertAt(int index, T item) {
			inner.Insert(index, item);
		}
		
		public void AddAll(ICollection<T> items) {
			inner.AddRange(items);
		}
		
		public T ItemAt(int index) {
			return this[index];
		}
		
		public void SetAt(int index, T value) {
			this[index] = value;
		}
		
		System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() {
			return GetItemEnumerator();
		}
		
		System.Collections.Generic.IEnumerator<T> System.Collections.Generic.IEnumerable<T>.GetEnumerator() {
			return GetItemEnumerator();
		}
		
		/// <summary>
		/// Both interface GetEnumerator methods route here, so foreach over the collection in
		/// either form uses ItemEnumerator.
		/// </summary>
		public ItemEnumerator<T> GetItemEnumerator() {
			return new ItemEnumerator<T>(this);
		}
		
		/// <summary>
		/// Replaces the backing list with the caller's instance: items held before are dropped from
		/// this collection, and the two now share storage.
		/// </summary>
		public void SetList(List<T> list) {
			inner = list;
		}
		
		public List<T> ToList() {
			return inner;
		}
		
		public T this[int index] {
			get {
				return this.inner[index];
			}
			set {
				this.inner[index] = value;
			}
		}
		
		public int GetCount() {
			return this.inner.Count;
		}
		
		public Boolean IsEmpty() {
			return GetCount() == 0;
		}
		
		public T[] ToArray() {
			return this.ToArrayOf(typeof(T));
		}
		
		/// <summary>
		/// Builds a new array of the current count and copies items by index in order; an empty
		/// collection gives a zero-length array.
		/// </summary>
		public T[] ToArrayOf(Type t) {
			T[] ret = new T[GetCount()];
			for (int i = 0; i < GetCount(); i++) {
				ret[i] = this.ItemAt(i);
			}
			return ret;
		}
		
		#region IList Members
		public Boolean Contains(T value) {
			return inner.Contains(value);
		}
		
		public virtual void Clear() {
			inner.Clear();
		}
		
		public int IndexOf(T value) {
			return inner.IndexOf(value);
		}
		
		/// <summary>
		/// The non-generic members cast the inner list to IList or ICollection, so type checks and
		/// wrong-type exceptions come from List&lt;T&gt;.
		/// </summary>
		int IList.IndexOf(object value) {
			return ((IList) inner).IndexOf(value);
		}
		
		bool IList.Contains(Object value) {
			return ((IList) inner).Contains(value);
		}
		
		public int Count {
			get {
				return GetCount();
			}
		}
		
		public void RemoveAt(int index) {
			inner.RemoveAt(index);
		}
		
		void ICollection.CopyTo(Array array, int index) {
			((ICollection) inner).CopyTo(array, index);
		}
		
		public void CopyTo(T[] array, int index) {
			inner.CopyTo(array, index);
		}
		
		bool IList.IsReadOnly {
			get {
				return ((IList) this.inner).IsReadOnly;
			}
		}
		
		bool IList.IsFixedSize {
			get {
				return ((IList) this.inner).IsFixedSize;
			}
		}
		
		Object IList.this[int index] {
			get {
				return ((IList) this.inner)[index];
			}
			set {
				((IList) this.inner)[index] = value;
			}
		}
		
		void IList.Remove(Object item) {
			((IList) this.inner).Remove(item);
		}
		
		void IList.Insert(int index, Object v) {
			((IList) this.inner).Insert(index, v);
		}
		
		int IList.Add(Object value) {
			return ((IList) this.inner).Add(value);
		}
		
		bool ICollection.IsSynchronized {
			get {
				return ((ICollection) this.inner).IsSynchronized;
			}
		}
		
		object ICollection.SyncRoot {
			get {
				return ((ICollection) this.inner).SyncRoot;
			}
		}
		
		bool ICollection<T>.IsReadOnly {
			get {
				return ((ICollection<T>) this.inner).IsReadOnly;
			}
		}
		
		public void Insert(int index, T value) {
			inner.Insert(index, value);
		}
		
		public bool Remove(T value) {
			return inner.Remove(value);
		}
		#endregion		
		
		public void RemoveAtPosition(int index) {
			inner.RemoveAt(index);
		}
		
		/// <summary>
		/// Sorts the backing list in place, so the new order is also visible through any
		/// List&lt;T&gt; obtained earlier from ToList.
		/// </summary>
		public void SortWith(Comparison<T> comparison) {
			inner.Sort(comparison);
		}
		
		public void SortByComparer(IComparer<T> comparer) {
			inner.Sort(comparer);
		}
		
		/// <summary>
		/// Sizes the copy to the current count, then adds each element in order: an element
		/// implementing ICloneable is replaced by its Clone result cast back to T, and any other
		/// element is copied by reference, so it stays shared with the original.
		/// </summary>
		public Object Clone() {
			ItemCollection<T> objs = new ItemCollection<T>(GetCount());
			for(int i = 0; i < GetCount(); i++) {
				T obj = ItemAt(i);
				if (obj is ICloneable) {
					objs.Add((T) ((ICloneable) obj).Clone());
				}
				else {
					objs.Add(obj);
				}
			}
			return objs;
		}
	}
}
