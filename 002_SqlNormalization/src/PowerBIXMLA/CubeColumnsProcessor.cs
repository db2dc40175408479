using System;
using EvdeFen.Sql;

namespace SqlNormalization.PowerBIXMLA {
    /// <summary>
    /// Publishes columns for one cube table: measures, levels as attribute or key columns, and one
    /// reference column per table or a single MeasuresId column; rows reach ed through the three
    /// scan flags.
    /// </summary>
    internal class CubeColumnsProcessor : Uck, oJ, lUr {

        #region SQL statements
        ///
        /// <summary>
        /// Select Dimension Levels from System table.
        /// <br></br>
        /// </summary>
        /// 
        // [LEVEL_CARDINALITY]-1 , subtract the All Member count in cardinality
        ///
        private static readonly string __levelsExpression =
						"select [CATALOG_NAME], [CUBE_NAME], [DIMENSION_UNIQUE_NAME], [HIERARCHY_UNIQUE_NAME]," +
							" [LEVEL_UNIQUE_NAME], [LEVEL_NUMBER], [LEVEL_CAPTION], [LEVEL_DBTYPE], [LEVEL_NAME_SQL_COLUMN_NAME], ([LEVEL_CARDINALITY]-1) AS LEVEL_CARDINALITY, [DESCRIPTION]" +
							"  from $system.mdschema_levels " +
							" {0}" +" ORDER BY [LEVEL_CAPTION]";

        ///
        /// <summary>
        /// Select Measures from System table.
        /// </summary>
        ///
        private static readonly string __measuresExpressionWithEXPRESSION =
                        "select [MEASURE_UNIQUE_NAME], [MEASURE_NAME], [DATA_TYPE], [NUMERIC_SCALE], [NUMERIC_PRECISION], " +
                        " [CATALOG_NAME], [CUBE_NAME], [MEASUREGROUP_NAME], [DESCRIPTION], [EXPRESSION], [MEASURE_DISPLAY_FOLDER]" +
						" from $system.mdschema_measures {0}" +" ORDER BY [MEASURE_NAME]";

        ///
        /// <summary>
        /// Select Hierarchies from System table.
        /// </summary>
        ///
        private static readonly string __hierarchiesExpression =
						"select [CATALOG_NAME], [CUBE_NAME], [HIERARCHY_UNIQUE_NAME], [HIERARCHY_CAPTION], [DESCRIPTION], [HIERARCHY_DISPLAY_FOLDER] from $system.mdschema_hierarchies {0}";
        #endregion

        #region private methods

        ///
        /// <summary>
        /// Build the metadata for each catalog that matches the requested one.
        /// </summary>
        ///
        public void __BuildOlapMetadata(XoG framework) {
            // Any wN thrown while building is rethrown unchanged; ly runs first only when DD.E
            // accepts the error.
            try {
                string requestedCatalog = C(framework);
                __mondrianAccessor = UkE.k(framework, czy, true);
                __addExpressionToDescription = czz.WA("ExpressionInDescription", false);
                __showHiddenEntities = czz.WA("ShowHiddenEntities", false);
                // An empty requested catalog means every catalog the accessor lists is built.
                Boolean filterCatalog = !mc.PR(requestedCatalog);
                string[] catalogs = __mondrianAccessor.X();
                for (int i = 0; i < catalogs.Length; i++) {
                    // Called once per catalog so each catalog starts from the same command
                    // settings.
                    Uck.q(czy, czz);
                    string catalogName = __mondrianAccessor.H(catalogs[i]);
                    // When a catalog is requested, only catalogs that mc.rI matches against it are
                    // built; the rest are skipped.
                    if (!filterCatalog || mc.rI(requestedCatalog, catalogName)) {
                        __catalogName = catalogName;
                        Ukc.S(__mondrianAccessor, __catalogName, czy);
                        __buildCatalogMetadata(framework);
                    }
                }
            } catch (wN ex) {
                if (DD.E(ex)) {
                    ly();
                }
                throw;
            }
        }

