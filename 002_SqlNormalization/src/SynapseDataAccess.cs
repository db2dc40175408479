/*
 * Adapts the shared data access layer to a provider picked out by connection string text. It marks
 * the store as a real database that runs DDL outside transactions. A load that names key columns
 * switches to explicit key mode. Merges read the source table's columns and pick key columns, then
 * build MERGE statements from a source alias S into a destination alias D. Wide merges are split
 * in two and very wide ones are refused. The catalog and schema come from two metadata queries run
 * in order. A statement modifier drops key flags from CREATE TABLE statements that declare several
 * keys.
 */
using System;
using EvdeFen.Sql;
using System.Data.Common;

namespace SqlNormalization { 
	class SynapseDataAccess : BaseDataAccess {


	
	public SynapseDataAccess(IDataConnection oo) : base(oo){ }

	/// <summary>
	/// Base options are kept except for these two flags.
	/// </summary>
	public override RealDbOption GetRealDbOptions() {
		RealDbOption ik = base.GetRealDbOptions();
		ik.SupportDDLInTransaction = false;
		ik.IsRealDb = true;
		return ik;
	}


	public override string GetDataAccessName() {
		return "CDATASynapseDataAccess";
	}

	/// <summary>
	/// When no key mode is set but key columns are supplied, KeyMode becomes 1 before the base load
	/// runs. PrepareMerge then builds the merge keys from those column names rather than from table
	/// metadata.
	/// </summary>
	public override ResultBuffer ExecuteLoad(IResultSet pq, SqlTable iz, LoadOptions ml) {
		if (ml.KeyMode == 0) {
			if (ml.KeyColumns != null) {
				if (ml.KeyColumns.Length > 0) {
					ml.KeyMode = 1;
				}
			}
		}
		return base.ExecuteLoad(pq, iz, ml);
	}

	public override string GetProviderName() {
		return "CDATASynapse";
	}

