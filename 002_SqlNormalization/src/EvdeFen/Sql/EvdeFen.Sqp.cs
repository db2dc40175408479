/*
 * Defines readonly-field metadata holders for the SQL layer. CatalogInfo and ColumnInfo keep
 * names, type codes and an extra-info list, and hand that list to InfoUtilities for lookups. Both
 * types make copies through constructors rather than by changing fields. ColumnInfo packs seven
 * boolean properties into one flag byte, and every public constructor chains down to a single
 * protected constructor, which is the only place its fields are assigned. CommandBehaviors,
 * CommandTypes and DataAccessOptions hold numeric codes, and DataConnectionProperties forwards
 * property reads and writes to an IDataConnection, turning read failures into caller defaults and
 * discarding write failures.
 */
namespace EvdeFen.Sql {
  using System.Collections.Generic;

  /// <summary>
  /// Holds a catalog name and an optional extra-info list; equality and hashing look only at the
  /// name, so two instances with different extra info compare equal.
  /// </summary>
  public sealed class CatalogInfo : IExtraInfo {
    private readonly string _catalogName;
    private readonly IList<string> _extraInfo;

    public CatalogInfo(string catalogName, IList<string> extraInfo) {
				_catalogName = catalogName;
				_extraInfo = extraInfo;
    }

    /// <summary>
    /// Wraps each name in a CatalogInfo with no extra info, keeping array order; a null input gives
    /// null and an empty array gives an empty array.
    /// </summary>
    public static CatalogInfo[] Build(string[] catalogs) {
			bool flag = catalogs != null;
			CatalogInfo[] array;
			if (flag) {
				CatalogInfo[] array2 = new CatalogInfo[catalogs.Length];
        int num = 0;
        while (num < catalogs.Length) {
					array2[num] = new CatalogInfo(catalogs[num], null);
					num++;
        }
        array = array2;
      } else {
        array = null;
      }
      return array;
    }
    public string GetCatalogName() {
      return _catalogName;
    }
    public string GetExtraInfo(string infoName) {
      return InfoUtilities.GetExtraInfo(_extraInfo, infoName);
    }
    public string[] ListExtraInfoNames() {
      return InfoUtilities.ListExtraInfoNames(_extraInfo);
    }
    /// <summary>
    /// The copy holds the same extra-info list object as the original, so any change to that list
    /// shows through both.
    /// </summary>
    public CatalogInfo Clone() {
      return new CatalogInfo(_catalogName, _extraInfo);
    }
		/// <summary>
		/// Anything that is not a CatalogInfo, including null, is unequal; the extra-info list
		/// plays no part.
		/// </summary>
		public override bool Equals(object obj)	{
			bool flag = obj is CatalogInfo;
			bool result;
      if (flag) {
        CatalogInfo catalogInfo = (CatalogInfo)obj;
        result = EqualIgnoreCase(GetCatalogName(), catalogInfo.GetCatalogName());
      } else {
        result = false;
      }
      return result;
    }
    /// <summary>
    /// A null first name equals only a null second name; otherwise both names go to StringSlicer.O.
    /// </summary>
    private bool EqualIgnoreCase(string str1, string str2) {
      bool flag = str1 == null;
			bool result;
			if (flag) {
				result = (str2 == null);
			}
      else {
        result = SqlNormalization.StringSlicer.O(str1, str2);
      }
      return result;
    }
		/// <summary>
		/// The hash is based on the catalog name, ignoring case, to match Equals.
		/// </summary>
		public override int GetHashCode() {
      return _catalogName == null ? 0 : System.StringComparer.OrdinalIgnoreCase.GetHashCode(_catalogName);
    }
  }

