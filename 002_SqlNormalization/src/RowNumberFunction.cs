/*
 * Registers the _ROW_NUMBER_ scalar function. Its Evaluate ignores its arguments and always
 * returns -1, and it reports that it is never pre-evaluatable.
 */
using System;
using SqlNormalization;

namespace SqlNormalization
{
  internal class RowNumberFunction : ScalarFunctionBase
  {
	public RowNumberFunction() : base("_ROW_NUMBER_", (short) 11, 0, 1)
	{
	}
	public override object Evaluate (EvdeFen.Sql.FunctionEvaluationContext context ,params object[] args)
	{
		Int32 row = -1;

		return row;
	}
	
	public override bool IsPreEvaluatable()
	{
		return false;
	}	
  }
}
