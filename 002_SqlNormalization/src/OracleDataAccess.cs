/*
 * Oracle-specific data access layer over BaseDataAccess. It reads the server version to size name
 * limits, maps generic column types to Oracle types, rewrites SELECT statements that use limit or
 * offset into ROWNUM filters, and wraps procedure calls in brace call syntax. Bulk loading runs
 * through CreateTempTable and then MergeTable, which surrounds a MERGE statement with PreWrite and
 * PostWrite; these two disable and later re-enable the target's indexes and primary keys, passing
 * the list between calls in preWriteIndexes. Temp tables created here are recorded in tempTables,
 * so that PreWrite and PostWrite skip them and DROP TABLE or a finished merge truncates them.
 */
using EvdeFen.Sql;
using System;
using System.Text;

namespace SqlNormalization
{
	/// <summary>
	/// Data access for Oracle data sources.
	/// </summary>
	internal class OracleDataAccess : BaseDataAccess
	{
		/// <summary>
		/// Upper bound passed to LimitTableNameTo and TruncateName for table and temp-table names;
		/// only ConfigureOptions with a true argument sets it, so it stays 0 until then.
		/// </summary>
		private int tableNamesMaxLength;
        /// <summary>
        /// Index and constraint rows gathered by PreWrite, tagged with the target table name;
        /// PostWrite reads them back for the same name, so both calls must happen on one instance.
        /// </summary>
        private ItemList2<IndexEntry> preWriteIndexes = new ItemList2<IndexEntry>();
        /// <summary>
        /// Names of temp tables made by CreateTempTable, null until the first one; membership makes
        /// PreWrite and PostWrite skip a table and lets TruncateTempTable act on it.
        /// </summary>
        private ItemCollection<string> tempTables = null;
        /// <summary>
        /// Combined with tempTables membership in PreWrite and PostWrite, where the temp-table skip
        /// applies only while this is true; CreateTempTable sets it to true after each success.
        /// </summary>
        private bool addVersionToTempTableName = true;


		public OracleDataAccess (EvdeFen.Sql.IDataConnection param0) : base(param0)
		{
		}

		/// <summary>
		/// With param0 true, reads the server version and derives tableNamesMaxLength from it and
		/// the optional "tablenamemaxsize" connection property; with false, only the base options
		/// and the column retrieval flag are set.
		/// </summary>
		protected internal override void ConfigureOptions(bool param0)
		{
			base.ConfigureOptions(param0);
			RetrieveColumnsOptions = RealDbDataAccess.RetrieveColumnNamesFlag;
            bool flag;
            flag = !param0;

            Span  oRCL_VERSION;
            int catalogMax;
            
            // flag holds !param0, so this block runs only when param0 is true.
            if (!(flag)){
                oRCL_VERSION = this.GetServerVersion();

                // Start is compared as the major part and End as the minor part: 12.2 or later, or
                // any major above 12, allows 128; 12.1 and earlier allow 30. The 12.0 fallback
                // from ReadServerVersion therefore gets 30.
                flag = ((oRCL_VERSION.Start == 12) && (oRCL_VERSION.End >= 2)) || (oRCL_VERSION.Start > 12);
                if (flag)
                {
                    catalogMax = 128;
                }
                else                 
                {
                    catalogMax = 30;
                }                


                // A missing or unparsable property falls back to catalogMax through the default
                // argument.
                tableNamesMaxLength = StringHelper.ParseInt(this.GetConnectionProperty("tablenamemaxsize"), catalogMax);
                // The configured value is kept only if it is at most catalogMax and not -1; on
                // 12.1, for example, a setting of 50 is cut to 30 while 20 stays 20.
                flag = (tableNamesMaxLength <= catalogMax) && (tableNamesMaxLength != -1);
                if (!flag)
                {
                    tableNamesMaxLength = catalogMax;
                }
                
                // For major version 12 or above, d(true) is called on queryModifier cast to
                // OracleFormatter, so queryModifier must be non-null and of that type by this
                // point.
                flag = oRCL_VERSION.Start >= 12;
				if (flag){
					((OracleFormatter)this.queryModifier).d(true);
				}
            }		
		}


        public override string GetDataAccessName ()
		{
			string result0;
			result0 =  "CDataOracleDataAccess";
			return result0;
		}


		/// <summary>Gets the Oracle server version.</summary>
		public override Span GetServerVersion ()
		{
			// The version is read once and cached in ServerVersionInfo; later calls return the
			// cached Span without querying.
			Span result0;
			bool flag;
			flag =  this.ServerVersionInfo==null;
			if (flag){
				this.ServerVersionInfo =  this.ReadServerVersion();
			}
			result0 =  this.ServerVersionInfo;
			return result0;
		}


		/// <summary>
		/// Builds the Span from str[0] and str[1], which StringHelper.uV gives for the version text
		/// and '.', each passed through StringHelper.fk. Any exception inside the try, including
		/// one from a result with fewer than two elements, is logged as a warning. With no row or
		/// on failure the result is 12.0.
		/// </summary>
		private Span ReadServerVersion ()
		{
			TableRecord bQ0 =  null;

            string s0, s1;
            System.Exception ee;
            bool flag;


            try
            {
                try
                {
                    s0 = "SELECT VERSION FROM PRODUCT_COMPONENT_VERSION WHERE PRODUCT LIKE 'Oracle%'";
                    bQ0 = ExecuteSimpleQuery(s0, null);
                    flag = bQ0.Read();
                    if (flag)
                    {
                        s1 =  bQ0.GetStringAt(1);
                        this.LogMessage(RealDbDataAccess.InfoLogLevel, "Current server version: {0}", new Object[]{s1});        

                        String[] str;
                        str = StringHelper.uV(s1, '.');
                        return new Span(StringHelper.fk(str[0]), StringHelper.fk(str[1]));
                    }
                }
                catch (System.Exception ex)
                {
                    ee = ex;
                    this.LogMessage(RealDbDataAccess.WarningLogLevel, "Getting Oracle version is failed. error: {0}", new Object[]{StringHelper.GetMessage(ee)});
                }
            }
            finally
            {
                // The reader is closed whether or not a row was read, and exceptions from Close
                // are swallowed so they cannot replace the version being returned.
                flag = bQ0 == null;
                if (!flag)
                {
                    try
                    {
                        bQ0.Close();
                    }
                    catch (System.Exception)
                    {
                    }
                }
            }

            // Reached when the query returned no row or threw.
            return new Span(12, 0);
		}


