/*
 * Keeps a process-wide registry of CacheEntry2 records, one per statement object, keyed by a GUID
 * string Id. GetOrAdd returns the Id of a statement's existing entry or registers a new entry;
 * callers then use that Id to read or set the flag, add to the tally, or remove the entry.
 * FindEntries lists entries filtered by name and/or Id. Every access locks the shared static map
 * itself, and FindEntries returns clones, so changes to returned entries do not reach the stored
 * ones.
 */
using System;
using EvdeFen.Sql;

namespace SqlNormalization
{
    class ResultCache2
    {
        /// <summary>
        /// Static and shared by all callers; the map object also serves as the lock.
        /// </summary>
        private static KeyedMap<string, CacheEntry2> entries = new KeyedMap<string, CacheEntry2>();

        public static string GetOrAdd(StatementBase statement, DateValue options)
        {
            lock (entries)
            {
                // Owners are matched by reference in a linear scan, so the same statement object
                // always gets the same Id.
                CacheEntry2 entry = FindByOwner(statement);
                if (entry == null)
                {
                    entry = new CacheEntry2(statement, options);
                    entries.v(entry.Id, entry);
                }
                return entry.Id;
            }
        }
        public static CacheEntry2[] FindEntries(string name, string id)
        {
            lock (entries)
            {
                ItemCollection<CacheEntry2> found = new ItemCollection<CacheEntry2>();
                // When an Id is given, only that entry is considered, and a non-null name must
                // also match it.
                if (!StringHelper.IsNullOrEmpty(id))
                {
                    CacheEntry2 entry = FindById(id);
                    if (entry != null && (name == null || StringHelper.IsKeyMatch(entry.Name, name)))
                    {
                        found.Add(entry.Clone());
                    }
                }
                else
                {
                    // Without an Id, every entry is visited, and a null name lets all of them
                    // through.
                    for (IValueHolder keys = entries.f(); keys.pr(); )
                    {
                        CacheEntry2 entry = entries.v((string)keys.pE());
                        if (name != null && !StringHelper.IsKeyMatch(name, entry.Name))
                        {
                            continue;
                        }
                        if (!StringHelper.IsNullOrEmpty(id) && !StringHelper.IsKeyMatch(id, entry.Id))
                        {
                            continue;
                        }
                        found.Add(entry.Clone());
                    }
                }
                return found.ToArray();
            }
        }
        /// <summary>
        /// Returns false for a null Id or an Id that is not registered.
        /// </summary>
        public static bool IsFlagged(string id)
        {
            if (id != null)
            {
                lock (entries)
                {
                    CacheEntry2 entry = FindById(id);
                    if (entry != null)
                    {
                        return entry.Flagged;
                    }
                }
            }
            return false;
        }
        public static void SetFlag(string id, bool flagged)
        {
            if (id != null)
            {
                lock (entries)
                {
                    CacheEntry2 entry = FindById(id);
                    if (entry != null)
                    {
                        entry.Flagged = flagged;
                    }
                }
            }
        }
        /// <summary>
        /// Counts for a null or unregistered Id are silently dropped.
        /// </summary>
        public static void AddCount(string id, long count)
        {
            if (id != null)
            {
                lock (entries)
                {
                    CacheEntry2 entry = FindById(id);
                    if (entry != null)
                    {
                        entry.Tally += count;
                    }
                }
            }
        }
        /// <summary>
        /// Removing an Id that is not present does nothing.
        /// </summary>
        public static void Remove(String id)
        {
            lock (entries)
            {
                if (entries.ContainsKey(id))
                {
                    entries.u(id);
                }
            }
        }
        /// <summary>
        /// Takes no lock of its own, so callers must already hold the lock on entries, as GetOrAdd
        /// does.
        /// </summary>
        public static CacheEntry2 FindByOwner(
            StatementBase statement)
        {
            for (IValueHolder keys = entries.f(); keys.pr(); )
            {
                CacheEntry2 entry = entries.v((string)keys.pE());
                if (statement == entry.GetOwner())
                {
                    return entry;
                }
            }

            return null;
        }
        /// <summary>
        /// Callers already hold this lock; Monitor locks are re-entrant, so taking it again does
        /// not deadlock.
        /// </summary>
        private static CacheEntry2 FindById(string id)
        {
            lock (entries)
            {
                if (entries.ContainsKey(id))
                {
                    return entries.v(id);
                }
                return null;
            }
        }
    }
    /// <summary>
    /// Name holds the statement's connection Id, and OriginalText holds the text returned by the
    /// statement parser's GetOriginal.
    /// </summary>
    class CacheEntry2
    {
        public readonly string Id;
        public readonly string Name;
        public readonly string OriginalText;
        public readonly DateValue Options;
        public bool Flagged = false;
        public long Tally = 0;
        private readonly object owner;
        /// <summary>
        /// A new entry owns its statement, gets a fresh GUID Id, starts unflagged and has a tally
        /// of zero.
        /// </summary>
        public CacheEntry2(
            StatementBase statement, DateValue options) : this((object)statement, statement.GetConnection().GetConnectionId(), statement.GetParser().GetOriginal(), NewId(), options, false, 0L)
        { 
        }
        private CacheEntry2(
            object entryOwner, string name, string originalText, string id, DateValue options, bool flagged, long tally)
        {
            owner = entryOwner;
            Id = id;
            Options = options;
            Flagged = flagged;
            Tally = tally;
            Name = name;
            OriginalText = originalText;
        }
        public object GetOwner()
        {
            return owner;
        }
        /// <summary>
        /// A shallow copy: it shares the owner and Options references and takes a snapshot of
        /// Flagged and Tally.
        /// </summary>
        public CacheEntry2 Clone()
        {
            return new CacheEntry2(owner, Name, OriginalText, Id, Options, Flagged, Tally);
        }
        private static string NewId()
        {
            return Guid.NewGuid().ToString();
        }
    }
}
