/*
 * Holds an ordered list of items that subclasses key by name, and offers sorting, filtering,
 * adding, removing and lookup by position or by name over it. Name lookups go through a map from
 * StringHelper.ToKey of each item's key to its position, built lazily. Every method that changes
 * the list or its order drops that map, so the next ContainsName or GetItemByKey rebuilds it from
 * the current list. Filtering and condition-based narrowing both run each item through
 * MatchesCondition, which tests either the item's key or an extra value chosen by a second name.
 */
using System;
using EvdeFen.Sql;

namespace SqlNormalization
{
	public abstract class ColumnCollectionBase<TItem>
	{
		/// <summary>
		/// The live list; GetItems hands out this same object, so a caller that changes it directly
		/// must call ResetKeyIndex afterwards or name lookups will use stale positions.
		/// </summary>
		protected internal ItemCollection<TItem> items;

		/// <summary>
		/// Null means stale; BuildKeyIndex fills it on demand, and its positions are valid only for
		/// the list order at the time it was built.
		/// </summary>
		private KeyedMap<string, int> keyIndex;

		/// <summary>
		/// Ordering used by Sort; the usual negative, zero or positive result is expected.
		/// </summary>
		public abstract int CompareItems(TItem a, TItem b);

		protected internal abstract string GetKey(TItem item);

		/// <summary>
		/// initialItems must not be null, since the loop reads it directly; items keep the array's
		/// order.
		/// </summary>
		protected internal ColumnCollectionBase(TItem[] initialItems)
		{
			items = new ItemCollection<TItem>();
			TItem[] array = initialItems;
			foreach (TItem item in array)
			{
				items.Add(item);
			}
		}

		public int GetCount()
		{
			return items.GetCount();
		}

		public void Sort()
		{
			items.SortWith(CompareItems);
			// Sorting moves items to new positions, so the cached key-to-position map must be
			// discarded.
			keyIndex = null;
		}

		/// <summary>
		/// An item survives only if it passes every filter, so the filters combine as AND; a null
		/// or empty filter list leaves the list untouched.
		/// </summary>
		public void ApplyFilter(ItemCollection<MetaFilter> filters)
		{
			if (filters == null || filters.GetCount() <= 0)
			{
				return;
			}
			ItemCollection<TItem> filtered = new ItemCollection<TItem>();
			using (ItemEnumerator<TItem> enumerator = items.GetItemEnumerator())
			{
				while (enumerator.MoveNext())
				{
					TItem current = enumerator.Current;
					bool flag = true;
					using (ItemEnumerator<MetaFilter> filterEnumerator = filters.GetItemEnumerator())
					{
						while (filterEnumerator.MoveNext())
						{
							MetaFilter current2 = filterEnumerator.Current;
							// Each filter supplies the condition code, the text to compare
							// against, and an optional extra-value name in place of the key.
							if (!this.MatchesCondition(current, current2.Condition, current2.Value, current2.ExtraKey))
							{
								flag = false;
								break;
							}
						}
					}
					if (flag)
					{
						filtered.Add(current);
					}
				}
			}
			// The list is replaced and the index dropped only when something was left out; if
			// every item passed, the original collection object is kept.
			if (filtered.GetCount() != items.GetCount())
			{
				items = filtered;
				ResetKeyIndex();
			}
		}

		/// <summary>
		/// Keeps only the items whose key satisfies condition num against text; the rest are
		/// dropped.
		/// </summary>
		public void RemoveByCondition(int num, string text)
		{
			RemoveByConditionAndTable(num, text, null);
		}

		/// <summary>
		/// A null text becomes an empty string before matching, and a non-null text1 tests the
		/// extra value of that name in place of the key. For example, num 2 with text "ID" keeps
		/// only items whose key passes StringHelper.StartsWithPrefix with "ID".
		/// </summary>
		public void RemoveByConditionAndTable(int num, string text, string text1)
		{
			if (text == null)
			{
				text = "";
			}
			ItemCollection<TItem> matching = new ItemCollection<TItem>();
			using (ItemEnumerator<TItem> enumerator = items.GetItemEnumerator())
			{
				while (enumerator.MoveNext())
				{
					TItem current = enumerator.Current;
					if (this.MatchesCondition(current, num, text, text1))
					{
						matching.Add(current);
					}
				}
			}
			if (matching.GetCount() != items.GetCount())
			{
				items = matching;
				ResetKeyIndex();
			}
		}