		public override EvdeFen.Sql.ColumnInfo[] GetColumns (string param0, string param1, string param2, string param3)
		{
		    // Requires an open connection; logs the call at warning level and takes the column
		    // info from GetCDataColumnInfos for catalog, schema and table.
		    this.ValidateOpenConnection();

            String s1 = "Invoking getColumns({0}, {1}, {2})";
            EvdeFen.Sql.ColumnInfo[] arr0;
            this.WriteLog(StringHelper.FormatString(s1, new String[]{param0, param1, param2}), RealDbDataAccess.WarningLogLevel);
            arr0 =  this.GetCDataColumnInfos(param0, param1, param2);
            return arr0;
		}


		protected internal override ConnectionTypeInfo CreateProviderDescriptor (string param0, string param1, KeyedMap<string, string> param2)
		{
			// Returns the same fixed descriptor whatever the arguments; IsOracleProvider tests
			// names against the same string.
			ConnectionTypeInfo result0;
			result0 =  ConnectionTypeInfo.Q("System.Data.CData.OracleOci");
			return result0;
		}


		protected internal override DataAccessOptions2 CreateRewriter ()
		{
			DataAccessOptions2 result0;
			bool flag;
			// Returns queryModifier when it is set; otherwise builds an OracleFormatter from the
			// current tableNamesMaxLength without storing it, so each such call yields a fresh
			// instance.
			flag =  queryModifier == null;
			if (flag){
				result0 =  new OracleFormatter(this, tableNamesMaxLength, false, true);
			}else{
				result0 =  queryModifier;
			}
			return result0;
		}


		protected internal override DataTypeList BuildTypeMappings ()
		{
			// Entries are added in this fixed order. Several share an Oracle name such as NUMBER,
			// VARCHAR2 or BLOB and differ in @q and @f, and a few also set @F.
			DataTypeList t0 = new DataTypeList();

            DataTypeInfo2 t2 = new DataTypeInfo2();
			t2.@N = "VARCHAR2";
			t2.@q = 16;
			t2.@A = 4000;
			t2.@t = "VARCHAR2({0})";
			t2.@L = "length";
			t2.@f = "VARCHAR";
			t2.@v = false;
			t2.@u = true;
			t2.@B = null;
			t2.@p = null;
			t0.Add(t2);

            DataTypeInfo2 t4 = new DataTypeInfo2();
			t4.@N = "CLOB";
			t4.@q = 16;
			t4.@A = int.MaxValue;
			t4.@t = "CLOB";
			t4.@L = null;
			t4.@f = "VARCHAR";
			t4.@v = true;
			t4.@u = true;
			t4.@B = null;
			t4.@p = null;
			t0.Add(t4);

            DataTypeInfo2 t6 = new DataTypeInfo2();
			t6.@N = "CHAR";
			t6.@q = 23;
			t6.@A = 255;
			t6.@t = "CHAR({0})";
			t6.@L = "length";
			t6.@f = "CHAR";
			t6.@v = false;
			t6.@u = true;
			t6.@B = null;
			t6.@p = null;
			t0.Add(t6);

            // Second VARCHAR2 entry: it shares @q 23 with the CHAR entry above, and sets @F 16
            // with @A int.MaxValue instead of 4000.
            DataTypeInfo2 t8 = new DataTypeInfo2();
			t8.@N = "VARCHAR2";
			t8.@F = 16;
			t8.@q = 23;
			t8.@A = int.MaxValue;
			t8.@t = "VARCHAR2({0})";
			t8.@L = "length";
			t8.@f = "CHAR";
			t8.@v = false;
			t8.@u = true;
			t8.@B = null;
			t8.@p = null;
			t0.Add(t8);

            DataTypeInfo2 t10 = new DataTypeInfo2();
			t10.@N = "NUMBER";
			t10.@F = 7;
			t10.@q = 3;
			t10.@A = 38;
			t10.@t = "NUMBER";
			t10.@L = null;
			t10.@f = "BIT";
			t10.@v = true;
			t10.@u = true;
			t10.@B = null;
			t10.@p = null;
			t0.Add(t10);

            DataTypeInfo2 t12 = new DataTypeInfo2();
			t12.@N = "BLOB";
			t12.@q = 1;
			t12.@A = int.MaxValue;
			t12.@t = "BLOB";
			t12.@L = null;
			t12.@f = "BINARY";
			t12.@v = true;
			t12.@u = true;
			t12.@B = null;
			t12.@p = null;
			t0.Add(t12);

            // Identical to the previous BLOB entry except that @f is VARBINARY instead of BINARY.
            DataTypeInfo2 t14 = new DataTypeInfo2();
			t14.@N = "BLOB";
			t14.@q = 1;
			t14.@A = int.MaxValue;
			t14.@t = "BLOB";
			t14.@L = null;
			t14.@f = "VARBINARY";
			t14.@v = true;
			t14.@u = true;
			t14.@B = null;
			t14.@p = null;
			t0.Add(t14);

            DataTypeInfo2 t16 = new DataTypeInfo2();
			t16.@N = "NUMBER";
			t16.@q = 12;
			t16.@A = 38;
			t16.@t = "NUMBER";
			t16.@L = null;
			t16.@f = "BIGINT";
			t16.@v = true;
			t16.@u = true;
			t16.@B = null;
			t16.@p = null;
			t0.Add(t16);

            DataTypeInfo2 t18 = new DataTypeInfo2();
			t18.@N = "NUMBER";
			t18.@q = 11;
			t18.@A = 38;
			t18.@t = "NUMBER";
			t18.@L = null;
			t18.@f = "INTEGER";
			t18.@v = true;
			t18.@u = true;
			t18.@B = null;
			t18.@p = null;
			t0.Add(t18);

            DataTypeInfo2 t20 = new DataTypeInfo2();
			t20.@N = "NUMBER";
			t20.@q = 10;
			t20.@A = 38;
			t20.@t = "NUMBER";
			t20.@L = null;
			t20.@f = "SMALLINT";
			t20.@v = true;
			t20.@u = true;
			t20.@B = null;
			t20.@p = null;
			t0.Add(t20);

            DataTypeInfo2 t22 = new DataTypeInfo2();
			t22.@N = "NUMBER";
			t22.@q = 15;
			t22.@A = 38;
			t22.@t = "NUMBER";
			t22.@L = null;
			t22.@f = "FLOAT";
			t22.@v = true;
			t22.@u = true;
			t22.@B = null;
			t22.@p = null;
			t0.Add(t22);

            DataTypeInfo2 t24 = new DataTypeInfo2();
			t24.@N = "NUMBER";
			t24.@q = 8;
			t24.@A = 38;
			t24.@t = "NUMBER";
			t24.@L = null;
			t24.@f = "DOUBLE";
			t24.@v = true;
			t24.@u = true;
			t24.@B = null;
			t24.@p = null;
			t0.Add(t24);

            DataTypeInfo2 t26 = new DataTypeInfo2();
			t26.@N = "NUMBER";
			t26.@q = 7;
			t26.@A = 38;
			t26.@t = "NUMBER";
			t26.@L = null;
			t26.@f = "DECIMAL";
			t26.@v = true;
			t26.@u = true;
			t26.@B = null;
			t26.@p = null;
			t0.Add(t26);

            DataTypeInfo2 t28 = new DataTypeInfo2();
			t28.@N = "DATE";
			t28.@q = 5;
			t28.@A = 7;
			t28.@t = "DATE";
			t28.@L = null;
			t28.@f = "DATE";
			t28.@v = true;
			t28.@u = true;
			t28.@B = null;
			t28.@p = null;
			t0.Add(t28);

            DataTypeInfo2 t30 = new DataTypeInfo2();
			t30.@N = "TIMESTAMP";
			t30.@q = 17;
			t30.@A = 11;
			t30.@t = "TIMESTAMP";
			t30.@L = null;
			t30.@f = "TIME";
			t30.@v = true;
			t30.@u = true;
			t30.@B = null;
			t30.@p = null;
			t0.Add(t30);

            DataTypeInfo2 t32 = new DataTypeInfo2();
			t32.@N = "TIMESTAMP";
			t32.@q = 6;
			t32.@A = 11;
			t32.@t = "TIMESTAMP";
			t32.@L = null;
			t32.@f = "TIMESTAMP";
			t32.@v = true;
			t32.@u = true;
			t32.@B = null;
			t32.@p = null;
			t0.Add(t32);

            DataTypeInfo2 t34 = new DataTypeInfo2();
			// Unlike the others, @N already contains a fixed size and @L is null, with @A 36
			// matching that size; this is the only entry with @u false.
			t34.@N = "VARCHAR2(36)";
			t34.@q = 9;
			t34.@F = 16;
			t34.@A = 36;
			t34.@t = "VARCHAR2({0})";
			t34.@L = null;
			t34.@f = "UUID";
			t34.@v = false;
			t34.@u = false;
			t34.@B = null;
			t34.@p = null;
			t0.Add(t34);
            
            return t0;
        }        


