/*
 * Passes no dialect object to the base builder, uses cloned SQLite rebuild options, and reports
 * the default dialect name.
 */
using System;

using EvdeFen.Sql;

namespace SqlNormalization
{
	internal sealed class SQLiteSqlBuilder : SqlBuilder
	{
		public SQLiteSqlBuilder() : base(null)
		{
			SetBuildOptions(RebuildOptions.SQLite.Clone());
		}

		public override String GetDialect()
		{
			return DEFAULT_DIALECT;
		}

		public override SqlBuilder Clone()
		{
			return new SQLiteSqlBuilder();
		}
	}
}