  /// <summary>
  /// Describes one column: position, qualified name, type code, binary format, size, precision,
  /// scale, flag byte, description, reference and extra info. Several type constants share a value
  /// (1 for the binary kinds, 16 for the character kinds), so GetDataType cannot tell those kinds
  /// apart.
  /// </summary>
  public class ColumnInfo : IExtraInfo {
    private const int SUB_TYPE_UUID = 65536;
    private const int SUB_TYPE_LOCALDATETIME = 131072;
    public const int DATA_TYPE_NOT_SPECIFIED = -99;
    public const int DATA_TYPE_BINARY = 1;
    public const int DATA_TYPE_VARBINARY = 1;
    public const int DATA_TYPE_LONGVARBINARY = 1;
    public const int DATA_TYPE_BLOB = 1;
    public const int DATA_TYPE_BOOLEAN = 3;
    public const int DATA_TYPE_DATE = 5;
    public const int DATA_TYPE_TIMESTAMP = 6;
    public const int DATA_TYPE_DECIMAL = 7;
    public const int DATA_TYPE_DOUBLE = 8;
    public const int DATA_TYPE_TINYINT = 14;
    public const int DATA_TYPE_SMALLINT = 10;
    public const int DATA_TYPE_INTEGER = 11;
    public const int DATA_TYPE_BIGINT = 12;
    public const int DATA_TYPE_FLOAT = 15;
    public const int DATA_TYPE_VARCHAR = 16;
    public const int DATA_TYPE_TIME = 17;
    public const int DATA_TYPE_OBJECT = 13;
    public const int DATA_TYPE_NUMERIC = 21;
    public const int DATA_TYPE_CHAR = 23;
    public const int DATA_TYPE_UUID = 9;
    public const int DATA_TYPE_LONGVARCHAR = 16;
    public const int DATA_TYPE_CLOB = 16;
    public const int NET_CUSTOM_TYPE_BASE = 1000;
    public const int NET_DATA_TYPE_SYSTEM_TYPE = 1001;
    public const int NET_DATA_TYPE_BIG_DECIMAL = 1002;
    /// <summary>
    /// Bit values for _flags; the GetIs accessors test the same bits with literal masks, so a flag
    /// byte of 10 (2 | 8) reads as nullable and key and nothing else.
    /// </summary>
    public const byte FLAG_ISHIDDEN = 1;
    public const byte FLAG_ISNULLABLE = 2;
    public const byte FLAG_ISREADONLY = 4;
    public const byte FLAG_ISKEY = 8;
    public const byte FLAG_ISAUTOINCREMENT = 16;
    public const byte FLAG_ISDBGENERATED = 32;
    public const byte FLAG_ISOWNEDBYDB = 64;
    public const int BINARY_DATA_FORMAT_UNKNOW = 0;
    public const int BINARY_DATA_FORMAT_BASE64 = 1;
    public const int BINARY_DATA_FORMAT_RAW = 2;
    public const int BINARY_DATA_FORMAT_STREAM = 3;
    public const int OPTION_TO_UPPERCASE = 1;
    /// <summary>
    /// Constructors that take no position store -1 here.
    /// </summary>
    protected readonly int _ordinal;
    protected readonly string _catalogName;
    protected readonly string _schemaName;
    protected readonly string _tableName;
    protected readonly string _columnName;
    protected readonly int _dataType;
    protected readonly int _binaryDataType;
    protected readonly int _columnSize;
    protected readonly int _precision;
    protected readonly int _scale;
    protected readonly byte _flags;
    protected readonly string _description;
    protected readonly string _reference;
    protected readonly IList<string> _extraInfo;

