using System;
using EvdeFen.Sql;

namespace SqlNormalization
{
    /// <summary>
    /// Controls which FROM parts SqlUtilities.GetTables lists or expands into their own tables.
    /// </summary>
    internal sealed class UnaliasedTableMatch : EvdeFen.Sql.ITableMatch //@Ok
    {
        private bool unwindConstants = false;

        //Constructs a Table Match.
        public UnaliasedTableMatch(bool unwindConstants) //@Ok
        {
            this.unwindConstants = unwindConstants;
        }

        //Clones the provided Table based on the Table Part Type.
        public EvdeFen.Sql.SqlTable Create(EvdeFen.Sql.SqlTable table, EvdeFen.Sql.TablePartType type) //@Ok
        {
            EvdeFen.Sql.SqlTable clone;
            if (EvdeFen.Sql.TablePartType.SimpleTable == type)
            {
                clone = EvdeFen.Sql.SqlTable.CreateBuilder(table.GetCatalog(), table.GetSchema(), table.GetName()).SetAlias(table.GetAlias()).Build();
            }
            else if (EvdeFen.Sql.TablePartType.NestedJoin == type)
            {
                clone = EvdeFen.Sql.SqlTable.CreateNestedJoinBuilder(table.GetNestedJoin()).SetAlias(table.GetAlias()).Build();
            }
            else if (EvdeFen.Sql.TablePartType.NestedQuery == type)
            {
                clone = EvdeFen.Sql.SqlTable.CreateNestedQueryBuilder(table.GetQuery()).SetAlias(table.GetAlias()).Build();
            }
            else if (EvdeFen.Sql.TablePartType.JoinPart == type)
            {
                clone = EvdeFen.Sql.SqlTable.CreateBuilder(table.GetCatalog(), table.GetSchema(), table.GetName()).SetAlias(table.GetAlias()).Build();
            }
            else if (EvdeFen.Sql.TablePartType.TVF == type)
            {
                clone = EvdeFen.Sql.SqlTable.CreateBuilder(table.GetCatalog(), table.GetSchema(), table.GetName()).SetTableValueFunction(table.GetTableValueFunction()).SetAlias(table.GetAlias()).Build();
            }
            else
            {
                // Any other part type keeps only the name and alias, and drops the catalog and
                // schema.
                clone = EvdeFen.Sql.SqlTable.CreateBuilder(table.GetName()).SetAlias(table.GetAlias()).Build();
            }
            return clone;
        }

        //Determines if the provided Table is allowed to unwind based on the Table Part Type.
        public bool Accept(EvdeFen.Sql.SqlTable table, EvdeFen.Sql.TablePartType type) //@Ok
        {
            // Type 0 is treated as a constant SELECT. When constants are expanded and the part has
            // an alias, it is expanded instead of listed.
            if (type == 0 && unwindConstants && IsAliasSet(table.GetAlias()))
            {
                //Constant SELECT
                return false;
            }
            else if (type == EvdeFen.Sql.TablePartType.Pivot)
            {
                //SELECT x
                //FROM a PIVOT (avg(b) FOR c IN (1, 2)) x
                //WHERE q = 'z'
                return false;
            }
            else if (table.IsFunctionValueTable() && !table.HasAlias())
            {
                //SELECT *
                //FROM TVF() Unsupported Operation for functions without aliases.
                return false;
            }

            return true;
        }

        //Specifies which table parts are allowed to unwind.
        public bool Unwind(EvdeFen.Sql.SqlTable table, EvdeFen.Sql.TablePartType type) //@Ok
        {
            // Only aliased constant parts are expanded, and only when unwindConstants is true.
            if (type == 0 && unwindConstants && IsAliasSet(table.GetAlias()))
            {
                //Constant SELECT
                return true;
            }

            return false;
        }

        private static bool IsAliasSet(string alias) //@Ok
        {
            return !SqlTableParser.z(alias);
        }
    }
}