		public void AddAllFrom(ColumnCollectionBase<TItem> other)
		{
			AddFromCollection(other, null);
		}

		/// <summary>
		/// With a name, copies only that one item, and only if other holds it; with null, appends
		/// all of other's items in their order.
		/// </summary>
		public void AddFromCollection(ColumnCollectionBase<TItem> other, string text)
		{
			if (text != null)
			{
				if (other.ContainsName(text))
				{
					items.Add(other.GetItemByKey(text));
					keyIndex = null;
				}
			}
			else
			{
				items.AddAll(other.items);
				keyIndex = null;
			}
		}

		public void AddRange(TItem[] newItems)
		{
			if (newItems != null && newItems.Length > 0)
			{
				TItem[] array = newItems;
				foreach (TItem item in array)
				{
					items.Add(item);
				}
			}
			keyIndex = null;
		}

		public void AddItem(TItem item)
		{
			items.Add(item);
			keyIndex = null;
		}

		public void RemoveItem(TItem item)
		{
			items.Remove(item);
			keyIndex = null;
		}

		public virtual string GetExtraInfoByIndex(int index, string text)
		{
			throw DriverExceptionFactory.CreateDriverException(ErrorSource.CORE, "ExtraInfo is not implemented on ColumnCollection");
		}

		public virtual string GetExtraInfoByName(string text, string text1)
		{
			throw DriverExceptionFactory.CreateDriverException(ErrorSource.CORE, "ExtraInfo is not implemented on ColumnCollection");
		}

		public virtual string[] GetExtraInfoArrayByIndex(int index, string text)
		{
			throw DriverExceptionFactory.CreateDriverException(ErrorSource.CORE, "ExtraInfo is not implemented on ColumnCollection");
		}

		public virtual string[] GetExtraInfoArray(string text)
		{
			throw DriverExceptionFactory.CreateDriverException(ErrorSource.CORE, "ExtraInfo is not implemented on ColumnCollection");
		}

		/// <summary>
		/// Any exception while building the index or normalizing the name gives false, not an
		/// error.
		/// </summary>
		public bool ContainsName(string text)
		{
			try
			{
				BuildKeyIndex();
				string key = ((text != null) ? StringHelper.ToKey(text) : "");
				return keyIndex.ContainsKey(key);
			}
			catch (Exception)
			{
				return false;
			}
		}

		public void ResetKeyIndex()
		{
			keyIndex = null;
		}

		public bool IsEmpty()
		{
			return items == null || items.GetCount() <= 0;
		}

		/// <summary>
		/// ThrowIndexOutOfRange is virtual; the default return is reached only if an override does
		/// not throw.
		/// </summary>
		public TItem GetItemAt(int index)
		{
			if (index > -1 && index < items.GetCount())
			{
				return items.ItemAt(index);
			}
			ThrowIndexOutOfRange(index);
			return default(TItem);
		}

		public void SetItemAt(int index, TItem item)
		{
			if (index > -1 && index < items.GetCount())
			{
				items.SetAt(index, item);
				keyIndex = null;
			}
			else
			{
				ThrowIndexOutOfRange(index);
			}
		}

		public int IndexOfItem(TItem item)
		{
			return items.IndexOf(item);
		}

		public ItemCollection<TItem> GetItems()
		{
			return items;
		}

		protected internal virtual void ThrowIndexOutOfRange(int index)
		{
			throw DriverExceptionFactory.CreateDriverException(ErrorSource.CORE, "The {0} {1} out of range", "index", index);
		}

		protected internal virtual void ThrowKeyNotFound(string text)
		{
			throw DriverExceptionFactory.CreateDriverException(ErrorSource.CORE, "The key [{0}] does not exist.", text);
		}

