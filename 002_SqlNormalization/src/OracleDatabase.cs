/*
 * Oracle implementation of the RealDb data access layer. It reads metadata from ADO.NET schema
 * collections and Oracle dictionary views, rewrites SQL into the Oracle dialect with ROWNUM
 * paging, and loads data through global temporary tables that are merged into targets with MERGE
 * statements. PreWrite disables the target's indexes and primary keys and caches them in
 * disableIndexCache; PostWrite brings the cached entries back, so the two run as a pair, as
 * MergeTable and ApplyMerge call them. Tables made by CreateTempTable are listed in
 * insertTableList, which the write hooks skip and TruncateTempTable empties. OpenConnection sets
 * MaxIdentifierLength, which the name lookups use to cut identifiers.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Drawing;
using System.Reflection;
using System.Text;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using System.Xml.XPath;

using EvdeFen.Sql;

namespace SqlNormalization {
    /// <summary>
    /// Most lookups go through Connection.GetSchema collections with restriction arrays; primary
    /// keys, foreign keys, identity columns, synonyms and index lists are read with parameterised
    /// queries on the ALL_ and USER_ dictionary views. Instance state is shared between calls:
    /// jdbcUrl links GetColumns to CreateColumnInfo, disableIndexCache links PreWrite to PostWrite,
    /// and insertTableList with isTempTableCreated links CreateTempTable to the write hooks and to
    /// truncation.
    /// </summary>
    internal class OracleDatabase : RealDbDataAccess {

        /// <summary>
        /// Holds the first column name returned by GetIdentityColumnName for the table most
        /// recently passed to GetColumns, or null when that table has no primary key row.
        /// CreateColumnInfo compares each column name with it. Because GetSynonymColumns calls
        /// GetColumns again for the synonym's target, the value is overwritten with the target
        /// table's result during that nested call.
        /// </summary>
        private string jdbcUrl;

        /// <summary>
        /// The database name.
        /// </summary>
        private string dbname;

        /// <summary>
        /// Indexes and constraints that are disabled before a bulk insert.
        /// </summary>
        private ItemList2<IndexEntry> disableIndexCache = new ItemList2<IndexEntry>();

        /// <summary>
        /// Names of the temporary tables created by this instance.
        /// </summary>
        private ItemCollection<string> insertTableList = null;

        /// <summary>
        /// Indicate whether a temporary table is created successfully.
        /// </summary>
        private bool isTempTableCreated = false;

        /// <summary>
        /// The connection goes to the base class; s is kept as dbname and is read only by
        /// CreateSqlDialect.
        /// </summary>
        public OracleDatabase(IDataConnection l, string s) : base(l) {
            dbname = s;
        }

        /// <summary>
        /// Returns the RealDb options with the key properties of the connection.
        /// </summary>
        /// <returns></returns>
        public override RealDbOption GetRealDbOptions() {
            // The base result is stored in the inherited realDbOptions2 field and changed in
            // place. options, l and the field all refer to the same object, so later reads of
            // realDbOptions2 also see the key properties host and service_name and the two flags
            // set here.
            realDbOptions2 = base.GetRealDbOptions();
            RealDbOption options = realDbOptions2;
            RealDbOption l;
            options.KeyProperties = new string[] {
                "host",
                "service_name"
            };
            realDbOptions2.IsRealDb = true;
            realDbOptions2.SupportsHistoryMode = true;
            l = realDbOptions2;
            return l;
        }

        public override string GetDataAccessName() {
            return "OracleDataAccess";
        }

        /// <summary>
        /// Returns the single catalog.
        /// </summary>
        /// <returns></returns>
        public override CatalogInfo[] GetCatalogs() {
            // ValidateOpenConnection runs before any logging, so a closed connection fails without
            // an Invoking entry. The catalog name is a fixed string that GetSchemas accepts and
            // GetCatalogName2 returns. All three must keep the same text, or schemas and tables
            // will no longer match the single catalog.
            ValidateOpenConnection();
            WriteLog("Invoking getCatalogs()", InfoLogLevel);

            WriteLog("Single Catalog:EvdeFen", InfoLogLevel);

            CatalogInfo[] l;
            l = new CatalogInfo[] {
                new CatalogInfo("EvdeFen", null)
            };
            return l;
        }

        /// <summary>
        /// Returns the schemas (users) of the database.
        /// </summary>
        /// <param name="l">catalog name</param>
        /// <returns></returns>
        public override SchemaInfo[] GetSchemas(string l) {
            // The connection check comes before the catalog name is cased or compared, so a closed
            // connection throws even for a catalog that would get an empty result.
            ValidateOpenConnection();

            // Identifiers are stored in upper case when the rebuild options ask for it.
            l = rebuildOptions.GetStoresUpperCaseIdentifiers() ? StringHelper.fc(l) : l;

            string aq = "Invoking getSchemas({0})";
            WriteLog(StringHelper.FormatString(aq, new string[] {
                l
            }), InfoLogLevel);
            // A null catalog means no filter. Any other name that does not match the fixed catalog
            // gives an empty array rather than null, and the server is not queried.
            if ((l != null) && (!StringHelper.IsKeyMatch(l, "EvdeFen"))) {
                return new SchemaInfo[0];
            }

            // Each row of the Users collection becomes one schema under the fixed catalog. The
            // Name cell is read with as, so a value that is not a string gives a schema with a
            // null name instead of an exception.
            DataTable s = Connection.GetSchema("Users");

            SchemaInfo[] ac;
            ac = new SchemaInfo[s.Rows.Count];
            for (int ae = 0; ae < s.Rows.Count; ae++) {
                DataRow af = s.Rows[ae];
                ac[ae] = new SchemaInfo("EvdeFen", af["Name"] as string, null);
            }

            return ac;
        }

        /// <summary>
        /// Gets an array of index information of a table.
        /// </summary>
        /// <param name="l">catalog name</param>
        /// <param name="s">schema name</param>
        /// <param name="ac">table name</param>
        /// <returns></returns>
        public override IndexInfo[] GetIndexes(string l, string s, string ac) {
            // Identifiers are stored in upper case when the rebuild options ask for it.
            l = rebuildOptions.GetStoresUpperCaseIdentifiers() ? StringHelper.fc(l) : l;
            // Catalog and schema are cased without truncation. Only the table name is cut to
            // MaxIdentifierLength, and the cut comes before the casing, in the same order as
            // GetColumns, GetPrimaryKeys and GetForeignKeys. All lookups for one table therefore
            // resolve to the same identifier.
            s = rebuildOptions.GetStoresUpperCaseIdentifiers() ? StringHelper.fc(s) : s;
            ac = TruncateName(ac, MaxIdentifierLength);
            ac = rebuildOptions.GetStoresUpperCaseIdentifiers() ? StringHelper.fc(ac) : ac;

            // When an inner data access exists, the whole lookup is delegated to it with the names
            // already normalised. In that path this method does no connection check and writes no
            // log entry of its own.
            RealDbDataAccess jClazz = GetInnerDataAccess();
            if (jClazz != null) {
                return jClazz.GetIndexes(l, s, ac);
            } else {
                ValidateOpenConnection();

                string bf = "Invoking getIndexes({0}, {1}, {2})";
                WriteLog(StringHelper.FormatString(bf, new string[] {
                    l,
                    s,
                    ac
                }), InfoLogLevel);

                // The INDEXES restriction array leaves its first two slots null, which in an
                // ADO.NET GetSchema restriction means no filter, and restricts only by schema in
                // the third slot and table in the fourth. A null schema therefore matches tables
                // of that name in every owner.
                TableRecord af = new TableRecord(Connection.GetSchema("INDEXES", new string[] {
                    null,
                    null,
                    s,
                    ac
                }));

                if (af == null) {
                    WriteLog("Success getIndexes. Count: <Empty>.", InfoLogLevel);
                    return null;
                } else {
                    // ReadIndexes receives the normalised catalog and schema rather than values
                    // read from the rows.
                    return ReadIndexes(af, l, s);
                }
            }
        }

        /// <summary>
        /// Returns the columns of a table. When the table has no columns of its own,
        /// the columns of the synonym's target table are returned.
        /// </summary>
        /// <param name="l">catalog name</param>
        /// <param name="s">schema name</param>
        /// <param name="ac">table name</param>
        /// <param name="ae">column name</param>
        /// <returns></returns>
        public override ColumnInfo[] GetColumns(string l, string s, string ac, string ae) {
            // Unlike GetIndexes, the connection is checked first in every case, because this
            // method never delegates to an inner data access.
            ValidateOpenConnection();

            // Identifiers are stored in upper case when the rebuild options ask for it.
            l = rebuildOptions.GetStoresUpperCaseIdentifiers() ? StringHelper.fc(l) : l;
            s = rebuildOptions.GetStoresUpperCaseIdentifiers() ? StringHelper.fc(s) : s;
            ac = TruncateName(ac, MaxIdentifierLength);
            ac = rebuildOptions.GetStoresUpperCaseIdentifiers() ? StringHelper.fc(ac) : ac;

            // Set before the column rows are read, so that CreateColumnInfo, while building this
            // table's columns, compares against this table's primary key column. The lookup uses
            // the truncated and cased name, the same one the Columns collection is queried with.
            jdbcUrl = GetIdentityColumnName(ac);

            // A second cut, made after casing. With a limit of 30, a 31-character name keeps its
            // first 30 characters. Nothing is cut when MaxIdentifierLength is 0 or negative, which
            // OpenConnection allows when tablenamemaxsize is set to 0.
            if (MaxIdentifierLength > 0 && ac != null && ac.Length > MaxIdentifierLength) {
                ac = ac.Substring(0, MaxIdentifierLength);
            }

            string cb = "Invoking getColumns({0}, {1}, {2})";
            WriteLog(StringHelper.FormatString(cb, new string[] {
                l,
                s,
                ac
            }), WarningLogLevel);

            // The primary key column names are collected before the column rows are read, because
            // CreateColumnInfo marks a column as key by looking its name up in this collection.
            ItemCollection<string> af = GetPrimaryKeyList(l, s, ac);

            // The Columns collection is restricted by owner first and table name second. A null
            // schema leaves the owner unrestricted.
            TableRecord ak = new TableRecord(Connection.GetSchema("Columns", new string[] {
                s,
                ac
            }));

            ColumnInfo[] al = ReadColumns(ak, af, l, s, ac);
            ColumnInfo[] am;
            // A null or empty column list is taken as a sign that the name may be a synonym.
            // GetSynonymColumns looks the synonym up, calls GetColumns for its target and relabels
            // the columns with the synonym's schema and name. A name that is neither a table nor a
            // synonym ends with an empty array, not null.
            if (al == null || al.Length == 0) {
                am = GetSynonymColumns(l, s, ac);
            } else {
                am = al;
            }
            return am;
        }

        /// <summary>
        /// Returns the primary key columns of a table.
        /// </summary>
        /// <param name="l">catalog name</param>
        /// <param name="s">schema name</param>
        /// <param name="ac">table name</param>
        /// <returns></returns>
        public override PrimaryKeyInfo[] GetPrimaryKeys(string l, string s, string ac) {
            // Identifiers are stored in upper case when the rebuild options ask for it.
            l = rebuildOptions.GetStoresUpperCaseIdentifiers() ? StringHelper.fc(l) : l;
            s = rebuildOptions.GetStoresUpperCaseIdentifiers() ? StringHelper.fc(s) : s;
            ac = TruncateName(ac, MaxIdentifierLength);
            ac = rebuildOptions.GetStoresUpperCaseIdentifiers() ? StringHelper.fc(ac) : ac;

            // Joins ALL_CONSTRAINTS with ALL_CONS_COLUMNS on constraint name, table name and
            // owner, keeping only type P. Rows are ordered by column name, not key position; the
            // position is carried in key_seq. :1 is the exact table name and :2 a LIKE pattern for
            // the owner, with / as the escape character.
            string ae = "SELECT NULL AS table_cat,\n       c.owner AS table_schem,\n       c.table_name,\n       c.column_name,\n       c.position AS key_seq,\n       c.constraint_name AS pk_name\nFROM all_cons_columns c, all_constraints k\nWHERE k.constraint_type = 'P'\n  AND k.table_name = :1\n  AND k.owner like :2 escape '/'\n  AND k.constraint_name = c.constraint_name \n  AND k.table_name = c.table_name \n  AND k.owner = c.owner \nORDER BY column_name\n";

            QueryParameterCollection af = new QueryParameterCollection();
            af.Add(new QueryParameter("1", (object)ac));
            // A null schema becomes the pattern %, so primary keys of same-named tables in every
            // owner are returned together. A schema name containing % or _ is also read as a
            // pattern unless those characters are escaped with /.
            af.Add(new QueryParameter("2", (object)(s == null ? "%" : s)));

            TableRecord ak = ExecuteSimpleQuery(ae, af);

            // The query's aliases (TABLE_SCHEM, TABLE_NAME, COLUMN_NAME, KEY_SEQ, PK_NAME) are the
            // names CreatePrimaryKeyInfo reads. Oracle reports unquoted aliases in upper case, so
            // a change on either side must keep the two in step.
            return ReadPrimaryKeys(ak, l, s);
        }

        /// <summary>
        /// Returns the foreign key relations of a table.
        /// </summary>
        /// <param name="l">catalog name</param>
        /// <param name="s">schema name</param>
        /// <param name="ac">table name</param>
        /// <param name="ae">relation type (2: the table holds the primary key; otherwise the table holds the foreign key).</param>
        /// <returns></returns>
        public override ForeignKeyInfo[] GetForeignKeys(string l, string s, string ac, int ae) {
            // Identifiers are stored in upper case when the rebuild options ask for it.
            l = rebuildOptions.GetStoresUpperCaseIdentifiers() ? StringHelper.fc(l) : l;
            s = rebuildOptions.GetStoresUpperCaseIdentifiers() ? StringHelper.fc(s) : s;
            ac = TruncateName(ac, MaxIdentifierLength);
            ac = rebuildOptions.GetStoresUpperCaseIdentifiers() ? StringHelper.fc(ac) : ac;

            string af = null;
            string ak = null;
            string al = null;
            string am = null;

            // With ae equal to 2 the given table is matched on the referenced, primary key side
            // (p); any other value matches it on the referencing side (f). Example: ae = 2, schema
            // S, table T sets af = S and ak = T, so the query gets p.table_name = :1 and p.owner =
            // :3 and is ordered by fktable_schem, fktable_name, key_seq.
            if (ae == 2) {
                af = s;
                ak = ac;
            } else {
                al = s;
                am = ac;
            }

            // Each optional filter is added to the text only when its value is non-null, and the
            // matching parameter is added below under the same test, so placeholders and
            // parameters stay in step. A null schema or table simply drops that filter. Only
            // constraints of type P are accepted as the referenced side, and primary and foreign
            // key columns are paired by equal position. The delete rule is decoded to 0, 2 or 1
            // and deferrability to 5, 7 or 6 inside the query.
            string ao = "SELECT NULL AS pktable_cat,       p.owner as pktable_schem,       p.table_name as pktable_name,       pc.column_name as pkcolumn_name,       NULL as fktable_cat,       f.owner as fktable_schem,       f.table_name as fktable_name,       fc.column_name as fkcolumn_name,       fc.position as key_seq,       NULL as update_rule,       decode (f.delete_rule, 'CASCADE', 0, 'SET NULL', 2, 1) as delete_rule,       f.constraint_name as fk_name,       p.constraint_name as pk_name,       decode(f.deferrable,       'DEFERRABLE',5      ,'NOT DEFERRABLE',7      , 'DEFERRED', 6      ) deferrability       FROM all_cons_columns pc, all_constraints p,      all_cons_columns fc, all_constraints f WHERE 1 = 1" + (ak != null ? "  AND p.table_name = :1" : "") + (am != null ? "  AND f.table_name = :2" : "") + (af != null ? "  AND p.owner = :3" : "") + (al != null ? "  AND f.owner = :4" : "") + "  AND f.constraint_type = 'R'  AND p.owner = f.r_owner  AND p.constraint_name = f.r_constraint_name  AND p.constraint_type = 'P'  AND pc.owner = p.owner  AND pc.constraint_name = p.constraint_name  AND pc.table_name = p.table_name  AND fc.owner = f.owner  AND fc.constraint_name = f.constraint_name  AND fc.table_name = f.table_name  AND fc.position = pc.position" + (am == null ? " ORDER BY fktable_schem, fktable_name, key_seq" : " ORDER BY pktable_schem, pktable_name, key_seq");

            QueryParameterCollection ap = new QueryParameterCollection();
            if (ak != null) {
                ap.Add(new QueryParameter("1", (object)ak));
            }
            if (am != null) {
                ap.Add(new QueryParameter("2", (object)am));
            }
            if (af != null) {
                ap.Add(new QueryParameter("3", (object)af));
            }
            if (al != null) {
                ap.Add(new QueryParameter("4", (object)al));
            }

            TableRecord aq = ExecuteSimpleQuery(ao, ap);

            // BuildForeignKeyInfo reads the upper-cased forms of the aliases above, so those
            // aliases and that method change together.
            return ReadForeignKeys(aq, l, s);
        }

        /// <summary>
        /// Returns the stored procedures of a schema.
        /// </summary>
        /// <param name="l">catalog name</param>
        /// <param name="s">schema name</param>
        /// <param name="ac">pattern for the stored procedure name</param>
        /// <returns></returns>
        public override SpInfo[] GetProcedures(string l, string s, string ac) {
            ValidateOpenConnection();

            // Identifiers are stored in upper case when the rebuild options ask for it.
            l = rebuildOptions.GetStoresUpperCaseIdentifiers() ? StringHelper.fc(l) : l;
            s = rebuildOptions.GetStoresUpperCaseIdentifiers() ? StringHelper.fc(s) : s;

            WriteLog(StringHelper.FormatString("Invoking getProcedures({0}, {1})", new string[] {
                l,
                s
            }), InfoLogLevel);
            // The procedure name pattern ac is passed without the casing applied to the catalog
            // and schema, unlike GetProcedureParameters, which cases all three.
            DataTable ae = Connection.GetSchema("Procedures", new string[] {
                s,
                ac
            });

            SpInfo[] af = new SpInfo[ae.Rows.Count];
            for (int ak = 0; ak < ae.Rows.Count; ak++) {
                DataRow al = ae.Rows[ak];
                // OWNER and OBJECT_NAME are cast directly to string, so a DBNull in either throws
                // InvalidCastException and no partial array is returned.
                af[ak] = new SpInfo("EvdeFen", (string)al["OWNER"], (string)al["OBJECT_NAME"], null, null, null);

                WriteLog(StringHelper.FormatString("SpInfo Catalog:{0}, Schema:{1}, Name:{2}", new string[] {
                    af[ak].GetCatalogName(),
                    af[ak].GetSchemaName(),
                    af[ak].GetProcedureName()
                }), InfoLogLevel);
            }
            WriteLog("Success getProcedures. Count:" + af.Length, InfoLogLevel);
            return af;
        }

        /// <summary>
        /// Returns the parameters of the stored procedures.
        /// </summary>
        /// <param name="l">catalog name</param>
        /// <param name="s">schema name</param>
        /// <param name="ac">pattern for the stored procedure name</param>
        /// <returns></returns>
        public override SpParameterInfo[] GetProcedureParameters(string l, string s, string ac) {
            ValidateOpenConnection();

            // Identifiers are stored in upper case when the rebuild options ask for it.
            l = rebuildOptions.GetStoresUpperCaseIdentifiers() ? StringHelper.fc(l) : l;
            s = rebuildOptions.GetStoresUpperCaseIdentifiers() ? StringHelper.fc(s) : s;
            ac = rebuildOptions.GetStoresUpperCaseIdentifiers() ? StringHelper.fc(ac) : ac;

            WriteLog(StringHelper.FormatString("Invoking getProcedureParameters({0}, {1}, {2})", new string[] {
                l,
                s,
                ac
            }), InfoLogLevel);
            DataTable ae = Connection.GetSchema("ProcedureParameters", new string[] {
                s,
                ac
            });

            SpParameterInfo[] af = new SpParameterInfo[ae.Rows.Count];
            for (int ak = 0; ak < ae.Rows.Count; ak++) {
                DataRow al = ae.Rows[ak];
                string am, ao, ap, aq;
                int ax, bf, bm, bx;
                am = "EvdeFen";
                ao = (string)al["OWNER"];
                ap = (string)al["OBJECT_NAME"];
                aq = (string)al["ARGUMENT_NAME"];
                // The type code comes from this class's GetDataTypeCodeFromName, so DATE,
                // TIMESTAMP(n), BLOB, INTERVAL and FLOAT names get the codes chosen there before
                // the base mapping is used.
                ax = GetDataTypeCodeFromName((string)al["DATA_TYPE"]);

                // A DBNull DATA_LENGTH becomes 2000 and a DBNull RADIX becomes 0. POSITION,
                // DATA_TYPE, IN_OUT, OWNER, OBJECT_NAME and ARGUMENT_NAME have no DBNull check, so
                // a null in any of them throws.
                bf = al["DATA_LENGTH"] == DBNull.Value ? 2000 : Convert.ToInt32(al["DATA_LENGTH"]);
                bm = GetParameterDirectionFromMode((string)al["IN_OUT"]);
                bx = al["RADIX"] == DBNull.Value ? 0 : Convert.ToInt32(al["RADIX"]);
                // The parameter's full name has the form [catalog].[owner].[object].[@argument].
                // For example, schema S, procedure P and argument A give [EvdeFen].[S].[P].[@A].
                // The type name is taken from GetTypeName of the computed code, not from the
                // DATA_TYPE text.
                af[ak] = new SpParameterInfo(Convert.ToInt32(al["POSITION"]), StringHelper.FormatString("[{0}].[{1}].[{2}].[@{3}]", new string[] {
                    am,
                    ao,
                    ap,
                    aq
                }), am, ao, ap, aq, bm, ax, bf, ColumnSizeCalculator.d(ax, bf), bx, false, false, GetTypeName(ax), null, null);

                WriteLog(StringHelper.FormatString("SpParameterInfo SpName:{0}, Name:{1}, TypeName:{2}, TypeCode:{3}", new string[] {
                    af[ak].GetProcedureName(),
                    af[ak].GetParameterName(),
                    af[ak].GetDataTypeName(),
                    af[ak].GetDataType().ToString()
                }), InfoLogLevel);
            }
            WriteLog("Success getProcedureParameters. Count:" + af.Length, InfoLogLevel);
            return af;
        }

        /// <summary>
        /// Functions are not listed; an empty array is returned.
        /// </summary>
        /// <param name="l">catalog name</param>
        /// <param name="s">schema name</param>
        /// <param name="ac">function name</param>
        /// <returns></returns>
        public override SpInfo[] GetFunctions(string l, string s, string ac) {
            // Always an empty array, so callers that list functions see none for this provider.
            // The arguments are not checked and the server is not contacted.
            return new SpInfo[0];
        }

        /// <summary>
        /// Function parameters are not listed; an empty array is returned.
        /// </summary>
        /// <param name="l">catalog name</param>
        /// <param name="s">schema name</param>
        /// <param name="ac">function name</param>
        /// <returns></returns>
        public override SpParameterInfo[] GetFunctionParameters(string l, string s, string ac) {
            return new SpParameterInfo[0];
        }

        /// <summary>
        /// Runs the query. Before a DROP TABLE, a temporary table of this instance is truncated.
        /// </summary>
        /// <param name="l"></param>
        /// <param name="s"></param>
        /// <param name="ac"></param>
        /// <returns></returns>
        public override IResultSet ExecuteQuery(IDataStatement l, QueryParameterCollection s, int ac) {
            // Only a DROP whose target type matches TABLE (compared through StringHelper.QY)
            // triggers TruncateTempTable. That call does nothing unless the table is one this
            // instance created, so ordinary tables are dropped as given. Every statement, DROP or
            // not, then goes to the base implementation.
            if (l.GetQuery().GetQuery().GetStatementType() == StatementType.DROP) {
                SqlDropStatement ae = l.GetQuery().GetQuery().GetDrop();
                if (ae != null && StringHelper.QY("TABLE", ae.DropTargetType())) {
                    SqlTable af = ae.GetTable();
                    TruncateTempTable(af);
                }
            }
            return base.ExecuteQuery(l, s, ac);
        }

        /// <summary>
        /// Returns the primary key columns of a table.
        /// </summary>
        /// <param name="l">Catalog name</param>
        /// <param name="s">Schema name</param>
        /// <param name="ac">Table name</param>
        /// <returns></returns>
        internal override ItemCollection<string> GetPrimaryKeyList(string l, string s, string ac) {
            string ax = "Invoking GetPrimaryKeysInternal({0}, {1}, {2})";
            WriteLog(StringHelper.FormatString(ax, new string[] {
                l,
                s,
                ac
            }), InfoLogLevel);

            ItemCollection<string> ae = new ItemCollection<string>();
            // An empty or null table name returns an empty collection before the connection is
            // checked, so this case never fails on a closed connection.
            if (StringHelper.IsNullOrEmpty(ac)) {
                return ae;
            }
            ValidateOpenConnection();

            // The PrimaryKeys collection is used only to find a constraint name. The key's column
            // names come from the ALL_CONS_COLUMNS query below.
            TableRecord af = new TableRecord(Connection.GetSchema("PrimaryKeys", new string[] {
                s,
                ac
            }));

            // Each filter in the query has the form (COL = :X1 or :X2 is null), so a null value
            // switches that filter off. Every value is therefore bound twice under two names. The
            // constraint pair starts as null and is filled in from the first row that has a
            // constraint name.
            QueryParameterCollection ak = new QueryParameterCollection();
            ak.Add(new QueryParameter("OWNER1", (object)s));
            ak.Add(new QueryParameter("OWNER2", (object)s));
            ak.Add(new QueryParameter("TABLE_NAME1", (object)ac));
            ak.Add(new QueryParameter("TABLE_NAME2", (object)ac));
            ak.Add(new QueryParameter("CONSTRAINT_NAME1", (object)null));
            ak.Add(new QueryParameter("CONSTRAINT_NAME2", (object)null));

            while (af.Read()) {
                string al = af.GetString("CONSTRAINT_NAME");
                if (!StringHelper.IsNullOrEmpty(al)) {
                    // Indexes 4 and 5 are CONSTRAINT_NAME1 and CONSTRAINT_NAME2, by the order in
                    // which they were added above. Adding or reordering parameters would make
                    // these two lines write the wrong values.
                    ak[4].SetValue(al);
                    ak[5].SetValue(al);
                    // Returns on the first row with a non-empty constraint name, so later rows of
                    // the PrimaryKeys result are not read. A null schema leaves the owner filter
                    // off in this query.
                    return ReadPrimaryKeyNames(ExecuteSimpleQuery("select * from ALL_CONS_COLUMNS where (OWNER=:OWNER1 or :OWNER2 is null) and (TABLE_NAME=:TABLE_NAME1 or :TABLE_NAME2 is null) and (CONSTRAINT_NAME=:CONSTRAINT_NAME1 or :CONSTRAINT_NAME2 is null)", ak), l, s, ac);
                }
            }
            // When no row carries a constraint name, the table is treated as having no primary key
            // and an empty collection is returned.
            return new ItemCollection<string>();
        }

        /// <summary>
        /// Merges the rows of one table into the other with a MERGE statement. The key columns
        /// are the merge key columns of the load options.
        /// </summary>
        /// <param name="l">Table whose rows are merged</param>
        /// <param name="s">Table that receives the rows</param>
        /// <param name="ac">Load options</param>
        public override void MergeTable(SqlTable l, SqlTable s, LoadOptions ac) {
            // On a server version that IsServerVersionSupported rejects, the merge fails with
            // UnsupportedOperationException before any metadata is read.
            if (!IsServerVersionSupported()) {
                throw new UnsupportedOperationException(ErrorMessages.FormatMessage("The merge operation is not supported in {0} data base.", new object[] {
                    GetProviderName()
                }));
            }
            // The column list comes from the target s, so the temporary table l must have columns
            // with the same names; every target column is named as B.column in the statement. An
            // empty target column list leaves the ON clause empty.
            ColumnInfo[] ak = GetColumns(s.GetCatalog(), s.GetSchema(), s.GetName(), null);
            ItemCollection<string> al = new ItemCollection<string>();
            ItemCollection<int> am = new ItemCollection<int>();
            int ao = 0, ap = ak.Length;
            while (ao < ap) {
                ColumnInfo aq = ak[ao];
                al.Add(aq.GetColumnName());
                // Records the positions of the merge key columns within the target's column list.
                // Example: target columns ID, NAME, AGE with ID as the only merge key give am =
                // {0}, and BuildMergeSql compares on ID and updates NAME and AGE.
                if (SqlSchemaHelper.IsMergeKeyColumn(aq, ac)) {
                    am.Add(ao);
                }
                ao++;
            }

            int[] ax = new int[am.GetCount()];
            ao = 0;
            while (ao < ax.Length) {
                ax[ao] = am.ItemAt(ao);
                ao++;
            }

            // Both names are cut to MaxIdentifierLength before quoting, matching the names
            // CreateTempTable used when it created the temporary table.
            string bx = BuildTableName(LimitTableNameTo(s, MaxIdentifierLength));
            string ca = BuildTableName(LimitTableNameTo(l, MaxIdentifierLength));
            string cb = BuildMergeSql(bx, ca, al, ax);

            // PostWrite runs in finally, so indexes disabled by PreWrite are restored even when
            // the MERGE throws; the exception still propagates afterwards.
            try {
                PreWrite(s, ac);
                ExecuteWithDefaultTimeout(new SQLQuery(new SqlParser(cb, null, StatementType.UNKNOWN), 1), null, 0);
            } finally {
                PostWrite(s, ac);
            }

            // Reached only after a successful merge. A failed MERGE leaves the temporary table's
            // rows in place, and the table is emptied only if it is listed in insertTableList.
            TruncateTempTable(l);
        }

        /// <summary>
        /// Merges the rows of the temporary table into the target table. Columns found in the key
        /// column list are compared, the others are updated.
        /// </summary>
        /// <param name="l">Temporary table</param>
        /// <param name="s">Target table</param>
        /// <param name="ac">List of all columns</param>
        /// <param name="ae">List of key columns</param>
        /// <param name="af"></param>
        public override void ApplyMerge(SqlTable l, SqlTable s, ColumnInfo[] ac, ColumnInfo[] ae, LoadOptions af) {
            // l is the temporary source and s the target. Both names are cut to
            // MaxIdentifierLength, and the statement produced is the same MERGE shape that
            // BuildMergeSql builds, but here the key test works on column names rather than
            // positions.
            string ak = BuildTableName(LimitTableNameTo(l, MaxIdentifierLength));
            string al = BuildTableName(LimitTableNameTo(s, MaxIdentifierLength));

            // The comparison columns (key columns)
            SqlTextBuilder am = new SqlTextBuilder();
            // The columns to update
            SqlTextBuilder ao = new SqlTextBuilder();
            // All columns for inserting
            SqlTextBuilder ap = new SqlTextBuilder();
            // Values after 'values' while inserting
            SqlTextBuilder aq = new SqlTextBuilder();
            foreach (ColumnInfo ax in ac) {
                string bf = ax.GetColumnName();
                if (ap.P() > 0) {
                    ap.Append(",");
                }
                ap.Append(QuoteIdentifier(bf));
                // A column counts as a key when SqlSchemaHelper.FindColumnIndex finds its name in
                // ae, with af.I passed through to that match. Columns found go into the ON
                // condition; all others go into the UPDATE SET list. Every column goes into the
                // INSERT lists.
                bool bm = SqlSchemaHelper.FindColumnIndex(ae, bf, af.I) != -1;
                if (bm) {
                    if (am.P() > 0) {
                        am.Append(" AND ");
                    }
                    am.Append("A.").Append(QuoteIdentifier(bf)).Append("=B.").Append(QuoteIdentifier(bf));
                } else {
                    if (ao.P() > 0) {
                        ao.Append(",");
                    }
                    ao.Append("A.").Append(QuoteIdentifier(bf)).Append("=B.").Append(QuoteIdentifier(bf));
                }
                if (aq.P() > 0) {
                    aq.Append(",");
                }
                aq.Append("B.").Append(QuoteIdentifier(bf));
            }

            string bx = "MERGE /*+ APPEND */ INTO " + al + " A USING " + ak + " B ON (" + am.ToString() + ")" + (ao.P() > 0 ? " WHEN MATCHED THEN UPDATE SET " + ao.ToString() : "") + " WHEN NOT MATCHED THEN INSERT (" + ap.ToString() + ") VALUES (" + aq.ToString() + ")";
            try {
                // The same PreWrite/PostWrite pairing as in MergeTable. The temporary table is
                // truncated only when the MERGE did not throw.
                PreWrite(s, af);
                ExecuteWithDefaultTimeout(new SQLQuery(new SqlParser(bx, null, StatementType.UNKNOWN), 1), null, 0);
            } finally {
                PostWrite(s, af);
            }

            TruncateTempTable(l);
        }

        /// <summary>
        /// Drop a temporary table.
        /// </summary>
        /// <param name="l"></param>
        /// <param name="s"></param>
        public override void DropTable(SqlTable l, bool s) {
            // The flag s is ignored. Every drop goes through the PL/SQL block in the private
            // DropTable, which truncates first and tolerates a missing table.
            DropTable(l);
        }

        /// <summary>
        /// No extra keyword is used for temporary tables.
        /// </summary>
        /// <param name="l"></param>
        /// <returns></returns>
        public override string GetTemporaryKeyword(bool l) {
            // Always empty. CreateTempTable passes GLOBAL TEMPORARY to
            // SqlSchemaHelper.CreateTempTable itself, so no keyword is needed from here.
            return "";
        }

        /// <summary>
        /// Enables the indexes and primary keys that were disabled in PreWrite.
        /// </summary>
        /// <param name="l">Target table</param>
        /// <param name="s">Load options; nothing is done unless disabling indexes on insert is set.</param>
        public override void PostWrite(SqlTable l, LoadOptions s) {
            // When s.G is false, nothing is restored and disableIndexCache is left untouched. This
            // matches PreWrite, which under the same test disables nothing.
            if (!(s.G)) {
                LogMessage(InfoLogLevel, "Ignore PostWrite when DisableOracleIndexesOnInsert is set to false. ", new object[0]);
                return;
            }
            // The name is cut the same way as in PreWrite, so it matches the name stored in each
            // cached entry's v field.
            SqlTable target = LimitTableNameTo(l, MaxIdentifierLength);
            // Skip the temporary tables created by this instance.
            if (insertTableList != null && insertTableList.Contains(target.GetName()) && isTempTableCreated) {
                // The temporary-table skip applies only after isTempTableCreated has been set by
                // CreateTempTable; nothing in this class sets it back to false.
                LogMessage(InfoLogLevel, "Ignore PostWrite when the '{0}' table is the temp table. ", new object[] {
                    target.GetName()
                });
                return;
            }

            try {
                // First pass: entries of this table whose w field is not P, meaning indexes not
                // recorded as primary key constraints, are rebuilt and dropped from the cache. The
                // loop runs from the highest index down to 0, and entries of other tables stay
                // cached.
                for (int i = disableIndexCache.K() - 1; i >= 0; i--) {
                    IndexEntry oMap = disableIndexCache.d(i);
                    if (StringHelper.IsKeyMatch(oMap.v, target.GetName())) {
                        if (StringHelper.IsKeyMatch("P", oMap.w)) {
                            continue;
                        }

                        // Enable index
                        LogMessage(InfoLogLevel, "Enable the '{0}' index.", new object[] {
                            oMap.u
                        });
                        // The index name from the cache is put into the statement as stored,
                        // without quoting or a schema prefix.
                        ExecuteWithDefaultTimeout(new SQLQuery(new SqlParser("ALTER INDEX " + oMap.u + " REBUILD", null, StatementType.UNKNOWN), 1), null, 0);

                        disableIndexCache.t(i);
                    }
                }
                // Second pass: primary key constraints of this table are re-enabled. Because this
                // comes after the first pass, the table's other indexes have already been rebuilt
                // when each key is enabled.
                for (int i = disableIndexCache.K() - 1; i >= 0; i--) {
                    IndexEntry oMap = disableIndexCache.d(i);
                    if (StringHelper.IsKeyMatch(oMap.v, target.GetName())) {
                        if (!StringHelper.IsKeyMatch("P", oMap.w)) {
                            continue;
                        }

                        // Enable primary key
                        LogMessage(InfoLogLevel, "Enable the '{0}' primary key. ", new object[] {
                            oMap.n
                        });
                        // Unlike the index rebuild, this statement names the table through
                        // BuildTableName of the cut target, while the constraint name is added as
                        // stored.
                        ExecuteWithDefaultTimeout(new SQLQuery(new SqlParser("ALTER TABLE " + BuildTableName(target) + " ENABLE CONSTRAINT " + oMap.n, null, StatementType.UNKNOWN), 1), null, 0);

                        disableIndexCache.t(i);
                    }
                }
            } catch (Exception e) {
                // The error is logged and rethrown. Entries not yet handled stay in
                // disableIndexCache, so a later PostWrite for the same table will try them again.
                LogMessage(ErrorLogLevel, "Invoking postWrite is failed, ERROR: {0}", new object[] {
                    StringHelper.GetMessage(e)
                });
                throw;
            }
        }

        /// <summary>
        /// Disables the indexes and primary keys of the target table before a bulk insert.
        /// </summary>
        /// <param name="l">Target table</param>
        /// <param name="s">Load options; nothing is done unless disabling indexes on insert is set.</param>
        public override void PreWrite(SqlTable l, LoadOptions s) {
            // The same s.G test as PostWrite, so the two are either both active or both inactive
            // for a given set of load options.
            if (!(s.G)) {
                LogMessage(InfoLogLevel, "Ignore preWrite when DisableOracleIndexesOnInsert is set to false. ", new object[0]);
                return;
            }
            // Temporary tables created by this instance are skipped, so loading into them never
            // changes their indexes.
            SqlTable target = LimitTableNameTo(l, MaxIdentifierLength);
            // Skip the temporary tables created by this instance.
            if (insertTableList != null && insertTableList.Contains(target.GetName()) && isTempTableCreated) {
                LogMessage(InfoLogLevel, "Ignore PreWrite when the '{0}' table is the temp table. ", new object[] {
                    target.GetName()
                });
                return;
            }

            // Indexes are looked up and disabled only when s.K(1) is true. Otherwise nothing is
            // added to disableIndexCache, and the later PostWrite finds nothing to restore for
            // this table.
            if (s.K(1)) {
                // Query for the index information of the table to which data is to be entered.
                SqlTextBuilder indexFinderQuery = new SqlTextBuilder();
                QueryParameterCollection indexFinderParameters = new QueryParameterCollection();
                // The owner condition is added only for a non-empty schema and the table condition
                // only for a non-empty name. With both present they are joined by AND, for example
                // i.TABLE_OWNER=:TABLE_OWNER AND i.TABLE_NAME=:TABLE_NAME.
                if (!StringHelper.IsNullOrEmpty(target.GetSchema())) {
                    indexFinderQuery.Append(" i.TABLE_OWNER=:TABLE_OWNER");
                    indexFinderParameters.Add(new QueryParameter("TABLE_OWNER", (object)target.GetSchema()));
                }
                if (!StringHelper.IsNullOrEmpty(target.GetName()) && indexFinderQuery.P() > 0) {
                    indexFinderQuery.Append(" AND ");
                    indexFinderQuery.Append(" i.TABLE_NAME=:TABLE_NAME");
                    indexFinderParameters.Add(new QueryParameter("TABLE_NAME", (object)target.GetName()));
                } else {
                    if (!StringHelper.IsNullOrEmpty(target.GetName()) && indexFinderQuery.P() == 0) {
                        indexFinderQuery.Append(" i.TABLE_NAME=:TABLE_NAME");
                        indexFinderParameters.Add(new QueryParameter("TABLE_NAME", (object)target.GetName()));
                    }
                }
                // ALL_INDEXES is left-joined to USER_CONSTRAINTS on index name and owner, so
                // indexes without a constraint come back with a null type. Those are read as an
                // empty string, which is not P, and so they are handled as plain indexes.
                indexFinderQuery.MV(0, "SELECT i.INDEX_NAME, c.CONSTRAINT_TYPE, c.CONSTRAINT_NAME FROM ALL_INDEXES i LEFT JOIN USER_CONSTRAINTS c ON i.INDEX_NAME=c.INDEX_NAME AND i.TABLE_OWNER=c.OWNER WHERE ");

                try {
                    TableRecord rs = null;
                    try {
                        rs = ExecuteSimpleQuery(indexFinderQuery.ToString(), indexFinderParameters);
                        // Each row becomes a new cache entry appended to disableIndexCache.
                        // Entries are removed only by PostWrite, so two PreWrite calls without a
                        // PostWrite in between leave duplicate entries for the same table.
                        while (rs.Read()) {
                            IndexEntry validIndexClaz = new IndexEntry();
                            validIndexClaz.v = target.GetName();
                            validIndexClaz.u = rs.GetString("INDEX_NAME", "");
                            validIndexClaz.n = rs.GetString("CONSTRAINT_NAME", "");
                            validIndexClaz.w = rs.GetString("CONSTRAINT_TYPE", "");
                            disableIndexCache.Add(validIndexClaz);
                        }
                    } finally {
                        if (rs != null) {
                            rs.Close();
                        }
                    }

                    // Walks the whole cache but acts only on entries of this table, including any
                    // left over from an earlier call. Entries of type P disable the constraint by
                    // table and constraint name; all other entries mark the index UNUSABLE.
                    for (int index = 0; index < disableIndexCache.K(); index++) {
                        IndexEntry validIndexClaz = disableIndexCache.d(index);
                        if (StringHelper.IsKeyMatch(validIndexClaz.v, target.GetName())) {
                            if (StringHelper.IsKeyMatch("P", validIndexClaz.w)) {
                                // Disable primary key constraint
                                LogMessage(InfoLogLevel, "Disable the '{0}' primary key. ", new object[] {
                                    validIndexClaz.n
                                });
                                ExecuteWithDefaultTimeout(new SQLQuery(new SqlParser("ALTER TABLE " + BuildTableName(target) + " DISABLE CONSTRAINT " + validIndexClaz.n, null, StatementType.UNKNOWN), 1), null, 0);
                            } else {
                                // Disable index
                                LogMessage(InfoLogLevel, "Disable the '{0}' index.", new object[] {
                                    validIndexClaz.u
                                });
                                ExecuteWithDefaultTimeout(new SQLQuery(new SqlParser("ALTER INDEX " + validIndexClaz.u + " UNUSABLE", null, StatementType.UNKNOWN), 1), null, 0);
                            }

                        }
                    }
                } catch (Exception e) {
                    // Errors are logged and swallowed, so the caller's write continues with
                    // whatever was disabled before the failure. Every cached entry still waits for
                    // PostWrite to restore it.
                    LogMessage(ErrorLogLevel, "Invoking preWrite is failed. ERROR: {0}", new object[] {
                        StringHelper.GetMessage(e)
                    });
                }
            }
        }

        /// <summary>
        /// Creates a global temporary table with the columns of the remote table.
        /// </summary>
        /// <param name="l">Remote table</param>
        /// <param name="s">Table that gives the temporary table's name</param>
        /// <param name="ac">Whether an existing table is dropped first</param>
        /// <param name="ae"></param>
        /// <returns></returns>
        public override SqlTable CreateTempTable(SqlTable l, SqlTable s, bool ac, LoadOptions ae) {
            // The remote table name and schema and the local name all pass through
            // IdentifierQuoter.v and the casing from the rebuild options. Only the two table names
            // are also cut to MaxIdentifierLength.
            string tableName = IdentifierQuoter.v(l.GetName(), rebuildOptions);
            tableName = TruncateName(tableName, MaxIdentifierLength);
            tableName = rebuildOptions.GetStoresUpperCaseIdentifiers() ? StringHelper.fc(tableName) : tableName;

            string schemaName = IdentifierQuoter.v(l.GetSchema(), rebuildOptions);
            schemaName = rebuildOptions.GetStoresUpperCaseIdentifiers() ? StringHelper.fc(schemaName) : schemaName;

            string localTable = IdentifierQuoter.v(s.GetName(), rebuildOptions);
            localTable = TruncateName(localTable, MaxIdentifierLength);
            localTable = rebuildOptions.GetStoresUpperCaseIdentifiers() ? StringHelper.fc(localTable) : localTable;

            // The temporary table has no catalog, takes its schema from the remote table l, and
            // takes its name from s.
            SqlTable temporaryTable = SqlTable.CreateBuilder(null, schemaName, localTable).Build();

            // When ac is true, any existing table of that name is dropped first. The drop block
            // ignores the missing-table error, so this also works on a first run.
            if (ac) {
                DropTable(temporaryTable);
            }

            try {
                // The columns are read from the remote table with its original catalog and schema
                // but the normalised name, and the synonym fallback of GetColumns applies.
                ColumnInfo[] ak = GetColumns(l.GetCatalog(), l.GetSchema(), tableName, null);
                if (ak == null || ak.Length < 1) {
                    // A table without columns is turned into an exception here so that the catch
                    // below reports it the same way as a failure during creation.
                    throw new Exception("Lack of the column information.");
                }
                SqlSchemaHelper.CreateTempTable(this, temporaryTable, ak, "GLOBAL TEMPORARY", "PRESERVE", ae);

                // Mark that temp table is created
                isTempTableCreated = true;
            } catch (Exception ae2) {
                // Every failure, including the missing-columns case, is rethrown as a coded
                // exception that carries the temporary table's full name and the original message.
                // In that case the table is not added to insertTableList.
                throw ErrorMessages.CreateException(GetProviderName(), "Failed to create the temp table '{0}'. Error message: [{1}].", new object[] {
                    temporaryTable == null ? "" : temporaryTable.GetFullName(),
                    StringHelper.GetMessage(ae2)
                });
            }

            // The list is created on first use. A name is added on each successful call, so
            // repeated creation of the same table adds it again. TruncateTempTable and the
            // write-hook skips act only on names recorded here.
            if (insertTableList == null) {
                insertTableList = new ItemCollection<string>();
            }
            insertTableList.Add(temporaryTable.GetName());

            return temporaryTable;
        }

        /// <summary>
        /// Rebuilds the statement in the Oracle dialect.
        /// </summary>
        /// <param name="l"></param>
        /// <returns></returns>
        public override string RebuildSql(SqlStatement l) {
            // Works on a new SqlParser built from l. The OracleFormatter from CreateCapabilities
            // modifies that parser, and BuildPagedSql then renders it with an OracleDialect that
            // shares this instance's rebuild options.
            SqlParser s = new SqlParser(l);
            DataAccessOptions2 ac = CreateCapabilities();
            if (ac != null) {
                ac.Modify(s);
            }
            OracleDialect ae = new OracleDialect();
            ae.SetRebuildOptions(rebuildOptions);
            return BuildPagedSql(s, rebuildOptions, ae);
        }

        /// <summary>
        /// ae chooses the Tables collection when true and the Views collection when false.
        /// </summary>
        protected internal override TableInfo[] GetTables(string l, string s, string ac, bool ae) {
            // Identifiers are stored in upper case when the rebuild options ask for it.
            l = rebuildOptions.GetStoresUpperCaseIdentifiers() ? StringHelper.fc(l) : l;
            s = rebuildOptions.GetStoresUpperCaseIdentifiers() ? StringHelper.fc(s) : s;
            ac = rebuildOptions.GetStoresUpperCaseIdentifiers() ? StringHelper.fc(ac) : ac;

            TableInfo[] af = null;

            ValidateOpenConnection();
            WriteLog(StringHelper.FormatString("Invoking getTables({0}, {1}, {2})", new string[] {
                l,
                s,
                ac
            }), InfoLogLevel);
            TableRecord ak = new TableRecord(Connection.GetSchema(ae ? "Tables" : "Views", new string[] {
                s,
                ac
            }));
            af = ReadTables(ak, l, s, ae);

            // Synonyms are added whether tables or views were requested, and they use the same
            // schema and name filters.
            TableInfo[] al = GetSynonyms(l, s, ac);

            // When both lists have entries, the result holds all tables or views first, followed
            // by the synonyms in the order GetSynonyms returned them.
            if (af != null && af.Length > 0 && al != null && al.Length > 0) {
                ItemCollection<TableInfo> am = new ItemCollection<TableInfo>();
                TableInfo[] bf = af;
                foreach (TableInfo ao in bf) {
                    am.Add(ao);
                }
                bf = al;
                foreach (TableInfo ao in bf) {
                    am.Add(ao);
                }
                return am.ToArrayOf(typeof(TableInfo));
            }

            // When only one side has entries, that side is returned. If no tables or views were
            // found, the synonym array is returned even when it is empty.
            return af == null || af.Length == 0 ? al : af;
        }

        /// <summary>
        /// Opens the connection, sets the maximum identifier length from the server version
        /// and uses character length semantics for the session.
        /// </summary>
        /// <param name="l"></param>
        protected internal override void OpenConnection(bool l) {
            base.OpenConnection(l);
            // Everything below runs only when l is true. Otherwise MaxIdentifierLength keeps its
            // earlier value and the session setting is not issued.
            if (l) {
                Span version = GetServerVersion();
                int q;
                // The limit is 128 when Start is 12 and End is at least 2, or when Start is above
                // 12; otherwise it is 30. For example, Start 12 with End 1 gives 30, Start 12 with
                // End 2 gives 128, and Start 19 gives 128.
                if ((version.Start == 12 && version.End >= 2) || version.Start > 12) {
                    q = 128;
                } else {
                    q = 30;
                }

                // The tablenamemaxsize property can lower the limit but not raise it. With q = 30,
                // a setting of 64 is clamped to 30, 20 stays 20, and -1 becomes 30. q is passed to
                // ParseInt as its fallback value. After this, the session is switched to character
                // length semantics.
                MaxIdentifierLength = StringHelper.ParseInt(GetConnectionProperty("tablenamemaxsize"), q);
                if (MaxIdentifierLength > q || MaxIdentifierLength == -1) {
                    MaxIdentifierLength = q;
                }

                // Handle the length semantics of the varchar2 data type explicitly
                ExecuteWithDefaultTimeout(new SQLQuery(new SqlParser("ALTER SESSION SET NLS_LENGTH_SEMANTICS = 'CHAR'", null, StatementType.ALTERTABLE), 1), new QueryParameterCollection(), 0);
            }
        }

        public override string GetProviderName() {
            return "Oracle";
        }

        protected internal override ConnectionTypeInfo CreateSqlDialect(string l, string s, KeyedMap<string, string> ac) {
            // The dialect depends only on dbname from the constructor; all three arguments are
            // ignored.
            return ConnectionTypeInfo.Q(dbname);
        }

        protected internal override DataAccessOptions2 CreateCapabilities() {
            // MaxIdentifierLength is read at each call, so capabilities created before
            // OpenConnection carry whatever value the field held then.
            return new OracleFormatter(this, MaxIdentifierLength, false, true);
        }

        protected internal override string GetCatalogName2(TableRecord l) {
            // The fixed catalog name for every row, matching GetCatalogs and GetSchemas.
            return "EvdeFen";
        }

        protected internal override string GetSchemaName2(TableRecord l) {
            // The schema of each row is its OWNER cell, the column that Oracle's schema
            // collections and ALL_ views use for the schema.
            return l.GetString("OWNER");
        }

        protected internal override string BuildConnectionString(KeyedMap<string, string> l) {
            SqlTextBuilder s = new SqlTextBuilder();

            // user takes precedence over userid. When both are missing or empty, no User Id entry
            // is written and no error is raised.
            string ac = l.v("user");
            if (ac == null || ac.Length <= 0) {
                ac = l.v("userid");
            }
            if (ac != null && ac.Length > 0) {
                s.Append("User Id=").Append(ac).Append(";");
            }

            string ae = l.v("password");
            if (ae != null && ae.Length > 0) {
                s.Append("Password=").Append(ae).Append(";");
            }

            // A non-empty datasource is used as given, and server, protocol, port, service name
            // and SID are then neither read nor checked.
            string af = l.v("datasource");
            if (af != null && af.Length > 0) {
                s.Append("Data Source=").Append(af).Append(";");
            } else {
                string ak = l.v("server");
                if (ak == null || ak.Length <= 0) {
                    // Without datasource, host, protocol and port are each required and are
                    // checked in that order, so the first missing one is the one reported.
                    throw new CodedException("Oracle", "To connect please provide a value for host.");
                }

                string al = l.v("protocol");
                if (al == null || al.Length <= 0) {
                    throw new CodedException("Oracle", "To connect please provide a value for protocol.");
                }

                string am = l.v("port");
                if (am == null || am.Length <= 0) {
                    throw new CodedException("Oracle", "To connect please provide a value for port.");
                }

                string ao = l.v("servicename");
                string ap = l.v("sid");
                // At least one of servicename and sid must be set. When both are set, the service
                // name is used.
                if ((ao == null || ao.Length <= 0) && (ap == null || ap.Length <= 0)) {
                    throw new CodedException("Oracle", "To connect please provide a value for ServiceName or SID.");
                }

                string aq = "(DESCRIPTION=(ADDRESS=(PROTOCOL={0})(HOST={1})(PORT={2}))(CONNECT_DATA=({3})))";
                string ax;
                ax = "";
                if (ao != null && ao.Length > 0) {
                    ax = "SERVICE_NAME=" + ao;
                } else {
                    ax = "SID=" + ap;
                }
                s.Append("Data Source=");

                // Example: protocol TCP, host H, port 1000 and service name S give Data
                // Source=(DESCRIPTION=(ADDRESS=(PROTOCOL=TCP)(HOST=H)(PORT=1000))(CONNECT_DATA=(SERVICE_NAME=S))).
                // No semicolon follows, so the integrated-security entry below starts with its
                // own.
                s.Append(StringHelper.FormatString(aq, new string[] {
                    al,
                    ak,
                    am,
                    ax
                }));
            }

            string bf = l.v("integratedsecurity");
            // The value is passed to StringHelper.Qc with false as the second argument. Integrated
            // Security=yes is appended only when that call returns true.
            if (bf != null && bf.Length >= 0 && StringHelper.Qc(bf, false)) {
                s.Append(";Integrated Security=yes;");
            }

            return s.ToString();
        }

        /// <summary>
        /// Creates the column information from a row of the column metadata.
        /// </summary>
        /// <param name="l"></param>
        /// <param name="s"></param>
        /// <param name="ac"></param>
        /// <param name="ae"></param>
        /// <param name="af"></param>
        /// <returns></returns>
        protected internal override ColumnInfo CreateColumnInfo(TableRecord l, ItemCollection<string> s, string ac, string ae, string af) {
            string lCatalog = ac;

            // The ID cell becomes a zero-based ordinal when it is positive: ID 1 becomes 0 and ID
            // 5 becomes 4, while 0 or a negative value is kept as read.
            int q = l.GetInt("ID");
            if (q > 0) {
                q--;
            }
            string am = l.GetString("OWNER", ae);
            string ao = l.GetString("TABLE_NAME", af);
            string ap = l.GetString("COLUMN_NAME");
            string aq = l.GetString("DATATYPE");
            int ax = GetDataTypeCodeFromName(aq);
            int bf;
            // The size depends on the type name. Character types use LENGTHINCHARS, default 2000;
            // CLOB uses int.MaxValue; INTERVAL YEAR uses PRECISION + 4, so precision 2 gives 6;
            // INTERVAL DAY uses PRECISION + SCALE + 11, so 2 and 6 give 19; all other types use
            // LENGTH, default 2000. ReadMetaInfos applies the same INTERVAL formulas.
            if (StringHelper.IsKeyMatch("CHAR", aq) || StringHelper.IsKeyMatch("VARCHAR2", aq) || StringHelper.IsKeyMatch("NCHAR", aq) || StringHelper.IsKeyMatch("NVARCHAR", aq) || StringHelper.IsKeyMatch("NVARCHAR2", aq)) {
                bf = l.GetInt("LENGTHINCHARS", 2000);
            } else if (StringHelper.IsKeyMatch("CLOB", aq)) {
                bf = int.MaxValue;
            } else if (StringHelper.StartsWithPrefix(aq, "INTERVAL YEAR", true)) {
                bf = l.GetInt("PRECISION") + 4;
            } else if (StringHelper.StartsWithPrefix(aq, "INTERVAL DAY", true)) {
                bf = l.GetInt("PRECISION") + l.GetInt("SCALE") + 11;
            } else {
                bf = l.GetInt("LENGTH", 2000);
            }
            string bm = GetIsSearchable(-99, aq);
            // True when the column's name matches jdbcUrl, the first primary key column that
            // GetColumns found for this table. When jdbcUrl is null, the result depends on how
            // StringHelper.IsKeyMatch treats null.
            bool bx = StringHelper.IsKeyMatch(ap, jdbcUrl);
            // Extra information is a flat list of alternating keys and values: SystemDataType
            // followed by the type name from GetTypeName, then isSearchable followed by the value
            // from GetIsSearchable.
            ItemCollection<string> ca = new ItemCollection<string>();
            ca.Add("SystemDataType");
            ca.Add(GetTypeName(ax));
            ca.Add("isSearchable");
            ca.Add(bm);

            // Key membership comes from the primary key list s collected in GetColumns, and the
            // jdbcUrl match bx is passed as a separate flag right after it. A missing SCALE
            // defaults to -127. Catalog, schema and table fall back to the method arguments when
            // the row has no value.
            return new ColumnInfo(q, lCatalog, am, ao, ap, ax, 0, bf, ColumnSizeCalculator.d(l.GetInt("PRECISION"), bf), l.GetInt("SCALE", -127), false, true, false, StringHelper.Qc(l.GetString("NULLABLE"), false), false, s.Contains(ap), bx, null, null, ca);
        }

        private string GetIdentityColumnName(string l) {
            // Filters by table name only, across every owner, and keeps type P constraints. Rows
            // are ordered by table name and then key position, so the first row read is the first
            // key column by position.
            string s = "SELECT cols.column_name, cols.position\nFROM all_constraints cons, all_cons_columns cols\nWHERE cols.table_name = :TABLE_NAME\nAND cons.constraint_type = 'P'\nAND cons.constraint_name = cols.constraint_name\nAND cons.owner = cols.owner\nORDER BY cols.table_name, cols.position";

            QueryParameterCollection ac = new QueryParameterCollection();
            ac.Add(new QueryParameter("TABLE_NAME", (object)l));

            TableRecord ae = null;
            try {
                ae = ExecuteSimpleQuery(s, ac);
                if (ae.Read()) {
                    return ae.GetString("column_name");
                }
            } catch (Exception af) {
                // Any failure, including a closed connection, is wrapped in a CodedException
                // tagged GetIdentityColumn. The reader is closed in finally, and a table without a
                // primary key yields null.
                throw new CodedException("GetIdentityColumn", ErrorFormatter.K(af), af);
            } finally {
                if (ae != null) {
                    ae.Close();
                }
            }
            return null;
        }

        protected internal override int GetDataTypeCodeFromName(string l) {
            // The regular expression is not anchored and runs on the upper-cased name.
            // timestamp(6) matches, and so does TIMESTAMP(6) WITH TIME ZONE, while plain TIMESTAMP
            // without parentheses falls through to the base mapping. A null name throws at
            // ToUpper.
            if (System.Text.RegularExpressions.Regex.IsMatch(l.ToUpper(), "TIMESTAMP\\([0-9]+\\)") || StringHelper.IsKeyMatch("DATE", l)) {
                return 6;
            } else if (StringHelper.IsKeyMatch("BLOB", l)) {
                return 1;
            } else if (StringHelper.StartsWithPrefix(l, "INTERVAL YEAR", true)) {
                return 16;
            } else if (StringHelper.StartsWithPrefix(l, "INTERVAL DAY", true)) {
                return 16;
            } else if (StringHelper.StartsWithPrefix(l, "FLOAT", true)) {
                // Any name starting with FLOAT, such as FLOAT(126), gets code 7. ReadMetaInfos
                // assigns the same code to provider type 107.
                return 7;
            } else {
                return base.GetDataTypeCodeFromName(l);
            }
        }

        protected internal override DbType MapDbType(DbType l) {
            DbType ac = l;
            // Booleans are sent as Int32, which matches ConvertValue turning a bool for code 3
            // into 1 or 0.
            if (ac == DbType.Boolean) {
                return DbType.Int32;
            } else {
                return l;
            }
        }

        public override object ConvertValue(object l, int s, int ac) {
            // Only the listed code and type pairs are handled here. For code 6, 3 or 17 with any
            // other value type, the base conversion runs. Code 6 strings are passed through
            // DateValue.L and uj, and the Decimal result replaces the string.
            if (s == 6) {
                if (l is string) {
                    Decimal oDecimal;
                    oDecimal = DateValue.L((string)l).uj();
                    return oDecimal;
                }
            } else if (s == 3) {
                if (l is bool) {
                    // true becomes 1 and false becomes 0.
                    return (bool)l ? 1 : 0;
                }
            } else if (s == 9) {
                // Code 9, the code ReadMetaInfos labels UUID, is always sent as text through
                // ToString, for example a Guid becomes its string form. A null value would throw
                // here before the base conversion is reached.
                return l.ToString();
            } else if (s == 17) {
                if (l is TimeSpanValue) {
                    // Code 17 values become DateTime ticks counted from UnixEpoch. A TimeSpan of
                    // one hour becomes UnixEpoch plus one hour; a TimeSpanValue uses the result of
                    // bl divided by 1000. ReadFieldValue reverses this by subtracting UnixEpoch's
                    // ticks.
                    return new DateTime((((TimeSpanValue)l).bl() / 1000L) + UnixEpoch.Ticks);
                } else if (l is DateValue) {
                    Decimal oDecimal;
                    oDecimal = ((DateValue)l).uj();
                    return oDecimal;
                } else if (l is TimeSpan) {
                    return new DateTime(((TimeSpan)l).Ticks + UnixEpoch.Ticks);
                }
            }
            return base.ConvertValue(l, s, ac);
        }

        protected internal override object ReadFieldValue(IDataReader l, int s, int ac) {
            // Code 6 is read through ReadValue with the StoreGmtDateTime setting, and code 1002 is
            // always read through ReadOracleDecimal.
            if (ac == 6) {
                return ReadValue(l, s, StoreGmtDateTime);
            } else if (ac == 1002) {
                return ReadOracleDecimal(l, s);
            } else if (ac == 17) {
                DateTime ae = l.GetDateTime(s);
                // The reverse of ConvertValue for code 17: the stored DateTime minus UnixEpoch's
                // ticks becomes the TimeSpan that is wrapped by TimeSpanValue.H.
                return TimeSpanValue.H(new TimeSpan(ae.Ticks - UnixEpoch.Ticks));
            } else {
                // Other codes use the base reader. Any exception from it triggers a second attempt
                // only for decimal columns with a precision of at least 38; anything else is
                // rethrown with throw;, keeping the original stack.
                try {
                    return base.ReadFieldValue(l, s, ac);
                } catch (Exception) {
                    // A decimal with a precision of 38 or more is read from its internal format.
                    if (this.IsLargeDecimal(l, s)) {
                        NumericValue jBigDecimal;
                        jBigDecimal = ReadOracleDecimal(l, s);
                        if (jBigDecimal == null) {
                            return null;
                        }

                        // The full value is turned into a .NET Decimal through ToDecimal(27). A
                        // warning with both values is written only when the connection has a
                        // logger.
                        Decimal oDecimal = jBigDecimal.ToDecimal(27);
                        if (dataConnection != null && dataConnection.GetLogger() != null) {
                            LogWithModule(WarningLogLevel, LogModule.Source, "The big decimal [{0}] is rounded down as decimal [{1}].", new object[] {
                                jBigDecimal.ToString(),
                                oDecimal.ToString()
                            });
                        }

                        return oDecimal;
                    }
                    throw;
                }
            }
        }

        public override RebuildOptions CreateRebuildOptions() {
            RebuildOptions l = base.CreateRebuildOptions();
            // storeslowercaseidentifiers is read with false and storesuppercaseidentifiers with
            // true as the second argument to StringHelper.Qc. The resulting options drive every
            // GetStoresUpperCaseIdentifiers check in this class.
            l.SetStoresLowercaseIdentifiers(StringHelper.Qc(GetConnectionProperty("storeslowercaseidentifiers"), false));
            l.SetStoresUpperCaseIdentifiers(StringHelper.Qc(GetConnectionProperty("storesuppercaseidentifiers"), true));
            return l;
        }

        protected internal override DataAccessBase CreateLogger() {
            // Returns the nested ColumnTypeResolver tied to this instance and the connection's
            // logger, with transactions turned off. dataConnection must be set before this is
            // called.
            OracleDatabase.ColumnTypeResolver l = new OracleDatabase.ColumnTypeResolver(this, dataConnection.GetLogger());
            l.SetUseTransaction(false);
            return l;
        }

        /// <summary>
        /// Builds the query for the maximum value of a column.
        /// </summary>
        /// <param name="l"></param>
        /// <param name="s"></param>
        /// <param name="ac"></param>
        /// <param name="ae"></param>
        /// <returns></returns>
        protected internal override string GetIdentityValueSql(string l, string s, string ac, string ae) {
            // Example: column c in schema S, table T gives SELECT MAX("c") AS "c" FROM followed by
            // the built table name, after the optional casing. The casing is applied to the whole
            // built name, and the column name is quoted so it is used exactly as cased.
            string af = BuildTableName(SqlTable.CreateBuilder(s, ac, ae).Build());

            af = rebuildOptions.GetStoresUpperCaseIdentifiers() ? StringHelper.fc(af) : af;
            l = rebuildOptions.GetStoresUpperCaseIdentifiers() ? StringHelper.fc(l) : l;

            return StringHelper.FormatString("SELECT MAX(\"{0}\") AS \"{1}\" FROM {2}", new string[] {
                l,
                l,
                af
            });
        }

        /// <summary>
        /// Returns the Oracle data types used when tables are created.
        /// </summary>
        /// <returns></returns>
        protected internal override DataTypeList GetDefaultDataTypes() {
            // Builds a new list on each call, in a fixed order. Several entries share an Oracle
            // type: NUMBER backs the BIT, BIGINT, INTEGER, SMALLINT, FLOAT, DOUBLE and DECIMAL
            // entries, BLOB backs BINARY and VARBINARY, and TIMESTAMP backs TIME and TIMESTAMP.
            // Entries are added as listed, so the first match in the list wins wherever the list
            // is searched in order.
            DataTypeList reservedTypes = new DataTypeList();
            DataTypeInfo2 _VARCHAR = new DataTypeInfo2();
            _VARCHAR.N = "VARCHAR2";
            _VARCHAR.q = 16;
            _VARCHAR.A = 4000;
            _VARCHAR.t = "VARCHAR2({0})";
            _VARCHAR.L = "length";
            _VARCHAR.f = "VARCHAR";
            _VARCHAR.v = false;
            _VARCHAR.u = true;
            _VARCHAR.B = null;
            _VARCHAR.p = null;
            // The first VARCHAR2 entry has an upper value of 4000 and a VARCHAR2({0}) template.
            // The CLOB entry after it is the other entry paired with VARCHAR.
            reservedTypes.Add(_VARCHAR);
            DataTypeInfo2 _CLOB = new DataTypeInfo2();
            _CLOB.N = "CLOB";
            _CLOB.q = 16;
            _CLOB.A = int.MaxValue;
            _CLOB.t = "CLOB";
            _CLOB.L = null;
            _CLOB.f = "VARCHAR";
            _CLOB.v = true;
            _CLOB.u = true;
            _CLOB.B = null;
            _CLOB.p = null;
            reservedTypes.Add(_CLOB);
            DataTypeInfo2 _CHAR = new DataTypeInfo2();
            _CHAR.N = "CHAR";
            _CHAR.q = 23;
            _CHAR.A = 255;
            _CHAR.t = "CHAR({0})";
            _CHAR.L = "length";
            _CHAR.f = "CHAR";
            _CHAR.v = false;
            _CHAR.u = true;
            _CHAR.B = null;
            _CHAR.p = null;
            reservedTypes.Add(_CHAR);
            DataTypeInfo2 _VARCHAR2 = new DataTypeInfo2();
            _VARCHAR2.N = "VARCHAR2";
            _VARCHAR2.F = 16;
            _VARCHAR2.q = 23;
            _VARCHAR2.A = int.MaxValue;
            _VARCHAR2.t = "VARCHAR2({0})";
            _VARCHAR2.L = "length";
            _VARCHAR2.f = "CHAR";
            _VARCHAR2.v = false;
            _VARCHAR2.u = true;
            _VARCHAR2.B = null;
            _VARCHAR2.p = null;
            reservedTypes.Add(_VARCHAR2);
            // Boolean data is stored as NUMBER under the name BIT, consistent with MapDbType
            // sending Boolean as Int32 and ConvertValue writing 1 or 0.
            DataTypeInfo2 _BooleanType = new DataTypeInfo2();
            _BooleanType.N = "NUMBER";
            _BooleanType.F = 7;
            _BooleanType.q = 3;
            _BooleanType.A = 38;
            _BooleanType.t = "NUMBER";
            _BooleanType.L = null;
            _BooleanType.f = "BIT";
            _BooleanType.v = true;
            _BooleanType.u = true;
            _BooleanType.B = null;
            _BooleanType.p = null;
            reservedTypes.Add(_BooleanType);
            DataTypeInfo2 _BLOB = new DataTypeInfo2();
            _BLOB.N = "BLOB";
            _BLOB.q = 1;
            _BLOB.A = int.MaxValue;
            _BLOB.t = "BLOB";
            _BLOB.L = null;
            _BLOB.f = "BINARY";
            _BLOB.v = true;
            _BLOB.u = true;
            _BLOB.B = null;
            _BLOB.p = null;
            reservedTypes.Add(_BLOB);
            DataTypeInfo2 _VARBINARY = new DataTypeInfo2();
            _VARBINARY.N = "BLOB";
            _VARBINARY.q = 1;
            _VARBINARY.A = int.MaxValue;
            _VARBINARY.t = "BLOB";
            _VARBINARY.L = null;
            _VARBINARY.f = "VARBINARY";
            _VARBINARY.v = true;
            _VARBINARY.u = true;
            _VARBINARY.B = null;
            _VARBINARY.p = null;
            reservedTypes.Add(_VARBINARY);
            DataTypeInfo2 _BIGINT = new DataTypeInfo2();
            _BIGINT.N = "NUMBER";
            _BIGINT.q = 12;
            _BIGINT.A = 38;
            _BIGINT.t = "NUMBER";
            _BIGINT.L = null;
            _BIGINT.f = "BIGINT";
            _BIGINT.v = true;
            _BIGINT.u = true;
            _BIGINT.B = null;
            _BIGINT.p = null;
            reservedTypes.Add(_BIGINT);
            DataTypeInfo2 _INTEGER = new DataTypeInfo2();
            _INTEGER.N = "NUMBER";
            _INTEGER.q = 11;
            _INTEGER.A = 38;
            _INTEGER.t = "NUMBER";
            _INTEGER.L = null;
            _INTEGER.f = "INTEGER";
            _INTEGER.v = true;
            _INTEGER.u = true;
            _INTEGER.B = null;
            _INTEGER.p = null;
            reservedTypes.Add(_INTEGER);
            DataTypeInfo2 _SMALLINT = new DataTypeInfo2();
            _SMALLINT.N = "NUMBER";
            _SMALLINT.q = 10;
            _SMALLINT.A = 38;
            _SMALLINT.t = "NUMBER";
            _SMALLINT.L = null;
            _SMALLINT.f = "SMALLINT";
            _SMALLINT.v = true;
            _SMALLINT.u = true;
            _SMALLINT.B = null;
            _SMALLINT.p = null;
            reservedTypes.Add(_SMALLINT);
            DataTypeInfo2 _FLOAT = new DataTypeInfo2();
            _FLOAT.N = "NUMBER";
            _FLOAT.q = 15;
            _FLOAT.A = 38;
            _FLOAT.t = "NUMBER";
            _FLOAT.L = null;
            _FLOAT.f = "FLOAT";
            _FLOAT.v = true;
            _FLOAT.u = true;
            _FLOAT.B = null;
            _FLOAT.p = null;
            reservedTypes.Add(_FLOAT);
            DataTypeInfo2 _DOUBLE = new DataTypeInfo2();
            _DOUBLE.N = "NUMBER";
            _DOUBLE.q = 8;
            _DOUBLE.A = 38;
            _DOUBLE.t = "NUMBER";
            _DOUBLE.L = null;
            _DOUBLE.f = "DOUBLE";
            _DOUBLE.v = true;
            _DOUBLE.u = true;
            _DOUBLE.B = null;
            _DOUBLE.p = null;
            reservedTypes.Add(_DOUBLE);
            DataTypeInfo2 _DECIMAL = new DataTypeInfo2();
            _DECIMAL.N = "NUMBER";
            _DECIMAL.q = 7;
            _DECIMAL.A = 38;
            _DECIMAL.t = "NUMBER";
            _DECIMAL.L = null;
            _DECIMAL.f = "DECIMAL";
            _DECIMAL.v = true;
            _DECIMAL.u = true;
            _DECIMAL.B = null;
            _DECIMAL.p = null;
            reservedTypes.Add(_DECIMAL);
            DataTypeInfo2 _DateType = new DataTypeInfo2();
            _DateType.N = "DATE";
            _DateType.q = 5;
            _DateType.A = 7;
            _DateType.t = "DATE";
            _DateType.L = null;
            _DateType.f = "DATE";
            _DateType.v = true;
            _DateType.u = true;
            _DateType.B = null;
            _DateType.p = null;
            reservedTypes.Add(_DateType);
            DataTypeInfo2 _TimeType = new DataTypeInfo2();
            _TimeType.N = "TIMESTAMP";
            _TimeType.q = 17;
            _TimeType.A = 11;
            _TimeType.t = "TIMESTAMP";
            _TimeType.L = null;
            _TimeType.f = "TIME";
            _TimeType.v = true;
            _TimeType.u = true;
            _TimeType.B = null;
            _TimeType.p = null;
            reservedTypes.Add(_TimeType);
            DataTypeInfo2 _TimestampType = new DataTypeInfo2();
            _TimestampType.N = "TIMESTAMP";
            _TimestampType.q = 6;
            _TimestampType.A = 11;
            _TimestampType.t = "TIMESTAMP";
            _TimestampType.L = null;
            _TimestampType.f = "TIMESTAMP";
            _TimestampType.v = true;
            _TimestampType.u = true;
            _TimestampType.B = null;
            _TimestampType.p = null;
            reservedTypes.Add(_TimestampType);
            // The last entry gives UUID columns the type VARCHAR2(36). Its q value of 9 is the
            // number ReadMetaInfos labels UUID and ConvertValue turns into a string.
            DataTypeInfo2 _JDBCSTRING = new DataTypeInfo2();
            _JDBCSTRING.N = "VARCHAR2(36)";
            _JDBCSTRING.q = 9;
            _JDBCSTRING.F = 16;
            _JDBCSTRING.A = 36;
            _JDBCSTRING.t = "VARCHAR2({0})";
            _JDBCSTRING.L = null;
            _JDBCSTRING.f = "UUID";
            _JDBCSTRING.v = false;
            _JDBCSTRING.u = false;
            _JDBCSTRING.B = null;
            _JDBCSTRING.p = null;
            reservedTypes.Add(_JDBCSTRING);
            return reservedTypes;
        }

        /// <summary>
        /// On servers up to version 11, orders the source columns so that columns with a target
        /// type larger than 4000 characters or binary come last.
        /// </summary>
        /// <param name="l"></param>
        /// <param name="s"></param>
        /// <param name="ac"></param>
        /// <returns></returns>
        public override int[] MapColumnIndexes(ColumnInfo[] l, ColumnInfo[] s, LoadOptions ac) {
            // Servers whose version Start is above 11 use the base mapping unchanged; the
            // reordering below applies only to versions up to 11.
            if (GetServerVersion().Start > 11) {
                return base.MapColumnIndexes(l, s, ac);
            }

            // The result has one slot per source column. Each filled slot holds a source index,
            // and the remaining slots are padded with -1. Source columns with no destination
            // column of the same name are left out.
            int[] reordered = new int[s.Length];
            ItemList2<int> largerVar = new ItemList2<int>();
            ItemList2<int> originSameVar = new ItemList2<int>();

            // isReplaced comes from ac.A(4). When it is true, a source column matching ac.bqy is
            // left out, and large columns are left out as well, as shown below.
            bool isReplaced = ac.A(4);
            int sourceTableIt = 0;
            while (sourceTableIt < s.Length) {
                var sourceColumn = s[sourceTableIt];
                int destinationTableIt = SqlSchemaHelper.FindColumnIndex(l, sourceColumn.GetColumnName(), ac.I);
                if (destinationTableIt != -1) {
                    var destinationColumn = l[destinationTableIt];
                    bool isPrimaryKeyFound = true;
                    if (isReplaced && ac.bqy != null && StringHelper.IsKeyMatch(ac.bqy, sourceColumn.GetColumnName())) {
                        isPrimaryKeyFound = false;
                    }
                    if (isPrimaryKeyFound) {
                        // Because && binds tighter than ||, the test reads (type 16 or 23 with
                        // size over 4000) or type 1. Destination type 23 with size 5000 counts as
                        // large, type 16 with size 4000 does not, and type 1 counts as large at
                        // any size.
                        if ((destinationColumn.GetDataType() == 16 || destinationColumn.GetDataType() == 23) && destinationColumn.GetColumnSize() > 4000 || destinationColumn.GetDataType() == 1) {
                            largerVar.Add(sourceTableIt);
                        } else {
                            originSameVar.Add(sourceTableIt);
                        }
                    }
                }
                sourceTableIt++;
            }

            int getElementArsorIt = 0;
            // Normal columns are placed first, in their source order.
            for (int shortIt = 0; shortIt < originSameVar.K(); shortIt++) {
                reordered[getElementArsorIt] = originSameVar.d(shortIt);
                getElementArsorIt++;
            }

            // Large columns follow only when isReplaced is false. Example: source A (normal), B
            // (large) and C (no destination) give [0, 1, -1]; if B came before A the result would
            // be [1, 0, -1].
            if (!isReplaced) {
                for (int longIt = 0; longIt < largerVar.K(); longIt++) {
                    reordered[getElementArsorIt] = largerVar.d(longIt);
                    getElementArsorIt++;
                }
            }

            // Padding keeps the array as long as the source column list even when columns were
            // left out.
            while (getElementArsorIt < reordered.Length) {
                reordered[getElementArsorIt] = -1;
                getElementArsorIt++;
            }

            return reordered;
        }

        protected internal override ItemCollection<MetaInfo> ReadMetaInfos(IDataReader l, SqlStatement s) {
            ItemCollection<MetaInfo> ac = new ItemCollection<MetaInfo>();
            // A reader without a schema table gives an empty list, not null.
            DataTable ae = l.GetSchemaTable();
            if (ae == null) {
                return ac;
            }

            int af = l.FieldCount;
            // Checked once here, because DataTypeName is optional and is read only when this
            // column exists.
            bool ak = ae.Columns.Contains("DataTypeName");

            int al = 0;
            while (al < af) {
                int am = al;
                // Schema table rows are taken by field position, so row al describes field al.
                DataRow ao = ae.Rows[am];

                string ap = null;
                try {
                    // A schema table without BaseCatalogName throws from the DataRow indexer; the
                    // exception is swallowed and the catalog stays null.
                    ap = ao["BaseCatalogName"] as string;
                } catch (Exception) {
                }

                string ax = ao["BaseSchemaName"] as string;
                string bf = null;
                string bm = null;
                // The parsed statement's tables are used only when its column count equals the
                // reader's field count; otherwise positions could point at the wrong column.
                if (s != null && s.GetColumns() != null && s.GetColumns().Size() == af) {
                    SqlTable bx = GetResolvedTable(s, al);
                    if (bx != null) {
                        bf = bx.GetName();
                        bm = bx.GetAlias();
                    }
                }

                // Without a resolved table, BaseTableName is tried first and TableName second, and
                // the alias is set to that same name.
                if (bf == null) {
                    try {
                        bf = ao["BaseTableName"] as string;
                    } catch {
                        try {
                            bf = ao["TableName"] as string;
                        } catch {
                        }
                    }
                    bm = bf;
                }

                string ca = ao["ColumnName"] as string;
                bool cb;
                // Optional schema columns are checked with IndexOf before they are read, falling
                // back to 0 or false.
                int cc = ae.Columns.IndexOf("ColumnSize") > -1 ? ToInt32OrDefault(ao["ColumnSize"], 0) : 0;
                cb = ae.Columns.IndexOf("IsKey") > -1 ? ToBooleanOrDefault(ao["IsKey"], false) : false;
                ItemCollection<string> cd = new ItemCollection<string>();
                int ce;
                Type cf = (Type)ao["DataType"];
                ce = GetDataTypeCodeFromType(cf);
                // When the .NET type maps to code 6 and a type name is present, the name decides
                // instead. For example, FLOAT or TIMESTAMP(n) then get the codes from
                // GetDataTypeCodeFromName.
                if (ce == 6 && ak && !DBNull.Value.Equals(ao["DataTypeName"])) {
                    ce = GetDataTypeCodeFromName((string)ao["DataTypeName"]);
                }

                int cg = (int)ao["ProviderType"];
                // Provider types 115 and 114 get code 16 and the same size formulas
                // CreateColumnInfo uses for INTERVAL YEAR and INTERVAL DAY: precision 2 gives 6
                // for 115, and precision 2 with scale 6 gives 19 for 114. Provider type 107 gets
                // code 7, the FLOAT code.
                if (cg == 115) {
                    cc = (short)ao["NumericPrecision"] + 4;
                    ce = 16;
                } else if (cg == 114) {
                    cc = (short)ao["NumericPrecision"] + (short)ao["NumericScale"] + 11;
                    ce = 16;
                } else if (cg == 107) {
                    ce = 7;
                }

                // The type name comes from ColumnFactory.c, except that code 9 is always labelled
                // UUID.
                string ch = ColumnFactory.c(ce);
                if (ce == 9) {
                    ch = "UUID";
                }
                cd.Add("SystemDataType");
                cd.Add(ch);
                cd.Add("RealDbExtendDataType");
                cd.Add("" + GetRealDbExtendDataType(ch, ce));
                // The ordinal falls back to the field position, and nullability falls back to
                // not-a-key when IsNullable is missing or unreadable. The schema-table column name
                // is used as both the name and the alias.
                ac.Add(new MetaInfo(ae.Columns.IndexOf("Ordinal") > -1 ? ToInt32OrDefault(ao["Ordinal"], am) : am, ap, ax, bf, bm, ca, ca, ce, 0, cc, ae.Columns.IndexOf("NumericPrecision") > -1 ? ToInt32OrDefault(ao["NumericPrecision"], 0) : 0, ae.Columns.IndexOf("NumericScale") > -1 ? ToInt32OrDefault(ao["NumericScale"], 0) : 0, false, false, false, ae.Columns.IndexOf("IsNullable") > -1 ? ToBooleanOrDefault(ao["IsNullable"], !cb) : !cb, ae.Columns.IndexOf("IsReadOnly") > -1 ? ToBooleanOrDefault(ao["IsReadOnly"], false) : false, cb, ae.Columns.IndexOf("IsAutoIncrement") > -1 ? ToBooleanOrDefault(ao["IsAutoIncrement"], false) : false, null, null, cd));
                al++;
            }
            return ac;
        }

        protected internal override PropertyBag ParseDriverProperties(string l) {
            PropertyBag s = ConnectionHelpers.ParseSettingsMap(l);
            // Only the data source entry is expanded. Example: (DESCRIPTION=(ADDRESS=...)) loses
            // one pair of outer parentheses to become DESCRIPTION=(ADDRESS=...) before it is
            // parsed by DataSourceDescriptor.n.
            if (s.ContainsKey("data source")) {
                DataSourceDescriptor ac = new DataSourceDescriptor();
                string ae = (string)s.I("data source");
                if (ae.StartsWith("(") && ae.EndsWith(")")) {
                    ae = ae.Substring(1, ae.Length - 2);
                }
                try {
                    ac.n(ae);

                    // Any failure while parsing or adding entries is ignored. Entries added before
                    // the failure stay in the map, and the original settings are always returned.
                    AddDescriptionEntries(s, ac.A("DESCRIPTION"));
                } catch (Exception) {
                }
            }
            return s;
        }

        protected internal override PrimaryKeyInfo CreatePrimaryKeyInfo(TableRecord l, string s, string ac) {
            // The column names read here are the upper-cased aliases of the GetPrimaryKeys query,
            // and the catalog is the fixed name from GetCatalogName2.
            return new PrimaryKeyInfo(l.GetShort("KEY_SEQ"), l.GetString("PK_NAME"), GetCatalogName2(l), l.GetString("TABLE_SCHEM"), l.GetString("TABLE_NAME"), l.GetString("COLUMN_NAME"), null);
        }

        protected internal override ForeignKeyInfo BuildForeignKeyInfo(TableRecord l, string s, string ac) {
            // Reads the upper-cased aliases of the GetForeignKeys query. Both catalogs are the
            // fixed name, so the pktable_cat and fktable_cat values in the query are never read.
            return new ForeignKeyInfo(l.GetShort("KEY_SEQ"), GetCatalogName2(l), l.GetString("PKTABLE_SCHEM"), l.GetString("PKTABLE_NAME"), l.GetString("PKCOLUMN_NAME"), GetCatalogName2(l), l.GetString("FKTABLE_SCHEM"), l.GetString("FKTABLE_NAME"), l.GetString("FKCOLUMN_NAME"), l.GetString("PK_NAME"), l.GetString("FK_NAME"), l.GetInt("DEFERRABILITY"), null);
        }

        protected internal override object ReadParameterValue(DbParameter l) {
            // The value is recognised by its type name and read through reflection, so this class
            // needs no compile-time reference to the provider's CLOB type. Any other value goes to
            // the base implementation.
            if (l.Value != null && l.Value.GetType().Name.Equals("OracleClob")) {
                return l.Value.GetType().GetProperty("Value").GetValue(l.Value, null);
            } else {
                return base.ReadParameterValue(l);
            }
        }

        protected internal override void AddParameter(DbCommand l, int s, string ac, int ae, object af, int ak) {
            base.AddParameter(l, s, ac, ae, af, ak);
            // Direction values 1 and 2 get extra settings on the parameter that the base call just
            // added, which is taken to be the last one in the collection. Value 1 also has its
            // value cleared to DBNull.
            if (ak == 1 || ak == 2) {
                DbParameter al = l.Parameters[l.Parameters.Count - 1];
                if (ak == 1) {
                    al.Value = DBNull.Value;
                }
                if (ae == 16) {
                    // For type code 16, OracleDbType is set through reflection on the provider's
                    // parameter type. A provider parameter without that property throws here.
                    al.GetType().GetProperty("OracleDbType").SetValue(al, 105, null);
                }
                // The size of 8000 is set for both directions, whatever the type code.
                al.Size = 8000;
            }
        }

        protected internal override TableInfo CreateTableInfo(TableRecord l, string s, string ac, bool ae) {
            string af = null;
            string ak = null;
            // Tables and views come from different schema collections, so the name is read from
            // table_name or view_name, and the type is set to TABLE or VIEW to match.
            if (ae) {
                af = l.GetString("table_name");
                ak = "TABLE";
            } else {
                af = l.GetString("view_name");
                ak = "VIEW";
            }
            // The OWNER cell and ac are passed to StringHelper.NullToEmpty.
            return new TableInfo(s, StringHelper.NullToEmpty(l.GetString("OWNER"), ac), af, ak, null, null, false, null);
        }

        protected internal override string GetKeyColumnName(TableRecord l, string s, string ac, string ae) {
            // The key column name comes straight from the COLUMN_NAME cell; the other arguments
            // are ignored.
            return l.GetString("COLUMN_NAME");
        }

        private void AddDescriptionEntries(System.Collections.Hashtable l, OptionNode s) {
            if (s == null) {
                return;
            }
            // Nodes for which s.R() is true are added with key StringHelper.fH(s.L()) and value
            // s.v(), and their children are not visited. Other nodes are walked recursively
            // through s.I over s.n() children. Hashtable.Add throws on a duplicate key, which ends
            // the walk inside ParseDriverProperties' catch.
            if (s.R()) {
                l.Add(StringHelper.fH(s.L()), s.v());
                return;
            }

            int ac = s.n();
            for (int ae = 0; ae < ac; ae++) {
                AddDescriptionEntries(l, s.I(ae));
            }
        }

        private void DropTable(SqlTable l) {
            // The name is placed inside the string literal of each EXECUTE IMMEDIATE, truncating
            // before dropping. Any error with SQLCODE -942 is ignored, while every other error is
            // raised again. The name is not cut to MaxIdentifierLength here, so callers pass names
            // that are already cut.
            string s = "BEGIN\n  EXECUTE IMMEDIATE 'TRUNCATE TABLE {0}';" +
                    "  EXECUTE IMMEDIATE 'DROP TABLE {0}';\n" +
                    "  EXCEPTION\n  WHEN OTHERS THEN\n" +
                    "  IF SQLCODE != -942 THEN\n    RAISE;\n  END IF;\nEND;";
            s = StringHelper.FormatString(s, new string[] {
                BuildTableName(l)
            });
            SQLQuery ac = new SQLQuery(new SqlParser(s, null, StatementType.UNKNOWN), 1);
            ExecuteWithDefaultTimeout(ac, new QueryParameterCollection(), 0);
        }

        private void TruncateTempTable(SqlTable l) {
            // Nothing is truncated until CreateTempTable has succeeded at least once.
            if (insertTableList == null) {
                return;
            }
            string s = BuildTableName(LimitTableNameTo(l, MaxIdentifierLength));
            // Membership is checked with the uncut table name, while the TRUNCATE statement uses
            // the cut and built name.
            if (insertTableList.Contains(l.GetName())) {
                try {
                    ExecuteWithDefaultTimeout(new SQLQuery(new SqlParser("TRUNCATE TABLE " + s, null, StatementType.UNKNOWN), 1), null, 0);
                } catch (Exception ac) {
                    LogMessage(ErrorLogLevel, "Truncating table is failed, ERROR: {0}", new object[] {
                        StringHelper.GetMessage(ac)
                    });
                }
            }
        }

        /// <summary>
        /// l is the target, s the source, ac the column names and ae the positions of the key
        /// columns. Each column is checked against ae with a linear search, so the order of ae does
        /// not matter; duplicates in ae add nothing.
        /// </summary>
        private string BuildMergeSql(string l, string s, ItemCollection<string> ac, int[] ae) {
            SqlTextBuilder af = new SqlTextBuilder();
            SqlTextBuilder ak = new SqlTextBuilder();
            SqlTextBuilder al = new SqlTextBuilder();
            SqlTextBuilder am = new SqlTextBuilder();
            for (int ao = 0; ao < ac.GetCount(); ao++) {
                string ap = ac.ItemAt(ao);
                if (al.P() > 0) {
                    al.Append(",");
                }
                al.Append(QuoteIdentifier(ap));
                bool aq = false;
                for (int ax = 0; ax < ae.Length; ax++) {
                    if (ae[ax] == ao) {
                        aq = true;
                        if (af.P() > 0) {
                            af.Append(" AND ");
                        }
                        // Key columns are joined with AND into the ON condition, for example
                        // A.ID=B.ID AND A.CODE=B.CODE (names shown unquoted).
                        af.Append("A.").Append(QuoteIdentifier(ap)).Append("=B.").Append(QuoteIdentifier(ap));
                        break;
                    }
                }
                if (!aq) {
                    if (ak.P() > 0) {
                        ak.Append(",");
                    }
                    ak.Append("A.").Append(QuoteIdentifier(ap)).Append("=B.").Append(QuoteIdentifier(ap));
                }
                if (am.P() > 0) {
                    am.Append(",");
                }
                am.Append("B.").Append(QuoteIdentifier(ap));
            }

            // The same statement shape as ApplyMerge. With no non-key column the WHEN MATCHED
            // clause is left out, and with no key position the ON condition is empty.
            return "MERGE /*+ APPEND */ INTO " + l + " A USING " + s + " B ON (" + af.ToString() + ")" + (ak.P() > 0 ? " WHEN MATCHED THEN UPDATE SET " + ak.ToString() : "") + " WHEN NOT MATCHED THEN INSERT (" + al.ToString() + ") VALUES (" + am.ToString() + ")";
        }

        private string BuildPagedSql(SqlParser l, RebuildOptions s, Dialect ac) {
            // Only SELECT statements can be paged; for any other statement GetSelect is expected
            // to return null, and the statement is built as is.
            SqlQueryStatement ae = l.GetSelect();
            SqlBuilder af = SqlBuilder.CreateBuilder(ac);
            af.SetBuildOptions(s);

            if (ae != null) {
                // The inner query is numbered with ROWNUM, aliased as ROW_NUMBER, and filtered in
                // the outer query, because ROWNUM is assigned before the outer filter runs.
                string ak = "SELECT {0} FROM ( SELECT \"SQL\".*, ROWNUM \"ROW_NUMBER\" FROM ({1}) \"SQL\" ) WHERE \"ROW_NUMBER\" {2}";
                if (ae.GetLimit() > 0 && ae.GetOffset() > 0) {
                    // Rows after the offset up to offset + limit.
                    string al = "> " + ae.GetOffset() + " and \"ROW_NUMBER\" <= " + (ae.GetLimit() + ae.GetOffset());
                    ak = StringHelper.FormatString(ak, new string[] {
                        BuildOuterColumns(ae.GetColumns(), af),
                        af.Build(l.GetStatement()),
                        al
                    });
                    return ak;
                } else if (ae.GetLimit() > 0 || ae.GetOffset() > 0) {
                    // Offset only: offset 10 gives WHERE "ROW_NUMBER" > 10, and the outer SELECT
                    // list comes from BuildOuterColumns.
                    if (ae.GetOffset() > 0) {
                        string am = "> " + ae.GetOffset();
                        ak = StringHelper.FormatString(ak, new string[] {
                            BuildOuterColumns(ae.GetColumns(), af),
                            af.Build(l.GetStatement()),
                            am
                        });
                    }
                    if (ae.GetLimit() > 0) {
                        // Limit only (both set was handled above): the template is replaced. For
                        // example, limit 5 gives SELECT * FROM ( SELECT "SQL".* FROM (inner) "SQL"
                        // ) WHERE ROWNUM <= 5, with no outer column list.
                        ak = "SELECT * FROM ( SELECT \"SQL\".* FROM ({0}) \"SQL\" ) WHERE ROWNUM {1}";
                        string ao = "<= " + ae.GetLimit();
                        ak = StringHelper.FormatString(ak, new string[] {
                            af.Build(l.GetStatement()),
                            ao
                        });
                    }
                    return ak;
                }
            }
            // Without a limit or offset, or when the statement is not a SELECT, the statement is
            // built unchanged.
            return af.Build(l.GetStatement());
        }

        private TableInfo[] GetSynonyms(string l, string s, string ac) {
            ValidateOpenConnection();

            // Identifiers are stored in upper case when the rebuild options ask for it.
            s = rebuildOptions.GetStoresUpperCaseIdentifiers() ? StringHelper.fc(s) : s;

            // The name is cut and cased only when it is non-empty. The catalog l is used only in
            // the log message.
            if (!(StringHelper.IsNullOrEmpty(ac))) {
                ac = TruncateName(ac, MaxIdentifierLength);
                ac = rebuildOptions.GetStoresUpperCaseIdentifiers() ? StringHelper.fc(ac) : ac;
            }

            string ce = "Invoking getSynonyms({0}, {1})";
            WriteLog(StringHelper.FormatString(ce, new string[] {
                l,
                s
            }), InfoLogLevel);

            QueryParameterCollection ae = new QueryParameterCollection();
            SqlTextBuilder af = new SqlTextBuilder();
            af.Append("SELECT * FROM ALL_SYNONYMS");
            // Four cases: owner and name gives an exact match, owner alone gives all of that
            // owner's synonyms, name alone gives that name in every owner, and neither gives every
            // synonym visible in ALL_SYNONYMS.
            if (!StringHelper.IsNullOrEmpty(ac) && !(StringHelper.IsNullOrEmpty(s))) {
                af.Append(" WHERE OWNER = :OWNER AND SYNONYM_NAME = :SYNONYM_NAME");
                ae.Add(new QueryParameter("OWNER", (object)s));
                ae.Add(new QueryParameter("SYNONYM_NAME", (object)ac));
            } else {
                if (!(StringHelper.IsNullOrEmpty(s))) {
                    af.Append(" WHERE OWNER = :OWNER");
                    ae.Add(new QueryParameter("OWNER", (object)s));
                } else if (!StringHelper.IsNullOrEmpty(ac)) {
                    af.Append(" WHERE SYNONYM_NAME = :SYNONYM_NAME");
                    ae.Add(new QueryParameter("SYNONYM_NAME", (object)ac));
                }
            }

            TableRecord ak = ExecuteSimpleQuery(af.ToString(), ae);

            ItemCollection<TableInfo> al = new ItemCollection<TableInfo>();
            try {
                while (ak.Read()) {
                    string am = ak.GetString("SYNONYM_NAME");
                    string ao = ak.GetString("OWNER");
                    string ap = ak.GetString("TABLE_NAME");
                    string aq = ak.GetString("TABLE_OWNER");
                    // Rows with a null TABLE_OWNER are skipped. The extra information pairs
                    // SynonymTableName and SynonymTableSchema are what GetSynonymColumns reads to
                    // find the target table.
                    if (aq != null) {
                        ItemCollection<string> ax = new ItemCollection<string>(4);
                        ax.Add("SynonymTableName");
                        ax.Add(ap);
                        ax.Add("SynonymTableSchema");
                        ax.Add(aq);
                        TableInfo bf = new TableInfo(GetCatalogName2(ak), ao, am, "SYNONYM", null, null, false, ax);
                        al.Add(bf);
                    }
                }
            } finally {
                // The reader is closed even when reading a row fails.
                ak.Close();
            }

            return al.ToArrayOf(typeof(TableInfo));
        }

        private ColumnInfo[] GetSynonymColumns(string l, string s, string ac) {
            ValidateOpenConnection();

            // Identifiers are stored in upper case when the rebuild options ask for it.
            l = rebuildOptions.GetStoresUpperCaseIdentifiers() ? StringHelper.fc(l) : l;
            s = rebuildOptions.GetStoresUpperCaseIdentifiers() ? StringHelper.fc(s) : s;
            ac = TruncateName(ac, MaxIdentifierLength);
            ac = rebuildOptions.GetStoresUpperCaseIdentifiers() ? StringHelper.fc(ac) : ac;

            ColumnInfo[] ae = null;
            TableInfo af = null;
            if (!(StringHelper.IsNullOrEmpty(ac))) {
                TableInfo[] ak = GetSynonyms(l, s, ac);
                if (ak != null && ak.Length > 0) {
                    // When several synonyms match, only the first returned row is used.
                    af = ak[0];
                }
            }

            if (af != null) {
                string al = af.GetExtraInfo("SynonymTableName");
                string am = af.GetExtraInfo("SynonymTableSchema");
                // The catalog is passed as null and the target's schema and name are used. This
                // nested GetColumns call resets jdbcUrl to the target table's key column.
                ae = GetColumns(null, am, al, null);
            }

            ItemCollection<ColumnInfo> ao = new ItemCollection<ColumnInfo>();
            if (ae != null && ae.Length > 0) {
                foreach (ColumnInfo ap in ae) {
                    int aq = ap.GetOrdinal();
                    // Each target column is copied with the synonym's schema s and name ac in
                    // place of the target's; the catalog, ordinal, type, size and flags come from
                    // the target column.
                    ColumnInfo ax = ColumnInfo.CreateFrom(ap, aq, ap.GetCatalogName(), s, ac, ap.GetTableAlias(), ap.GetColumnName(), ap.GetColumnAlias(), ap.GetDataType(), 0, ap.GetColumnSize(), ap.GetPrecision(), ap.GetScale(), ap.GetIsDbGenerated(), ap.GetIsOwnedByDB(), ap.GetIsHidden(), ap.GetIsNullable(), ap.GetIsReadonly(), ap.GetIsKey(), ap.GetIsAutoIncrement(), ap.GetDescription(), ap.GetReference());
                    ao.Add(ax);
                }
            }
            return ao.ToArrayOf(typeof(ColumnInfo));
        }

        public static new bool GetParameterDirection(string l) {
            // Null or empty input gives false. Otherwise the string is compared against known
            // Oracle provider names, all through StringHelper.Qg except
            // Oracle.ManagedDataAccess.Client, which uses IsKeyMatch.
            return !StringHelper.IsNullOrEmpty(l) && (StringHelper.Qg(l, "oracle database") || StringHelper.Qg(l, "Oracle.DataAccess.Client") || StringHelper.Qg(l, "System.Data.OracleClient") || StringHelper.Qg(l, "Oracle.DataAccess.Client") || StringHelper.IsKeyMatch(l, "Oracle.ManagedDataAccess.Client"));
        }

        /// <summary>
        /// Decodes the internal format of an Oracle number into its sign, scale and digits.
        /// </summary>
        /// <param name="l">bytes in buffer</param>
        /// <param name="s">offset to number data in buffer</param>
        /// <param name="ac">number length in bytes</param>
        /// <returns></returns>
        public static object[] DecodeOracleDecimal(byte[] l, int s, int ac) {
            int[] ae = new int[] {
                0xFF,
                0x65 // 101
        };
            int af = 0;
            int ak = 0x80;
            int al = 0x80;
            int am = 0x66; // 102
            int ao = 0xC1;
            int ap = 0x3E; // 62
            int aq = 0x1;
            int ax = 0x65; // 101
            string KM = "99999999999999999999999999999999999999";
            int bm = 0, bx = 1, ca = 2;
            object[] cb = new object[3];
            // ac is the number of bytes to read starting at s. A null buffer, a buffer shorter
            // than ac, or ac outside 1 to 21 throws before any byte is read.
            if (l == null || l.Length < ac || !(0 < ac && ac < 22)) {
                throw new Exception("Invalid Oracle Decimal internal format was found.");
            }

            /* byte1 for mantissa sign */
            bool cc = (l[s] & 0xFF & al) > 0;

            // cc is the sign flag, true when the first byte's high bit is set. Three forms return
            // early: a single 0x80 byte gives digits 0; a single 0x00 byte, or the pair 0xFF 0x65,
            // gives the 38-nines string KM, with 0 in the middle slot.
            if (ac == 1 && ((l[s] & 0xFF) == ak /* 0x80 */)) {
                cb[bm] = cc;
                cb[bx] = 0;
                cb[ca] = "0";
                return cb;
            } else if (ac == 1 && ((l[s] & 0xFF) == af)) {
                cb[bm] = cc;
                cb[bx] = 0;
                cb[ca] = KM;
                return cb;
            } else if (ac == 2 && ((l[s] & 0xFF) == ae[0] && (l[s + 1] & 0xFF) == ae[1])) {
                cb[bm] = cc;
                cb[bx] = 0;
                cb[ca] = KM;
                return cb;
            }

            /* byte1 for exponent */
            int cd = cc ? (l[s] & 0xFF) - ao : ap - (l[s] & 0xFF);

            // For cc true the exponent cd is the first byte minus 0xC1; otherwise it is 62 minus
            // the first byte. When cc is false, a trailing byte of 102 is not treated as a digit
            // byte.
            int ce = s + ac;
            if (!cc && (l[ce - 1] & 0xFF) == am) {
                ce--;
            }

            SqlTextBuilder cf = new SqlTextBuilder();

            // Each remaining byte becomes a two-digit pair: the byte minus 1 when cc is true, or
            // 101 minus the byte when it is false. Only the first pair loses a leading zero.
            // Example: bytes C2 02 18 give cd = 1 and pairs 01 and 23, which build the string 123.
            for (int cg = s + 1; cg < ce; cg++) {
                int ch;
                if (cc) {
                    ch = (l[cg] & 0xFF) - aq;
                } else {
                    ch = ax - (l[cg] & 0xFF);
                }

                string ci = ch.ToString("D2");
                if (cg == s + 1) {
                    if (ci.IndexOf('0') == 0) {
                        ci = StringSlicer.n(ci, 1);
                    }
                }
                cf.Append(ci);
            }

            // ck is the number of digit bytes, and cj comes from ck and cd. C2 02 18 gives ck 2
            // and cj 0. C0 33 gives cd -1 and digits 50, so cj is -2. C1 02 03 gives digits 102
            // and cj -2. C3 02 gives digits 1 and cj 4.
            int ck = ce - s - 1;
            int cj;
            if (cd < 0) {
                cj = -((ck + -(cd + 1)) * 2);
            } else if (ck - (cd + 1) > 0) {
                cj = -((ck - (cd + 1)) * 2);
            } else if (ck - (cd + 1) < 0) {
                cj = -(ck - (cd + 1)) * 2;
            } else {
                cj = 0;
            }

            // The result holds three values in fixed slots: the sign flag at index 0, cj at index
            // 1 and the digit string at index 2. ReadOracleDecimal depends on these slots.
            cb[bm] = cc;
            cb[bx] = cj;
            cb[ca] = cf.ToString();

            return cb;
        }

        private static NumericValue ReadOracleDecimal(IDataReader l, int s) {
            Type ac = l.GetType();

            // Invoke the GetOracleDecimal method.
            MethodInfo ae = ac.GetMethod("GetOracleDecimal");
            if (ae == null) {
                throw new Exception("Unable to get Oracle Decimal.");
            }

            object af = ae.Invoke(l, new object[] {
                s
            });
            if (af == null) {
                return null;
            }

            // Read the IsNull property to check whether the value is null.
            PropertyInfo ak = af.GetType().GetProperty("IsNull");
            if (ak == null) {
                throw new Exception("Unable to get IsNull property from OracleDecimal type.");
            }
            // A null object or one with IsNull true gives null, so database NULLs come back as
            // null rather than zero.
            if ((bool)ak.GetValue(af, null)) {
                return null;
            }

            // Read the BinData property to get the byte array.
            PropertyInfo al = af.GetType().GetProperty("BinData");
            if (al == null) {
                throw new Exception("Unable to get binData property from OracleDecimal type.");
            }

            byte[] am = (byte[])al.GetValue(af, null);
            // The first byte of BinData is taken as the length, and the number bytes start at
            // offset 1. The slots from DecodeOracleDecimal become NumericValue's digits, cj and
            // sign.
            object[] ao = DecodeOracleDecimal(am, 1, am[0]);
            return new NumericValue((string)ao[2], (int)ao[1], (bool)ao[0]);
        }


        /// <summary>
        /// Whether the column is a decimal with a precision of 38 or more.
        /// </summary>
        /// <param name="l"></param>
        /// <param name="s"></param>
        /// <returns></returns>
        private bool IsLargeDecimal(IDataReader l, int s) {
            if (l != null) {
                DataTable ac = l.GetSchemaTable();
                // The row index must lie within the schema table; otherwise, and for a null
                // reader, the column is not treated as large.
                if (ac != null && s < ac.Rows.Count) {
                    // Only decimal columns with NumericPrecision of at least 38 qualify, so
                    // precision 38 triggers the fallback in ReadFieldValue and precision 37 does
                    // not. A DBNull precision throws at the short cast.
                    return (Type)ac.Rows[s]["DataType"] == typeof(decimal) && (short)ac.Rows[s]["NumericPrecision"] >= 38;
                }
            }

            return false;
        }

        private string BuildOuterColumns(SqlCollection<SqlColumn> l, SqlBuilder s) {
            // Builds the outer SELECT list for paging, which can only refer to names visible from
            // the wrapped query. Example: A, B AS X, 1 becomes A, X, 1.
            SqlCollection<SqlColumn> ac = new SqlCollection<SqlColumn>(l.Size());
            foreach (SqlColumn ae in l) {
                // Any wildcard anywhere in the list replaces everything collected so far with a
                // single *, and the remaining columns are not examined.
                if (ae is SqlWildcardColumn) {
                    ac.Clear();
                    ac.Add(new SqlWildcardColumn());
                    break;
                } else if (ae is SqlConstantColumn) {
                    ac.Add(ae);
                } else if (ae is SqlFormulaColumn || ae is SqlSubQueryColumn || ae is SqlOperationColumn) {
                    // Formula, sub-query and operation columns have no name of their own outside
                    // the inner query, so they must carry an alias. Without one, paging fails with
                    // a coded exception.
                    if (ae.HasAlias()) {
                        ac.Add(new SqlGeneralColumn(ae.GetAlias()));
                    } else {
                        throw new CodedException("RealDb", "The function column or sub-query column or expression column requires an alias when the query contains a limit or offset clause");
                    }
                } else {
                    if (ae.HasAlias()) {
                        ac.Add(new SqlGeneralColumn(ae.GetAlias()));
                    } else {
                        ac.Add(new SqlGeneralColumn(ae.GetColumnName()));
                    }
                }
            }
            return s.BuildColumns(ac);
        }

        /// <summary>
        /// Shared base for the code 17 conversions in ConvertValue and ReadFieldValue, which add
        /// and subtract its ticks.
        /// </summary>
        private static readonly DateTime UnixEpoch = new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc);

        /// <summary>
        /// Table writer that treats long character target columns as compatible.
        /// </summary>
        private sealed class ColumnTypeResolver : TableSyncWriter {

            /// <summary>
            /// Passes 1 as the third base-class argument; all other behaviour comes from
            /// TableSyncWriter apart from the type check below.
            /// </summary>
            public ColumnTypeResolver(RealDbDataAccess l, ILogger s) : base(l, s, 1) {
            }

            /// <summary>
            /// Returns 0 for character columns longer than 255; otherwise the base result.
            /// </summary>
            /// <param name="l">The remote column.</param>
            /// <param name="s">The local column.</param>
            /// <param name="ac"></param>
            /// <param name="ae">The data type information.</param>
            /// <returns></returns>
            protected internal override int CheckTypeCompatibility(ColumnInfo l, ColumnInfo s, int ac, DataTypeInfo2 ae) {
                int q;
                // Only the local column s is checked: type 16 or 23 with a size over 255 returns 0
                // without asking the base. For example, type 16 with size 300 gives 0, while size
                // 255 uses the base result.
                if ((s.GetDataType() == 16 || s.GetDataType() == 23) && s.GetColumnSize() > 255) {
                    q = 0;
                } else {
                    q = base.CheckTypeCompatibility(l, s, ac, ae);
                }
                return q;
            }

        }
    }
}
