using System;

namespace SqlNormalization.PowerBIXMLA {
    ///
    /// <summary>
    /// The Derived-Class,
    /// <br></br>.
    /// </summary>
    ///
    internal class OlapTablesProcessor : Uck, oJ, lUr {
        #region SQL statements
        /// <summary>
        /// Select Dimension from Mondrian deterministic table.
        /// </summary>
        ///
        private static readonly string __dimensionsExpression =
                        "select [CATALOG_NAME], [CUBE_NAME], [DIMENSION_CAPTION], [DIMENSION_UNIQUE_NAME], [DESCRIPTION]" +
                        " from $system.mdschema_dimensions {0}";

        private static readonly string __measureGroupTablesExpression =
                        "select distinct [CATALOG_NAME], [CUBE_NAME], [MEASUREGROUP_NAME], [MEASURE_DISPLAY_FOLDER]," +
                        " '[Measures]' AS [DIMENSION_UNIQUE_NAME], " +
                        "[DESCRIPTION] from $system.mdschema_measures {0}";
        #endregion

        #region publicInterface
        public string dx() {
			return "";
		}

        public void ss(XoG framework) {
            U(framework);
            Ukk.g(framework, czy, czz);
            __BuildOlapMetadata(framework);
        }

        #endregion //Public Interface Implementatons
        #region local variables
        private Xmm<string, string> __schemas;
        private UkE __mondrianAccessor;
        private string __catalogName;
        /* A member which hides indicates showing hidden dimensions */
        private Boolean __showHideDims = false;
        #endregion

        #region private methods

        /// <summary>
        /// Unlike the column builders, wN errors here are not passed through DD.E; only
        /// __buildCatalogTables does that.
        /// </summary>
        public void __BuildOlapMetadata(XoG framework) {
            // Always identifies the database in which the query must run
            String revolvedCatalogName = C(framework);
            String revolvedCubeName = framework.cr("schemaname");
            __mondrianAccessor = UkE.k(framework, czy, true);
            Boolean filterCatalog = !mc.PR(revolvedCatalogName);
            string[] catalogs = __mondrianAccessor.X();
            for (int i = 0; i < catalogs.Length; i++) {
                Uck.q(czy, czz);
                string catalogName = __mondrianAccessor.H(catalogs[i]);
                if (!filterCatalog || mc.rI(revolvedCatalogName, catalogName)) {
                    __catalogName = catalogName;
                    Ukc.S(__mondrianAccessor, __catalogName, czy);
                    __buildCatalogTables(framework, revolvedCubeName);
                }
            }
        }

        public void __buildCatalogTables(XoG framework, string cubeName) {
            try {
                // When Sv.sx rejects the request, this catalog publishes no tables.
                if (!Sv.sx(framework)) {
                    return;
                }

                /***************** common metadata ****************/
                czy.sV("catalog", __mondrianAccessor.a(__catalogName));

                Ukc.L(__mondrianAccessor.T(__catalogName), czy);
                __showHideDims = czz.WA("ShowHiddenEntities", false);
                // Reset for each catalog; ed fills it with the cube names of the dimension rows.
                __schemas = new Xmm<string, string>();
                /*********************************************/
                __buildDimensionTables(framework);
                // Split measures give one Measures view per cube that had a dimension row;
                // otherwise there is one view per measure group.
                if (!czz.WA("SplitMeasures", false)) {
                    __buildMeasureSchemas(framework);
                } else { // allow measures to be generalized
				       // create a generalized hierarchy called "Measures" for all Measurement type entities.
                    string[] existedSchemas = mc.RR<string, string>(__schemas);
				    for (var i = 0; i < existedSchemas.Length; i++) {
					    // This is the framework object itself, not a copy, so each ii plus Pc
					    // writes a new output row.
					    var measureRow = framework;
					    measureRow.ii("TableName", "Measures");
					    measureRow.ii("other:uniquename", "[Measures]");
					    measureRow.ii("BaseSchemaName", existedSchemas[i]);
					    measureRow.ii("BaseCatalogName", __catalogName);
					    measureRow.ii("TableType", "VIEW");
					    measureRow.Pc();
                    }
                }
            } catch (wN ex) {
                if (DD.E(ex)) {
                    ly();
                }
                throw;
            }
        }
        private void __buildDimensionTables(XoG rafMetadata) {
            string mdqlDimensions = __mondrianQueryForDimensions(rafMetadata);
            czy.sV("command_statement", mdqlDimensions);
            rafMetadata.iu("renamemap", __mondrianColumnMapping(false));
            __buildOlapMetadataInner(rafMetadata);
        }

