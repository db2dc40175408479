/*
 * Describes the data types available on a connection and maps a column to a native type name.
 * GetSupportedDataTypes returns a fixed table of sixteen DataTypeInfo entries, or null when the
 * platform matches odbc. GetDataTypeName uses that table only after the connection opts into
 * native types, and it prefers a SystemDataType value carried on the column itself. The opt-in is
 * read lazily from the SupportNativeDataType connection property and cached, so a lookup made
 * before SetConnection caches false. No conversions are offered.
 */
using System;

using EvdeFen.Sql;

using SqlNormalization;

namespace SqlNormalization
{
	internal class DataTypeExtension : IDataTypeExtension, ISupportConnection
	{
		/// <summary>
		/// Set through ISupportConnection and read only when the native-type flag is first
		/// computed.
		/// </summary>
		private IDataConnection connection;

		/// <summary>
		/// Null until first queried, then the cached answer for the life of this object.
		/// </summary>
		private System.Nullable<bool> supportsNativeDataTypes = null;

		private string platform = null;

		public void SetConnection(IDataConnection a)
		{
			connection = a;
		}

		public IDataConnection GetConnection()
		{
			return connection;
		}

		/// <summary>
		/// The platform only decides whether GetSupportedDataTypes returns a table at all.
		/// </summary>
		public virtual void SetPlatform(string a)
		{
			platform = a;
		}

		public virtual DataTypeInfo[] GetSupportedDataTypes()
		{
			// On a platform matching odbc, no table is offered, so GetDataTypeName returns null
			// for any column without SystemDataType.
			if (StringHelper.IsKeyMatch("odbc", platform))
			{
				return null;
			}
			// A new array is built on every call, so callers may change the result without
			// affecting later lookups. Order matters because GetDataTypeName takes the first entry
			// whose DataType equals the column's.
			return new DataTypeInfo[]
			{
				new DataTypeInfo("tinyint", 14, 3, null, null, null, 1, new System.Nullable<bool>(false), 2, new System.Nullable<bool>(false), new System.Nullable<bool>(false), new System.Nullable<bool>(false), "tinyint", new System.Nullable<int>(0), new System.Nullable<int>(0), default(System.Nullable<int>), new System.Nullable<int>(10)),
				new DataTypeInfo("smallint", 10, 5, null, null, null, 1, new System.Nullable<bool>(false), 2, new System.Nullable<bool>(false), new System.Nullable<bool>(false), new System.Nullable<bool>(false), "smallint", new System.Nullable<int>(0), new System.Nullable<int>(0), default(System.Nullable<int>), new System.Nullable<int>(10)),
				new DataTypeInfo("int", 11, 10, null, null, null, 1, new System.Nullable<bool>(false), 2, new System.Nullable<bool>(false), new System.Nullable<bool>(false), new System.Nullable<bool>(false), "int", new System.Nullable<int>(0), new System.Nullable<int>(0), default(System.Nullable<int>), new System.Nullable<int>(10)),
				new DataTypeInfo("bigint", 12, 19, null, null, null, 1, new System.Nullable<bool>(false), 2, new System.Nullable<bool>(false), new System.Nullable<bool>(false), new System.Nullable<bool>(false), "bigint", new System.Nullable<int>(0), new System.Nullable<int>(0), default(System.Nullable<int>), new System.Nullable<int>(10)),
				new DataTypeInfo("float", 15, 7, null, null, null, 1, new System.Nullable<bool>(false), 2, new System.Nullable<bool>(false), new System.Nullable<bool>(false), new System.Nullable<bool>(false), "float", default(System.Nullable<int>), default(System.Nullable<int>), default(System.Nullable<int>), new System.Nullable<int>(2)),
				new DataTypeInfo("double", 8, 15, null, null, null, 1, new System.Nullable<bool>(false), 2, new System.Nullable<bool>(false), new System.Nullable<bool>(false), new System.Nullable<bool>(false), "double", default(System.Nullable<int>), default(System.Nullable<int>), default(System.Nullable<int>), new System.Nullable<int>(10)),
				new DataTypeInfo("numeric", 21, 38, null, null, null, 1, new System.Nullable<bool>(false), 2, new System.Nullable<bool>(false), new System.Nullable<bool>(false), new System.Nullable<bool>(false), "numeric", new System.Nullable<int>(0), new System.Nullable<int>(38), default(System.Nullable<int>), new System.Nullable<int>(10)),
				new DataTypeInfo("decimal", 7, 38, null, null, null, 1, new System.Nullable<bool>(false), 2, new System.Nullable<bool>(false), new System.Nullable<bool>(false), new System.Nullable<bool>(false), "decimal", new System.Nullable<int>(0), new System.Nullable<int>(38), default(System.Nullable<int>), new System.Nullable<int>(10)),
				new DataTypeInfo("bit", 3, 1, null, null, null, 1, new System.Nullable<bool>(false), 2, default(System.Nullable<bool>), new System.Nullable<bool>(false), default(System.Nullable<bool>), "bit", new System.Nullable<int>(0), new System.Nullable<int>(0), default(System.Nullable<int>), default(System.Nullable<int>)),
				new DataTypeInfo("date", 5, 10, "'", "'", null, 1, new System.Nullable<bool>(false), 3, default(System.Nullable<bool>), new System.Nullable<bool>(false), default(System.Nullable<bool>), "date", default(System.Nullable<int>), new System.Nullable<int>(0), new System.Nullable<int>(1), default(System.Nullable<int>)),
				new DataTypeInfo("datetime", 6, 27, "'", "'", null, 1, new System.Nullable<bool>(false), 3, default(System.Nullable<bool>), new System.Nullable<bool>(false), default(System.Nullable<bool>), "datetime", new System.Nullable<int>(0), new System.Nullable<int>(7), new System.Nullable<int>(3), default(System.Nullable<int>)),
				new DataTypeInfo("time", 17, 16, "'", "'", null, 1, new System.Nullable<bool>(false), 3, default(System.Nullable<bool>), new System.Nullable<bool>(false), default(System.Nullable<bool>), "time", new System.Nullable<int>(0), new System.Nullable<int>(7), new System.Nullable<int>(0), default(System.Nullable<int>)),
				new DataTypeInfo("varchar", 16, 2000, "'", "'", null, 1, new System.Nullable<bool>(false), 3, default(System.Nullable<bool>), new System.Nullable<bool>(false), default(System.Nullable<bool>), "varchar", default(System.Nullable<int>), default(System.Nullable<int>), default(System.Nullable<int>), default(System.Nullable<int>)),
				new DataTypeInfo("char", 23, 2000, "'", "'", null, 1, new System.Nullable<bool>(false), 3, default(System.Nullable<bool>), new System.Nullable<bool>(false), default(System.Nullable<bool>), "char", default(System.Nullable<int>), default(System.Nullable<int>), default(System.Nullable<int>), default(System.Nullable<int>)),
				new DataTypeInfo("binary", 1, 2000, null, null, null, 1, new System.Nullable<bool>(false), 2, default(System.Nullable<bool>), new System.Nullable<bool>(false), default(System.Nullable<bool>), "binary", default(System.Nullable<int>), default(System.Nullable<int>), default(System.Nullable<int>), default(System.Nullable<int>)),
				new DataTypeInfo("uuid", 9, 2000, null, null, null, 1, new System.Nullable<bool>(false), 2, default(System.Nullable<bool>), new System.Nullable<bool>(false), default(System.Nullable<bool>), "binary", default(System.Nullable<int>), default(System.Nullable<int>), default(System.Nullable<int>), default(System.Nullable<int>))
			};
		}