		public override EvdeFen.Sql.IResultSet ExecuteQuery (EvdeFen.Sql.IDataStatement param0, EvdeFen.Sql.QueryParameterCollection param1, int param2)
		{
			bool flag;
			// For a DROP statement whose drop target type StringHelper.QY matches against "TABLE",
			// the table is first passed to TruncateTempTable, which acts only on registered temp
			// tables; the statement then goes to the base implementation.
			flag =  param0.GetQuery().GetQuery().GetStatementType()==EvdeFen.Sql.StatementType.DROP;
			if (flag){
                EvdeFen.Sql.SqlDropStatement sqlDropStatement;
                sqlDropStatement =  param0.GetQuery().GetQuery().GetDrop();
				flag =  (sqlDropStatement!=null) && StringHelper.QY("TABLE", sqlDropStatement.DropTargetType());
				if (flag){
                    EvdeFen.Sql.SqlTable sqlTable;
                    sqlTable =  sqlDropStatement.GetTable();
					this.TruncateTempTable(sqlTable);
				}
			}
            EvdeFen.Sql.IResultSet result0;
            result0 = base.ExecuteQuery(param0, param1, param2);
			return result0;
		}


		public override void MergeTable (EvdeFen.Sql.SqlTable param0, EvdeFen.Sql.SqlTable param1, LoadOptions param2)
		{
			// param0 is the source and param1 the target. An unsupported server version raises
			// UnsupportedOperationException before any work. The target's columns set the column
			// list and, through IsMergeKeyColumn with the load options, which positions are join
			// keys.
			bool flag;
			flag =  this.IsServerVersionSupported();
			if (!(flag)){
				throw new UnsupportedOperationException(ErrorMessages.FormatMessage("The merge operation is not supported in {0} data base.", new Object[]{this.GetProviderName()}));
			}
            EvdeFen.Sql.ColumnInfo[] tableColumns;
            ItemCollection<string> updateColumns;
            ItemCollection<int> primaryIndexes;

            int frmInx;
            int toinx;
            EvdeFen.Sql.ColumnInfo t5;
            int[] primaryKeys;

            // Positions stored in primaryKeys index into this same array order, and BuildMergeSql
            // compares them with positions in updateColumns, so both must come from one array.
            tableColumns = GetColumns(param1.GetCatalog(), param1.GetSchema(), param1.GetName(), null);
			updateColumns = new ItemCollection<string>();
			primaryIndexes = new ItemCollection<int>();
			frmInx = 0;
			toinx = tableColumns.Length;
			while (frmInx < toinx){
				t5 =  tableColumns[frmInx];
				updateColumns.Add( t5.GetColumnName());
				flag =  SqlSchemaHelper.IsMergeKeyColumn(t5, param2);
				if (flag){
					primaryIndexes.Add(frmInx);
				}
				frmInx++;
			}
			primaryKeys = new int[primaryIndexes.GetCount()];
			frmInx = 0;
			while (frmInx < primaryKeys.Length){
			    primaryKeys[frmInx] = primaryIndexes.ItemAt(frmInx);
                frmInx++;
            }

            String intoTableName;
            String fromTableName;

            // Both names pass through LimitTableNameTo with the same limit that CreateTempTable
            // used when it shortened the temp table name.
            intoTableName = this.BuildTableName(RealDbDataAccess.LimitTableNameTo(param1, tableNamesMaxLength));
            fromTableName = this.BuildTableName(RealDbDataAccess.LimitTableNameTo(param0, tableNamesMaxLength));

            String sql;

			sql =  this.BuildMergeSql(intoTableName, fromTableName, updateColumns, primaryKeys);

			// PostWrite is in finally, so disabled indexes and constraints are re-enabled even if
			// the MERGE fails; the exception still propagates and skips the truncate below.
			try{
			    this.PreWrite(param1, param2);
                this.ExecuteWithDefaultTimeout(new EvdeFen.Sql.SQLQuery(new EvdeFen.Sql.SqlParser(sql, null, EvdeFen.Sql.StatementType.UNKNOWN), 1), null, 0);
			} finally{
			    this.PostWrite(param1, param2);
			}
			// Empties the source only if it is a registered temp table; errors are logged, not
			// thrown.
			this.TruncateTempTable(param0);
		}