        /* Additional information
         * The "other:uniquename" extra info should be the same as the UniqueName of the specified dimension/table
         *
         */
        private void __buildCatalogMetadata(XoG rafMetadata) {
            // The cube name comes from E when set, otherwise from the request's schemaname, which
            // may still be empty.
            if (!mc.PR(E)) {
                __cubeName = E;
            } else {
                __cubeName = rafMetadata.cr("schemaname");
            }
            string dimensionName = rafMetadata.cr("tablename");
            string entityUniqueName = null;
            // The stored value is passed as the default, so an earlier catalog's setting carries
            // over when the option is absent.
            __addJoinColumns = czz.WA("IncludeJoinColumns", __addJoinColumns);

            EvdeFen.Sql.TableInfo[] viewsTableInfo;
            // With a table name, the table must resolve to a view first; its other:uniquename
            // picks the branch below.
            if (!mc.PR(dimensionName)) {
                try {
                    viewsTableInfo = czz.GetViews(__catalogName, __cubeName, dimensionName);
                    // No matching view means nothing is published for this catalog, not even the
                    // reference column.
                    if (viewsTableInfo.Length > 0) {
                        entityUniqueName = viewsTableInfo[0].GetExtraInfo("other:uniquename");
                        if (mc.PR(__cubeName)) {
                            // An empty cube name is filled from the view's schema so later
                            // constraints can filter on CUBE_NAME.
                            __cubeName = viewsTableInfo[0].GetSchemaName(); //Set return schema to cube name
                        }

                        __hierarchyDimMap.j(entityUniqueName, viewsTableInfo[0].GetTableName());
                    } else {
                        return; //Table not found
                    }
                } catch (wN) {
                    // wN passes through as is; any other exception is wrapped by DD.O so callers
                    // only see that type.
                    throw;
                } catch (Exception ex2) {
                    throw DD.O(ex2);
                }
            }

            czy.sV("catalog", __mondrianAccessor.a(__catalogName));
            Ukc.L(__mondrianAccessor.T(__catalogName), czy);
            __splitMeasures = czz.WA("SplitMeasures", false);
            Uck.q(czy, czz);

            // The [Measures] table gets only measure columns, unless measures are split, in which
            // case it is handled like a dimension.
            if (entityUniqueName != null && 
                    (entityUniqueName.Equals("[Measures]") && !__splitMeasures)) //measures
            {
                __refreshMeasures(rafMetadata, null);
            } else if (entityUniqueName != null) { //dimension or measure from splits.
                // With split measures the table name is a measure group or display folder, so its
                // measures are written before the level columns.
                if (__splitMeasures)
                    __refreshMeasures(rafMetadata, rafMetadata.cr("tablename")); //just one measuregroup or measurefolder
                // Hierarchies must be cached before levels are scanned, because level rows read
                // hierarchy name and display folder from that cache.
                __refreshHierarchyTable(rafMetadata);
                __refreshDimensions(rafMetadata); //dimension, etc.
            } else { //No table specified, get all dimensions and measures.
				__refreshMeasures(rafMetadata, null);
				__refreshHierarchyTable(rafMetadata);
				__refreshDimensions(rafMetadata);
			}

			string tableName = rafMetadata.cr("tablename");
			// One string column named after each table plus "Id"; it references that table's own
			// column, except for the table itself.
			if (__addJoinColumns) {
                try {
                    EvdeFen.Sql.TableInfo[] tableInfos = czz.GetViews(__catalogName, __cubeName, null);
                    for (int i = 0; i < tableInfos.Length; i++) {
                        czx.ii("BaseCatalogName", tableInfos[i].GetCatalogName());
                        czx.ii("BaseSchemaName", tableInfos[i].GetSchemaName());
                        czx.ii("ColumnName", tableInfos[i].GetTableName() + "Id");
                        czx.ii("TableName", tableName);
                        czx.ii("other:leveluniquename", "EVDEFEN_REFERENCE");
                        czx.ii("DataTypeName", "string");
                        czx.ii("ColumnSize", "1");
                        if (!mc.rI(tableInfos[i].GetTableName(), tableName)) {
							czx.ii("References", "[" + tableInfos[i].GetCatalogName() +
								"].[" + tableInfos[i].GetSchemaName() + "].[" + tableInfos[i].GetTableName() + "].[" + tableInfos[i].GetTableName() + "Id]");
                        }
                        czx.Pc();
                    }
                } catch (Exception) {
                    //Left empty intentionally
                }
            } else {
                czx.ii("BaseCatalogName", __catalogName);
                czx.ii("BaseSchemaName", __cubeName);
                czx.ii("ColumnName", "MeasuresId");
                czx.ii("TableName", tableName);
                czx.ii("other:leveluniquename", "EVDEFEN_REFERENCE");
                czx.ii("DataTypeName", "string");
                czx.ii("ColumnSize", "1");
                if (!mc.rI("Measures", tableName)) {
					czx.ii("References", "[" + __catalogName + "].[" + __cubeName + "].[Measures].[MeasuresId]");
                }
				czx.Pc();
            }
        }
        ///
        /// <summary>
        /// Build Measures and Write to the Command.
        /// </summary>
        /// <param name="rafMetadata">RafMetadata for the command.</param>
        /// <param name="dimensionName">Measure group or display folder to restrict to, or null.</param>
        ///
        private void __refreshMeasures(XoG rafMetadata, string dimensionName) {           
            // This flag sends rows from the measure query to __writeMeasureRow in ed.
            __measureScan = true;
            string mdqlMeassures = mondrianQueryForMeassures(rafMetadata, dimensionName);
            czy.sV("command_statement", mdqlMeassures);
            rafMetadata.iu("renamemap", __mondrianColumnMapping("measure"));
            __buildOlapMetadataInner(rafMetadata);
        }
        ///
        /// <summary>
        /// Build Dimensions, Levels and Join Columns and Write to the Command.
        /// </summary>
        /// <param name="rafMetadata">RafMetadata for the command.</param>
        ///
        private void __refreshDimensions(XoG rafMetadata) {
            // Fills the unique name to table name map for all views so level rows can resolve
            // TableName; a failed lookup leaves the map as it was.
            EvdeFen.Sql.TableInfo[] joinTableInfos;
            try {

                joinTableInfos = czz.GetViews(__catalogName, __cubeName, null);
                foreach (EvdeFen.Sql.TableInfo view in joinTableInfos)
                {
                    string uniqueName = view.GetExtraInfo("other:uniquename");
                    if (uniqueName != null)
                        __hierarchyDimMap.j(uniqueName, view.GetTableName());
                }
            } catch (Exception){
            }
            // Both flags must be cleared so ed treats the query rows as level rows.
            __measureScan = false;
            __hierarchyScan = false;
            // Reset for every dimension build so column name suffixes start again and do not carry
            // over from an earlier catalog.
            __levelColumnNamesCache = new Xmm<string, Xmm<string, string>>();
            string mdqlLevels = mondrianQueryForLevels(rafMetadata);
            czy.sV("command_statement", mdqlLevels);
            rafMetadata.iu("renamemap", __mondrianColumnMapping("dimension"));
            __buildOlapMetadataInner(rafMetadata);
        }
        ///
        /// <summary>
        /// Cache the Hierarchies used by the level columns.
        /// </summary>
        /// <param name="fwMetadata">RafMetadata for the command.</param>
        ///
        private void __refreshHierarchyTable(XoG fwMetadata) {
            // The hierarchy query fills __hierarchies and writes no row; the flag is cleared again
            // afterwards so later scans write levels.
            __hierarchyScan = true;
            __measureScan = false;
            __hierarchies = new Xmm<string, XZY>();
            string mdqlHierarchies = mondrianQueryForHierarchies(fwMetadata);
            czy.sV("command_statement", mdqlHierarchies);
            fwMetadata.iu("renamemap", __mondrianColumnMapping("hierarchy"));
            __buildOlapMetadataInner(fwMetadata);
            __hierarchyScan = false;
        }

