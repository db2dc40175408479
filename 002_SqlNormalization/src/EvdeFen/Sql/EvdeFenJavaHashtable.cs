using System.Collections;
using System.Collections.Generic;

namespace EvdeFen.Sql {
/// <summary>
///   A Hashtable that tries to match Java's Hashtable close enough to make porting easier.
/// </summary>
/// <example>
/// Use it like a normal generic Hashtable: <c>EvdeFenJavaHashTable&lt;string,object&gt;</c>.
/// For those wondering about the name: evdefen-bring-java-to-.NET -> .*Java.
/// </example>
public class EvdeFenJavaHashtable<Tk, Tv> : Hashtable {
	/// <summary>
	/// Writes and removals go through this synchronized wrapper, while reads and enumeration use
	/// the table directly.
	/// </summary>
	readonly
	Hashtable synchronizedThis;
	public
	EvdeFenJavaHashtable() {
		synchronizedThis = Synchronized(this);
	}
	public
	EvdeFenJavaHashtable(IEqualityComparer comparer) : base(comparer) {
		synchronizedThis = Synchronized(this);
	}
	public
	EvdeFenJavaHashtable(Hashtable h, IEqualityComparer comparer) : base(h, comparer) {
		synchronizedThis = Synchronized(this);
	}

	// To fit with Java
	public
	Tv Get(Tk key) {
		// A missing key yields null, so for a value type Tv the cast throws rather than returning
		// default.
		object element = this[key];
		return (Tv)element;
	}
	public virtual
	Tv Put(Tk key, Tv val) {
		// The previous value is read before the write, so Put returns what the key held, or
		// default(Tv) when it was absent.
		var prevVal = this[key];
		synchronizedThis[key] = val;
		// A stored null and a missing key both come back as default(Tv), so callers cannot tell
		// them apart.
		return prevVal == null ? default(Tv) : (Tv)prevVal!;
	}
	public
	Tv Remove(Tk key) {
		// The value is read before removal, so the caller gets what was removed, or default(Tv)
		// when the key was absent.
		var element = this[key];
		synchronizedThis.Remove(key);
		return element == null ? default(Tv) : (Tv)element!;
	}
	public
	bool Contains(Tv value) {
		// This searches values, not keys, in linear time, which differs from the
		// Hashtable.Contains inherited for keys.
		return synchronizedThis.ContainsValue(value);
	}

	public
	int Size() {
		return Count;
	}

	public
	ICollection BaseKeys() {
		return Keys;
	}

	public
	ICollection<Tk> TKeys() {
		var re = new List<Tk>();
		foreach (var key in Keys) {
			// Every key must be a Tk, or the cast throws partway and no list is returned.
			re.Add((Tk)key);
		}
		return re;
	}

	public
	ICollection<Tv> TValues() {
		var re = new List<Tv>();
		foreach (var value in Values) {
			re.Add((Tv)value);
		}
		return re;
	}
	public override
	object Clone() {
		// The copy is built with the source's comparer, so key equality matches the original.
		var c = new EvdeFenJavaHashtable<Tk, Tv>(EqualityComparer);
		IDictionaryEnumerator reader = GetEnumerator();
		while (reader.MoveNext()) {
			// Add is used rather than Put, so the copy is filled without going through the
			// synchronized wrapper.
			c.Add(reader.Key, reader.Value);
		}
		return c;
	}
}
	/// <summary>
	///   <para>A hierarchical storage system for statement-scoped state. When a query makes a subquery,
	///     we make a new  DataStatementStateStore, with the parent DataStatementStateStore initialized to
	///     our current DataStatementStateStore.  If the new part of the query references something defined
	///     in a higher query, we can look it up by walking up the chain of DataStatementStateStores.</para>
	///   <para>If we make the same subquery several times, we don't need to construct it each time, so we
	///     keep a reference to the subquery's StatementState after we execute it.  That way, if we execute
	///     the same query again, we don't need to look up all the column information again.</para>
	/// </summary>
	public
	class DataStatementStateStore : EvdeFenJavaHashtable<string, object> {
		/// <summary>
		/// Null marks the root store, where every upward walk stops.
		/// </summary>
		readonly
		DataStatementStateStore? parentStateStore;
		public
		DataStatementStateStore(DataStatementStateStore? parentStateStore) {
			this.parentStateStore = parentStateStore;
		}
		/// <summary>
		///   Finds a given key and return the associated value in this session.
		///   In addition DataStatementStateStore uses a tree like hierarchical structure to handle subqueries and their parent.
		///   So this method will also search for the specified key in the stored state store of the queries above in the executed current statementstore.
		/// </summary>
		/// <param name="key">Column name that needs to be found</param>
		/// <returns>Column value</returns>
		/// <example>
		///   An example:
		///   <c>Select col1, col2, (select col3 from colp where mycol=col1) from col1, col2</c>
		///   will results in 3 descendant DataStatementStateStores being recursively created:
		///   Once on the query itself, in which the containing table's (col1 and col2) colunms and values are saved.
		///   Then another store for the subquery, in which its own columns and values (i.e. col3 and col4) are saved, in addition to the top level parent's columns and values.
		///   Then, finally, another store inside the subquery for the column reference in the where clause mycol=col1. mycol and col4 values are saved in addition to the subquery and up stream
		///   parents' columns and values.
		///   An additional store is created that is basically a copy of the query's store for the use in ordering statement.
		/// </example>
		public
		object GetObjectFromFirstStateStoreThatContainsKey(string key) {
			// A key that no store in the chain holds gives null, the same result as a key stored
			// with a null value.
			var store = FindFirstStateStoreThatContainsKey(key);
			return store==null? null: store.Get(key);
		}
		public
		DataStatementStateStore? FindFirstStateStoreThatContainsKey(string key) {
			// The search starts at this store, so a key defined here hides the same key in any
			// ancestor.
			var re = this;
			while (re != null) {
				// The check is ContainsKey, so a key stored with a null value still stops the
				// walk.
				if (re.ContainsKey(key))  break;
				re = re.parentStateStore;
			}
			return re;
		}

		public
		void RemoveKeyFromEveryStateStore(string key) {
			// Unlike the lookup, this walk does not stop at the first match; the key is removed
			// from this store and from every ancestor.
			var re = this;
			while (re != null) {
				if (re.ContainsKey(key)) {
					re.Remove(key);
				}
				re = re.parentStateStore;
			}
		}

		/// <summary>
		///   Returns the immediate parent's statement state store.
		/// </summary>
		/// <returns>This store's immediate parent state store.</returns>
		public
		DataStatementStateStore? GetParentStateStore() {
		   return parentStateStore;
		}

		/// <summary>
		///   Returns the top level statement state store.
		/// </summary>
		/// <returns>This store's top state store.</returns>
		public
		DataStatementStateStore GetRootStateStore() {
			var re = this;
			// With no parent, this store itself is the root.
			while (re.parentStateStore != null) {
				re = re.parentStateStore;
			}
			return re;
		}
	}
}
