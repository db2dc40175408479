/*
 * Adds to the base data statement a way to cancel a held database command. GetHandle calls Cancel
 * on the command when one is set and otherwise does nothing.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
    internal class CancelableDataStatement : DataStatementBase
    {
        private System.Data.Common.DbCommand command;

        public CancelableDataStatement(EvdeFen.Sql.IDataConnection dataConnection, EvdeFen.Sql.SQLQuery query)
            : base(dataConnection, query)
        {
        }

        public void GetHandle()
        {
            if (command != null)
            {
                command.Cancel();
            }
        }
    }
}