        ///
        /// <summary>
        /// Accumulate the metadata into the Command.
        /// </summary>
        /// <param name="fwMetadata">RAFMetadata type argument.</param>
        ///
        private void __buildOlapMetadataInner(XoG fwMetadata) {
            UkZ dsCommandResult = new UkZ();
            // dW runs the statement in czy and passes each result row back through ed on this
            // instance.
            fwMetadata.dW(dsCommandResult, czy, this);

            j(dsCommandResult.D());
        }
        ///
        /// <summary>
        /// Build Levels from Mondrian System Table.
        /// </summary>
        /// <param name="fwMetadata">Framework Base Type dataset</param>
        /// <returns>The generated to-be exected MDAPI Statement</returns>
        ///
        private string mondrianQueryForLevels(XoG fwMetadata) {
            // Levels of one dimension in one catalog, and in one cube when known, without the
            // (All) level.
            UXU measuresConstraints = new UXU();
            Uck.b(measuresConstraints, "CATALOG_NAME", "=", __mondrianAccessor.a(__catalogName));
            if (!mc.PR(__cubeName))
                Uck.b(measuresConstraints, "CUBE_NAME", "=", __cubeName);
            // The dimension comes from the request's tablename, and its other:uniquename is used
            // as the DIMENSION_UNIQUE_NAME filter.
            EvdeFen.Sql.TableInfo dimTableInfo = Sv.t(czz, __catalogName, __cubeName, fwMetadata.cr("tablename"), true,
                false);
            if (dimTableInfo != null)
                Uck.b(measuresConstraints, "DIMENSION_UNIQUE_NAME", "=", dimTableInfo.GetExtraInfo("other:uniquename"));
            Uck.b(measuresConstraints, "LEVEL_NAME", "<>", "(All)");
            if (!__showHiddenEntities)
            {
                // The constraint already holds the CATALOG_NAME condition, so it is joined with
                // AND.
                measuresConstraints.he(" AND [LEVEL_IS_VISIBLE]");
            }
            return mc.WS(__levelsExpression, measuresConstraints.ToString());
        }

