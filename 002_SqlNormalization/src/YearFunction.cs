using SqlNormalization;
namespace SqlNormalization
{
  internal class YearFunction : ScalarFunctionBase
  {
	public YearFunction() : base( "YEAR", (short) 11, 1, 1 )
	{
	}

	/*
	 * Evaluate returns an integer value which is the year
	 */
	public override object Evaluate (EvdeFen.Sql.FunctionEvaluationContext context ,params object[] args)
	{
		ValidateArguments(args);

		if (IsNullValue(args[0]))
		{
			return null; // NULL-safe  	
		}
			
		// An unconvertible value gives no date and is raised as an error.
		DateValue inputDateTime = converter.GetValueAsRSBDateTime(args[0],  null);	
		if (inputDateTime == null)
		{
			throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.SQL, "Invalid {0} expression.", "YEAR");
		}
		
		return inputDateTime.GetYear();
	}
  }
}
