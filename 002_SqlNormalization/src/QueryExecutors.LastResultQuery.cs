/*
 * Answers SCOPE_IDENTITY queries. NormalizeStatement checks whether the registered function runs
 * on the server. If it does, OpenResultSet hands the statement to a SelectCommand that runs it
 * against the source. If not, the statement is evaluated locally as a formula over an empty,
 * column-less result set, with source-side function resolution disabled.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
	internal sealed class IdentityFunctionCommand : StatementBase
	{
		private bool hasCustomFunction = false;

		public override void NormalizeStatement()
		{
			IFunction function = Connection.GetFunctionRegistry().GetFunction(new SqlFormulaColumn("SCOPE_IDENTITY", new SqlCollection<SqlExpression>()));
			// OpenResultSet reads this flag, so NormalizeStatement must run first.
			hasCustomFunction = function.IsServerSideFunction();
		}

		public override IResultSet OpenResultSet()
		{
			if (hasCustomFunction)
			{
				SelectCommand processor = new SelectCommand();
				processor.SetConnection(Connection);
				processor.SetParser(Parser);
				processor.SetAttempt(1);
				processor.ResolveTable();
				return processor.OpenResultSet();
			}
			else
			{
				IResultSet empty = new ResultSetBuilder(Connection, null).WithColumn(new ColumnInfo[0], new DataTypeList()).GetResultSet();
				StatementFormulaContext context = new StatementFormulaContext(Connection, null, new ColumnInfo[0]);
				context.SetOption(DbOptions.SourceResolvesFunctions, "Disable");
				FormulaResultSet ie = new FormulaResultSet(Connection, Parser.GetStatement(), empty);
				ie.SetColumnInfoResolver(new ColumnResolver3(empty.GetMetadata()));
				ie.SetRowState(context);
				ie.SetUseAliases(false);
				ie.Initialize();
				return ie;
			}
		}
	}
}