        ///
        /// <summary>
        /// Build Measures from Mondrian System Table.
        /// </summary>
        /// <param name="fwMetadata">Framework Base Type dataset</param>
        /// <param name="splitName">Measure group or display folder to restrict to, or null.</param>
        /// <returns>The generated to-be exected MDAPI Statement</returns>
        ///
        private string mondrianQueryForMeassures(XoG fwMetadata, string splitName) {
            UXU measuresConstraints = new UXU();
            Uck.b(measuresConstraints, "CATALOG_NAME", "=", __mondrianAccessor.a(__catalogName));
            if (!mc.PR(__cubeName))
                Uck.b(measuresConstraints, "CUBE_NAME", "=", __cubeName);
            // A split name names a measure group unless its view is flagged other:isdisplayfolder;
            // without a split name this stays false.
            Boolean isDisplayFolder = false;
            EvdeFen.Sql.TableInfo tableInfo;
            if (!mc.PR(splitName))
            {
                tableInfo = Sv.t(czz, __catalogName, __cubeName,
                 splitName, true, false);
                if (tableInfo != null) {
                    isDisplayFolder = mc.rT(tableInfo.GetExtraInfo("other:isdisplayfolder"), false);
                } 
            }
            if (!__showHiddenEntities)
            {
                // A count of zero means nothing has been written to the constraint yet, so it must
                // open with "where" and not "and".
                if (measuresConstraints.D() == 0)
                    measuresConstraints.he("where [MEASURE_IS_VISIBLE]");
                else
                    measuresConstraints.he(" and [MEASURE_IS_VISIBLE]");
            }
            // For the Measures table, only measures that also belong to the other kind of split
            // are selected: with a folder, those that have a group; otherwise, those that have a
            // folder.
            if (__splitMeasures && mc.rI(splitName, "Measures"))
            {
                if (isDisplayFolder)
                {
                    measuresConstraints.he(" and [MEASUREGROUP_NAME] <> '' ");
                }
                else
                {
                    measuresConstraints.he(" and [MEASURE_DISPLAY_FOLDER] <> '' ");
                }
            }
            else
            {
                // Otherwise measures are limited to the named display folder or measure group; a
                // null split name is still passed to Uck.b.
                if (isDisplayFolder)
                {
                    Uck.b(measuresConstraints, "MEASURE_DISPLAY_FOLDER", "=", splitName);
                } else {
                    Uck.b(measuresConstraints, "MEASUREGROUP_NAME", "=", splitName);
                }
            }
            return mc.WS(__measuresExpressionWithEXPRESSION, measuresConstraints.ToString());
        }

        ///
        /// <summary>
        /// Build Hierarchies from Mondrian System Table.
        /// </summary>
        /// <param name="fwMetadata">Framework Base Type dataset</param>
        /// <returns>The generated to-be exected MDAPI Statement</returns>
        ///
        private string mondrianQueryForHierarchies(XoG fwMetadata) {
            UXU measuresConstraints = new UXU();
            Uck.b(measuresConstraints, "CATALOG_NAME", "=", __mondrianAccessor.a(__catalogName));
            if (!mc.PR(__cubeName))
                Uck.b(measuresConstraints, "CUBE_NAME", "=", __cubeName);
            EvdeFen.Sql.TableInfo dimTableInfo = Sv.t(czz, __catalogName, __cubeName,
                fwMetadata.cr("tablename"), true, false);
            if (dimTableInfo != null)
                Uck.b(measuresConstraints, "DIMENSION_UNIQUE_NAME", "=", dimTableInfo.GetExtraInfo("other:uniquename"));
            return mc.WS(__hierarchiesExpression, measuresConstraints.ToString());
        }

