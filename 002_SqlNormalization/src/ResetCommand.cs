/*
 * Runs a reset statement. Depending on its flags, it begins or ends the connection's table
 * collection cache, and for the CREDENTIALS option it resets OAuth on each EncryptionHelper in the
 * data-access chain. It then returns an empty result set with a row count of 0.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
    internal class ResetCommand : StatementBase
    {
        public override IResultSet OpenResultSet()
        {
            SqlResetStatement resetDef = Parser.GetReset();
            // The cast throws if the session is not a DataConnection, and a null collection skips
            // all cache handling.
            ITableVisitor connSchemaCache = ((DataConnection)this.Session).GetTableCollection();
            if (connSchemaCache != null)
            {
                // Because of the else-if, only Begin runs when both reset flags are set.
                if (resetDef.GetResetSchemaCache())
                {
                    connSchemaCache.Begin();
                }
                else if (resetDef.GetResetConnSchemaCache())
                {
                    connSchemaCache.End();
                }
            }

            if (StringHelper.IsKeyMatch(resetDef.GetResetOption(), "CREDENTIALS"))
            {
                // Walks the whole chain, so every EncryptionHelper entry is reset, not just the
                // first one found.
                for (IDataAccess dataAccess = this.GetDataAccess(); dataAccess != null; dataAccess = dataAccess.GetNext())
                {
                    if (dataAccess is EncryptionHelper)
                    {
                        try
                        {
                            ((EncryptionHelper)dataAccess).ResetOAuth();
                            // The cache is ended only after a reset that did not throw, and only
                            // when it is a CachingMetadataReader.
                            if (connSchemaCache != null && connSchemaCache is CachingMetadataReader)
                            {
                                connSchemaCache.End();
                            }
                        }
                        catch (System.Exception e)
                        {
                            // A failure is logged and the loop moves on to the next entry, so one
                            // failed reset does not abort the statement.
                            this.Connection.LogMessage(2, LogModule.ExecOrigin, MessageFormatter.Format("Parameter: {0}", new object[] { "ResetOAuth failed. Error:" + StringHelper.GetMessage(e) }), new object[0]);
                        }
                    }
                }
            }
            return new ResultSetBuilder(this.Connection, null).WithRowCount(0).GetResultSet();
        }
    }
}
