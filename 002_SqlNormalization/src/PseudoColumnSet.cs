/*
 * Parses a pseudo-column option of table=column entries and answers whether a table and column are
 * covered by them. Parse is the only way to create an instance. "*" on either side becomes null,
 * which Matches treats as matching anything. A malformed entry throws a CORE_CONNECTION_CONFIG
 * driver exception that quotes the whole option string.
 */
using System;
using EvdeFen.Sql;

namespace SqlNormalization
{
    public class PseudoColumnSet
    {
        #region Properties

        private ItemCollection<PseudoColumn> _columns;

        #endregion

        #region Constructors

        private PseudoColumnSet()
        {

        }

        #endregion


        #region Public Methods and Operators

        public static PseudoColumnSet Parse(string str)
        {
            var result = new PseudoColumnSet();
            result._columns = ParseColumns(str);
            return result;
        }

        public bool Matches(string table, string column)
        {
            // Parse leaves _columns null for null or empty input, so such a set never matches.
            if (_columns == null)
                return false;

            for (int i = 0; i < _columns.GetCount(); i++)
            {
                PseudoColumn pseudoColumn = _columns.ItemAt(i);
                // A null table argument skips the table check, and an entry whose q is null fits
                // any table. Example: from "*=rowid", q is null and f is "rowid", so any table's
                // rowid column returns true.
                if (table != null && !(pseudoColumn.q == null || StringHelper.IsKeyMatch(table, pseudoColumn.q)))
                    continue;
                if (pseudoColumn.f == null || StringHelper.IsKeyMatch(column, pseudoColumn.f))
                    return true;
            }
            return false;
        }

        #endregion

        #region Methods

        private static ItemCollection<PseudoColumn> ParseColumns(string str)
        {
            if (StringHelper.IsNullOrEmpty(str))
                return null;

            ItemCollection<PseudoColumn> result = null;
            string[] array = StringHelper.Qt(str, true, ";");
            for (int i = 0; i < array.Length; i++)
            {
                string[] array2 = StringHelper.Qt(array[i], false, "=");
                // Each entry must give exactly two parts around '='; otherwise the whole option is
                // rejected.
                if (array2.Length != 2)
                {
                    throw DriverExceptionFactory.CreateDriverExceptionWithCode(ErrorSource.CORE, ErrorCodes.CORE_CONNECTION_CONFIG, "Invalid value for Pseudo Columns connection option [{0}]. Expected 'name=value' pairs.", new object[] {
                        str
                    });
                }

                string table = array2[0];
                // "*" as table is stored as null so that Matches accepts every table.
                if (table.Equals("*"))
                {
                    table = null;
                }

                // One entry can list several columns separated by ','; each becomes its own
                // PseudoColumn sharing the same table part.
                string[] array3 = StringHelper.uV(array2[1], ',');
                for (int j = 0; j < array3.Length; j++)
                {
                    string column = array3[j];
                    if (column.Equals("*"))
                    {
                        column = null;
                    }
                    PseudoColumn pseudoColumn = new PseudoColumn();
                    pseudoColumn.q = table;
                    pseudoColumn.f = column;
                    if (result == null)
                    {
                        result = new ItemCollection<PseudoColumn>();
                    }
                    result.Add(pseudoColumn);
                }
            }
            return result;
        }

        #endregion
    }
}
