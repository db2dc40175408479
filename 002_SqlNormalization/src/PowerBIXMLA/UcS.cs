/*
 * Adapts OlapTablesProcessor to oJ, preparing its command through UcD before building OLAP
 * metadata.
 */
namespace SqlNormalization.PowerBIXMLA {
    internal class UcS : OlapTablesProcessor, oJ {
        #region Public Service Implementations
        /// <summary>
        /// Returns an empty string, whereas UcE.dx returns null.
        /// </summary>
        public string dx() {
			return "";
        }
        public void ss(XoG framework) {
            U(framework);
            UcD.g(framework, czy, C(framework));
            UcD.E(framework, czy, czz, true);
            __BuildOlapMetadata(framework);
        }
        #endregion
    }
}