	/// <summary>
	/// The returned modifier rewrites key flags in CREATE TABLE statements; see
	/// SynapseStatementModifier.
	/// </summary>
	protected internal override DataAccessOptions2 CreateStatementModifier() {
		return new SynapseStatementModifier(this, true, true);
	}
	/// <summary>
	/// Columns are read from pw, and pw is passed to MergeTable as the source. Each name part of
	/// the destination iq is normalized before the merge. Key columns come from ml.KeyColumns when
	/// KeyMode is 1, and from the columns that report GetIsKey otherwise.
	/// </summary>
	public override void PrepareMerge(SqlTable pw, SqlTable iq, LoadOptions ml) {
		// Setup column & key info for merge.
		SqlTable ip=SqlTable.CreateBuilder(NormalizeIdentifier(iq.GetCatalog()), NormalizeIdentifier(iq.GetSchema()), NormalizeIdentifier(iq.GetName())).Build();
		
		ColumnInfo[] qo=GetColumns(pw.GetCatalog(), pw.GetSchema(), pw.GetName(), null);
		ColumnInfo[] ss=null;

		// Create all key meta.
		if (ml.KeyMode == 1) {
			// KeyMode 1 expects ml.KeyColumns to be set; each key is made from its name alone,
			// used as both constructor arguments.
			ss=new ColumnInfo[ml.KeyColumns.Length];
			for (int ir=0; ir < ss.Length; ir++) {
				ss[ir]=new ColumnInfo(ml.KeyColumns[ir], ml.KeyColumns[ir]);
			}
		}
		else {
			// tv is sized for the worst case of every column being a key, then trimmed. Example:
			// five columns with keys at positions 0 and 3 give us=2 and a two-element ss.
			ColumnInfo[] tv=new ColumnInfo[qo.Length];
			int us=0;
			foreach (ColumnInfo eef in qo) {
				if (eef.GetIsKey()) {
					tv[us++]=eef;
				}
			}
			ss=new ColumnInfo[us];
			Array.Copy(tv, 0, ss, 0, us);
		}

		this.MergeTable(pw, ip, qo, ss, ml);
	}
	/// <summary>
	/// The column count is checked before any SQL is built, so a merge of more than 1020 columns
	/// fails with no statement run. One pass over the columns then fills four fragments: the ON
	/// conditions, the SET list, the INSERT column list and the VALUES list.
	/// </summary>
	public override void MergeTable(SqlTable rw, SqlTable uq, ColumnInfo[] iq, ColumnInfo[] ip, LoadOptions nl) {
		if (iq.Length > 1020) {
			throw ErrorMessages.CreateException(GetProviderName(), "Failed to merge temp table '{0}' to table '{1}'. Error message: [{2}].", rw.GetFullName(), BuildTableName(uq), ErrorMessages.FormatMessage("Azure Synapse does not support merging with column counts over 1020.", new object[0]));
		}

		// Parameters.
		string srcTable=BuildTableName(rw);
		string srcAlias="S";
		string destTable=BuildTableName(uq);
		string destAlias="D";
		
		SqlTextBuilder ae=new SqlTextBuilder(); // on-conditions.
		SqlTextBuilder mq=new SqlTextBuilder(); // update-braches.
		SqlTextBuilder ks=new SqlTextBuilder(); // insert-branch-left.
		SqlTextBuilder lr=new SqlTextBuilder(); // insert-branch-right.
		// Every column goes into both insert lists. A key column adds a condition to the ON
		// clause, joined with AND, and any other column adds an assignment to the SET list.
		// Example: Id (key) and Name give ON D.Id=S.Id, SET D.Name=S.Name, INSERT (Id,Name) VALUES
		// (S.Id,S.Name), with names quoted by QuoteIdentifier.
		foreach (ColumnInfo eef in iq) {
			string columnName=eef.GetColumnName();
			string qualifiedName=QuoteIdentifier(columnName);
			
			if (ks.Length() > 0) {
				ks.Append(",");
			}
			ks.Append(qualifiedName);

			// A column is a key when its name is found in ip. The match honours nl.IgnoreCase.
			bool isKey=(SqlSchemaHelper.FindColumnIndex(ip, columnName, nl.IgnoreCase) != -1);
			if (isKey) {
				if (ae.Length() > 0) {
					ae.Append(" AND ");
				}
				ae.Append(destAlias).Append(".").Append(qualifiedName).Append("=").Append(srcAlias).Append(".").Append(qualifiedName);
			}
			else {
				if (mq.Length() > 0) {
					mq.Append(",");
				}
				mq.Append(destAlias).Append(".").Append(qualifiedName).Append("=").Append(srcAlias).Append(".").Append(qualifiedName);	
			}
			

			if (lr.Length() > 0) {
				lr.Append(",");
			}
			lr.Append(srcAlias).Append(".").Append(qualifiedName);
		}

		// Divide into multiple statements if column count over 510.
		if (iq.Length > 510) {
			// Above 510 columns, update and insert run as two MERGE statements, with the update
			// first. The later insert-only MERGE therefore adds just the rows that still have no
			// match. With no non-key columns the update statement is skipped.
			if (mq.Length() > 0) {
				SqlTextBuilder zu=new SqlTextBuilder();
				zu.Append("MERGE INTO ")
					.Append(destTable)
					.Append(" AS ")
					.Append(destAlias)
					.Append(" USING ")
					.Append(" ")
					.Append(srcTable)
					.Append(" AS ")
					.Append(srcAlias)
					.Append(" ON (")
						.Append(ae)
					.Append(")")
					.Append(" WHEN MATCHED THEN")
						.Append(" UPDATE SET ")
					.Append(mq)
					.Append(";");
				SQLQuery ht=new SQLQuery(SqlParser.Parse(zu.ToString()), 1);
				ExecuteWithDefaultTimeout(ht, null, 0);
			}


			// Insert if nothing.
			SqlTextBuilder nu=new SqlTextBuilder();
			// This statement carries only the WHEN NOT MATCHED branch. Example: 600 columns, 598
			// of them non-key, run two statements in total.
			nu.Append("MERGE INTO ")
				.Append(destTable)
				.Append(" AS ")
				.Append(destAlias)
				.Append(" USING ")
				.Append(" ")
				.Append(srcTable)
				.Append(" AS ")
				.Append(srcAlias)
				.Append(" ON (")
					.Append(ae)
				.Append(")")
				.Append(" WHEN NOT MATCHED THEN")
					.Append(" INSERT (")
					.Append(ks)
					.Append(")")
					.Append(" VALUES (")
					.Append(lr)
					.Append(");");
			SQLQuery rs=new SQLQuery(SqlParser.Parse(nu.ToString()), 1);
			ExecuteWithDefaultTimeout(rs, null, 0);	
		}
		else {
			// Build the final merge statement.
			SqlTextBuilder bv=new SqlTextBuilder();
			// At 510 columns or fewer, one statement holds both branches. The WHEN MATCHED clause
			// is added only when the SET list has content, so a table whose columns are all keys
			// gets an insert-only MERGE.
			bv.Append("MERGE INTO ")
				.Append(destTable)
				.Append(" AS ")
				.Append(destAlias)
				.Append(" USING ")
				.Append(" ")
				.Append(srcTable)
				.Append(" AS ")
				.Append(srcAlias)
				.Append(" ON (")
					.Append(ae)
				.Append(")")
				.Append(mq.Length() > 0 ? " WHEN MATCHED THEN UPDATE SET "+mq : "")
				.Append(" WHEN NOT MATCHED THEN")
					.Append(" INSERT (")
					.Append(ks)
					.Append(")")
					.Append(" VALUES (")
					.Append(lr)
					.Append(");");
			SQLQuery os=new SQLQuery(SqlParser.Parse(bv.ToString()), 1);
			ExecuteWithDefaultTimeout(os, null, 0);
		}
	}