    /// <summary>
    /// Name-and-alias column with defaults: empty catalog, schema and table, type 16, size 2000,
    /// precision and scale 0, nullable and read-only passed as true and the other five flags as
    /// false.
    /// </summary>
    public ColumnInfo(string columnName, string columnAlias) : this(-1, "", "", "", "", columnName, columnAlias, 16, 2000, 0, 0, false, false, false, true, true, false, false, null, null, null) {}
    public ColumnInfo(string columnName, int dataType, int columnSize) : this(-1, "", "", "", "", columnName, null, dataType, columnSize, 0, 0, false, false, false, true, true, false, false, null, null, null) {}
    public ColumnInfo(string columnName, string columnAlias, int dataType, int columnSize) : this(-1, "", "", "", "", columnName, columnAlias, dataType, columnSize, 0, 0, false, false, false, true, true, false, false, null, null, null) {}
    public ColumnInfo(int ordinal, string tableName, string tableAlias, string columnName, string columnAlias, int dataType, int columnSize) : this(ordinal, "", "", tableName, tableAlias, columnName, columnAlias, dataType, columnSize, 0, 0, false, false, false, true, true, false, false, null, null, null) {}
    public ColumnInfo(string tableName, string tableAlias, string columnName, string columnAlias, int dataType, int columnSize) : this(-1, "", "", tableName, tableAlias, columnName, columnAlias, dataType, columnSize, 0, 0, false, false, false, true, true, false, false, null, null, null) {}
    /// <summary>
    /// Copies every field of info except the ordinal; aliases are dropped, and the extra-info list
    /// object is shared rather than rebuilt.
    /// </summary>
    public ColumnInfo(int ordinal, ColumnInfo info) : this(ordinal, info._catalogName, info._schemaName, info._tableName, null, info._columnName, null, info._dataType, info._binaryDataType, info._columnSize, info._precision, info._scale, info._flags, info._description, info._reference, info._extraInfo) {}
    public ColumnInfo(int ordinal, string tableName, string tableAlias, ColumnInfo info) : this(ordinal, info._catalogName, info._schemaName, tableName, tableAlias, info._columnName, null, info._dataType, info._binaryDataType, info._columnSize, info._precision, info._scale, info._flags, info._description, info._reference, info._extraInfo) {}
    public ColumnInfo(int ordinal, string tableName, string tableAlias, string columnName, string columnAlias, ColumnInfo info) : this(ordinal, info._catalogName, info._schemaName, tableName, tableAlias, columnName, columnAlias, info._dataType, info._binaryDataType, info._columnSize, info._precision, info._scale, info._flags, info._description, info._reference, info._extraInfo) {}
    /// <summary>
    /// Takes one table argument and one column argument and passes each as both the name and the
    /// alias.
    /// </summary>
    public ColumnInfo(int ordinal, string catalogName, string schemaName, string tableAlias, string columnName, int dataType, int columnSize, int precision, int scale, bool isDbGenerated, bool isOwnedByDB, bool isHidden, bool isNullable, bool isReadonly, bool isKey, bool isAutoIncrement, string description, string reference, System.Collections.Hashtable extraInfo) : this(ordinal, catalogName, schemaName, tableAlias, tableAlias, columnName, columnName, dataType, columnSize, precision, scale, isDbGenerated, isOwnedByDB, isHidden, isNullable, isReadonly, isKey, isAutoIncrement, description, reference, extraInfo) {}
    /// <summary>
    /// Keeps all fields of info but builds extra info from the Hashtable with null as the existing
    /// list; CreateFrom(ColumnInfo, Hashtable) instead passes the current list as well.
    /// </summary>
    public ColumnInfo(ColumnInfo info, System.Collections.Hashtable extraInfo) : this(info._ordinal, info._catalogName, info._schemaName, info._tableName, null, info._columnName, null, info._dataType, info._binaryDataType, info._columnSize, info._precision, info._scale, info._flags, info._description, info._reference, InfoUtilities.CreateExtraInfo(null, extraInfo)) {}
    /// <summary>
    /// Chains with binaryDataType 0, so a column of type code 1 ends up with format 1 in the
    /// protected constructor.
    /// </summary>
    public ColumnInfo(int ordinal, string catalogName, string schemaName, string tableName, string tableAlias, string columnName, string columnAlias, int dataType, int columnSize, int precision, int scale, bool isDbGenerated, bool isOwnedByDB, bool isHidden, bool isNullable, bool isReadonly, bool isKey, bool isAutoIncrement, string description, string reference, System.Collections.Hashtable extraInfo) : this(ordinal, catalogName, schemaName, tableName, tableAlias, columnName, columnAlias, dataType, 0, columnSize, precision, scale, isDbGenerated, isOwnedByDB, isHidden, isNullable, isReadonly, isKey, isAutoIncrement, description, reference, extraInfo) {}
    /// <summary>
    /// Converts the seven booleans to a flag byte with InfoUtilities.BuildColumnFlags and the
    /// Hashtable to list form with InfoUtilities.CreateExtraInfo before reaching the protected
    /// constructor.
    /// </summary>
    public ColumnInfo(int ordinal, string catalogName, string schemaName, string tableName, string tableAlias, string columnName, string columnAlias, int dataType, int binaryDataType, int columnSize, int precision, int scale, bool isDbGenerated, bool isOwnedByDB, bool isHidden, bool isNullable, bool isReadonly, bool isKey, bool isAutoIncrement, string description, string reference, System.Collections.Hashtable extraInfo) : this(ordinal, catalogName, schemaName, tableName, tableAlias, columnName, columnAlias, dataType, binaryDataType, columnSize, precision, scale, InfoUtilities.BuildColumnFlags(isDbGenerated, isOwnedByDB, isHidden, isNullable, isReadonly, isKey, isAutoIncrement), description, reference, InfoUtilities.CreateExtraInfo(null, extraInfo)) {}
    public ColumnInfo(int ordinal, string catalogName, string schemaName, string tableName, string columnName, int dataType, int binaryDataType, int columnSize, int precision, int scale, bool isDbGenerated, bool isOwnedByDB, bool isHidden, bool isNullable, bool isReadonly, bool isKey, bool isAutoIncrement, string description, string reference, IList<string> extraInfo) : this(ordinal, catalogName, schemaName, tableName, null, columnName, null, dataType, binaryDataType, columnSize, precision, scale, InfoUtilities.BuildColumnFlags(isDbGenerated, isOwnedByDB, isHidden, isNullable, isReadonly, isKey, isAutoIncrement), description, reference, extraInfo) {}
    /// <summary>
    /// Every public constructor ends here. The tableAlias and columnAlias arguments are not stored,
    /// which is why GetTableAlias and GetColumnAlias return null unless a subclass overrides them.
    /// </summary>
    protected ColumnInfo(int ordinal, string catalogName, string schemaName, string tableName, string tableAlias, string columnName, string columnAlias, int dataType, int binaryDataType, int columnSize, int precision, int scale, byte boolFlags, string description, string reference, IList<string> extraInfo) {
			_ordinal = ordinal;
      _catalogName = catalogName;
      _schemaName = schemaName;
      _tableName = tableName;
      _columnName = columnName;
      _dataType = dataType;
      // flag is false only when the type code is 1 (both binary constants equal 1) and no format
      // was given. Example: dataType 1 with binaryDataType 0 stores 1 (BASE64); dataType 16 with 0
      // stores 0; dataType 1 with 3 stores 3.
      bool flag = _dataType != DATA_TYPE_BINARY && _dataType != DATA_TYPE_VARBINARY || binaryDataType != 0;
      if (!flag) {
				_binaryDataType = 1;
      } else {
				_binaryDataType = binaryDataType;
      }
      _columnSize = columnSize;
      _precision = precision;
      _scale = scale;
      _flags = boolFlags;
      _description = description;
      _reference = reference;
      _extraInfo = extraInfo;
    }
    /// <summary>
    /// Builds a column from explicit values but reuses baseInfo's extra-info list, so baseInfo must
    /// not be null.
    /// </summary>
    public static ColumnInfo CreateFrom(ColumnInfo baseInfo, int ordinal, string catalogName, string schemaName, string tableName, string tableAlias, string columnName, string columnAlias, int dataType, int binaryDataType, int columnSize, int precision, int scale, bool isDbGenerated, bool isOwnedByDB, bool isHidden, bool isNullable, bool isReadonly, bool isKey, bool isAutoIncrement, string description, string reference) {
			return new ColumnInfo(ordinal, catalogName, schemaName, tableName, tableAlias, columnName, columnAlias, dataType, binaryDataType, columnSize, precision, scale, InfoUtilities.BuildColumnFlags(isDbGenerated, isOwnedByDB, isHidden, isNullable, isReadonly, isKey, isAutoIncrement), description, reference, baseInfo._extraInfo);
    }
    /// <summary>
    /// Keeps every field of baseInfo except the aliases and passes both its current list and the
    /// new Hashtable to InfoUtilities.CreateExtraInfo.
    /// </summary>
    public static ColumnInfo CreateFrom(ColumnInfo baseInfo, System.Collections.Hashtable extraInfo) {
			return new ColumnInfo(baseInfo._ordinal, baseInfo._catalogName, baseInfo._schemaName, baseInfo._tableName, null, baseInfo._columnName, null, baseInfo._dataType, baseInfo._binaryDataType, baseInfo._columnSize, baseInfo._precision, baseInfo._scale, baseInfo._flags, baseInfo._description, baseInfo._reference, InfoUtilities.CreateExtraInfo(baseInfo._extraInfo, extraInfo));
    }
    /// <summary>
    /// Null input gives null, and options 0 gives a plain Clone. Any other value starts all four
    /// names at null and fills them, upper-cased with culture-sensitive ToUpper, only when bit 1
    /// (OPTION_TO_UPPERCASE) is set. Example: options 1 turns schema "sales" into "SALES"; options
    /// 2 yields null catalog, schema, table and column names, with every other field copied.
    /// </summary>
    public static ColumnInfo CreateFrom(ColumnInfo baseItem, int options) {
			bool flag = baseItem == null;
			ColumnInfo result;
			if (flag) {
				result = null;
			}
      else {
        flag = options == 0;
				if (flag) {
					result = baseItem.Clone();
				}
				else {
					string text = null;
					string text2 = null;
					string text3 = null;
					string text4 = null;
					flag = (options & 1) > 0;
					if (flag) {
						text = baseItem.GetCatalogName();
						text2 = baseItem.GetSchemaName();
						text3 = baseItem.GetTableName();
						text4 = baseItem.GetColumnName();
						flag = text != null;
						if (flag) {
							text = text.ToUpper();
						}
						flag = text2 != null;
						if (flag) {
							text2 = text2.ToUpper();
						}
						flag = text3 != null;
						if (flag) {
							text3 = text3.ToUpper();
						}
						flag = text4 != null;
						if (flag) {
							text4 = text4.ToUpper();
						}
					}
					result = new ColumnInfo(baseItem._ordinal, text, text2, text3, null, text4, null, baseItem._dataType, baseItem._binaryDataType, baseItem._columnSize, baseItem._precision, baseItem._scale, baseItem._flags, baseItem._description, baseItem._reference, baseItem._extraInfo);
				}
			}
      return result;
    }
    public int GetOrdinal() {
      return _ordinal;
    }
    public string GetCatalogName() {
      return _catalogName;
    }
    public string GetSchemaName() {
			return _schemaName;
		}
    public string GetTableName() {
      return _tableName;
    }
    public virtual string GetTableAlias() {
      return null;
    }
    public string GetColumnName() {
      return _columnName;
    }
    public virtual string GetColumnAlias() {
      return null;
    }
    public int GetDataType() {
      return _dataType;
    }
    public int GetBinaryDataType() {
      return _binaryDataType;
    }
    public int GetColumnSize() {
      return _columnSize;
    }
    public int GetPrecision() {
      return _precision;
    }
    public int GetScale() {
      return _scale;
    }
    /// <summary>
    /// Reads the "SystemDataType" extra-info entry, or returns null when the column has no
    /// extra-info list.
    /// </summary>
    public virtual string GetDataTypeName()	{
      bool flag = _extraInfo != null;
			string result;
			if (flag) {
				result = GetExtraInfo("SystemDataType");
			}
      else {
        result = null;
      }
      return result;
    }
    public bool GetIsDbGenerated() {
      return (_flags & 32) != 0;
    }
    public bool GetIsOwnedByDB() {
      return (_flags & 64) != 0;
    }
    public bool GetIsHidden() {
      return (_flags & 1) != 0;
    }
    public bool GetIsNullable() {
      return (_flags & 2) != 0;
    }
    public bool GetIsReadonly()	{
      return (_flags & 4) != 0;
		}
    public bool GetIsKey()	{
      return (_flags & 8) != 0;
		}
    public bool GetIsAutoIncrement() {
      return (_flags & 16) != 0;
    }
    public string GetDescription() {
      return _description;
    }
    public string GetReference() {
      return _reference;
    }
    public string GetExtraInfo(string infoName) {
      return InfoUtilities.GetExtraInfo(_extraInfo, infoName);
    }
    public string[] ListExtraInfoNames() {
      return InfoUtilities.ListExtraInfoNames(_extraInfo);
    }
    /// <summary>
    /// The copy shares this instance's extra-info list object.
    /// </summary>
    public ColumnInfo Clone() {
			return new ColumnInfo(_ordinal, _catalogName, _schemaName, _tableName, null, _columnName, null, _dataType, _binaryDataType, _columnSize, _precision, _scale, _flags, _description, _reference, _extraInfo);
    }
    /// <summary>
    /// Hands out the stored list itself, not a copy, to code in the same assembly.
    /// </summary>
    internal IList<string> GetExtraInfo() {
      return _extraInfo;
    }