		public override void PostWrite (EvdeFen.Sql.SqlTable param0, LoadOptions param1)
		{
			// Skips everything when param1.G is false, and when the limited name is in tempTables
			// while addVersionToTempTableName is true. Otherwise it works through preWriteIndexes
			// in two passes over entries whose v matches the table name: first entries whose w is
			// not "P" get ALTER INDEX ... REBUILD, then "P" entries get ENABLE CONSTRAINT on the
			// table, each handled entry being passed to preWriteIndexes.t. A failure in either
			// pass is logged at error level and rethrown.
			bool flag;
			flag =  param1.G;
			if (!(flag)){
				this.LogMessage(RealDbDataAccess.InfoLogLevel, "Ignore PostWrite when DisableOracleIndexesOnInsert is set to false. ", new Object[]{});
			}else{
                //Rebuild the indexes

                EvdeFen.Sql.SqlTable toTable;
                int index;
                IndexEntry bv0;
				toTable =  RealDbDataAccess.LimitTableNameTo(param0, tableNamesMaxLength);
				flag =  (tempTables==null) || !tempTables.Contains(toTable.GetName()) || !(addVersionToTempTableName);
				if ( ! flag){
					this.LogMessage(RealDbDataAccess.InfoLogLevel, "Ignore PostWrite when the '{0}' table is the temp table. ", new Object[]{toTable.GetName()});
				}else{
					try{
						// Indexes are rebuilt before the primary-key constraints are enabled; both
						// loops run from K() - 1 down to 0.
						for (index = preWriteIndexes.K() - 1; index >= 0; index--){
							bv0 =  preWriteIndexes.d(index);
							flag =  StringHelper.IsKeyMatch(bv0.v, toTable.GetName());
							if (flag){
								flag =  StringHelper.IsKeyMatch("P", bv0.w);
								if ( ! flag){
									this.LogMessage(RealDbDataAccess.InfoLogLevel, "Enable the '{0}' index.", new Object[]{bv0.u});
									this.ExecuteWithDefaultTimeout(new EvdeFen.Sql.SQLQuery(new EvdeFen.Sql.SqlParser("ALTER INDEX " + bv0.u + " REBUILD", null, EvdeFen.Sql.StatementType.UNKNOWN), 1), null, 0);
									preWriteIndexes.t(index);
								}
							}
						}
						for (index = preWriteIndexes.K() - 1; index >= 0; index--){
							bv0 =  preWriteIndexes.d(index);
							flag =  StringHelper.IsKeyMatch(bv0.v, toTable.GetName());
							if (flag){
								flag =  !StringHelper.IsKeyMatch("P", bv0.w);
								if (!(flag)){
									this.LogMessage(RealDbDataAccess.InfoLogLevel, "Enable the '{0}' primary key. ", new Object[]{bv0.n});
									this.ExecuteWithDefaultTimeout(new EvdeFen.Sql.SQLQuery(new EvdeFen.Sql.SqlParser("ALTER TABLE " + this.BuildTableName(toTable) + " ENABLE CONSTRAINT " + bv0.n, null, EvdeFen.Sql.StatementType.UNKNOWN), 1), null, 0);
									preWriteIndexes.t(index);
								}
							}
						}
					} catch(System.Exception ex){
						this.LogMessage(RealDbDataAccess.ErrorLogLevel, "Invoking postWrite is failed, ERROR: {0}", new Object[]{StringHelper.GetMessage(ex)});
						throw;
					}
				}
			}
		}


