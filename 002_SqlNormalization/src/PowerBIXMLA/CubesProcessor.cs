using System;
namespace SqlNormalization.PowerBIXMLA
{
    /// <summary>
    /// Lists one row per cube in each matching catalog, with BaseCatalogName always set to the
    /// catalog name.
    /// </summary>
    internal class CubesProcessor : Uck, lUr, oJ
    {
        public void __BuildOlapMetadata(XoG framework)
        {
            try
            {
                string requestedCatalog = C(framework);
                __mondrianAccessor = UkE.k(framework, czy, true);
                // Also called inside the loop so every catalog starts from the same settings.
                Uck.q(czy, czz);
                Boolean filterCatalog = !mc.PR(requestedCatalog);
                string[] catalogs = __mondrianAccessor.X();
                for (int i = 0; i < catalogs.Length; i++)
                {
                    Uck.q(czy, czz);
                    string catalogName = __mondrianAccessor.H(catalogs[i]);
                    if (!filterCatalog || mc.rI(requestedCatalog, catalogName))
                    {
                        __catalogName = catalogName;
                        Ukc.S(__mondrianAccessor, __catalogName, czy);
                        __buildCubes(framework);
                    }
                }
            }
            catch (wN ex)
            {
                if (DD.E(ex))
                {
                    ly();
                }
                throw;
            }
        }

        private void __buildCubes(XoG framework)
        {
            UlH renamemap = new UlH();
            renamemap.S("CATALOG_NAME", "BaseCatalogName");
            renamemap.S("CUBE_NAME", "BaseSchemaName");
            // The cube name from E wins over the request's schemaname; if both are empty, every
            // cube of the catalog is listed.
            string cubeName = (mc.PR(base.E) ? framework.cr("schemaname") : base.E);
            UXU cstr = new UXU();
            // Only cubes with CUBE_SOURCE 1 are listed.
            Uck.b(cstr, "CUBE_SOURCE", "=", "1");
            string cataname = __mondrianAccessor.a(__catalogName);
            Uck.b(cstr, "CATALOG_NAME", "=", cataname);
            string ncs = null;
            czy.sV("catalog", cataname);

            if (!mc.PR(cubeName))
            {
                Uck.b(cstr, "CUBE_NAME", "=", cubeName);
            }
            ncs = mc.WS(__mondrianQuery, cstr.ToString());

            czy.sV("command_statement", ncs);
            framework.iu("renamemap", renamemap);

            UkZ opt_result = new UkZ();
            Ukc.L(__mondrianAccessor.T(__catalogName), czy);
            framework.dW(opt_result, czy, this);
            j(opt_result.D());
        }

        public void ed(XZY mdxRow)
        {
            czx.ii("BaseCatalogName", __catalogName);
            czx.Pc();
        }
        #region Public Interface Implementatons
		public string dx() {
			return "";
		}

        /// <summary>
        /// Prepares the command through U and Ukk.g before building.
        /// </summary>
        public void ss(XoG framework)
        {
            U(framework);
            Ukk.g(framework, czy, czz);
            __BuildOlapMetadata(framework);
        }
        #endregion //Public Interface Implementatons
        #region local variables
        private UkE __mondrianAccessor;
        private string __catalogName;
        private static readonly string __mondrianQuery =
						 "select [CATALOG_NAME], [CUBE_NAME] from $system.mdschema_cubes {0}";
        #endregion

    }
}
