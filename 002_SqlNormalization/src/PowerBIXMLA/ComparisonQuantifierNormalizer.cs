using System;

using EvdeFen.Sql;

namespace SqlNormalization.PowerBIXMLA
{
    /// <summary>
    /// Runs the comparison-quantifier rewrite through lSH on a freshly parsed statement.
    /// </summary>
    internal sealed class ComparisonQuantifierNormalizer : lcr
    {
        public ComparisonQuantifierNormalizer(IDataMetadata metadata, lDT<Exception> errors) : base(NormalizationOptions.ComparisonQuantifier, metadata, errors)
        {
        }

        public override void MW(SqlStatement statement)
        {
            try
            {
                lSH modifier = new lSH();
                SqlParser parser = new SqlParser(statement);
                modifier.Modify(parser);
            }
            catch (Exception ex)
            {
                m.Add(ex);
            }
        }

        protected internal override bool MG(SqlStatement statement)
        {
            return lcr.X(statement);
        }
    }
}
