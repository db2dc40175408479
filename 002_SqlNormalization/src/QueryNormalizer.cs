/*
 * Runs statement normalization and merges its collected errors into one coded exception. It also
 * supplies static helpers that alias formula select columns and resolve references against a
 * select list. Normalize wraps the connection in a metadata cache and lets StatementNormalizer
 * work on the statement. It then clears the cache and keeps any errors for GetError. ResolveColumn
 * and ResolveCondition call each other through formula parameters and criteria sides, rebuilding
 * nodes so references point at matching select-list columns.
 */
using EvdeFen.Sql;
using System;
namespace SqlNormalization
{
	using ErrorRecordBuilder = EvdeFen.Sql.ErrorRecord.Builder;
	internal sealed class QueryNormalizer
	{
		/// <summary>
		/// Set by Normalize only when that call collected errors; a later call without errors
		/// leaves an earlier value in place.
		/// </summary>
		private CodedException error;
		public static bool Enabled;
		/// <summary>
		/// Errors are collected rather than thrown, so a statement is returned even after partial
		/// failure, and it is the same object that was passed in. Without a connection no metadata
		/// cache is made and null is passed on.
		/// </summary>
		public SqlStatement Normalize(NormalizationOption option, SqlStatement statement, IDataConnection connection)
		{
			CachedDataMetadata metadata = null;
			if (connection != null)
			{
				metadata = new CachedDataMetadata(connection);
			}
			ItemCollection<Exception> errors = new ItemCollection<Exception>();
			StatementNormalizer normalizer = new StatementNormalizer(option, connection, metadata, errors);
			normalizer.Normalize(statement);
			if (metadata != null)
			{
				metadata.ClearCaches();
			}
			SqlStatement result = statement;
			if (errors.GetCount() > 0)
			{
				error = BuildError(errors);
			}
			return result;
		}
		public Exception GetError()
		{
			return error;
		}
		/// <summary>
		/// Gives an alias to each unaliased formula whose name occurs once among the formula
		/// columns, replacing it in the list. In COUNT(a), SUM(b), SUM(c) only COUNT(a) gets an
		/// alias, COUNT, because SUM occurs twice. A formula whose schema matches UDF keeps its
		/// current alias value instead of its name.
		/// </summary>
		public static void AliasFormulaColumns(SqlCollection<SqlColumn> columns)
		{
			ItemCollection<SqlFormulaColumn> formulas = new ItemCollection<SqlFormulaColumn>();
			for (int i = 0; i < columns.Size(); i++)
			{
				SqlColumn column = columns.Get(i);
				if (column is SqlFormulaColumn)
				{
					formulas.Add((SqlFormulaColumn)column);
				}
			}
			// Counting uses the originals gathered above, so replacements made in this loop do not
			// change later counts.
			for (int index = 0; index < columns.Size(); index++)
			{
				SqlColumn column = columns.Get(index);
				if (column is SqlFormulaColumn)
				{
					SqlFormulaColumn formula = (SqlFormulaColumn)column;
					int count;
					int j;
					if (!formula.HasAlias())
					{
						for (count = (j = 0); j < formulas.GetCount(); ++j)
						{
							if (StringHelper.IsKeyMatch(formulas.ItemAt(j).GetColumnName(), formula.GetColumnName()))
							{
								++count;
							}
						}
						if (1 == count)
						{
							bool isUdf = formula.GetSchema() != null && StringHelper.IsKeyMatch("UDF", formula.GetSchema());
							string alias = isUdf ? formula.GetAlias() : formula.GetColumnName();
							SqlFormulaColumn replacement = null;
							if (formula is SqlAnalyticFormulaColumn)
							{
								// The analytic copy is built with the alias flag set to true; the
								// plain copy uses the constructor without that flag.
								replacement = new SqlAnalyticFormulaColumn(formula.GetColumnName(), alias, formula.GetParameters(), true, formula.GetOverClause(), ((SqlAnalyticFormulaColumn)formula).GetNullPolicy());
							}
							else
							{
								replacement = new SqlFormulaColumn(formula.GetColumnName(), alias, formula.GetParameters(), formula.GetOverClause());
							}
							columns.Set(index, replacement);
						}
					}
				}
			}
		}
		/// <summary>
		/// Formulas are rebuilt only if a parameter resolved to a different object, operation
		/// columns are always rebuilt with their column sides resolved, and wildcards are kept.
		/// General columns are matched against the list, and any other column kind is returned
		/// unchanged.
		/// </summary>
		public static SqlColumn ResolveColumn(SqlColumn column, SqlCollection<SqlColumn> columns)
		{
			SqlColumn result = column;
			if (column is SqlFormulaColumn)
			{
				SqlFormulaColumn formula = (SqlFormulaColumn)column;
				SqlCollection<SqlExpression> parameters = new SqlCollection<SqlExpression>();
				bool changed = false;
				foreach (SqlExpression parameter in formula.GetParameters())
				{
					if (parameter is SqlColumn)
					{
						SqlColumn resolved = ResolveColumn((SqlColumn)parameter, columns);
						parameters.Add(resolved);
						if (resolved != parameter)
						{
							changed = true;
						}
					}
					else if (parameter is SqlConditionNode)
					{
						SqlConditionNode resolvedCondition = ResolveCondition((SqlConditionNode)parameter, columns);
						parameters.Add(resolvedCondition);
						if (resolvedCondition != parameter)
						{
							changed = true;
						}
					}
					else
					{
						parameters.Add(parameter);
					}
				}
				if (changed)
				{
					if (formula is SqlAnalyticFormulaColumn)
					{
						result = new SqlAnalyticFormulaColumn(formula.GetColumnName(), formula.GetAlias(), parameters, true, formula.GetOverClause(), ((SqlAnalyticFormulaColumn)formula).GetNullPolicy());
					}
					else
					{
						result = new SqlFormulaColumn(formula.GetColumnName(), formula.GetAlias(), parameters, formula.GetOverClause());
					}
				}
			}
			else if (column is SqlOperationColumn)
			{
				SqlOperationColumn operation = (SqlOperationColumn)column;
				SqlOperationExpression expression = (SqlOperationExpression)operation.GetExpr();
				SqlExpression left = expression.GetLeft();
				SqlExpression right = expression.GetRight();
				if (left is SqlColumn)
				{
					left = ResolveColumn((SqlColumn)left, columns);
				}
				if (right is SqlColumn)
				{
					right = ResolveColumn((SqlColumn)right, columns);
				}
				result = new SqlOperationColumn(operation.GetAlias(), new SqlOperationExpression(expression.GetOperator(), left, right), operation.HasAlias());
			}
			else if (column is SqlWildcardColumn)
			{
			}
			else if (column is SqlGeneralColumn)
			{
				SqlGeneralColumn general = (SqlGeneralColumn)column;
				// An aliased general column is rebuilt from its table and column name alone,
				// dropping the alias, and is not matched against the list.
				if (general.HasAlias())
				{
					result = new SqlGeneralColumn(general.GetTable(), general.GetColumnName());
				}
				else
				{
					ColumnEquivalenceComparer comparer = new ColumnEquivalenceComparer();
					SqlColumn match = null;
					// The first candidate ColumnEquivalenceComparer accepts wins.
					foreach (SqlColumn candidate in columns)
					{
						if (comparer.AreEquivalentColumns(general, candidate))
						{
							match = candidate;
							break;
						}
					}
					if (match is SqlGeneralColumn)
					{
						// The reference's own table qualifier takes precedence: t.x matched to
						// list column u.x gives t.x, while an unqualified x gives u.x.
						if (general.GetTable() != null)
						{
							result = new SqlGeneralColumn(general.GetTable(), match.GetColumnName());
						}
						else
						{
							result = new SqlGeneralColumn(match.GetTable(), match.GetColumnName());
						}
					}
					else if (match is SqlFormulaColumn && match.HasAlias())
					{
						if (match is SqlAnalyticFormulaColumn)
						{
							result = new SqlAnalyticFormulaColumn(match.GetColumnName(), match.GetAlias(), ((SqlAnalyticFormulaColumn)match).GetParameters(), false, ((SqlAnalyticFormulaColumn)match).GetOverClause(), ((SqlAnalyticFormulaColumn)match).GetNullPolicy());
						}
						else
						{
							result = new SqlFormulaColumn(match.GetColumnName(), match.GetAlias(), ((SqlFormulaColumn)match).GetParameters(), false, ((SqlFormulaColumn)match).GetOverClause());
						}
					}
					else if (match != null)
					{
						result = match;
					}
				}
			}
			return result;
		}
		/// <summary>
		/// Logical conditions and criteria are always rebuilt. A logical condition has only its
		/// condition-node sides resolved, and a criteria only its column sides. EXISTS and
		/// IN-select conditions are returned untouched, and a NOT is rebuilt only around a
		/// condition-node inner.
		/// </summary>
		private static SqlConditionNode ResolveCondition(SqlConditionNode condition, SqlCollection<SqlColumn> columns)
		{
			SqlConditionNode result = condition;
			if (condition is SqlCondition)
			{
				SqlCondition logical = (SqlCondition)condition;
				SqlExpression left = logical.GetLeft();
				SqlExpression right = logical.GetRight();
				if (left is SqlConditionNode)
				{
					left = ResolveCondition((SqlConditionNode)left, columns);
				}
				if (right is SqlConditionNode)
				{
					right = ResolveCondition((SqlConditionNode)right, columns);
				}
				result = new SqlCondition(left, logical.GetLogicOp(), right);
			}
			else if (condition is SqlConditionExists)
			{
			}
			else if (condition is SqlConditionNot)
			{
				SqlConditionNot negation = (SqlConditionNot)condition;
				SqlExpression inner = negation.GetCondition();
				if (inner is SqlConditionNode)
				{
					SqlConditionNode resolved = ResolveCondition((SqlConditionNode)inner, columns);
					result = new SqlConditionNot(resolved);
				}
			}
			else if (condition is SqlConditionInSelect)
			{
			}
			else if (condition is SqlCriteria)
			{
				SqlCriteria criteria = (SqlCriteria)condition;
				SqlExpression left = criteria.GetLeft();
				SqlExpression right = criteria.GetRight();
				bool isColumn = left is SqlColumn;
				if (isColumn)
				{
					left = ResolveColumn((SqlColumn)left, columns);
				}
				isColumn = right is SqlColumn;
				if (isColumn)
				{
					right = ResolveColumn((SqlColumn)right, columns);
				}
				result = new SqlCriteria(left, criteria.GetOperator(), criteria.GetCustomOp(), right);
			}
			return result;
		}
		/// <summary>
		/// Joins all messages with the separator. The result is marked fatal when any error, or its
		/// direct inner exception, is a known error. Both outcomes use code 0 and the SQL source
		/// and differ only in the exception.code property text.
		/// </summary>
		private static CodedException BuildError(ItemCollection<Exception> errors)
		{
			SqlTextBuilder message = new SqlTextBuilder();
			bool fatal = false;
			ItemEnumerator<Exception> enumerator = errors.GetItemEnumerator();
			try
			{
				while (enumerator.MoveNext())
				{
					Exception exception = enumerator.Current;
					if (message.GetLength() > 0)
					{
						message.Append(StringHelper.Separator);
					}
					message.Append(StringHelper.GetMessage(exception));
					if (IsKnownError(exception))
					{
						fatal = true;
					}
					else if (IsKnownError(exception.InnerException))
					{
						fatal = true;
					}
				}
			}
			finally
			{
				if (enumerator != null)
				{
					enumerator.Dispose();
				}
			}
			if (fatal)
			{
				return DriverErrors.CreateFromRecord(new ErrorRecordBuilder().WithCode(0).WithSource(EvdeFen.Sql.ErrorSource.SQL).WithMessage(message.ToString()).WithProperty("exception.code", "Fatal error on normalization").Build());
			}
			return DriverErrors.CreateFromRecord(new ErrorRecordBuilder().WithCode(0).WithSource(EvdeFen.Sql.ErrorSource.SQL).WithMessage(message.ToString()).WithProperty("exception.code", "Common error on normalization").Build());
		}
		/// <summary>
		/// Only a CodedException whose first error code matches one of the three keys counts; a
		/// null argument, such as an absent inner exception, fails the type test and returns false.
		/// </summary>
		public static bool IsKnownError(Exception exception)
		{
			if (exception is CodedException && StringHelper.IsKeyMatch("Column Ambiguous Exception", DriverErrors.GetFirstErrorCode((CodedException)exception)))
			{
				return true;
			}
			else if (exception is CodedException && StringHelper.IsKeyMatch("Table Ambiguous Exception", DriverErrors.GetFirstErrorCode((CodedException)exception)))
			{
				return true;
			}
			else if (exception is CodedException && StringHelper.IsKeyMatch("Normalization No Support Exception", DriverErrors.GetFirstErrorCode((CodedException)exception)))
			{
				return true;
			}
			else
			{
				return false;
			}
		}
	}
}
