/*
 * Pairs the result columns and parameter descriptions of a prepared statement. The virtual getters
 * hand back the stored arrays themselves, so changes made by callers show through.
 */
using System;

using Guid = System.Guid;
using System.Data.SqlTypes;


namespace EvdeFen.Sql
{
	public class PreparedResult
	{
		private readonly MetaInfo[] Columns;
		private readonly PreparedParameterInfo[] Parameters;

		public PreparedResult( MetaInfo[] columns, PreparedParameterInfo[] parameters )
		{
			Columns = columns;
			Parameters = parameters;
		}

		public virtual MetaInfo[] GetColumns()
		{
			return Columns;
		}

		public virtual PreparedParameterInfo[] GetParameters()
		{
			return Parameters;
		}
	}
}