        ///
        /// <summary>
        /// Build Measures and Write to the Command.
        /// </summary>
        /// <param name="rafMetadata">RafMetadata for the command.</param>
        ///
        private void __buildMeasureSchemas(XoG rafMetadata) {
            string mdqlMeassures = __mondrianQueryForMeassures(rafMetadata);
            czy.sV("command_statement", mdqlMeassures);
            rafMetadata.iu("renamemap", __mondrianColumnMapping(true));
            __buildOlapMetadataInner(rafMetadata);
        }

        ///
        /// <summary>
        /// Accumulate the metadata into the Command.
        /// </summary>
        /// <param name="framework">RAFMetadata type argument.</param>
        ///
        private void __buildOlapMetadataInner(XoG framework) {
            UkZ dsCommandResult = new UkZ();
            framework.dW(dsCommandResult, czy, this);

            j(dsCommandResult.D());
        }


        ///
        /// <summary>
        /// Build Dimensions from Mondrian System Table.
        /// </summary>
        /// <param name="framework">Framework Base Type dataset</param>
        /// <returns>The generated to-be exected MDAPI Statement</returns>
        ///
        /// for column details, please refer to
        ///http://msdn.microsoft.com/en-us/library/hh230916.aspx
        private string __mondrianQueryForDimensions(XoG framework) {
            UXU measuresConstraints = new UXU();
            Uck.b(measuresConstraints, "CATALOG_NAME", "=", __mondrianAccessor.a(__catalogName));
            Uck.b(measuresConstraints, "CUBE_NAME", "=", framework.cr("schemaname"));
            // Measures are left out here, since they are published separately.
            Uck.b(measuresConstraints, "DIMENSION_UNIQUE_NAME", "<>", "[Measures]");

            if (!__showHideDims) {
                measuresConstraints.he(" AND [DIMENSION_IS_VISIBLE]");
            }
            return mc.WS(__dimensionsExpression, measuresConstraints.ToString());
        }


        ///
        /// <summary>
        /// Build Measures from Mondrian System Table.
        /// </summary>
        /// <param name="framework">Framework Base Type dataset</param>
        /// <returns>The generated to-be exected MDAPI Statement</returns>
        ///
        private string __mondrianQueryForMeassures(XoG framework) {
            UXU measuresConstraints = new UXU();
            Uck.b(measuresConstraints, "CATALOG_NAME", "=", __mondrianAccessor.a(__catalogName));
            Uck.b(measuresConstraints, "CUBE_NAME", "=", framework.cr("schemaname"));
            if (!__showHideDims) { 
				// CATALOG_NAME is always added above, so this normally takes the "and" branch; the
				// "where" branch covers an empty constraint.
				if (measuresConstraints.D() == 0)
					measuresConstraints.he("where [MEASURE_IS_VISIBLE]");
				else
					measuresConstraints.he(" and [MEASURE_IS_VISIBLE]");
            }
			// The distinct select yields one row per group and folder pair, each tagged with
			// [Measures] as its unique name.
			return mc.WS(__measureGroupTablesExpression, measuresConstraints.ToString());
        }

        private UlH __mondrianColumnMapping(bool measures) {
			UlH renamemap = new UlH();
			renamemap.S("CATALOG_NAME", "BaseCatalogName");
			renamemap.S("CUBE_NAME", "BaseSchemaName");
			renamemap.S("DIMENSION_UNIQUE_NAME", "other:uniquename");
			renamemap.S("DESCRIPTION", "Description");
			if (measures) {
				// Each measure group becomes a table name; when measures are not split, the
				// display folder is carried along.
				renamemap.S("MEASUREGROUP_NAME", "TableName");
				renamemap.S("MEASURE_DISPLAY_FOLDER", "other:display_folder");
			} else {
                renamemap.S("DIMENSION_CAPTION", "TableName");
			} return renamemap;
        }

        public void ed(XZY mdxRow) {
            XZY dtj = czx.Pl();
            Boolean measureHasGroups = czz.WA("SplitMeasures", false);
            if (measureHasGroups) {
                Uck.v(czx);
            }
            dtj.cK(true);
            dtj.cz(mdxRow.tB());
            dtj.hB(mdxRow.tF());
            // Cube names are gathered during the dimension scan, so the split Measures views
            // depend on it running first.
            string dname = dtj.cc("BaseSchemaName");
            if (!mc.PR(dname)) {
                __schemas.j(dname, dname);
            }
            dtj.sV("BaseCatalogName", __catalogName);
            dtj.sV("TableType", "VIEW");
            czx.Pc();
        }
        #endregion
    }
}
