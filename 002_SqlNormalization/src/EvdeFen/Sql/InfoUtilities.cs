/*
 * Helpers for extra info stored as a flat list of alternating names and values, and for turning
 * column descriptions into MetaInfo. CreateExtraInfo copies and merges such a list, GetExtraInfo
 * and ListExtraInfoNames read it, and CloneExtraInfo rebuilds one from any IExtraInfo. Name
 * matching goes through the private IndexOf, which ignores case and can retry with an "OTHER:"
 * prefix. BuildColumnFlags packs seven column booleans into a byte, and the ConvertToMetaInfo
 * methods reuse MetaInfo instances and wrap other ColumnInfo values.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using SqlNormalization;

namespace EvdeFen.Sql {

  public class InfoUtilities {

    private const string PREFIX_OTHER = "OTHER:";

    /// <summary>
    /// Shared empty result that ListExtraInfoNames returns in place of null.
    /// </summary>
    private static string[] EMPTY = new string[0];

    /// <summary>
    /// Leaves the input list unchanged and returns null only when extraInfo is null and properties
    /// is null or empty. Example: ["A","1"] merged with {a:"2", B:"3"} gives ["A","2","B","3"], and
    /// appended names follow the hashtable's key order.
    /// </summary>
    public static IList<string> CreateExtraInfo(IList<string> extraInfo, Hashtable properties) {

      // Matching by name is tried only when the input already had entries; otherwise every
      // property is appended.
      bool hasExtra = (extraInfo != null && extraInfo.Count > 0);

      ItemCollection<string> newExtra = null;
      if (extraInfo != null) {
        Int32 n = extraInfo.Count;
        newExtra = new ItemCollection<string>(n);
        for (Int32 i = 0; i < n; i++) {
          newExtra.Add(extraInfo[i]);
        }
      }
      if (properties != null && properties.Count > 0) {
        if (extraInfo == null) {
          newExtra = new ItemCollection<string>(properties.Count * 2);
        }

        // Walks a snapshot of the keys. Values are cast to string, so a value of another type
        // throws InvalidCastException.
        IEnumerator e = (new ArrayList(properties.Keys)).GetEnumerator();
        while (e.MoveNext()) {
          string propName = (string) e.Current;
          string propValue = (string) properties[propName];
          if (hasExtra) {
            int idx = InfoUtilities.IndexOf(newExtra, propName, false);
            if (idx > -1) {
              // idx is the name slot, so idx + 1 holds its value, and the stored name keeps its
              // original casing.
              newExtra[idx + 1] = propValue;
              continue;
            }
          }
          newExtra.Add(propName);
          newExtra.Add(propValue);
        }
      } 
      return newExtra;
    }

    public static string GetExtraInfo(IList<string> extraInfo, string infoName) {
      if (extraInfo == null) {
        return null;
      }
      // With searchInOther, a miss retries as "OTHER:" + infoName; for example, ["OTHER:Foo","x"]
      // looked up with "foo" gives "x".
      Int32 idx = InfoUtilities.IndexOf(extraInfo, infoName, true);
      return (idx > -1 ? extraInfo[idx + 1] : null);
    }

    /// <summary>
    /// A null info gives null rather than throwing.
    /// </summary>
    public static IList<string> GetExtraInfo(ColumnInfo info) {
      return ( info == null ? null : info.GetExtraInfo() );
    }

    public static string[] ListExtraInfoNames(IList<string> extraInfo) {
      String[] names = null;
      if (extraInfo != null) {
        // An odd count drops the trailing name: a list of 5 gives 2 slots, and the loop stops
        // before index 4.
        String[] tmpNames = new String[extraInfo.Count / 2];
        for (Int32 i = 0; i + 1 < extraInfo.Count; i += 2) {
          tmpNames[i / 2] = extraInfo[i];
        }
        names = tmpNames;
      }
      return ( names == null ? InfoUtilities.EMPTY : names );
    }

    /// <summary>
    /// Builds a new list from the listed names and their looked-up values, so the result shares no
    /// storage with info's own list.
    /// </summary>
    public static IList<string> CloneExtraInfo(IExtraInfo info) {
      string[] names = info.ListExtraInfoNames();
      List<string> newExtraInfo = new List<string>(names.Length * 2);
      foreach(string name in names) {
        newExtraInfo.Add(name);
        newExtraInfo.Add(info.GetExtraInfo(name));
      }
      return newExtraInfo;
    }

    ///
    /// Construct bitflags of 'ColumnInfo' settings from boolean values.
    ///
    public static byte BuildColumnFlags(bool isDbGenerated, bool isOwnedByDB, bool isHidden, bool isNullable, 
                                        bool isReadonly, bool isKey, bool isAutoIncrement) {
      // Example: isNullable and isKey alone give 0x02 | 0x08 = 0x0A. Bit 7 is never set.
      byte flags = 0x00;
      /*
      ** Byte1:
      **  bit0[0x01]=isHidden
      **  bit1[0x02]=isNullable
      **  bit2[0x04]=isReadonly
      **  bit3[0x08]=isKey
      **  bit4[0x10]=isAutoIncrement
      **  bit5[0x20]=isDbGenerated
      **  bit6[0x40]=isOwnedByDb
      **
      */
      if (isHidden) {
        /* non-default setting */
        /* set bit0[0x01]=isHidden */
        flags |= 0x01; 
      }
      if (isNullable) {
        /* non-default setting */
        /* set bit1[0x02]=isNullable */
        flags |= 0x02; 
      }
      if (isReadonly) {
        /* non-default setting */
        /* set bit2[0x04]=isReadonly */
        flags |= 0x04; 
      }
      if (isKey) {
        /* non-default setting */
        /* set bit3[0x08]=isKey */
        flags |= 0x08; 
      }
      if (isAutoIncrement) {
        /* non-default setting */
        /* set bit4[0x10]=isAutoIncrement */
        flags |= 0x10; 
      }

      if (isDbGenerated) {
        /* non-default setting */
        /* set bit5[0x20]=isDbGenerated */
        flags |= 0x20; 
      }
      if (isOwnedByDB) {
        /* non-default setting */
        /* set bit6[0x40]=isOwnedByDb */
        flags |= 0x40; 
      }
      return flags;
    }

    ///
    /// Internal helper to convert from 'ColumnInfo[]' that are originally 'MetaInfo[]' into
    /// actually 'MetaInfo[]'.
    ///
    public static MetaInfo[] ConvertToMetaInfos(ColumnInfo[] infos) {
      // A null input gives an empty array, not null.
      if (infos == null) {
        return new MetaInfo[0];
      }
      MetaInfo[] minfos = new MetaInfo[infos.Length];
      for (Int32 i = 0; i < infos.Length; i++) {
        // A MetaInfo element is reused as the same instance. Any other ColumnInfo is wrapped, and
        // its table and column names also serve as its aliases.
        if (infos[i] is MetaInfo) {
          minfos[i] = (MetaInfo) infos[i];
        }
        else {
          minfos[i] = MetaInfo.CreateFrom(infos[i].GetOrdinal(), 
                                        infos[i].GetTableName(), infos[i].GetTableName(), 
                                        infos[i].GetColumnName(), infos[i].GetColumnName(), 
                                        infos[i]);
        }
      }
      return minfos;
    }

    ///
    /// Internal helper to convert from 'ColumnInfo' that are originally 'MetaInfo' into
    /// actually 'MetaInfo'.
    ///
    public static MetaInfo ConvertToMetaInfo(ColumnInfo info) {
      if (info == null) {
        return null;
      }
      // Follows the same rule as ConvertToMetaInfos for a single item, and a null input comes back
      // as null.
      if (info is MetaInfo) {
        return (MetaInfo) info;
      }
      else {
        return MetaInfo.CreateFrom(info.GetOrdinal(), 
                                    info.GetTableName(), info.GetTableName(), 
                                    info.GetColumnName(), info.GetColumnName(), 
                                    info);
      }
    }

    /// <summary>
    /// Scans only even indexes, the name slots, and returns the first case-insensitive match or -1.
    /// With searchInOther it retries once with "OTHER:" prepended, unless the name already carries
    /// that prefix; the retry passes false, so recursion ends there.
    /// </summary>
    private static int IndexOf(IList<string> extraInfo, string infoName, bool searchInOther) {
      if (extraInfo != null && infoName != null) {
        Int32 n = extraInfo.Count;
        for (Int32 i = 0; i < n; i += 2) {
          string extraName = extraInfo[i];
          if (infoName.Equals(extraName, StringComparison.OrdinalIgnoreCase)) {
            return i;
          }
        }

        /* look up for optional default prefix, "OTHER:<KEY>" */
        if (searchInOther && !InfoUtilities.HasPrefix(infoName, InfoUtilities.PREFIX_OTHER)) {
          return IndexOf(extraInfo, InfoUtilities.PREFIX_OTHER + infoName, false);
        }
      }
      return -1;
    }

    /// <summary>
    /// True only for a string longer than the prefix that contains ':' and starts with the prefix
    /// ignoring case. "other:key" is true, but "OTHER:" alone is false because it is not longer.
    /// </summary>
    private static bool HasPrefix(string str, string prefix) {
      if (str != null && prefix != null
        && str.Length > prefix.Length) {
        /* ignoring simple K-V search */
        if (str.IndexOf(":") == -1) {
          return false;
        }
        return str.StartsWith(prefix, StringComparison.OrdinalIgnoreCase);
      }
      return false;
    }
  }
}