        ///
        /// <summary>
        /// Map the system table columns to the metadata columns.
        /// </summary>
        /// <param name="entityType">"measure", "dimension" or "hierarchy".</param>
        /// <returns>The rename map.</returns>
        ///
        private UlH __mondrianColumnMapping(string entityType) {
            // The keys are system table columns and the values are the metadata column names the
            // row handlers read, such as other:leveluniquename.
            UlH renamemap = new UlH();
            renamemap.S("CATALOG_NAME", "BaseCatalogName");
            renamemap.S("CUBE_NAME", "BaseSchemaName");
            renamemap.S("DESCRIPTION", "Description");
            if (mc.rI(entityType, "measure")) {
                // MeasureGroupName is renamed only when measures are split, the case in which
                // Uck.v is applied to measure rows.
                if (czz.WA("SplitMeasures", false)) {
                    renamemap.S("MEASUREGROUP_NAME", "MeasureGroupName");
                }
                renamemap.S("EXPRESSION", "EXPRESSION");
                renamemap.S("MEASURE_NAME", "ColumnName");
                renamemap.S("MEASURE_UNIQUE_NAME", "other:leveluniquename");
                renamemap.S("DATA_TYPE", "DATA_TYPE");
                renamemap.S("NUMERIC_SCALE", "NUMERIC_SCALE");
                renamemap.S("NUMERIC_PRECISION", "NUMERIC_PRECISION");
                renamemap.S("MEASURE_DISPLAY_FOLDER", "other:display_folder");
            } else if (mc.rI(entityType, "dimension")) {
                // DIMENSION_CAPTION and LEVEL_DBTYPE are each mapped twice; the level query
                // selects neither DIMENSION_CAPTION.
                renamemap.S("DIMENSION_CAPTION", "TableName");
                renamemap.S("LEVEL_DBTYPE", "DATA_TYPE");
                renamemap.S("DIMENSION_UNIQUE_NAME", "DIMENSION_UNIQUE_NAME");
                renamemap.S("DIMENSION_CAPTION", "DIMENSION_CAPTION");
                renamemap.S("HIERARCHY_UNIQUE_NAME", "HIERARCHY_UNIQUE_NAME");
                renamemap.S("LEVEL_UNIQUE_NAME", "LEVEL_UNIQUE_NAME");
                renamemap.S("LEVEL_NUMBER", "LEVEL_NUMBER");
                renamemap.S("LEVEL_CAPTION", "LEVEL_CAPTION");
                renamemap.S("LEVEL_DBTYPE", "LEVEL_DBTYPE");
                renamemap.S("LEVEL_NAME_SQL_COLUMN_NAME", "LEVEL_NAME_SQL_COLUMN_NAME");
                renamemap.S("LEVEL_CARDINALITY", "LEVEL_CARDINALITY");
            } else {
                // The names written here, HIERARCHY_NAME and other:display_folder, are the ones
                // __cacheHierarchyRow reads.
                renamemap.S("HIERARCHY_CAPTION", "HIERARCHY_NAME");
                renamemap.S("HIERARCHY_UNIQUE_NAME", "HIERARCHY_UNIQUE_NAME");
                renamemap.S("HIERARCHY_DISPLAY_FOLDER", "other:display_folder");
            }
            return renamemap;
        }

