/*
 * Counts affected rows for a query in two ways. CountAffectedRows reads a "LastResultInfo" table
 * through the connection's bulk rows manager. ReadAffectedRows parses a qualifier carried by the
 * first item of a result collection.
 */
namespace SqlNormalization {
    using EvdeFen.Sql;
    using System.Data;

    internal class ResultRowCounter : IQueryExecutor {
        public virtual int CountAffectedRows(EvdeFen.Sql.IDataConnection connection, SQLQuery query) {
            SqlTable table = SqlTable.CreateBuilder("LastResultInfo").Build();
            BulkRowsTable bulkRows = null;
            IDataStatement resultStatement = null;
            IResultSet resultSet = null;
            int affectedRows = 0;
            try {
                // Only a ConnectionBase connection can supply the bulk rows manager; any other
                // connection leaves it null and reaches the throw below.
                if ((object)connection is ConnectionBase) bulkRows = ((ConnectionBase)(object)connection).wh();
                if (bulkRows == null) throw DriverExceptionFactory.CreateDriverException(ErrorSource.BULK, "Unable to resolve the BulkRowsManager.", new object[0]);

                resultStatement = bulkRows.CreateSelectStatement(table);
                IDataAccess dataAccess = bulkRows.GetAccess(table);

                resultSet = dataAccess.ExecuteQuery(resultStatement, null, 0);
                ColumnCollection columns = new ColumnCollection(resultSet.GetMetadata());
                int successColumn = columns.IndexOfColumn("Success", null);
                int affectedRowsColumn = columns.IndexOfColumn("AffectedRows", null);

                while (resultSet.Next()) {
                    // A plain object is never an int, so a row without an AffectedRows column
                    // falls through to the Success check.
                    object value = new object();
                    if (affectedRowsColumn >= 0) value = resultSet.GetValue(affectedRowsColumn, 11);

                    // For example, one row with AffectedRows 3 and another with no integer value
                    // but Success true give 3 + 1 = 4.
                    if (value is int) affectedRows += (int)value;
                    else {
                        if (successColumn >= 0) {
                            object success = resultSet.GetValue(successColumn, 3);
                            if (success is bool && (bool)success) affectedRows++;
                        }
                    }
                }
            }
            finally {
                // The result set is closed before its statement, and both are closed even when
                // reading throws.
                if (resultSet != null) resultSet.Close();
                if (resultStatement != null) resultStatement.Close();
            }
            return affectedRows;
        }

        // Translates the textual @affectedrows qualifier of the first item into an affected-rows count.
        public virtual int ReadAffectedRows(IDataConnection connection, SQLQuery query, ItemCollection<IPropertyBag> collection) {
            string s = collection.ItemAt(0).jl("@affectedrows");
            int result;
            if (!StringHelper.IsNullOrEmpty(s)) {
                // Text that is present but not a number gives -1, yet the first item is still
                // removed.
                result = StringHelper.ParseInt(s, -1);
                collection.RemoveAt(0);
            }
            else {
                result = -1;
            }
            return result;
        }
    }
}
