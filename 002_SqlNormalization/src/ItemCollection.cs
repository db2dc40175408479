/*
 * Wraps a List<T> so one object can be used as IList<T>, as non-generic IList and as ICloneable,
 * with helper methods such as ItemAt, SetAt, GetCount and AddAll that forward to the same inner
 * list. Every read and write goes to that one inner list, and the inner list can be swapped or
 * handed out by reference through SetList, ToList and the implicit conversions. Clone builds a new
 * collection whose items are cloned when they implement ICloneable and shared otherwise.
 */
using System;
using System.Collections;
using System.Collections.Generic;

namespace SqlNormalization {
	public class ItemCollection<T> : IList<T>, IList, ICloneable {
		/// <summary>
		/// The only storage; every member reads or writes this list, and SetList can replace it
		/// with a caller's list.
		/// </summary>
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
		/// A null list converts to a null collection. Otherwise the new collection adopts the
		/// source list by reference, so later changes through either object are seen by both.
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
		/// Returns the inner list itself, not a copy. A null source fails with a
		/// NullReferenceException on the ToList call.
		/// </summary>
		public static implicit operator List<T>(ItemCollection<T> source) {
			List<T> list = source.ToList();
			return list;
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
		
		/// <summary>
		/// Appends in the enumeration order of items, after any existing items.
		/// </summary>
		public void AddAll(ICollection<T> items) {
			inner.AddRange(items);
		}
		
		public T ItemAt(int index) {
			T ret = this[index];
			return ret;
		}
		
		public void SetAt(int index, T value) {
			this[index] = value;
		}
		
		/// <summary>
		/// Both enumerator interfaces return the same ItemEnumerator, which is built over this
		/// collection.
		/// </summary>
		System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() {
			System.Collections.IEnumerator ret = GetItemEnumerator();
			return ret;
		}
		
		System.Collections.Generic.IEnumerator<T> System.Collections.Generic.IEnumerable<T>.GetEnumerator() {
			System.Collections.Generic.IEnumerator<T> ret = GetItemEnumerator();
			return ret;
		}
		
		public ItemEnumerator<T> GetItemEnumerator() {
			ItemEnumerator<T> ret = new ItemEnumerator<T>(this);
			return ret;
		}
		
		/// <summary>
		/// Takes ownership by reference and does not copy. The previous inner list is dropped.
		/// </summary>
		public void SetList(List<T> list) {
			inner = list;
		}
		
		/// <summary>
		/// Hands out the live inner list, so callers that modify it change this collection.
		/// </summary>
		public List<T> ToList() {
			List<T> list = inner;
			return list;
		}
		
		public T this[int index] {
			get {
				T ret = this.inner[index];
				return ret;
			}
			set {
				this.inner[index] = value;
			}
		}
		
		public int GetCount() {
			int ret = this.inner.Count;
			return ret;
		}
		
		public Boolean IsEmpty() {
			Boolean ret = GetCount() == 0;
			return ret;
		}
		
		public T[] ToArray() {
			T[] ret = this.ToArrayOf(typeof(T));
			return ret;
		}
		
		/// <summary>
		/// Copies the items into a new array of Count length in index order. An empty collection
		/// gives an empty array.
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
			Boolean ret = inner.Contains(value);
			return ret;
		}
		
		public virtual void Clear() {
			inner.Clear();
		}
		
		public int IndexOf(T value) {
			int ret = inner.IndexOf(value);
			return ret;
		}
		
		/// <summary>
		/// The non-generic members cast the inner list to IList or ICollection and forward to it,
		/// so List&lt;T&gt;'s own type checks apply to object arguments.
		/// </summary>
		int IList.IndexOf(object value) {
			int ret = ((IList) inner).IndexOf(value);
			return ret;
		}
		
		bool IList.Contains(Object value) {
			Boolean ret = ((IList) inner).Contains(value);
			return ret;
		}
		
		public int Count {
			get {
				int ret = GetCount();
				return ret;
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
				Boolean ret = ((IList) this.inner).IsReadOnly;
				return ret;
			}
		}
		
		bool IList.IsFixedSize {
			get {
				Boolean ret = ((IList) this.inner).IsFixedSize;
				return ret;
			}
		}
		
		Object IList.this[int index] {
			get {
				Object ret = ((IList) this.inner)[index];
				return ret;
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
			int ret = ((IList) this.inner).Add(value);
			return ret;
		}
		
		bool ICollection.IsSynchronized {
			get {
				Boolean ret = ((ICollection) this.inner).IsSynchronized;
				return ret;
			}
		}
		
		object ICollection.SyncRoot {
			get {
				Object ret = ((ICollection) this.inner).SyncRoot;
				return ret;
			}
		}
		
		bool ICollection<T>.IsReadOnly {
			get {
				Boolean ret = ((ICollection<T>) this.inner).IsReadOnly;
				return ret;
			}
		}
		
		public void Insert(int index, T value) {
			inner.Insert(index, value);
		}
		
		public bool Remove(T value) {
			Boolean ret = inner.Remove(value);
			return ret;
		}
		#endregion		
		
		/// <summary>
		/// Same effect as RemoveAt.
		/// </summary>
		public void RemoveAtPosition(int index) {
			inner.RemoveAt(index);
		}
		
		public void SortWith(Comparison<T> comparison) {
			inner.Sort(comparison);
		}
		
		public void SortByComparer(IComparer<T> comparer) {
			inner.Sort(comparer);
		}
		
		/// <summary>
		/// The copy gets its own inner list sized to the current count. Items that implement
		/// ICloneable are replaced by their Clone result; all other items, including null ones, are
		/// copied as the same reference.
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
