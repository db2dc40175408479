namespace SqlNormalization.PowerBIXMLA {
    ///
    /// <summary>
    /// The Derived-Class,
    /// <br></br>
    /// It is used to match the lowest level XMLA specification. It can interact with low level 
    /// XMLA defined methods.
    /// </summary>
    ///
    internal class UcE : CubeColumnsProcessor, oJ, lUr
    {
        /// <summary>
        /// Same build as CubeColumnsProcessor, but the command is prepared with UcD.g and UcD.E.
        /// </summary>
        public void ss(XoG framework)
        {
            U(framework);
            UcD.g(framework, czy, C(framework));
            UcD.E(framework, czy, czz, true);
            __BuildOlapMetadata(framework);
        }

        #region Public Interface Implementatons
        
        /// <summary>
        /// Returns null where CubeColumnsProcessor returns an empty string.
        /// </summary>
        public string dx() {
			return null;
        }
        
        #endregion //Public Interface Implementatons
    }
}