        /// <summary>
        /// Returns true only the first time a value is seen. The set is never cleared, so it keeps
        /// values across dimensions and catalogs.
        /// </summary>
        private Boolean __isHierarchyAppeared(string hvalue) {
            if (__appeared.ContainsKey(hvalue))
            {
                return false;
            }
            else {
                __appeared.j(hvalue, hvalue);
                return true;
            }
        }
        ///
        /// <summary>
        /// Make the level column name unique within its dimension.
        /// </summary>
        /// <param name="dname">Dimension unique name</param>
        /// <param name="lname">Level caption</param>
        /// <returns>The real name used in metadata display.</returns>
        ///
        private string __abbreviateColumnName(String dname, String lname) {
            // Repeated captions within one dimension get numbered suffixes: "Year", "Year", "Year"
            // become "Year", "Year2", "Year3".
            Xmm<string, string> colamply = null;
            String columName;
            if (__levelColumnNamesCache.ContainsKey(dname))
            {
                colamply = __levelColumnNamesCache.X(dname);
            }
            else {
                colamply = new Xmm<string, string>();
                __levelColumnNamesCache.j(dname, colamply);
            }
            columName = lname;
            int second = 2;
            // The loop also steps past a name that was taken directly; "Year2" already present
            // makes the second "Year" become "Year3".
            while(colamply.ContainsKey(columName))
            {
                columName = lname + second;
                ++second;
            }
            colamply.j(columName, lname);
            return columName;
        }
        ///
        /// <summary>
        /// Simply dispatch the mondrian level type into the Framework Base Type.
        /// Framework should provide the data type .
        /// </summary>
        /// <param name="type">Mondrian level type.</param>
        /// <param name="fallback">current Framework Base Type.</param>
        /// <returns>Framework's Base data type.</returns>
        ///
        private String __convertDatatype(String type, String fallback) {
            // A null type gives the fallback, and so does any code not listed below.
            if (type == null)
                return fallback;

            string returnValue = fallback;
            if (type.Equals("0")) //Nothing
            {
                returnValue = "string";
            } else if (type.Equals("2")) { //SmallInt
                returnValue = "short";
            } else if (type.Equals("3")) { //int
                returnValue = "integer";
            } else if (type.Equals("4")) { //real
                returnValue = "float";
            } else if (type.Equals("5")) { // float
                returnValue = "double";
            } else if (type.Equals("6")) { // numeric
                returnValue = "decimal";
            } else if (type.Equals("7")) { // date
                returnValue = "date";
            } else if (type.Equals("8")) { // char
                returnValue = "string";
            } else if (type.Equals("11")) { // boolean
                returnValue = "boolean";
            } else if (type.Equals("14")) { // decimal
                 returnValue = "decimal";
            } else if (type.Equals("16") || type.Equals("17")) { // tinyint
                returnValue = "short";
            } else if (type.Equals("18")) { // unsignedsmallint
                returnValue = "short";
            } else if (type.Equals("19")) { // unsignedint
                returnValue = "integer";
            } else if (type.Equals("20")) { // bigint
                returnValue = "long";
            } else if (type.Equals("21")) { // unsignedbigint
                returnValue = "long";
            } else if (type.Equals("72")) { // guid
                returnValue = "long";
            } else if (type.Equals("129")) { // varchar
                returnValue = "string";
            } else if (type.Equals("130")) { // widechar
                returnValue = "string";
            } else if (type.Equals("131")) { // decimal
                returnValue = "double";
            } else if (type.Equals("133")) { // date
                returnValue = "date";
            } else if (type.Equals("134")) { // time
                returnValue = "time";
            } else if (type.Equals("135")) { // timestamp
                returnValue = "datetime";
            }

            return returnValue;
        }
        ///
        /// <summary>
        /// Cache the hierarchy name and display folder for the level rows.
        /// </summary>
        /// <param name="fwCommand">Framework Command.</param>
        /// <param name="mdxRow">Mondrian Result Row.</param>
        /// <returns>Always false, nothing is written.</returns>
        ///
        public Boolean __cacheHierarchyRow(XoG fwCommand, XZY mdxRow) {
            // The row's copy is kept per hierarchy unique name; a later row with the same unique
            // name replaces the earlier one.
            XZY dtj = fwCommand.PQ();
            dtj.sV("other:hierarchy_name", mdxRow.cc("HIERARCHY_NAME"));
            dtj.sV("other:display_folder", mdxRow.cc("other:display_folder"));
            __hierarchies.j(mdxRow.cc("HIERARCHY_UNIQUE_NAME"), dtj);
            // Returning false stops ed from calling Pc, so hierarchies are never published as
            // columns.
            return false;
        }
        ///
        /// <summary>
        /// write each level metadata into the RAF.
        /// </summary>
        /// <param name="fwCommand">Framework Command.</param>
        /// <param name="mdxRow">Mondrian Result Row.</param>
        /// <returns>true when the row should be written.</returns>
        ///
        public Boolean __writeLevelRow(XoG fwCommand, XZY mdxRow){
			// A level without a SQL column name produces no column.
			if (mc.PR(mdxRow.cc("LEVEL_NAME_SQL_COLUMN_NAME"))) //skip empty level names.
				return false;
			//skip sequential columns
			if (__isHierarchyAppeared(__catalogName + "|" + mdxRow.cc("DIMENSION_UNIQUE_NAME") + "|" + mdxRow.cc("LEVEL_NAME_SQL_COLUMN_NAME")) == false)
				return false;

			// The mapped row values are copied into the current output row before the fields below
			// overwrite or add to them.
			fwCommand.Pl().cK(true);
			fwCommand.Pl().cz(mdxRow.tB());
			fwCommand.Pl().hB(mdxRow.tF());
            fwCommand.ii("BaseCatalogName", __catalogName);
            String cname  = mdxRow.cc("DIMENSION_UNIQUE_NAME");
            fwCommand.ii("ColumnName", __abbreviateColumnName(cname, 
				mdxRow.cc("LEVEL_CAPTION")));

			// Null when the dimension was never mapped from a view.
			fwCommand.ii("TableName", __hierarchyDimMap.X(cname));
            fwCommand.ii("other:leveluniquename", mdxRow.cc("LEVEL_UNIQUE_NAME"));
            fwCommand.ii("other:hierarchyuniquename", mdxRow.cc("HIERARCHY_UNIQUE_NAME"));
            if (__hierarchies.ContainsKey(mdxRow.cc("HIERARCHY_UNIQUE_NAME")))
            {
                XZY hierValue = __hierarchies.X(mdxRow.cc("HIERARCHY_UNIQUE_NAME"));
                fwCommand.ii("other:hierarchy_name", hierValue.cc("other:hierarchy_name"));
                fwCommand.ii("other:display_folder", hierValue.cc("other:display_folder"));
            }
			fwCommand.ii("other:levelnumber", mdxRow.cc("LEVEL_NUMBER"));
			fwCommand.ii("other:levelcardinality", mdxRow.cc("LEVEL_CARDINALITY"));

			// With ExposeMemberKeys and a known level type, the level is published as a typed key
			// column instead of a 250-character string.
			if (czz.WA("ExposeMemberKeys", false) && mdxRow.cc("LEVEL_DBTYPE") != null) {
                __writeUniqueMembersKeyRow(fwCommand, mdxRow);
				return true;
            } else {
                fwCommand.ii("DataTypeName", "string"); //Dimension level is Always string.
                fwCommand.ii("ColumnSize", "250"); //Fixed column size. 
                fwCommand.ii("other:olaptype", "DimensionAttribute");
                fwCommand.ii("other:dimension_name", __hierarchyDimMap.X(mdxRow.cc("DIMENSION_UNIQUE_NAME")));
				return true;
            }
        }
        ///
        /// <summary>
        /// write each measure metadata into the RAF.
        /// </summary>
        /// <param name="fwCommand">Framework Command.</param>
        /// <param name="mdxRow">Mondrian Result Row.</param>
        ///
        public void __writeMeasureRow(XoG fwCommand, XZY mdxRow){
			fwCommand.Pl().cK(true);
			fwCommand.Pl().cz(mdxRow.tB());
			fwCommand.Pl().hB(mdxRow.tF());
			// The measure expression is both published and, if enabled, added to the description
			// as "description | expression", or used alone when the description is empty.
			string description = mdxRow.cc("EXPRESSION");
			if (__addExpressionToDescription) {
				String orginalDescription = mdxRow.cc("Description");
				if (mc.PR(orginalDescription)) {
					orginalDescription = description;
				} else {
					if (!mc.PR(description)) {
						orginalDescription = orginalDescription + " | " + description;
					}
				}
				fwCommand.ii("Description", orginalDescription);
			}

			fwCommand.ii("MeasureExpression", description);

            if (__splitMeasures)
            {
                Uck.v(fwCommand);
            }
            fwCommand.ii("BaseCatalogName", __catalogName);

            if (mc.PR(__cubeName))
            {
                // The first measure row fills an empty cube name, and later catalogs keep that
                // value.
                __cubeName = mdxRow.cc("BaseSchemaName");
            }
            if (!czz.WA("SplitMeasures", false))
            {
                fwCommand.ii("TableName", "Measures");
            }
            fwCommand.ii("other:olaptype", "Measure");
			String dataType = mdxRow.cc("DATA_TYPE");
            fwCommand.ii("DataTypeName", __convertDatatype(mdxRow.cc("DATA_TYPE"), "double"));
            // Type 6 always gets precision 19 and scale 4, whatever the row reports; type 11 gets
            // a 250 size instead of precision.
            if (dataType.Equals("6")) { //numeric: 19, 4
                fwCommand.ii("NumericPrecision", "19");
                fwCommand.ii("NumericScale", "4");
            } else if (dataType.Equals("11")) { //Boolean string.
                fwCommand.ii("ColumnSize", "250");
            } else {
                String scale = mdxRow.cc("NUMERIC_SCALE");
                fwCommand.ii("NumericPrecision", mdxRow.cc("NUMERIC_PRECISION"));
                // A reported scale of -1 means there is none, so NumericScale is left out.
                if (!scale.Equals("-1")) { //Set scale only when it has value.
                    fwCommand.ii("NumericScale", mdxRow.cc("NUMERIC_SCALE"));
                }
            }
        }
        ///
        /// <summary>
        /// write the member key metadata of a level into the RAF.
        /// </summary>
        /// <param name="fwCommand">Framework Command.</param>
        /// <param name="mdxRow">Mondrian Result Row.</param>
        ///
        public void __writeUniqueMembersKeyRow(XoG fwCommand, XZY mdxRow){
			fwCommand.ii("other:olaptype", "Measure");
			// Unknown or unlisted key types fall back to string with size 250; every other type
			// gets size -1.
			String dataType = __convertDatatype(mdxRow.cc("LEVEL_DBTYPE"), "string");
            fwCommand.ii("DataTypeName", dataType);
            if (dataType.Equals("string")) {
                fwCommand.ii("ColumnSize", "250");
            } else {
                fwCommand.ii("ColumnSize", "-1");
            }

            // Example: hierarchy [Date].[Cal] and level [Date].[Cal].[Year] give
            // ANCESTOR([Date].[Cal].CURRENTMEMBER, [Date].[Cal].[Year]).PROPERTIES('KEY').
            String keyMDXExpression =
                "ANCESTOR(\n    "+mdxRow.cc("HIERARCHY_UNIQUE_NAME") +
                ".CURRENTMEMBER,\n    "+mdxRow.cc("LEVEL_UNIQUE_NAME") + "\n)" + ".PROPERTIES('KEY')";
            
            fwCommand.ii("other:keyproperty", keyMDXExpression);
        }


