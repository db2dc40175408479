/*
 * Turns a pivot formula column into a table-valued source with one output column per pivot value.
 * The constructor reads the parameters: the first names the aggregation and the rest list the
 * pivot values. LoadColumnMetas derives every output column's type from the first row child, and
 * Evaluate builds a ColumnResultSet over those columns. OpenResultSet loads each row's last
 * element into that single result set, so Evaluate has to run before any row is opened. Arguments
 * whose name matches a pivot value are not bound.
 */
namespace SqlNormalization
{
    internal sealed class PivotColumn : TableValueRowSource
    {
        private bool isCountAggregation;

        private ItemCollection<string> pivotValues;

        private ColumnResultSet resultSet;

        public PivotColumn(EvdeFen.Sql.SqlFormulaColumn column, IExpressionBase parent) : base(column.GetAlias(), parent)
        {
            ParsePivotParameters(column);
        }

        private void ParsePivotParameters(EvdeFen.Sql.SqlFormulaColumn column)
        {
            // At least two parameters are required: one aggregation and one pivot value. A null
            // list or a shorter one throws.
            bool valid = column.GetParameters() != null && !(column.GetParameters().Size() < 2);
            if (!valid)
            {
                throw DriverErrors.CreateFromRecord(new EvdeFen.Sql.ErrorRecord("Wrong pivot data."));
            }

            pivotValues = new ItemCollection<string>();
            // Starts at 1 because parameter 0 is the aggregation. Example: parameters (count
            // marker, A, B) give pivotValues [A, B].
            int index = 1;
            while (index < column.GetParameters().Size())
            {
                EvdeFen.Sql.SqlExpression parameter = column.GetParameters().Get(index);
                string name = ((EvdeFen.Sql.SqlColumn) parameter).GetColumnName();
                pivotValues.Add(name);
                index++;
            }

            string aggregation = ((EvdeFen.Sql.SqlColumn) column.GetParameters().Get(0)).GetColumnName();
            // The count flag is set only when parameter 0 matches the count marker, ignoring case.
            // Evaluate passes the flag on to ColumnResultSet.
            isCountAggregation = StringComparisons.EqualsIgnoreCase(aggregation, "_@@@PIVOT_COUNT_AGGREGATION@@@_");
        }

        public override void BindArguments(IOperand operand, IOperand argument)
        {
            // A non-null argument whose XZ() equals any pivot value, ignoring case, returns early
            // and is not bound. Null arguments and non-matching ones go to the base binding.
            bool check = argument == null;
            if (!check)
            {
                ItemEnumerator<string> values = pivotValues.GetItemEnumerator();
                try
                {
                    while (values.MoveNext())
                    {
                        string value = values.Current;
                        check = !StringComparisons.EqualsIgnoreCase(argument.XZ(), value);
                        if (!check)
                        {
                            return;
                        }
                    }
                }
                finally
                {
                    check = values == null;
                    if (!check)
                    {
                        ((System.IDisposable) values).Dispose();
                    }
                }
            }

            base.BindArguments(operand, argument);
        }

        public override void Evaluate(IQueryContext context)
        {
            base.Evaluate(context);
            // Replaces any earlier result set. OpenResultSet returns this single instance for
            // every row.
            resultSet = new ColumnResultSet(GetColumnInfos(), (ItemCollection<string>) pivotValues, isCountAggregation);
        }

        protected override void InitializeQuery(IQueryContext context)
        {
        }

        protected override EvdeFen.Sql.MetaInfo[] LoadColumnMetas()
        {
            IExpressionBase[] children = GetRowChildren();
            // Needs at least one row child. The first child supplies the source metadata, read at
            // its maximum rank and position 0.
            bool valid = children != null && !(children.Length < 1);
            if (!valid)
            {
                throw DriverErrors.CreateFromRecord(new EvdeFen.Sql.ErrorRecord(EvdeFen.Sql.ErrorCodes.SQL_SYNTAX_ERROR, "Pivot column should be specified."));
            }

            EvdeFen.Sql.MetaInfo source = children[0].GetMetaInfo(children[0].GetMaxRank(), 0);
            EvdeFen.Sql.MetaInfo[] metas = new EvdeFen.Sql.MetaInfo[pivotValues.GetCount()];
            int index = 0;
            ItemEnumerator<string> values = pivotValues.GetItemEnumerator();

            try
            {
                while (values.MoveNext())
                {
                    string value = values.Current;
                    // Each pivot value becomes both the name and the label of a column. Catalog,
                    // schema, type, size, precision, scale and flags are copied from the source,
                    // the table fields come from XZ(), and the last three strings are null.
                    // Example: pivot values [A, B] over an integer source give two integer
                    // columns, A and B.
                    EvdeFen.Sql.MetaInfo meta = new EvdeFen.Sql.MetaInfo(GetMinRank(), source.GetCatalogName(), source.GetSchemaName(), XZ(),
                        XZ(), value, value, source.GetDataType(), source.GetBinaryDataType(), source.GetColumnSize(), source.GetPrecision(),
                        source.GetScale(), source.GetIsDbGenerated(), source.GetIsOwnedByDB(), source.GetIsHidden(), source.GetIsNullable(),
                        source.GetIsReadonly(), source.GetIsKey(), source.GetIsAutoIncrement(), (string) null, (string) null,
                        (string) null);
                    metas[index++] = meta;
                }
            }
            finally
            {
                valid = values == null;
                if (!valid)
                {
                    ((System.IDisposable) values).Dispose();
                }
            }

            return metas;
        }

        protected override EvdeFen.Sql.IResultSet OpenResultSet(IExpressionCollection row)
        {
            // Only the last element of the row is loaded, and the same resultSet instance is
            // returned for every row.
            resultSet.LoadRow(row.@is(row.Count - 1));
            return (EvdeFen.Sql.IResultSet) resultSet;
        }

        protected override IValueNode CreateRow(EvdeFen.Sql.IResultSet results, int index)
        {
            // The value at index in the result set is used directly as the row node.
            return (IValueNode) results.GetValue(index);
        }
    }
}
