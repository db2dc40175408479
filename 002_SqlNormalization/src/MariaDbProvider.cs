/*
 * Presents a MariaDB source through the CData driver by wrapping a MySqlDataAccess built with
 * MariaDB connection type info and installing it as the inner data access. Capabilities come from
 * that inner object, while options, names and the SQL dialect are supplied here.
 */
using System;
using System.Data.CData.Driver;
using EvdeFen.Sql;

namespace SqlNormalization
{
	internal class MariaDbProvider : RealDbDataAccess
	{
		private MySqlDataAccess innerAccess;

		public MariaDbProvider(IDataConnection outerConn) : base(outerConn)
		{
			bool flag = this.innerAccess == null;
			if (flag)
			{
                ConnectionTypeInfo typeInfo;
				try
				{
					typeInfo = ConnectionTypeInfo.Q("System.Data.CData.MariaDB");
				}
				catch (Exception innerException)
				{
					// A failure to load the type info is rethrown with a MariaDB-specific message,
					// with the original kept as the inner exception.
					throw new Exception("[MariaDB] Creating CDATAMariaDBDataAccess is failed.", innerException);
				}
				this.innerAccess = new MySqlDataAccess(outerConn, "MariaDB", typeInfo);
				this.SetInnerDataAccess(this.innerAccess);
			}
		}

		public override RealDbOption GetRealDbOptions()
		{
			// Each call refreshes the options from the base and sets both IsRealDb and
			// IsCDataDriver to true.
			this.realDbOptions2 = base.GetRealDbOptions();
            this.realDbOptions2.IsRealDb = true;
            this.realDbOptions2.IsCDataDriver = true;
			return this.realDbOptions2;
		}

		public override string GetDataAccessName()
		{
			return "CDATAMariaDBDataAccess";
		}

		public override string GetProviderName()
		{
			return "MariaDB";
		}

		protected internal override ConnectionTypeInfo CreateSqlDialect(string prefix, string root, KeyedMap<string, string> pms)
		{
            // Returns the MariaDB type info regardless of prefix, root or pms.
            return ConnectionTypeInfo.Q("System.Data.CData.MariaDB");
		}

		protected internal override DataAccessOptions2 CreateCapabilities()
		{
			return innerAccess.CreateCapabilities();
		}

		protected internal override string BuildConnectionString(KeyedMap<string, string> properties)
		{
			// Always throws, so no connection string can be built through this provider.
			throw new CodedException("MariaDB", "The CDatMariaDB could not invoked this method.");
		}

		public static bool IsMariaDbName(string VALUE)
		{
			return !StringHelper.IsNullOrEmpty(VALUE) && (StringHelper.Qg(VALUE, "mariadb") || StringHelper.Qg(VALUE, "System.Data.CData.MariaDB"));
		}
	}
}
