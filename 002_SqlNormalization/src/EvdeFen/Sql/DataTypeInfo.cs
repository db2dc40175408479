namespace EvdeFen.Sql {
	/// <summary>
	/// Storage for the attributes of a data type as described in the <code>getTypeInfo</code> call in
	/// DatabaseMetaData classes.<br />
	/// This also determines how the type gets mapped from the Database/Resource's data type to the nearest
	/// java.sql.Types as well.
	/// </summary>
	/// <seealso cref="System.Data.Common.DbMetaDataCollectionNames.DataTypes"/>
	public
	class DataTypeInfo {
		/// <summary>
		/// Specifies the CLR/.NET type of this type (a single value).
		/// </summary>
		public readonly int DataType;
		/// <summary>
		/// Specifies the ODBC-based SQL type (a single value).
		/// </summary>
		public readonly int SQLDataType;
		/// <summary>
		/// Specifies the number of digits that a value of this type holds (single value).
		/// </summary>
		public readonly int Precision;
		/// <summary>
		/// Specifies the Byte to be prepended to any literal values of this type to inline them into insert/update statements.<br />
		/// For example, for string-based type, the prefix would be <code>'</code> single-quote.
		/// </summary>
		public readonly string LiteralPrefix;
		/// <summary>
		/// Specifies the Byte to be appended to any literal values of this type... see <code>LiteralPrefix</code>
		/// </summary>
		public readonly string LiteralSuffix;
		/// <summary>
		/// Specifies if the <code>CREATE TABLE</code> can be called for this type with some extra params.<br />
		/// Example: varchar(50), numeric(27,3)
		/// </summary>
		public readonly string CreateParams;
		/// <summary>
		/// Tells if this type can be null in DB and if this column supports <code>null</code> values or not
		/// (i.e. a not-null constraint is applied).
		/// </summary>
		public readonly int Nullable;
		/// <summary>
		/// Some types support searching the DB for values of this type... example: unsigned int cannot hold negative
		/// values, so it cannot be searched for on negative values.
		/// </summary>
		public readonly int Searchable;
		/// <summary>
		/// the name of the type in the DB/Resource to construct the table creation statement as well as
		/// metadata query result set with the ODBC/JDBC types...
		/// </summary>
		public readonly string TypeName;
		/// <summary>
		/// Currently not used... "For user-defined type, it should be localized name."
		/// </summary>
		public readonly string LocalTypeName;
		/// <summary>
		/// Used if {?{@code #getSqlDateTimeSub()} is
		/// {@code DatabaseMetaData.typeSub_SQL_INTERVAL}}.
		/// </summary>
		public readonly int? IntervalPrecision;
		/// <summary>
		/// Used to specify if the values of this type are case-sensitive for search purposes...
		/// </summary>
		public readonly bool? CaseSensitive;
		/// <summary>
		/// Used to specify if this type can have unsigned values...
		/// </summary>
		public readonly bool? UnsignedAttribute;
		/// <summary>
		/// Used to specify if this type has fixed precision/scale or can they be specified by the user (in the create params)
		/// </summary>
		public readonly bool? FixedPrecScale;
		/// <summary>
		/// Used to specify if this type can be set to auto-increment (typically for integers)
		/// </summary>
		public readonly bool? AutoIncrement;
		/// <summary>
		/// Used to specify the lowest scale used for this type (i.e. for non-fractional types the scale would be 0)
		/// </summary>
		public readonly int? MinimumScale;
		/// <summary>
		/// Used to specify the max length of the scale in this type (could be 0)
		/// </summary>
		public readonly int? MaximumScale;
		/// <summary>
		/// Only used for datetime-based types when the type is a DateTime type...
		/// specifies whether this is a date, datetime, or time type
		/// </summary>
		public readonly int? SqlDateTimeSub;
		/// <summary>
		/// Used for types that essentially holds integers (even int1 (byte) holds an integer....), specifies
		/// the radix to the actual number stored in the specified precision.
		/// </summary>
		public readonly int? NumPrecRadix;
		/// <summary>
		/// Creates a type whose SQL data type is its data type and that has no interval precision.
		/// </summary>
		/// <seealso cref="DataTypeInfo(string, int, int, string, string, string, int, bool?, int, bool?, bool?, bool?, string, int?, int?, int, int?, int?, int?)"/>
		public
		DataTypeInfo(string typeName, int dataType, int precision, string literalPrefix, string literalSuffix, string createParams, int nullable, bool? caseSensitive, int searchable, bool? unsignedAttribute, bool? fixedPrecScale, bool? autoIncrement, string localTypeName, int? minimumScale, int? maximumScale, int? sqlDateTimeSub, int? numPrecRadix)
			: this(typeName, dataType, precision, literalPrefix, literalSuffix, createParams, nullable, caseSensitive, searchable, unsignedAttribute, fixedPrecScale, autoIncrement, localTypeName, minimumScale, maximumScale, dataType, sqlDateTimeSub, numPrecRadix, null) {
		}
		/// <summary>
		/// Creates a type with its own SQL data type and interval precision, unlike the 17-parameter constructor,
		/// which makes <code>sqlDataType = dataType</code>.
		/// </summary>
		/// <seealso cref="DataTypeInfo(string, int, int, string, string, string, int, bool?, int, bool?, bool?, bool?, string, int?, int?, int?, int?)"/>
		public
		DataTypeInfo(string typeName, int dataType, int precision, string literalPrefix, string literalSuffix, string createParams, int nullable, bool? caseSensitive, int searchable, bool? unsignedAttribute, bool? fixedPrecScale, bool? autoIncrement, string localTypeName, int? minimumScale, int? maximumScale, int sqlDataType, int? sqlDateTimeSub, int? numPrecRadix, int? intervalPrecision) {
			// Fields are copied as given; no range or consistency check is made, so callers must
			// pass values that agree with each other.
			TypeName = typeName;
			DataType = dataType;
			Precision = precision;
			LiteralPrefix = literalPrefix;
			LiteralSuffix = literalSuffix;
			CreateParams = createParams;
			Nullable = nullable;
			CaseSensitive = caseSensitive;
			Searchable = searchable;
			UnsignedAttribute = unsignedAttribute;
			FixedPrecScale = fixedPrecScale;
			AutoIncrement = autoIncrement;
			LocalTypeName = localTypeName;
			MinimumScale = minimumScale;
			MaximumScale = maximumScale;
			// In the 17-parameter constructor this value is the data type, so both fields hold the
			// same code unless the full constructor is used.
			SQLDataType = sqlDataType;
			SqlDateTimeSub = sqlDateTimeSub;
			NumPrecRadix = numPrecRadix;
			// The shorter constructor always passes null here, so only the full constructor sets
			// an interval precision.
			IntervalPrecision = intervalPrecision;
		}
	}
}
