/*
 * Defines the abstract contract that UserViewProxy relies on for a store of user views. A store
 * lists names by kind (ViewsKey or TablesKey), gives column metadata, resolves tables, reports
 * IsHidden, and creates, alters or drops a view by name.
 */
using EvdeFen.Sql;
using System.Transactions;

namespace SqlNormalization
{
	internal abstract class ViewStore
    {
        public static readonly string ViewsKey = "VIEWS";

        public static readonly string TablesKey = "TABLES";

        protected ViewStore()
        {
        }

        public abstract void SetSchemaName(string schemaName);

        public abstract string[] GetNamesOfKind(string kind);

        public abstract ColumnInfo[] GetColumnInfos(string catalog, string schema, string tableName);

        public abstract SqlTable ResolveTable(SqlTable table, bool flag);

        public abstract bool IsHidden();

        public abstract bool CreateView(string viewName, SqlQueryStatement viewQuery);

        public abstract bool AlterView(string viewName, SqlQueryStatement viewQuery);

        public abstract bool DropView(string viewName);
	}
}