		/// <summary>
		/// Maps a type code to a lowercase name. Codes that share a value share a name (1 is
		/// "binary", 16 is "string"). Codes with no case, such as 9 and 23, give an empty string
		/// rather than null.
		/// </summary>
		private static string GetDataTypeName(int dataType) {
			string result;
			switch (dataType)
			{
				case 1:
					result = "binary";
					break;
				case 3:
					result = "boolean";
					break;
				case 5:
					result = "date";
					break;
				case 6:
					result = "datetime";
					break;
				case 7:
					result = "decimal";
					break;
				case 8:
					result = "double";
					break;
				case 14:
					result = "tinyint";
					break;
				case 10:
					result = "smallint";
					break;
				case 11:
					result = "integer";
					break;
				case 12:
					result = "bigint";
					break;
				case 15:
					result = "float";
					break;
				case 16:
					result = "string";
					break;
				case 17:
					result = "time";
					break;
				case 13:
					result = "object";
					break;
				case 21:
					result = "numeric";
					break;
				default:
					result = "";
					break;
			}
			return result;
		}
	}

	/// <summary>
	/// Numeric command-behaviour codes; the non-default values are distinct powers of two.
	/// </summary>
	public class CommandBehaviors {
    public const int DEFAULT = 0;
    public const int SCHEMA_ONLY = 2;
    public const int KEYINFO = 4;
    public const int SINGLE_ROW = 8;
    public CommandBehaviors() {}
  }