		public override void PreWrite (EvdeFen.Sql.SqlTable param0, LoadOptions param1)
		{
			// Runs only under the same two conditions as PostWrite. It queries ALL_INDEXES joined
			// to USER_CONSTRAINTS for the table's indexes and appends one IndexEntry per row to
			// preWriteIndexes. It then disables matching primary keys (type "P") and marks other
			// indexes UNUSABLE. Unlike PostWrite, failures are logged and not rethrown, so the
			// write goes ahead with whatever was already disabled.
			bool flag;
			flag =  param1.G;
			if ( ! flag){
				this.LogMessage(RealDbDataAccess.InfoLogLevel, "Ignore preWrite when DisableOracleIndexesOnInsert is set to false. ", new Object[]{});
			}else{
                EvdeFen.Sql.SqlTable toTable;
				
                toTable =  RealDbDataAccess.LimitTableNameTo(param0, tableNamesMaxLength);
				flag =  (tempTables==null) || !tempTables.Contains(toTable.GetName()) || !(addVersionToTempTableName);
				if ( ! flag){
					this.LogMessage(RealDbDataAccess.InfoLogLevel, "Ignore PreWrite when the '{0}' table is the temp table. ", new Object[]{toTable.GetName()});
				}else{
					try{
                        int incked;
                        IndexEntry bv0;
                        SqlTextBuilder sb = new SqlTextBuilder();
                        // The WHERE conditions come from the schema as TABLE_OWNER and the name as
                        // TABLE_NAME, with single quotes doubled inside each literal.
                        flag =  !(StringHelper.IsNullOrEmpty(toTable.GetSchema()));
						if (flag){
							sb.Append(" i.TABLE_OWNER='").Append(toTable.GetSchema().Replace("'", "''")).Append("'");
						}
						// The TABLE_NAME condition is added alone in the branch where sb.P() is 0,
						// and is preceded by AND in the branch where sb.P() is positive.
						flag =  StringHelper.IsNullOrEmpty(toTable.GetName()) || !(sb.P() > 0);
						if (flag){
							flag =  StringHelper.IsNullOrEmpty(toTable.GetName()) || sb.P()!=0;
							if ( ! flag){
								sb.Append(" i.TABLE_NAME='").Append(toTable.GetName().Replace("'", "''")).Append("'");
							}
						}else{
							sb.Append(" AND ");
							sb.Append(" i.TABLE_NAME='").Append(toTable.GetName().Replace("'", "''")).Append("'");
						}
						sb.MV(0, "SELECT i.INDEX_NAME, c.CONSTRAINT_TYPE, c.CONSTRAINT_NAME FROM ALL_INDEXES i LEFT JOIN USER_CONSTRAINTS c ON i.INDEX_NAME=c.INDEX_NAME AND i.TABLE_OWNER=c.OWNER WHERE ");
                        TableRecord bQ1;
						bQ1 =  null;
						try{
							bQ1 =  this.ExecuteSimpleQuery(sb.ToString(), new EvdeFen.Sql.QueryParameterCollection());
							while (bQ1.Read()){
								
								bv0 =  new IndexEntry();
								// v holds the limited table name so PostWrite can find entries for
								// the same table; u, n and w take INDEX_NAME, CONSTRAINT_NAME and
								// CONSTRAINT_TYPE, with "" passed as the default.
								bv0.v = toTable.GetName();
								bv0.u = bQ1.GetString("INDEX_NAME", "");
								bv0.n = bQ1.GetString("CONSTRAINT_NAME", "");
								bv0.w = bQ1.GetString("CONSTRAINT_TYPE", "");
								preWriteIndexes.Add(bv0);
							}
						}finally{
							flag =  bQ1!=null;
							if (flag){
								bQ1.Close();
							}
						}
						// Walks positions 0 to K() - 1, which can include entries from earlier
						// calls, and acts only on those whose v matches this table.
						for (incked = 0; incked < preWriteIndexes.K(); incked++){
							bv0 =  preWriteIndexes.d(incked);
							flag =  StringHelper.IsKeyMatch(bv0.v, toTable.GetName());
							if (flag){
								flag =  StringHelper.IsKeyMatch("P", bv0.w);
								if (flag){
									this.LogMessage(RealDbDataAccess.InfoLogLevel, "Disable the '{0}' primary key. ", new Object[]{bv0.n});
									this.ExecuteWithDefaultTimeout(new EvdeFen.Sql.SQLQuery(new EvdeFen.Sql.SqlParser("ALTER TABLE " + this.BuildTableName(toTable) + " DISABLE CONSTRAINT " + bv0.n, null, EvdeFen.Sql.StatementType.UNKNOWN), 1), null, 0);
								}else{
									this.LogMessage(RealDbDataAccess.InfoLogLevel, "Disable the '{0}' index.", new Object[]{bv0.u});
									this.ExecuteWithDefaultTimeout(new EvdeFen.Sql.SQLQuery(new EvdeFen.Sql.SqlParser( "ALTER INDEX " + bv0.u + " UNUSABLE", null, EvdeFen.Sql.StatementType.UNKNOWN), 1), null, 0);
								}
							}
						}
					} catch(System.Exception ex){
						this.LogMessage(RealDbDataAccess.ErrorLogLevel, "Invoking preWrite is failed. ERROR: {0}", new Object[]{StringHelper.GetMessage(ex)});
					}
				}
			}
		}


