using EvdeFen.Sql;


namespace SqlNormalization.PowerBIXMLA {
    /// <summary>
    /// SqlProcessor implementation for a stored procedure request.
    /// </summary>
    internal class StoredProcedureProcessor : Uck, oJ {
        public string dx() {
            return "";
        }

        public void ss(XoG context) {
            U(context);
            Ukk.g(context, czy, czz);
            C(context, G, czy);
        }

        public void C(XoG context, string target, XZY settings) {
            UkD.w().GJ(context, settings, this, target);
        }
    }
}
