using System;
using SqlNormalization;
namespace SqlNormalization
{
  internal class WeekFunction : ScalarFunctionBase
  {
	public WeekFunction() : base( "WEEK", (short) 11, 1, 1 )
	{
	}

	/*
	 * Evaluate returns an integer value which is the week number
	 * for the current calendar year week.
	 */
	public override object Evaluate (EvdeFen.Sql.FunctionEvaluationContext context ,params object[] args)
	{
		ValidateArguments(args);

		if (IsNullValue(args[0])) {
			return null; // NULL-safe  	
		}
			
		DateValue inputDateTime = converter.GetValueAsRSBDateTime(args[0],  null);
		if (inputDateTime == null) {
			throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.SQL, "Invalid {0} expression.", "WEEK");
		}
                // Weeks start on Sunday and week 1 is the week holding January 1, so a Saturday
                // January 1 is week 1 and Sunday January 2 is week 2.
                return System.Globalization.CultureInfo.CurrentCulture.Calendar.GetWeekOfYear(inputDateTime.ToDateTime(), System.Globalization.CalendarWeekRule.FirstDay, System.DayOfWeek.Sunday);
	}
  }
}