		public virtual string GetDataTypeName(ColumnInfo a)
		{
			// Returns null whenever native types are off, even if the column carries a
			// SystemDataType.
			if (!SupportsNativeDataTypes())
			{
				return null;
			}
			// A type name supplied on the column wins over the table.
			string text = a.GetExtraInfo("SystemDataType");
			if (text != null)
			{
				return text;
			}
			DataTypeInfo[] supportedDataTypes = GetSupportedDataTypes();
			if (supportedDataTypes != null)
			{
				// Linear scan of the table. A column whose data type equals the DataType of the
				// int entry yields that entry's TypeName, and a code with no entry yields null.
				for (int i = 0; i < supportedDataTypes.Length; i++)
				{
					if (a.GetDataType() == supportedDataTypes[i].DataType)
					{
						return supportedDataTypes[i].TypeName;
					}
				}
			}
			return null;
		}

		/// <summary>
		/// Always declines conversion, which matches ConvertTo returning null for any input.
		/// </summary>
		public virtual bool CanConvertTo(ColumnInfo a, int c)
		{
			return false;
		}

		public virtual object ConvertTo(object a, ColumnInfo c, int d)
		{
			return null;
		}

		protected internal bool SupportsNativeDataTypes()
		{
			// Computed once; later calls return the cached value without touching the connection.
			if (!supportsNativeDataTypes.HasValue)
			{
				try
				{
					// The property value goes through StringHelper.Qc with false as the fallback.
					supportsNativeDataTypes = new System.Nullable<bool>(StringHelper.Qc(connection.GetConnectionProperty("SupportNativeDataType"), false));
				}
				catch (Exception)
				{
					// Any failure, including a missing connection, is cached as false and never
					// retried.
					supportsNativeDataTypes = new System.Nullable<bool>(false);
				}
			}
			return supportsNativeDataTypes.Value;
		}
	}
}