		/// <summary> Oracle requires the GLOBAL and PRESERVE keywords.</summary>
		public override EvdeFen.Sql.SqlTable CreateTempTable (EvdeFen.Sql.SqlTable param0, EvdeFen.Sql.SqlTable param1, bool param2, LoadOptions param3)
		{
            // Names for the lookup (param0) and the new temp table (param1), and the schema, go
            // through IdentifierQuoter.v. The two names are then cut to tableNamesMaxLength by
            // TruncateName, and all three go through StringHelper.fc when the rebuild options
            // report upper-case identifiers.
            String tntName;
            String schema;
            String tempTableName;
			tntName =  IdentifierQuoter.v(param0.GetName(), this.rebuildOptions);
			tntName =  RealDbDataAccess.TruncateName(tntName, tableNamesMaxLength);
			tntName =  this.rebuildOptions.GetStoresUpperCaseIdentifiers() ? StringHelper.fc(tntName) : tntName;
			schema =  IdentifierQuoter.v(param0.GetSchema(), this.rebuildOptions);
			schema =  this.rebuildOptions.GetStoresUpperCaseIdentifiers() ? StringHelper.fc(schema) : schema;
			tempTableName =  IdentifierQuoter.v(param1.GetName(), this.rebuildOptions);
			tempTableName =  RealDbDataAccess.TruncateName(tempTableName, tableNamesMaxLength);
			tempTableName =  this.rebuildOptions.GetStoresUpperCaseIdentifiers() ? StringHelper.fc(tempTableName) : tempTableName;

            EvdeFen.Sql.SqlTable temporaryTable;
			// The temp table has no catalog and takes param0's schema; when param2 is true, an
			// existing table of that name is dropped first.
			temporaryTable =  EvdeFen.Sql.SqlTable.CreateBuilder(null, schema, tempTableName).Build();
			if (param2){
				this.DropTableIfExists(temporaryTable);
			}
			try{
			    EvdeFen.Sql.ColumnInfo[] columnInfos1;
                columnInfos1 =  this.GetColumns(param0.GetCatalog(), param0.GetSchema(), tntName, null);
				// Null or empty column info becomes an exception, which the catch below wraps with
				// the provider name and the temp table's full name like any other failure.
				if ( columnInfos1 == null || columnInfos1.Length < 1){
					throw new System.Exception("Lack of the column information.");
				}
				// Creates the table as GLOBAL TEMPORARY with PRESERVE through SqlSchemaHelper,
				// using param0's columns and param3.
				SqlSchemaHelper.CreateTempTable(this, temporaryTable, columnInfos1, "GLOBAL TEMPORARY", "PRESERVE", param3);
				addVersionToTempTableName = true;
			} catch(System.Exception ee){
                String str1;
				str1 =  this.GetProviderName();
				throw ErrorMessages.CreateException(str1, "Failed to create the temp table '{0}'. Error message: [{1}].", new Object[]{temporaryTable==null ? "" : temporaryTable.GetFullName(), StringHelper.GetMessage(ee)});
			}
			// Registration happens only after creation succeeded; from then on PreWrite and
			// PostWrite skip the table and TruncateTempTable can empty it.
			if (tempTables == null){
				tempTables = new ItemCollection<string>();
			}
			tempTables.Add(temporaryTable.GetName());
			return temporaryTable;
		}


		public override string RewriteStatement (EvdeFen.Sql.SqlStatement param0)
		{
			
            String result0;
            EvdeFen.Sql.SqlParser sqlParser5;
            DataAccessOptions2 iIdentifierAdapter1;
			EvdeFen.Sql.OracleDialect oracleDialect0;
            // The statement is parsed and, when CreateRewriter yields a rewriter, modified by it.
            // It is then rendered with an OracleDialect that shares rebuildOptions, with limit and
            // offset turned into ROWNUM filters in BuildPagedSql.
            sqlParser5 = new EvdeFen.Sql.SqlParser(param0);
			iIdentifierAdapter1 = this.CreateRewriter();
			if (iIdentifierAdapter1!=null){
				iIdentifierAdapter1.Modify(sqlParser5);
			}
			oracleDialect0 = new EvdeFen.Sql.OracleDialect();
			oracleDialect0.SetRebuildOptions(this.rebuildOptions);
			result0 = this.BuildPagedSql(sqlParser5, this.rebuildOptions, oracleDialect0);
			return result0;
        }



        protected internal override string BuildCallText(String param0, EvdeFen.Sql.QueryParameterCollection param1)
		{
			
            String result0 = null;
            // Text whose trimmed StringHelper.fH form begins with "?" or "call" is kept as it is.
            // Other text gets a CALL prefix, a "? = " prefix when any parameter has Return
            // direction, and "?," for each other parameter; that list is cut by StringSlicer.n up
            // to Length - 1 and put in parentheses. Both branches end wrapped in braces.
            String text1 = StringHelper.fH(param0.Trim());
            if (!(text1.StartsWith("?") || text1.StartsWith("call")))
			{
				String retStr = "";
                String argsStr = "";
				if (param1 != null)
				{
					for (int index = 0; index < param1.Size(); index++)
					{
						if (param1.Get(index).GetDirection() == ParameterDirection.Return)
						{
							retStr = "? = ";
						}
						else
						{
							argsStr += "?,";
						}
					}
					// Example: three parameters, one of them Return, give retStr "? = " and
					// argsStr "?,?," before wrapping. With no non-return parameters the list
					// becomes "()", and a null param1 skips this block, so no parentheses follow
					// the name.
					if (!StringHelper.IsNullOrEmpty(argsStr))
					{
						argsStr = "(" + StringSlicer.n(argsStr, 0, argsStr.Length - 1) + ")";
					}
					else
					{
						argsStr = "()";
					}
				}
				result0 = retStr + "CALL " + param0 + argsStr;
			}
			else
			{
				result0 = param0;
			}
			result0 =  "{" + result0 + "}";
			return result0;
		}


		protected internal override SpInfo[] ReadProcedures (TableRecord param0, string param1, string param2, string param3)
		{
			// Each row of param0 becomes an SpInfo through CreateSpInfo and is kept when param2
			// and param3, where non-empty, match its schema and procedure name through IsKeyMatch.
			// param1 is overwritten on each row by GetSpecificCatalog, so the catalog argument
			// does not filter. A null param0 yields an empty array. The reader is closed in
			// finally, and close errors are ignored.
			ItemCollection<SpInfo> uuo = new ItemCollection<SpInfo>();
			if (param0 != null)
			{
				try
				{
					while (param0.Read())
					{
						param1 = this.GetSpecificCatalog(param0);
						SpInfo spInfo = this.CreateSpInfo(param0, param1, param2);
						if ((spInfo != null)
							&& (StringHelper.IsNullOrEmpty(param2) || StringHelper.IsKeyMatch(spInfo.GetSchemaName(), param2))
							&& (StringHelper.IsNullOrEmpty(param3) || StringHelper.IsKeyMatch(spInfo.GetProcedureName(), param3)))
						{
							WriteLog(StringHelper.FormatString("SpInfo Catalog:{0}, Schema:{1}, Name:{2}", new String[]{spInfo.GetCatalogName(), spInfo.GetSchemaName(), spInfo.GetProcedureName()}), RealDbDataAccess.InfoLogLevel);
							uuo.Add(spInfo);
						}
					}
				}
				finally
				{
					try
					{
						param0.Close();
					}
					catch (System.Exception)
					{
					}
				}
			}

			WriteLog("Success getProcedures. Count:" + uuo.GetCount(), RealDbDataAccess.InfoLogLevel);
			return uuo.ToArrayOf(typeof(SpInfo));
		}