	/// <summary>
	/// Same probe-then-drop flow as elsewhere: a failed or empty column lookup means no DROP is
	/// issued.
	/// </summary>
	public override void DropTableIfExists(SqlTable iw, bool ss) {
		bool qo=false;
		try {
			
			ColumnInfo[] yc=this.GetColumns(iw.GetCatalog(), iw.GetSchema(), iw.GetName(), null);
			if (yc != null) {
				if (yc.Length > 0) {
					qo=true;
				}
			}
		}
		catch (Exception) { }

		if (qo) {
			SqlDropStatement mww=new SqlDropStatement(null);
			mww.SetTable(iw);
			SqlBuilder enor=SqlBuilder.CreateBuilder();
			enor.SetStatement(mww);
			SQLQuery ib=new SQLQuery(SqlParser.Parse(enor.Build()), 1);
			ExecuteWithDefaultTimeout(ib, null, 0);
		}
	}
	public override string GetTempTablePrefix(bool ss) {
		return "";
	}

	
	/// <summary>
	/// Two lookups run in order. sys_options names which connection properties hold the catalog and
	/// the schema, defaulting to "catalog" and "schema". sys_connection_properties then supplies
	/// the values under those names. The result is {catalog, schema}: the catalog stays null and
	/// the schema "dbo" when no row matches. Query failures are logged and rethrown, while failures
	/// when closing are only logged.
	/// </summary>
	protected internal override string[] GetCatalogAndSchema() {
		DbConnection c=base.GetDbConnection();
		string catPropKey="catalog";
		string schPropKey="schema";

		string query="select * from sys_options";
		DbCommand command=null;
		DbDataReader dataReader=null;

		try {
			command=c.CreateCommand();
			command.CommandText=query;
			dataReader=command.ExecuteReader();

			// Each row is checked against both option names, and the current key is passed as the
			// fallback for an empty value.
			while (dataReader.Read()) {
				if (StringHelper.IsKeyMatch(dataReader["Name"].ToString(), "CatalogProperty")) {
					catPropKey=StringHelper.NullToEmpty(dataReader["Value"].ToString(), catPropKey);
				}
				if (StringHelper.IsKeyMatch(dataReader["Name"].ToString(), "SchemaProperty")) {
					schPropKey=StringHelper.NullToEmpty(dataReader["Value"].ToString(), schPropKey);
				}
			}
		}
		catch (System.Exception ex) {
			this.WriteLog("Failed to get the sys_options info, error message: "+StringHelper.GetMessage(ex), 3);
			throw;
		}
		finally {
			try {
				if (dataReader != null) {
					dataReader.Close();
				}
				if (command != null)
				{
				command.Dispose();
				}
			}
			catch (System.Exception ex) {
				this.WriteLog("Failed to close the result set after getting the sys_options info, error message: "+StringHelper.GetMessage(ex), 3);
			}
		}

		// command and dataReader are reused; the first finally block has already closed them, so
		// they are simply reassigned here.
		query="select * from sys_connection_properties";
		try {
			command=c.CreateCommand();
			command.CommandText=query;
			dataReader=command.ExecuteReader();

			
			string catValue=null;
			string schValue="dbo";
			// Because of the else-if, a row matching the catalog key is never checked against the
			// schema key. If both keys name the same property, only the catalog receives its
			// value.
			while (dataReader.Read()) {
				if (StringHelper.IsKeyMatch(dataReader["Name"].ToString(), catPropKey)) {
					catValue=StringHelper.NullToEmpty(dataReader["Value"].ToString(), null);
				}
				else if (StringHelper.IsKeyMatch(dataReader["Name"].ToString(), schPropKey)) {
					schValue=StringHelper.NullToEmpty(dataReader["Value"].ToString(), null);
				}
			}

			return new string[] { catValue, schValue };
		}
		catch (System.Exception ex) {
			this.WriteLog("Failed to get the sys_connection_properties info, error message: "+StringHelper.GetMessage(ex), 3);
			throw;
		}
		finally {
			try {
				if (dataReader != null) {
					dataReader.Close();
				}
				if (command != null)
				{
				command.Dispose();
				}
			}
			catch (System.Exception ex) {
				this.WriteLog("Failed to close the result set after getting the sys_connection_properties info, error message: "+StringHelper.GetMessage(ex), 3);
			}
		}
	}


