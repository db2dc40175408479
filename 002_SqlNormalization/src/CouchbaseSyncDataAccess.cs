/*
 * Adapts the shared data access layer to a provider picked out by connection string text. It
 * reports fixed provider and data access names, turns on history mode on top of the base options
 * and gives temp tables no name prefix. It maps six SQL types for table creation. Dropping a table
 * first probes for the table's columns and issues a DROP only when that probe finds some.
 */
using System;
using EvdeFen.Sql;

namespace SqlNormalization {
	
	class CouchbaseSyncDataAccess : BaseDataAccess {
		public CouchbaseSyncDataAccess(IDataConnection dbConnection) : base(dbConnection){ }
		
		public override string GetProviderName() {
			return "SyncCouchbase";
		}
		
		/// <summary>
		/// Returns false for a null or empty string; otherwise true when either marker text appears
		/// anywhere in the string, ignoring case, so a string containing "synccouchbase" matches.
		/// </summary>
		public static bool IsCouchbaseProvider(string constr) {
			return !StringHelper.IsNullOrEmpty(constr)&&(StringHelper.ContainsIgnoreCase(constr, "SyncCouchbase")||StringHelper.ContainsIgnoreCase(constr, "System.Data.CData.CouchbaseSync"));
		}
		
		/// <summary>
		/// Starts from the base options and changes only SupportsHistoryMode, so every other base
		/// setting carries through.
		/// </summary>
		public override RealDbOption GetRealDbOptions() {
			RealDbOption result=base.GetRealDbOptions();
			result.SupportsHistoryMode=true;
			return result;
		}
		
		public override string GetDataAccessName() {
			return "CDATASyncCouchbaseDataAccess";
		}
		
		/// <summary>
		/// Returns an empty prefix whatever isLocalTemp says.
		/// </summary>
		public override string GetTempTablePrefix(bool isLocalTemp) {
			return "";
		}

		/// <summary>
		/// Of these entries, only VARCHAR is marked not best match, and only it takes a length
		/// through its "{0}" create format.
		/// </summary>
		protected internal override DataTypeList GetDataTypeMappings() {
			DataTypeList list=new DataTypeList();
			
			// BYTE.
			list.Add(new DataTypeInfo2 {
				TypeName="VARCHAR",
				ProviderDbType=16/* varchar/nvarchar SQLTYPE*/,
				ColumnSize=int.MaxValue/* max VARCHAR */,
				CreateFormat="VARCHAR({0})",
				CreateParameters="length",
				DataType="VARCHAR",
				IsBestMatch=false,
				IsFixedPrecisionScale=true,
				DefaultPrecision=null,
				DefaultScale=null
			});
			
			// BOOLEAN.
			list.Add(new DataTypeInfo2 {
				TypeName="BIT",
				ProviderDbType=3/* bit SQLTYPE */,
				ColumnSize=1/* bit = 1 */,
				CreateFormat="BIT",
				CreateParameters=null,
				DataType="BIT",
				IsBestMatch=true,
				IsFixedPrecisionScale=true,
				DefaultPrecision=null,
				DefaultScale=null
			});
			
			// INTEGER.
			list.Add(new DataTypeInfo2 {
				TypeName="INTEGER",
				ProviderDbType=11/* int32 SQLTYPE */,
				ColumnSize=10/* max digits in int. */,
				CreateFormat="INTEGER",
				CreateParameters=null,
				DataType="INTEGER",
				IsBestMatch=true,
				IsFixedPrecisionScale=true,
				DefaultPrecision=null,
				DefaultScale=null
			});
			
			// DATETIME.
			list.Add(new DataTypeInfo2 {
				TypeName="DATE",
				ProviderDbType=5/* date SQLTYPE */,
				ColumnSize=3,
				CreateFormat="DATE",
				CreateParameters=null,
				DataType="DATE",
				IsBestMatch=true,
				IsFixedPrecisionScale=true,
				DefaultPrecision=null,
				DefaultScale=null
			});
			list.Add(new DataTypeInfo2 {
				TypeName="TIME",
				ProviderDbType=17/* time SQLTYPE */,
				ColumnSize=5,
				CreateFormat="TIME",
				CreateParameters=null,
				DataType="TIME",
				IsBestMatch=true,
				IsFixedPrecisionScale=true,
				DefaultPrecision=null,
				DefaultScale=null
			});
			list.Add(new DataTypeInfo2 {
				TypeName="TIMESTAMP",
				ProviderDbType=6/* timestamp SQLTYPE */,
				ColumnSize=8,
				CreateFormat="TIMESTAMP",
				CreateParameters=null,
				DataType="TIMESTAMP",
				IsBestMatch=true,
				IsFixedPrecisionScale=true,
				DefaultPrecision=null,
				DefaultScale=null
			});
			
			return list;
		}


		/// <summary>
		/// The table counts as existing only when GetColumns returns at least one column. Any
		/// exception during that probe is swallowed and treated as absence, so no DROP is
		/// attempted. The drop is built as a statement, rendered to text by SqlBuilder, parsed
		/// again into a SQLQuery and then executed.
		/// </summary>
		public override void DropTableIfExists(SqlTable tbl, bool ignoreError) {
			bool tableExisted=false;
			try {
				ColumnInfo[] columns=this.GetColumns(tbl.GetCatalog(), tbl.GetSchema(), tbl.GetName(), null);
				if (columns != null) {
					if (columns.Length > 0) {
						tableExisted=true;
					}
				}
			}
			catch (Exception) { }

			if (tableExisted) {
				SqlDropStatement drop=new SqlDropStatement(null);
				drop.SetTable(tbl);

				SqlBuilder builder=SqlBuilder.CreateBuilder();
				builder.SetStatement(drop);
				
				SQLQuery q=new SQLQuery(SqlParser.Parse(builder.Build()), 1);
				ExecuteWithDefaultTimeout(q, null, 0);
			}
		}
	}
}
