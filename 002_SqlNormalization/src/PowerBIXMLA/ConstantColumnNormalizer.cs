using System;

using EvdeFen.Sql;

namespace SqlNormalization.PowerBIXMLA
{
    /// <summary>
    /// Runs the constant-column rewrite through lJQ.
    /// </summary>
    internal sealed class ConstantColumnNormalizer : lcr
    {
        public ConstantColumnNormalizer(IDataMetadata metadata, lDT<Exception> errors) : base(NormalizationOptions.ConstantColumn, metadata, errors)
        {
        }

        public override void MW(SqlStatement statement)
        {
            lJQ normalizer = new lJQ(null, m);
            normalizer.H((SqlQueryStatement) statement, u);
        }

        protected internal override bool MG(SqlStatement statement)
        {
            return lcr.X(statement);
        }
    }
}
