/*
 * Wraps another data access and forwards each query unchanged. Before forwarding, it sets
 * "ExecutedFromTopOfChain" to true in the statement's state store when both the statement and its
 * store are present.
 */
namespace SqlNormalization
{
	internal class TopOfChainDataAccess : EvdeFen.Sql.ProxyIDataAccess
	{
		public TopOfChainDataAccess(EvdeFen.Sql.IDataConnection connection, EvdeFen.Sql.IDataAccess inner)
			: base(connection, inner)
		{
		}

		public override EvdeFen.Sql.IResultSet ExecuteQuery(EvdeFen.Sql.IDataStatement dataStatement, EvdeFen.Sql.QueryParameterCollection queryParameterCollection, int timeout)
		{
			if (dataStatement != null && dataStatement.GetStateStore() != null)
			{
				dataStatement.GetStateStore().Put("ExecutedFromTopOfChain", true);
			}
			return base.ExecuteQuery(dataStatement, queryParameterCollection, timeout);
		}
	}
}
