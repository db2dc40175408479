/*
 * Pairs the Oracle dialect with a cloned set of the Oracle rebuild options and reports the Oracle
 * dialect name.
 */
using System;

using EvdeFen.Sql;

namespace SqlNormalization
{
	internal sealed class OracleSqlBuilder : SqlBuilder
	{
		public OracleSqlBuilder() : base(new EvdeFen.Sql.OracleDialect())
		{
			SetBuildOptions(RebuildOptions.Oracle.Clone());
		}

		public override String GetDialect()
		{
			return ORACLE_DIALECT;
		}

		public override SqlBuilder Clone()
		{
			return new OracleSqlBuilder();
		}
	}
}
