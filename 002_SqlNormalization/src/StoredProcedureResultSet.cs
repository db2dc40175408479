/*
 * Adds multiple-result and stored-procedure output access to the telemetry wrapper, passing each
 * call to the inner result set when it implements the matching interface and otherwise returning
 * false, null or an empty array. Usage is reported to Telemetry, unless it is null or disabled,
 * when a move to the next result lands on a stored-procedure result, and before each read of an
 * output value or return value.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
	internal class StoredProcedureResultSet : TelemetryResultSet, IMultipleResultSet, ISPResultSet
	{
		public StoredProcedureResultSet(ConnectionBase connection, IResultSet resultSet, ConnectionState2 telemetryService) : base(connection, resultSet, telemetryService)
		{
		}

		public bool NextResult()
		{
			bool retval;
			if (_innerRS is IMultipleResultSet)
			{
				if (((IMultipleResultSet)_innerRS).NextResult())
				{
					// Usage is reported only when the move succeeded and the new result is a
					// stored-procedure result, but the method returns true either way.
					if (((IMultipleResultSet)_innerRS).IsSPResult())
					{
						if (Telemetry != null && !TelemetryDisabled)
						{
							Telemetry.ReportUsage((IDataConnection)Context, 3, 1);
						}
					}
					retval = true;
				}
				else
				{
					retval = false;
				}
			}
			else
			{
				retval = false;
			}
			return retval;
		}

		public bool IsSPResult()
		{
			bool retval;
			if (_innerRS is IMultipleResultSet)
			{
				retval = ((IMultipleResultSet)_innerRS).IsSPResult();
			}
			else
			{
				retval = false;
			}
			return retval;
		}

		public SpParameterInfo[] GetOutputParameters()
		{
			SpParameterInfo[] spParameterInfos;
			if (_innerRS is ISPResultSet)
			{
				spParameterInfos = ((ISPResultSet)_innerRS).GetOutputParameters();
			}
			else
			{
				// Inner sets without stored-procedure support report no output parameters rather
				// than null.
				spParameterInfos = new SpParameterInfo[0];
			}
			return spParameterInfos;
		}

		public object GetOutputValue(string parameterName, int parameterDataType)
		{
			object retval;
			if (_innerRS is ISPResultSet)
			{
				if (Telemetry != null && !TelemetryDisabled)
				{
					Telemetry.ReportUsage((IDataConnection)Context, 3, 1);
				}
				retval = ((ISPResultSet)_innerRS).GetOutputValue(parameterName, parameterDataType);
			}
			else
			{
				retval = null;
			}
			return retval;
		}

		public object GetReturnValue(int parameterDataType)
		{
			object retval;
			if (_innerRS is ISPResultSet)
			{
				if (Telemetry != null && !TelemetryDisabled)
				{
					Telemetry.ReportUsage((IDataConnection)Context, 3, 1);
				}
				retval = ((ISPResultSet)_innerRS).GetReturnValue(parameterDataType);
			}
			else
			{
				retval = null;
			}
			return retval;
		}
	}
}