        #endregion

        #region Public Interface Implementaton
        public string dx() {
            return "";
        }

        /// <summary>
        /// Prepares the command through U and Ukk.g before building.
        /// </summary>
        public void ss(XoG framework) {
            U(framework);
            Ukk.g(framework, czy, czz);
            __BuildOlapMetadata(framework);
        }

        /// <summary>
        /// Build Hierarchy.
        /// </summary>
        /// <param name="mdxRow">Mondrian Row</param>
		public void ed(XZY mdxRow){
            // Measure rows are always written; hierarchy and level handlers decide for themselves.
            Boolean writeRow = true;
			if (__measureScan) {
				__writeMeasureRow(czx, mdxRow);
			} else if (__hierarchyScan) {
                writeRow = __cacheHierarchyRow(czx, mdxRow);
            } else {
                writeRow = __writeLevelRow(czx, mdxRow);
            }

            if (writeRow)
                czx.Pc();
        }

        #endregion //Public Interface Implementaton

        #region Local Variables
        private UkE __mondrianAccessor;
        private string __catalogName;
        /// <summary>
        /// True from the start, so rows that reach ed before any scan sets a flag are treated as
        /// measures.
        /// </summary>
        private Boolean __measureScan = true; //Always query measure metadata first
        private Boolean __hierarchyScan = false;
        private Boolean __addJoinColumns = false;
        private Boolean __splitMeasures = false; // generalized measure type entities.
        //Hierarchy name is required from metadata for property value.
        private Xmm<string,string> __hierarchyDimMap = new Xmm<string, string>();
        // cache hierarchy value, to remove duplicates.
        private Xmm<string, string> __appeared = new Xmm<string, string>();
        // level column names per dimension, to keep them unique.
        private Xmm<string, Xmm<string, string>> __levelColumnNamesCache = null;
        /// <summary>
        /// Filled by the hierarchy scan, which runs just before the level scan reads it.
        /// </summary>
        private Xmm<string, XZY> __hierarchies = new Xmm<string, XZY>();

        private string __cubeName = null;
        private Boolean __addExpressionToDescription = false;
        private Boolean __showHiddenEntities = false;
        #endregion
    }
}
