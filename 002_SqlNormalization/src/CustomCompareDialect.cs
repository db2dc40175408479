/*
 * Looks up the configured custom compare operators and returns the one equal to the tokenizer's
 * second lookahead token, or null when none matches or none is configured.
 */
using System;

using EvdeFen.Sql;

using SqlNormalization;

namespace SqlNormalization
{
	internal class CustomCompareDialect : Dialect
	{
		public override string GetCustomCompareOp(SqlTokenizer a)
		{
			string[] configAsStringArray = DataProvider.OptionBuilder.GetConfigAsStringArray(DbOptions.SQLDialectCustomCompareOp);
			if (configAsStringArray != null)
			{
				SqlToken sqlToken = a.LookaheadToken2();
				string[] array = configAsStringArray;
				for (int i = 0; i < array.Length; i++)
				{
					string text = array[i];
					if (sqlToken.Equals(text))
					{
						return text;
					}
				}
			}
			return null;
		}
	}
}
