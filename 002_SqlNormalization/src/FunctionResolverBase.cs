/*
 * Abstract base for function resolvers that leaves lookup, resolution and registration to
 * subclasses and only stores the connection given to SetConnection, returning it from
 * GetConnection.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
	internal abstract class FunctionResolverBase : IFunctionResolver, ISupportConnection
	{
		protected internal IDataConnection connection;

		public abstract IFunction ResolveFunction(SqlFormulaColumn arg1, bool arg2);

		public abstract IFunction Lookup(string arg1, int arg2, string arg3);

		public abstract void Register(IFunction arg1);

		public abstract bool IsServerSideFunction(SqlTable arg1, SqlFormulaColumn arg2, bool arg3);

		public void SetConnection(IDataConnection connection)
		{
			this.connection = connection;
		}

		public IDataConnection GetConnection()
		{
			return connection;
		}
	}
}
