using System;
using EvdeFen.Sql;

namespace SqlNormalization {
    /*
         * Restricts usage of a select expression identifier within GroupBy and OrderBy clause to only first level of 
         * GroupBy and OrderBy items and replaces it with an equivalent expression.
         *
         * Example:
         *   SELECT colN AS x, ... FROM Table ORDER BY x ==> SELECT colN AS x, ... FROM Table ORDER BY colN;
         */	
    internal sealed class StrExprOrderByNormalizer : NormalizationStep //@Ok
    {
        //* Constructs input normalization handler.

        public StrExprOrderByNormalizer(EvdeFen.Sql.IDataMetadata metadata, ItemCollection<System.Exception> errors) : base(EvdeFen.Sql.NormalizationOptions.StrExprOrderBy, metadata, errors) //@Ok
        {
        }

        //* Runs StrExprOrderBy Query Normalization.
        public override void Apply(EvdeFen.Sql.SqlStatement statement, CommonTableScope scope) //@Ok
        {
            try {
                // Failures are collected in Errors instead of thrown, so later steps still run.
                new OrderByRewriter().Modify(new EvdeFen.Sql.SqlParser(statement));
            }
            catch (System.Exception ex) {
                Errors.Add(ex);
            }
        }

        //* See NormalizationStep.ShouldApply.
        protected internal override bool ShouldApply(EvdeFen.Sql.SqlStatement statement) //@Ok
        {
            return NormalizationStep.IsSelectWithColumnsAndTable(statement);
        }
    }
}