		public override object ConvertValue (object param0, int param1, int param2)
		{
			// When param1 is 3 and the value is a bool, true becomes 1 and false 0. When param1 is
			// 9 the value becomes its ToString() text, or stays null. Other cases go to the base
			// conversion, the only place param2 is used.
			object result0;
			if ((param1 == 3) && (param0 is bool)){
				result0 =  (bool)param0 ? 1 : 0;
			}else{
				if (param1 == 9){
					result0 =  param0 == null ? null : param0.ToString();
				}else{
					result0 = base.ConvertValue(param0, param1, param2);
				}
			}
			return result0;
		}


		/// <summary> Obtains the primary keys from meta information.</summary>
		internal override ItemCollection<string> GetPrimaryKeyColumns (string param0, string param1, string param2)
		{
			ItemCollection<string> result0;
			// Column names come back in the order GetPrimaryKeys returned them; an empty key array
			// gives an empty collection.
			PrimaryKeyInfo[] arr0 =  GetPrimaryKeys(param0, param1, param2);
			ItemCollection<string> uuo = new ItemCollection<string>();
			PrimaryKeyInfo primaryKeyInfo;
			PrimaryKeyInfo[] arr = arr0;
			for (int i = 0; i < arr.Length; i++)
			{
				primaryKeyInfo = arr[i];
				uuo.Add(primaryKeyInfo.GetColumnName());
			}
			result0 = uuo;
			return result0;
		}


        private void DropTableIfExists (EvdeFen.Sql.SqlTable param0)
		{
            String sql;
            EvdeFen.Sql.SQLQuery sQLQuery1;

            // One PL/SQL block truncates and then drops the table through EXECUTE IMMEDIATE. Its
            // handler re-raises every error except SQLCODE -942, so only that code is silenced.
            // The built table name fills both {0} slots, inside the single-quoted dynamic SQL
            // literals.
            sql = "BEGIN\n  EXECUTE IMMEDIATE 'TRUNCATE TABLE {0}';  EXECUTE IMMEDIATE 'DROP TABLE {0}';\n  EXCEPTION\n  WHEN OTHERS THEN\n  IF SQLCODE != -942 THEN\n    RAISE;\n  END IF;\nEND;";
            sql = StringHelper.FormatString(sql, new String[]{this.BuildTableName(param0)});
			sQLQuery1 = new EvdeFen.Sql.SQLQuery(new EvdeFen.Sql.SqlParser(sql, null, EvdeFen.Sql.StatementType.UNKNOWN), 1);
			this.ExecuteWithDefaultTimeout(sQLQuery1, new EvdeFen.Sql.QueryParameterCollection(), 0);
		}


		private void TruncateTempTable (EvdeFen.Sql.SqlTable param0)
		{
			bool flag;
			String toTableName;

            // Membership is checked with param0.GetName(), while the TRUNCATE uses the name after
            // LimitTableNameTo. Unregistered tables are left untouched, and truncate errors are
            // logged at error level without being rethrown.
            toTableName =  this.BuildTableName(RealDbDataAccess.LimitTableNameTo(param0, this.tableNamesMaxLength));
			flag =  this.tempTables != null;
			if (flag){
				flag =  this.tempTables.Contains(param0.GetName());
				if (flag){
					try{
						this.ExecuteWithDefaultTimeout(new EvdeFen.Sql.SQLQuery(new EvdeFen.Sql.SqlParser("TRUNCATE TABLE " + toTableName, null, EvdeFen.Sql.StatementType.UNKNOWN), 1), null, 0);
					} catch(System.Exception ex){
						this.LogMessage(RealDbDataAccess.ErrorLogLevel, "Truncating table is failed, ERROR: {0}", new Object[]{StringHelper.GetMessage(ex)});
					}
				}
			}
		}


		private string BuildPagedSql (EvdeFen.Sql.SqlParser param0, EvdeFen.Sql.RebuildOptions param1, EvdeFen.Sql.Dialect param2)
		{
			string result0;
			// Non-SELECT statements, and SELECTs with neither limit nor offset above 0, are
			// rendered as they are. Otherwise the query is nested and filtered on ROWNUM. With
			// both set, rows with ROW_NUMBER above offset and up to offset + limit are kept; limit
			// 10 and offset 20 give "> 20 and ... <= 30", that is rows 21 to 30.
			EvdeFen.Sql.SqlQueryStatement sqlQueryStatement0 =  param0.GetSelect();
			EvdeFen.Sql.SqlBuilder sqlBuilder = EvdeFen.Sql.SqlBuilder.CreateBuilder(param2);
			sqlBuilder.SetBuildOptions(param1);
			if (sqlQueryStatement0 != null)
			{
				// The outer column list from BuildOuterColumns keeps the helper ROW_NUMBER column
				// out of the result, unless the inner query used a wildcard, which becomes *.
				String text = "SELECT {0} FROM ( SELECT \"SQL\".*, ROWNUM \"ROW_NUMBER\" FROM ({1}) \"SQL\" ) WHERE \"ROW_NUMBER\" {2}";
                String text2;
				if ((sqlQueryStatement0.GetLimit() > 0) && (sqlQueryStatement0.GetOffset() > 0))
				{
					text2 = "> " + sqlQueryStatement0.GetOffset() + " and \"ROW_NUMBER\" <= "
						+ (sqlQueryStatement0.GetLimit() + sqlQueryStatement0.GetOffset());
                    text = StringHelper.FormatString(text, new String[]{
                        BuildOuterColumns(sqlQueryStatement0.GetColumns(), sqlBuilder), sqlBuilder.Build(param0.GetStatement()),
                        text2});
					result0 = text;
					return result0;
				}
				else
				{
					// Exactly one of limit and offset is positive here. An offset alone gives ">
					// offset" with the outer column list. A limit alone uses a simpler template
					// that selects * and filters ROWNUM <= limit, so no ROW_NUMBER column is
					// added.
					if ((sqlQueryStatement0.GetLimit() > 0) || (sqlQueryStatement0.GetOffset() > 0))
					{
						if (sqlQueryStatement0.GetOffset() > 0)
						{
	                        text2 = "> " + sqlQueryStatement0.GetOffset();
							text = StringHelper.FormatString(text, new String[]{
	                            BuildOuterColumns(sqlQueryStatement0.GetColumns(), sqlBuilder), sqlBuilder.Build(param0.GetStatement()), text2});
							result0 = text;
							return result0;
						}
						text = "SELECT * FROM ( SELECT \"SQL\".* FROM ({0}) \"SQL\" ) WHERE ROWNUM {1}";
						String text3 = "<= " + sqlQueryStatement0.GetLimit();
						text = StringHelper.FormatString(text, new String[]{sqlBuilder.Build(param0.GetStatement()), text3});
						result0 = text;
						return result0;
					}
				}
			}
			result0 = sqlBuilder.Build(param0.GetStatement());
			return result0;
		}


