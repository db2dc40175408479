/*
 * Implements XML_ESCAPE. Null input gives null, a string is escaped through
 * StringHelper.XmlEscape, and any other argument type raises a function error.
 */
using SqlNormalization;

namespace SqlNormalization
{
  internal class XmlEscapeFunction : ScalarFunctionBase
  {
	public XmlEscapeFunction () : base( "XML_ESCAPE", (short) 16, 1, 1 )
	{
	}

	/*
	 * Evaluate returns a xml escaped value 
	 * for the instring.
	 */
	public override object Evaluate (EvdeFen.Sql.FunctionEvaluationContext context ,params object[] args)
	{
		ValidateArguments(args);
		if (IsNullValue(args[0]))
		{
					return null; // NULL-safe  	
		}
		
		if (args[0] is string)
		{
		   return StringHelper.XmlEscape((string)args[0]);
		}
		else
		{
		   // Non-string values are rejected rather than first converted to text.
		   throw ErrorFactory.Create( "Function", ErrorFactory.Format("The parameter is not a valid value.", new object[0]), new object[0]);
		}
	}
  }
}
