/*
 * Implements ISNULL: at evaluation it returns the first argument unless that is null or renders as
 * an empty string, in which case it returns the second. The chosen value is then converted to the
 * context's result type when one is given. Prepare works out the declared result type ahead of
 * time from the argument bindings, and a constructor flag decides whether the function reports
 * itself as server side.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
	internal sealed class IsNullFunction : ScalarFunctionBase
	{
		private bool isServerSide;

		public IsNullFunction()
			: this(false)
		{
		}

		/// <summary>
		/// bFlag becomes the IsServerSideFunction answer; the parameterless constructor passes
		/// false.
		/// </summary>
		public IsNullFunction(bool bFlag)
			: base("ISNULL", -99, 2, 2)
		{
			isServerSide = bFlag;
		}

		public override object Evaluate(FunctionEvaluationContext functionEvaluationContext, object[] objArray)
		{
			ValidateArguments(objArray);
			object obj = null;
			// An empty string counts as missing, so ISNULL('', 'x') evaluates to 'x'.
			if (objArray[0] != null && converter.GetValueAsString(objArray[0], null).Length > 0)
			{
				obj = objArray[0];
			}
			else
			{
				obj = objArray[1];
			}
			ResultDataType functionResultDataType = functionEvaluationContext.GetFunctionResultDataType();
			if (functionResultDataType != null)
			{
				return converter.GetValueAsObject(obj, functionResultDataType.DataType, functionResultDataType.Precision, null);
			}
			return obj;
		}

		public override IFunctionArg Prepare(IFunctionArg[] functionArgArray)
		{
			// Type kept when no argument offers a binding.
			int dataType = 16;
			if (functionArgArray.Length > 0)
			{
				if (functionArgArray[0].GetDynamicBinding() != null)
				{
					dataType = functionArgArray[0].GetDynamicBinding().GetDataType();
				}
				else if (functionArgArray[0].GetStaticBinding() != null)
				{
					// A literal NULL first argument carries no useful type, so when a second
					// argument exists its binding supplies the type; if it has neither binding,
					// the fallback stays.
					if (functionArgArray[0].GetStaticBinding().GetValueType() != SqlValueType.NULL || functionArgArray.Length <= 1)
					{
						dataType = functionArgArray[0].GetStaticBinding().GetDataType();
					}
					else
					{
						if (functionArgArray[1].GetDynamicBinding() != null)
						{
							dataType = functionArgArray[1].GetDynamicBinding().GetDataType();
						}
						else if (functionArgArray[1].GetStaticBinding() != null)
						{
							dataType = functionArgArray[1].GetStaticBinding().GetDataType();
						}
					}
				}
			}
			return new FunctionArgument(new MetaInfo(-1, "", "", "", "", GetName(), GetName(), dataType, 0, 0, 0, 0, false, false, false, true, true, false, false, null, null, null), null);
		}

		public override bool IsServerSideFunction()
		{
			return isServerSide;
		}

		public override bool IsSetFunction()
		{
			return true;
		}
	}
}
