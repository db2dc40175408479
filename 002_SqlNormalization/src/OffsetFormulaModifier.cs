/*
 * Drops OFFSET terms that come out to zero and leaves every other clause to the base modifier.
 * Constant expressions are evaluated directly, while formula columns are translated and, when they
 * resolve to a local EXPR function, evaluated through a shared statement context.
 */
using System;

using EvdeFen.Sql;

namespace SqlNormalization
{
	sealed class OffsetFormulaModifier : SqlModifier
	{
		ILogSettings _dir = ExpressionBuilder.Default;
		FormulaEvaluationContext _context;
		IDataConnection _conn;

		public OffsetFormulaModifier(IDataConnection conn)
		{
			_conn = conn;
		}

		protected override SqlExpression Visit(SqlExpression expression)
		{
			SqlExpression ret = null;

			if (this.IsOffsetClause() && expression.IsEvaluatable()) {
				SqlValue val = expression.Evaluate();

					// Only a NUMBER equal to 0 yields null; a non-numeric or non-zero value keeps
					// the expression.
					if (this.IsZero(val)) 
					{
						ret = null;
					}
					else 
					{
						ret = expression;
					}
			} else {
				ret = base.Visit(expression);
			}

			return ret;
		}

		protected override SqlColumn Visit(SqlColumn column)
		{
			SqlColumn ret = null;

			if (this.IsOffsetClause() && (column is SqlFormulaColumn))
			{
				ColumnMapping fc = _dir.Translate(column);
				IFunction function = null;

				// A failure to resolve the function is swallowed, leaving function null, which
				// keeps the column.
				try
				{
						function = fc.XY(this.GetContext());
				}
				catch(Exception)
				{
				}

					if (function != null && !function.IsServerSideFunction() && StringHelper.IsKeyMatch(function.GetName(), "EXPR"))
				{
						object val = fc.wD(this.GetContext(), null);

						// Only a boxed int 0 drops the column by returning null; a long 0, another
						// type or null keeps it.
						if (!(val is int) || (int)val != 0)
						{
						ret = column;
						}
				}
				else
				{
						ret = column;
				}
			}
			else
			{
					ret = column;
			}

			return ret;
		}

		private bool IsOffsetClause()
		{
			return _clause == CLAUSE_TYPE.OFFSET;
		}

		private bool IsZero(SqlValue val)
		{
			return this.IsNumber(val) && (val.GetValueAsLong(0) == 0);
		}

		private bool IsNumber(SqlValue val)
		{
			return val.GetValueType() == SqlValueType.NUMBER;
		}

		/// <summary>
		/// Creates the context once and reuses it on later calls; _conn must be a ConnectionBase
		/// for the cast to succeed.
		/// </summary>
		private FormulaEvaluationContext GetContext()
		{
			if (_context == null) 
			{
			_context = new StatementFormulaContext((ConnectionBase)_conn, _statement, null);
			}

			return _context;
		}
	}
}
