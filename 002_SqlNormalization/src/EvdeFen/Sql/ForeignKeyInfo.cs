/*
 * Holds one immutable column pairing within a foreign key. Each side (the referenced primary key
 * and the referencing foreign key) is stored as a catalog, schema, table and column. It also keeps
 * both key names, a key sequence number, a deferrability code and an optional flat list of extra
 * name/value pairs. CreateFrom and Clone build new instances but pass the same extra-info list to
 * the constructor, which stores it without copying, so instances can share it.
 */
using System.Collections;
using System.Collections.Generic;

namespace EvdeFen.Sql {

	public sealed class ForeignKeyInfo : IExtraInfo {

		/// <summary>
		/// Codes 0 to 7; the last three share their values with the DEFERRABILITY constants below.
		/// </summary>
		public const short IMPORTEDKEY_CASCADE = 0;
		public const short IMPORTEDKEY_RESTRICT = 1;
		public const short IMPORTEDKEY_SETNULL = 2;
		public const short IMPORTEDKEY_NOACTION = 3;
		public const short IMPORTEDKEY_SETDEFAULT = 4;
		public const short IMPORTEDKEY_INITIALLYDEFERRED = 5;
		public const short IMPORTEDKEY_INITIALLYIMMEDIATE = 6;
		public const short IMPORTEDKEY_NOTDEFERRABLE = 7;

		/// <summary>
		/// Values meant for the deferrability field; the constructor stores whatever int it
		/// receives without checking it against these.
		/// </summary>
		public const int DEFERRABILITY_INITIALLYDEFERRED = 5;
		public const int DEFERRABILITY_INITIALLYIMMEDIATE = 6;
		public const int DEFERRABILITY_NOTDEFERRABLE = 7;

		///
		/// read only members
		/// 
		private readonly string _pkCatalogName;
		private readonly string _pkSchemaName;
		private readonly string _pkTableName;
		private readonly string _pkColumnName;
		private readonly string _fkCatalogName;
		private readonly string _fkSchemaName;
		private readonly string _fkTableName;
		private readonly string _fkColumnName;
		private readonly string _pkName;
		private readonly string _fkName;
		private readonly short  _keySeq;
		private readonly int _deferrability;

		/// <summary>
		/// Alternates name and value, for example ["A","1","B","2"]. It may be null, in which case
		/// GetExtraInfo returns null and ListExtraInfoNames returns an empty array.
		/// </summary>
		private readonly IList<string> _extraInfo;

		public ForeignKeyInfo(short keySeq, string pkCatalogName, string pkschemaName,
							  string pktableName, string pkcolumnName,
							  string fkCatalogName, string fkschemaName,
							  string fktableName, string fkcolumnName,
							  string pkName, string fkName, int deferrability, IList<string> extraInfo) {

			this._keySeq = keySeq;
			this._pkCatalogName = pkCatalogName;
			this._pkSchemaName = pkschemaName;
			this._pkTableName = pktableName;
			this._pkColumnName = pkcolumnName;
			this._fkCatalogName = fkCatalogName;
			this._fkSchemaName = fkschemaName;
			this._fkTableName = fktableName;
			this._fkColumnName = fkcolumnName;
			this._pkName = pkName;
			this._fkName = fkName;
			this._deferrability = deferrability;
			this._extraInfo = extraInfo;
		}

    /// <summary>
    /// Takes every value from the arguments and only the extra-info list from keyInfo, which is
    /// passed by reference rather than copied.
    /// </summary>
    public static ForeignKeyInfo CreateFrom(ForeignKeyInfo keyInfo, 
                                            short keySeq, string pkCatalogName, string pkSchemaName,
                            								    string pkTableName, string pkColumnName,
                            								    string fkCatalogName, string fkSchemaName,
                            								    string fkTableName, string fkColumnName,
                            								    string pkName, string fkName,
                                            int deferrability) {

      ForeignKeyInfo fkInfo = new ForeignKeyInfo(keySeq, 
                                                  pkCatalogName, pkSchemaName, pkTableName, pkColumnName, 
                          						            fkCatalogName, fkSchemaName, fkTableName, fkColumnName, 
                          						            pkName, fkName,
                                                  deferrability, keyInfo._extraInfo);
      return fkInfo;
    }

		public /* instance */ short GetKeySeq() {
			return this._keySeq;
		}

		public /* instance */ string GetPkCatalogName() {
			return this._pkCatalogName;
		}

		public /* instance */ string GetPkSchemaName() {
			return this._pkSchemaName;
		}

		public /* instance */ string GetPkTableName() {
			return this._pkTableName;
		}

		public /* instance */ string GetPkColumnName() {
			return this._pkColumnName;
		}

		public /* instance */ string GetFkCatalogName() {
			return this._fkCatalogName;
		}

		public /* instance */ string GetFkSchemaName() {
			return this._fkSchemaName;
		}

		public /* instance */ string GetFkTableName() {
			return this._fkTableName;
		}

		public /* instance */ string GetFkColumnName() {
			return this._fkColumnName;
		}

		public /* instance */ string GetPkName() {
			return this._pkName;
		}

		public /* instance */ string GetFkName() {
			return this._fkName;
		}

		public /* instance */ int GetDeferrability() {
			return this._deferrability;
		}

    /// <summary>
    /// Matching ignores case and falls back to an "OTHER:"-prefixed name, as done in
    /// InfoUtilities.IndexOf.
    /// </summary>
    public string GetExtraInfo(string infoName) {
      return InfoUtilities.GetExtraInfo(this._extraInfo, infoName);
    }

    /// <summary>
    /// Names are the entries at even indices of the list.
    /// </summary>
    public string[] ListExtraInfoNames() {
      return InfoUtilities.ListExtraInfoNames(this._extraInfo);
    }

    /// <summary>
    /// Shallow copy: all fields are equal and the extra-info list is the same object.
    /// </summary>
    public ForeignKeyInfo Clone() {
      return new ForeignKeyInfo(this._keySeq,
                                this._pkCatalogName, this._pkSchemaName, this._pkTableName, this._pkColumnName,
                                this._fkCatalogName, this._fkSchemaName, this._fkTableName, this._fkColumnName,
                                this._pkName, this._fkName,
                                this._deferrability, this._extraInfo);
    }
	}
}
