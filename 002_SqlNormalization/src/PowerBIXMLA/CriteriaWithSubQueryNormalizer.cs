using System;

using EvdeFen.Sql;

namespace SqlNormalization.PowerBIXMLA
{
    /// <summary>
    /// Runs the subquery-criteria rewrite through lHF.
    /// </summary>
    internal sealed class CriteriaWithSubQueryNormalizer : lcr
    {
        public CriteriaWithSubQueryNormalizer(IDataMetadata metadata, lDT<Exception> errors) : base(NormalizationOptions.CriteriaWithSubQuery, metadata, errors)
        {
        }

        public override void MW(SqlStatement statement)
        {
            lHF normalizer = new lHF(NormalizationOptions.CriteriaWithSubQuery, null, m);
            normalizer.H((SqlQueryStatement) statement, u);
        }

        protected internal override bool MG(SqlStatement statement)
        {
            return lcr.X(statement);
        }
    }
}