		protected internal virtual string GetExtraValue(TItem item, string text)
		{
			return null;
		}

		/// <summary>
		/// A null name is looked up as the empty string; as in GetItemAt, the default return is
		/// reached only if ThrowKeyNotFound is overridden not to throw.
		/// </summary>
		public TItem GetItemByKey(string text)
		{
			BuildKeyIndex();
			string key = ((text != null) ? StringHelper.ToKey(text) : "");
			if (keyIndex.ContainsKey(key))
			{
				int index = keyIndex.Get(key);
				return items.ItemAt(index);
			}
			ThrowKeyNotFound(text);
			return default(TItem);
		}

		/// <summary>
		/// Both names are normalized first; null sorts before any string and two nulls are equal,
		/// so CompareKeys(null, "x") is -1 and CompareKeys("x", null) is 1.
		/// </summary>
		protected internal int CompareKeys(string text, string text1)
		{
			text = ((text == null) ? null : StringHelper.Normalize(text));
			text1 = ((text1 == null) ? null : StringHelper.Normalize(text1));
			if (text != null)
			{
				if (text1 == null)
				{
					return 1;
				}
				return text.CompareTo(text1);
			}
			if (text1 == null)
			{
				return 0;
			}
			return -1;
		}

		/// <summary>
		/// Code 0 matches everything; codes 1 to 6 test the value from GetExtraValue(item, text1)
		/// when text1 is given, else the item's key, and any other code matches nothing. In this
		/// class GetExtraValue returns null, so extra-value tests depend on subclasses overriding
		/// it.
		/// </summary>
		protected internal virtual bool MatchesCondition(TItem item, int num, string text, string text1)
		{
			if (0 == num)
			{
				return true;
			}
			if (1 == num)
			{
				string text2 = ((text1 != null) ? GetExtraValue(item, text1) : GetKey(item));
				// Code 1 is case-insensitive equality; a null value never matches.
				return text2 != null && StringSlicer.EqualsIgnoreCase(text2, text);
			}
			if (2 == num)
			{
				string str = ((text1 != null) ? GetExtraValue(item, text1) : GetKey(item));
				return StringHelper.StartsWithPrefix(str, text, true);
			}
			if (3 == num)
			{
				string str2 = ((text1 != null) ? GetExtraValue(item, text1) : GetKey(item));
				return StringHelper.EndsWithSuffix(str2, text, true);
			}
			if (4 == num)
			{
				string str3 = ((text1 != null) ? GetExtraValue(item, text1) : GetKey(item));
				return StringHelper.ContainsText(str3, text, true);
			}
			if (5 == num)
			{
				string str4 = ((text1 != null) ? GetExtraValue(item, text1) : GetKey(item));
				// Code 5 passes the comparison text as the pattern and the item value as the
				// subject, the reverse of the argument order in codes 2 to 4.
				return StringHelper.MatchesPattern(text, str4);
			}
			if (6 == num)
			{
				string text3 = ((text1 != null) ? GetExtraValue(item, text1) : GetKey(item));
				// Code 6 is the negation of code 1, so an item whose value is null passes.
				return text3 == null || !StringSlicer.EqualsIgnoreCase(text3, text);
			}
			return false;
		}

		private void BuildKeyIndex()
		{
			if (keyIndex == null)
			{
				keyIndex = new KeyedMap<string, int>();
				// Starts at -1 and is incremented before the empty-key check, so the stored
				// positions stay aligned with ItemAt even when items with null or empty keys are
				// left out of the map.
				int num = -1;
				using (ItemEnumerator<TItem> enumerator = items.GetItemEnumerator())
				{
					while (enumerator.MoveNext())
					{
						TItem current = enumerator.Current;
						num++;
						string text = GetKey(current);
						if (!StringHelper.IsNullOrEmpty(text))
						{
							string key = StringHelper.ToKey(text);
							keyIndex.Put(key, num);
						}
					}
				}
			}
		}
	}
}