	/// <summary>
	/// Several entries share a type name and differ in size and best-match flag. A bounded form
	/// takes a length, and an unbounded form takes "max length" and is marked best match.
	/// NativeTypeNames lists the native type names each entry covers.
	/// </summary>
	protected internal override DataTypeList GetDataTypeMappings() {
		DataTypeList nq=new DataTypeList();

		// BYTE.
		nq.Add(new DataTypeInfo2 {
			TypeName="nvarchar",
			ProviderDbType=16/* varchar/nvarchar SQLTYPE*/,
			ColumnSize=4000/* use max NVARCHAR */,
			CreateFormat="nvarchar({0})",
			CreateParameters="length",
			DataType="VARCHAR",
			IsBestMatch=false,
			IsFixedPrecisionScale=true,
			DefaultPrecision=null,
			DefaultScale=null,
			NativeTypeNames=new string[] {
				"nvarchar",
				"varchar"
			}
		});
		// Uses provider code 23 and DataType CHAR, which keeps fixed-length text apart from the
		// varchar entries that share length 4000.
		nq.Add(new DataTypeInfo2 {
			TypeName="nchar",
			ProviderDbType=23/* Different from varchar */,
			ColumnSize=4000/* use max NVARCHAR */,
			CreateFormat="nchar({0})",
			CreateParameters="length",
			DataType="CHAR",
			IsBestMatch=false,
			IsFixedPrecisionScale=true,
			DefaultPrecision=null,
			DefaultScale=null,
			NativeTypeNames=new string[] {
				"char",
				"nchar"
			}
		});
		// Unbounded counterpart of the first nvarchar entry: size int.MaxValue, create format
		// without a length, best match, covering both varchar and char native names.
		nq.Add(new DataTypeInfo2 {
			TypeName="nvarchar",
			ProviderDbType=16/* varchar/nvarchar SQLTYPE*/,
			ColumnSize=int.MaxValue/* max NVARCHAR. */,
			CreateFormat="nvarchar",
			CreateParameters="max length",
			DataType="VARCHAR",
			IsBestMatch=true,
			IsFixedPrecisionScale=true,
			DefaultPrecision=null,
			DefaultScale=null,
			NativeTypeNames=new string[] {
				"nvarchar",
				"varchar",
				"char",
				"nchar"
			}
		});
				// Takes source code 16 but provider code 23 with DataType CHAR, so it creates an
				// unbounded nvarchar column for that code pairing.
				nq.Add(new DataTypeInfo2 {
			TypeName="nvarchar",
			SourceTypeCode=16/* varchar/nvarchar SQLTYPE*/,
			ProviderDbType=23,
			ColumnSize=int.MaxValue/* max NVARCHAR. */,
			CreateFormat="nvarchar",
			CreateParameters="max length",
			DataType="CHAR",
			IsBestMatch=true,
			IsFixedPrecisionScale=true,
			DefaultPrecision=null,
			DefaultScale=null,
			NativeTypeNames=new string[] {
				"nvarchar",
				"varchar",
				"char",
				"nchar",
			}
		});
		
		// XML
		nq.Add(new DataTypeInfo2 {
			TypeName="XML",
			SourceTypeCode=65537,
			ProviderDbType=65537,
			ColumnSize=int.MaxValue/* max NVARCHAR */,
			CreateFormat="XML",
			CreateParameters=null,
			DataType="XML",
			IsBestMatch=true,
			IsFixedPrecisionScale=true,
			DefaultPrecision=null,
			DefaultScale=null,
		});

		// BOOLEAN.
		nq.Add(new DataTypeInfo2 {
			TypeName="bit",
			ProviderDbType=3/* bit SQLTYPE */,
			ColumnSize=1/* bit = 1 */,
			CreateFormat="bit",
			CreateParameters=null,
			DataType="BIT",
			IsBestMatch=true,
			IsFixedPrecisionScale=true,
			DefaultPrecision=null,
			DefaultScale=null,
			NativeTypeNames=new string[] {"bit"}
		});

		// BINARY.
		nq.Add(new DataTypeInfo2 {
			TypeName="binary",
			ProviderDbType=1/* binary SQLTYPE */,
			ColumnSize=8000/* max BINARY. */,
			CreateFormat="binary({0})",
			CreateParameters="length",
			DataType="BINARY",
			IsBestMatch=false,
			IsFixedPrecisionScale=true,
			DefaultPrecision=null,
			DefaultScale=null
		});
		// This and the next two entries all create varbinary. They differ in DataType (BINARY or
		// VARBINARY), in size (bounded to 4000 with a length, or unbounded) and in whether native
		// names are listed.
		nq.Add(new DataTypeInfo2 {
			TypeName="varbinary",
			ProviderDbType=1/* varbinary SQLTYPE */,
			ColumnSize=int.MaxValue/* max varbinary. */,
			CreateFormat="varbinary",
			CreateParameters="max length",
			DataType="BINARY",
			IsBestMatch=true,
			IsFixedPrecisionScale=true,
			DefaultPrecision=null,
			DefaultScale=null
		});
		
		nq.Add(new DataTypeInfo2 {
			TypeName="varbinary",
			ProviderDbType=1/* binary SQLTYPE */,
			ColumnSize=4000/* use max VARBINARY for varbinary. */,
			CreateFormat="varbinary({0})",
			CreateParameters="length",
			DataType="VARBINARY",
			IsBestMatch=false,
			IsFixedPrecisionScale=true,
			DefaultPrecision=null,
			DefaultScale=null,
			NativeTypeNames=new string[] {
				"varbinary"
			}
		});
		nq.Add(new DataTypeInfo2 {
			TypeName="varbinary",
			ProviderDbType=1/* binary SQLTYPE */,
			ColumnSize=int.MaxValue/* max varbinary. */,
			CreateFormat="varbinary",
			CreateParameters="max length",
			DataType="VARBINARY",
			IsBestMatch=true,
			IsFixedPrecisionScale=true,
			DefaultPrecision=null,
			DefaultScale=null,
			NativeTypeNames=new string[] {
				"varbinary"
			}
		});


		
		// INTEGER.
		nq.Add(new DataTypeInfo2 {
			TypeName="bigint",
			ProviderDbType=12/* int64 SQLTYPE */,
			ColumnSize=19/* max digits in long/int64. */,
			CreateFormat="bigint",
			CreateParameters=null,
			DataType="BIGINT",
			IsBestMatch=true,
			IsFixedPrecisionScale=true,
			DefaultPrecision=null,
			DefaultScale=null
		});

		nq.Add(new DataTypeInfo2 {
			TypeName="int",
			ProviderDbType=11/* int32 SQLTYPE */,
			ColumnSize=10/* max digits in int. */,
			CreateFormat="int",
			CreateParameters=null,
			DataType="INTEGER",
			IsBestMatch=true,
			IsFixedPrecisionScale=true,
			DefaultPrecision=null,
			DefaultScale=null
		});

		nq.Add(new DataTypeInfo2 {
			TypeName="smallint",
			ProviderDbType=10/* int16 SQLTYPE */,
			ColumnSize=5/* max digits in short/int16. */,
			CreateFormat="smallint",
			CreateParameters=null,
			DataType="SMALLINT",
			IsBestMatch=true,
			IsFixedPrecisionScale=true,
			DefaultPrecision=null,
			DefaultScale=null
		});
		
		// Source and provider codes differ here, unlike most entries that set only ProviderDbType.
		nq.Add(new DataTypeInfo2 {
			TypeName="tinyint",
			SourceTypeCode=14/* Unsigned int8 XmlTypeCode */,
			ProviderDbType=1014/* Unsigned int8 CDATATYPE */,
			ColumnSize=5/* max digits in int8. */,
			CreateFormat="tinyint",
			CreateParameters=null,
			DataType="UNSIGNED TINYINT",
			IsBestMatch=true,
			IsFixedPrecisionScale=true,
			DefaultPrecision=null,
			DefaultScale=null
		});
		

		// FLOAT.
		nq.Add(new DataTypeInfo2 {
			TypeName="float",
			ProviderDbType=15/* System.Single SQLTYPE */,
			ColumnSize=24/* min precision for float type. */,
			CreateFormat="float({0})",
			CreateParameters="precision",
			DataType="FLOAT",
			IsBestMatch=true,
			IsFixedPrecisionScale=true,
			DefaultPrecision=null,
			DefaultScale=null,
			NativeTypeNames=new string[] {"float", "real"}
		});
		// DOUBLE.
		nq.Add(new DataTypeInfo2 {
			TypeName="float",
			ProviderDbType=8/* double SQLTYPE */,
			ColumnSize=53/* min precision for float(53) type. */,
			CreateFormat="float({0})",
			CreateParameters="precision",
			DataType="DOUBLE",
			IsBestMatch=true,
			IsFixedPrecisionScale=true,
			DefaultPrecision=null,
			DefaultScale=null,
			NativeTypeNames=new string[] {"double", "float"}
		});
		// DECIMAL.
		nq.Add(new DataTypeInfo2 {
			TypeName="decimal",
			ProviderDbType=7/* money SQLTYPE */,
			ColumnSize=38, // Max precision.
			CreateFormat="decimal({0},{1})",
			CreateParameters="precision, scale",
			DataType="DECIMAL",
			IsBestMatch=true,
			IsFixedPrecisionScale=false,
			DefaultPrecision="38", // Precision.
			DefaultScale="0", // Scale.
			NativeTypeNames=new string[] {"decimal", "money",
				"numeric"}
		});
		
		
		// DATETIME.
		nq.Add(new DataTypeInfo2 {
			TypeName="date",
			ProviderDbType=5/* date SQLTYPE */,
			ColumnSize=3,
			CreateFormat="date",
			CreateParameters=null,
			DataType="DATE",
			IsBestMatch=true,
			IsFixedPrecisionScale=true,
			DefaultPrecision=null,
			DefaultScale=null,
			NativeTypeNames=new string[] { "date"}
		});
		// This and the datetime2 entry take a scale through "{0}" and are flagged
		// IsFixedPrecisionScale=false, with ColumnSize 7.
		nq.Add(new DataTypeInfo2 {
			TypeName="time",
			ProviderDbType=17/* time SQLTYPE */,
			ColumnSize=7,
			CreateFormat="time({0})",
			CreateParameters="scale",
			DataType="TIME",
			IsBestMatch=true,
			IsFixedPrecisionScale=false,
			DefaultPrecision=null,
			DefaultScale=null, 
			NativeTypeNames=new string[] { "time"}
		});
		nq.Add(new DataTypeInfo2 {
			TypeName="datetime2",
			ProviderDbType=6/* timestamp SQLTYPE */,
			ColumnSize=7,
			CreateFormat="datetime2({0})",
			CreateParameters="scale",
			DataType="TIMESTAMP",
			IsBestMatch=true,
			IsFixedPrecisionScale=false,
			DefaultPrecision=null,
			DefaultScale=null,
			NativeTypeNames=new string[] { "datetime", "datetime2", "smalldatetime" }
		});

		// Others.
		nq.Add(new DataTypeInfo2 {
			TypeName="uniqueidentifier",
			ProviderDbType=9/* guid sqltype */,
			ColumnSize=16,
			CreateFormat="uniqueidentifier",
			CreateParameters=null,
			DataType="UUID",
			IsBestMatch=false,
			IsFixedPrecisionScale=false,
			DefaultPrecision=null,
			DefaultScale=null,
			NativeTypeNames=new string[] {"uniqueidentifier"}
		});
		
		return nq;
	}
	
	

