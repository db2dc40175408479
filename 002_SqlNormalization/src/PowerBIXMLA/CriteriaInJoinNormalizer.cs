using System;

using EvdeFen.Sql;

namespace SqlNormalization.PowerBIXMLA
{
    /// <summary>
    /// Runs the rewrite of criteria placed in JOIN conditions through lkm.
    /// </summary>
    internal sealed class CriteriaInJoinNormalizer : lcr
    {
        public CriteriaInJoinNormalizer(IDataMetadata metadata, lDT<Exception> errors) : base(NormalizationOptions.CriteriaInJoin, metadata, errors)
        {
        }

        public override void MW(SqlStatement statement)
        {
            lkm normalizer = new lkm(null, m);
            normalizer.H((SqlQueryStatement) statement, u);
        }

        protected internal override bool MG(SqlStatement statement)
        {
            return lcr.X(statement);
        }
    }
}
