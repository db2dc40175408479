namespace SqlNormalization.PowerBIXMLA {
    ///
    /// <summary>
    /// The Derived-Class,
    /// <br></br>
    /// It is used to match the lowest level XMLA specification. It can interact with low level 
    /// XMLA defined methods.
    /// </summary>
    ///
    internal class Ucp : CubesProcessor, oJ {
        #region Public Service Implementations
        public string dx() {
            return "";
        }

        /// <summary>
        /// Same build as CubesProcessor, but the command is prepared with UcD.g and UcD.E.
        /// </summary>
        public void ss(XoG framework) {
            U(framework);
            UcD.g(framework, czy, C(framework));
            UcD.E(framework, czy, czz, true);
            __BuildOlapMetadata(framework);
        }

		#endregion
    }
}
