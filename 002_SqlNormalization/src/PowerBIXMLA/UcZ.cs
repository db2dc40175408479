using EvdeFen.Sql;

namespace SqlNormalization.PowerBIXMLA {
    internal class UcZ : SelectProcessor, oJ, lUr {
        public new void ss(XoG context) {
            U(context);
            UcD.E(context, czy, czz, true);
            
            bool isMdxQuery = Sv.b(czz, (IDataStatement)context.cM("statement"));

            if (isMdxQuery) {
                string catalog = czz.GetCatalogName();
                if (mc.PR(catalog)) {
                    throw DD.g(new ErrorRecord(ErrorSource.DATA_SOURCE, ErrorCodes.CORE_CONNECTION_CONFIG, "Cannot execute MDX query without a connection Catalog set. Do not know what workspace to use."));
                }
           }

           I(context);
        }
    }
}