		private string BuildMergeSql (string param0, string param1, ItemCollection<string> param2, int[] param3)
		{
			// param2 lists all column names in position order, and param3 holds the positions that
			// act as keys; A aliases the target param0 and B the source param1. Key columns form
			// the ON condition joined by AND, other columns the UPDATE SET list, and every column
			// the INSERT and VALUES lists, each name passed through QuoteIdentifier.
			string result0;
			SqlTextBuilder sb = new SqlTextBuilder();
			SqlTextBuilder sb2 = new SqlTextBuilder();
			SqlTextBuilder sb3 = new SqlTextBuilder();
			SqlTextBuilder sb4 = new SqlTextBuilder();
			int i = 0;
			while (i < param2.GetCount()){
				string text = param2.ItemAt(i);
				if (sb3.P() > 0){
					sb3.Append(",");
				}
				sb3.Append(this.QuoteIdentifier(text));
				bool flag = false;
				int i2 = 0;
				// Linear search of param3 for position i; a match makes the column a key and keeps
				// it out of the UPDATE list.
				while (i2 < param3.Length){
					if (param3[i2] == i){
						flag = true;
						if (sb.P() > 0){
							sb.Append(" AND ");
						}
						sb.Append("A.").Append(this.QuoteIdentifier(text)).Append("=B.").Append(this.QuoteIdentifier(text));
						break;
					}
					i2++;
				}
				if ( ! flag){
					if (sb2.P() > 0){
						sb2.Append(",");
					}
					sb2.Append("A.").Append(this.QuoteIdentifier(text)).Append("=B.").Append(this.QuoteIdentifier(text));
				}
				if (sb4.P() > 0){
					sb4.Append(",");
				}
				sb4.Append("B.").Append(this.QuoteIdentifier(text));
				i++;
			}
			// The WHEN MATCHED clause depends on sb2.P() > 0, while the WHEN NOT MATCHED insert
			// branch is always present; the statement carries the APPEND hint.
			result0 =  "MERGE /*+ APPEND */ INTO "+ param0 + " A USING " + param1 +" B ON (" +sb.ToString()+")"
				+ (sb2.P() > 0 ? " WHEN MATCHED THEN UPDATE SET "+sb2.ToString() : "")
				+ " WHEN NOT MATCHED THEN INSERT (" + sb3.ToString() + ") VALUES ("+sb4.ToString()+")";
			return result0;
		}


		public static bool IsOracleProvider (string param0)
		{
			bool result0;
			// True only for a non-empty name that StringHelper.Qg accepts against the provider
			// string CreateProviderDescriptor uses.
			result0 =  !(StringHelper.IsNullOrEmpty(param0)) && StringHelper.Qg(param0, "System.Data.CData.OracleOci");
			return result0;
		}


		private string BuildOuterColumns (EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn> param0, EvdeFen.Sql.SqlBuilder param1)
		{
			// Builds the column list for the outer paging SELECT, which can refer only to the
			// inner query's output names. A wildcard discards earlier entries and ends the scan
			// with a single *. Constants are copied. Formula, sub-query and operation columns need
			// an alias, or a CodedException is thrown. Any other column becomes its alias or,
			// lacking one, its column name.
			EvdeFen.Sql.SqlCollection<SqlColumn> sqlCollection0 = new EvdeFen.Sql.SqlCollection<SqlColumn>(param0.Size());
			EvdeFen.Sql.SqlCollectionEnum<SqlColumn> collectionEnum =  param0.GetEnumerator();
			try
			{
				while (collectionEnum.MoveNext())
				{
					SqlColumn sqlColumn =  collectionEnum.Current;
					if (sqlColumn is SqlWildcardColumn)
					{
						sqlCollection0.Clear();
						sqlCollection0.Add(new SqlWildcardColumn());
						break;
					}
					if (sqlColumn is SqlConstantColumn)
					{
						sqlCollection0.Add(sqlColumn);
					}
					else
					{
						if ((sqlColumn is SqlFormulaColumn) || (sqlColumn is SqlSubQueryColumn) || (sqlColumn is SqlOperationColumn))
						{
							if (sqlColumn.HasAlias())
							{
								sqlCollection0.Add(new SqlGeneralColumn(sqlColumn.GetAlias()));
							}
							else
							{
								throw new CodedException("RealDb", "The function column or sub-query column or expression column requires an alias when the query contains a limit or offset clause");
							}
						}
						else
						{
							if (sqlColumn.HasAlias())
							{
								sqlCollection0.Add(new SqlGeneralColumn(sqlColumn.GetAlias()));
							}
							else
							{
								sqlCollection0.Add(new SqlGeneralColumn(sqlColumn.GetColumnName()));
							}
						}
					}
				}
			}
			finally
			{
				collectionEnum?.Dispose();
			}
			return param1.BuildColumns(sqlCollection0);
		}
	}
}