	/// <summary>
	/// Returns false for a null or empty string; otherwise true when either marker appears in the
	/// string, ignoring case.
	/// </summary>
	public static bool IsSynapseProvider(string vv) {
		return !StringHelper.IsNullOrEmpty(vv)&&(StringHelper.ContainsIgnoreCase(vv, "synapse")||StringHelper.ContainsIgnoreCase(vv, "System.Data.CData.AzureSynapse"));
	}
	}

	/// <summary>
	/// Modify counts the key columns of a CREATE TABLE before handing the statement to the base
	/// modifier, and Visit reads that count for each column definition. With two or more keys every
	/// column loses its key flag; a single key is kept.
	/// </summary>
	sealed class SynapseStatementModifier : DataAccessOptions2 {
		/// <summary>
		/// The number of key columns in the current CREATE TABLE statement.
		/// </summary>
		private int keyColumnCount=0;
		public SynapseStatementModifier(RealDbDataAccess tn, bool txn, bool insertParams) : base(tn, txn, insertParams) {}

		protected override bool Modify (EvdeFen.Sql.SqlStatement zzv) {
			// The count is reset for each statement, so a statement other than CREATE TABLE leaves
			// it at zero and Visit changes no key flags.
			this.keyColumnCount=0;
			if (zzv is EvdeFen.Sql.SqlCreateTableStatement) {
				EvdeFen.Sql.SqlCreateTableStatement xu=(EvdeFen.Sql.SqlCreateTableStatement) zzv;
				foreach (EvdeFen.Sql.SqlColumnDefinition ym in xu.GetColumnDefinitions()) {
					if (ym.IsKey) {
						this.keyColumnCount++;
					}
				}
			}

			return base.Modify(zzv);
		}

		/// <summary>
		/// Example: a CREATE TABLE with keys A and B has keyColumnCount 2, so both are emitted as
		/// ordinary columns; with only A as key, A stays a key.
		/// </summary>
		protected override EvdeFen.Sql.SqlColumnDefinition Visit (EvdeFen.Sql.SqlColumnDefinition abv) {
			if (abv.IsKey) {
				if (this.keyColumnCount>1) {
					abv.IsKey=false;
				}
			}

			// Call super implementation.
			return base.Visit(abv);
		}
	}
	
}
