/*
 * Picks a workspace from the connection catalog, passes it to workspaces.O and C, then blanks two
 * workspace values on czy.
 */
using EvdeFen.Sql;


namespace SqlNormalization.PowerBIXMLA {
    internal class Ukl : StoredProcedureProcessor, oJ{
        public void ss(XoG context) {
            U(context);
            UcD.E(context, czy, czz, true);
            string catalog = czz.GetConnectionProperty("catalog");
            Ucc workspaces = Ucc.p(czz);
            string workspace = null;
            string match = null;
            if(mc.PR(catalog)) {
                workspace = workspaces.C()[0];
                match = null;
            } else {
                // Candidates are tried in C() order and the first whose H result is non-null wins,
                // so list order settles several matches.
                foreach(string candidate in workspaces.C()) {
                    match = workspaces.H(candidate, catalog);
                    if (match != null) {
                        workspace = candidate;
                        break;
                    }
                }
                if (match == null) {
                    throw DD.g(new EvdeFen.Sql.ErrorRecord(EvdeFen.Sql.ErrorSource.METADATA, ErrorCodes.CORE_CONNECTION_CONFIG, "Could not find a workspace that matches the connection catalog " + catalog));
                }

            }
            workspaces.O(workspace, czy);
            // On the path where mc.PR accepts the catalog, match stays null, so C receives null
            // there.
            C(context, match, czy);
            czy.sV("_workspaceObjectID", "");
            czy.sV("_workspaceName", "");
        }
    }
}
