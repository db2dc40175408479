/*
 * Pairs the MySQL dialect with a cloned set of the MySQL rebuild options and reports the MySQL
 * dialect name.
 */
using System;

using EvdeFen.Sql;

namespace SqlNormalization
{
	internal sealed class MySqlSqlBuilder : SqlBuilder
	{
		public MySqlSqlBuilder() : base(new EvdeFen.Sql.MySQLDialect())
		{
			SetBuildOptions(RebuildOptions.MySQL.Clone());
		}

		public override String GetDialect()
		{
			return MYSQL_DIALECT;
		}

		public override SqlBuilder Clone()
		{
			return new MySqlSqlBuilder();
		}
	}
}
