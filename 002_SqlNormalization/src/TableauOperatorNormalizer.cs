/*
 * Normalization step that runs CriteriaRewriter over the statement, wrapped in a SqlParser, for
 * selects that have columns and a table.
 */
using System;
using EvdeFen.Sql;

namespace SqlNormalization
{
    //Normalization to Data Source operators.
    internal sealed class TableauOperatorNormalizer : NormalizationStep //@Ok
    {
        //Construct for input normalization.
        public TableauOperatorNormalizer(EvdeFen.Sql.IDataMetadata metadata, ItemCollection<System.Exception> errors) : base(EvdeFen.Sql.NormalizationOptions.TableauOperator, metadata, errors) //@Ok
        {
        }

        public override void Apply(EvdeFen.Sql.SqlStatement statement, CommonTableScope scope) //@Ok
        {
            try
            {
                // Any exception is added to the shared Errors collection instead of propagating,
                // so Apply returns normally to its caller.
                new CriteriaRewriter().Modify(new EvdeFen.Sql.SqlParser(statement));
            }
            catch (System.Exception ex)
            {
                Errors.Add(ex);
            }
        }

        protected internal override bool ShouldApply(EvdeFen.Sql.SqlStatement statement) //@Ok
        {
            return NormalizationStep.IsSelectWithColumnsAndTable(statement);
        }
    }
}