  public class CommandTypes {
    public const int TEXT = 1;
    public const int TABLE = 512;
    public const int PROCEDURE = 4;
    public CommandTypes() {}
  }

  /// <summary>
  /// Pairs an option type code with an optional data-context type.
  /// </summary>
  public class DataAccessOptions {
    public const int OPTION_TYPE_DEFAULT = 0;
    public const int OPTION_TYPE_ENHANCED_QUERY = 1;
		public readonly int OptionType;
		public readonly System.Type DataContextClass;
		public DataAccessOptions(int optionType, System.Type dataContextClass) {
      OptionType = optionType;
      DataContextClass = dataContextClass;
    }
				
			/// <summary>
			/// Preset instances with a null DataContextClass, shared by every caller through these
			/// static fields.
			/// </summary>
			public static DataAccessOptions Default = new DataAccessOptions(0, null);
			public static DataAccessOptions EnhancedQuery = new DataAccessOptions(1, null);
	}

  /// <summary>
  /// Adapts an IDataConnection to IConnectionProperties; every call goes to the connection given at
  /// construction, which no member replaces.
  /// </summary>
  public class DataConnectionProperties : IConnectionProperties {
    private IDataConnection _connection;

    public DataConnectionProperties(IDataConnection connection) {
			_connection = connection;
    }

    public string GetConnectionProperty(string name) {
      return _connection.GetConnectionProperty(name);
    }

    /// <summary>
    /// Passes the raw property text and the default to StringHelper.QD.
    /// </summary>
    public bool GetConnectionPropertyAsBoolean(string name, bool defValue) {
      return SqlNormalization.StringHelper.QD(GetConnectionProperty(name), defValue);
    }

    /// <summary>
    /// Any exception raised inside the try, whether from the connection lookup or from ParseInt,
    /// yields defValue.
    /// </summary>
    public int GetConnectionPropertyAsInt(string name, int defValue) {
      int num;
      try {
        num = SqlNormalization.StringHelper.ParseInt(GetConnectionProperty(name), defValue);
      } catch (System.Exception) {
        num = defValue;
      }
      return num;
    }

    /// <summary>
    /// Exceptions from the connection are caught and dropped, so the caller gets no sign that a
    /// write failed.
    /// </summary>
    public void SetConnectionProperty(string name, string value) {
      try {
        _connection.SetConnectionProperty(name, value);
      } catch (System.Exception) {
      }
    }

    public IDataConnection Connection() {
      return _connection;
    }
  }
}
