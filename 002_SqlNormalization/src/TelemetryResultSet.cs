/*
 * Wraps another result set and reports one usage event per successful Next, unless no telemetry
 * service was given or the connection's DisableTelemetry property is set. Binary reads are passed
 * to the inner set.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
	internal class TelemetryResultSet : ResultSetBase, IByteReader
	{
		protected internal ConnectionBase Context;
		protected internal ConnectionState2 Telemetry;
		protected internal bool TelemetryDisabled;

		public TelemetryResultSet(ConnectionBase connection, IResultSet resultSet, ConnectionState2 telemetryService) : base(resultSet)
		{
			Context = connection;
			Telemetry = telemetryService;
			TelemetryDisabled = connection.GetBoolProperty("DisableTelemetry", false);
		}

		public override bool Next()
		{
			bool retVal;
			if (base.Next())
			{
				if (Telemetry != null && !TelemetryDisabled)
				{
					// Nothing is reported after Close, since Telemetry is cleared there.
					Telemetry.ReportUsage((IDataConnection)Context, 3, 1);
				}
				retVal = true;
			}
			else
			{
				retVal = false;
			}
			return retVal;
		}

		public override void Close()
		{
			base.Close();
			Context = null;
			Telemetry = null;
		}

		public bool HasNativeValue(int i, int dataType)
		{
			bool retval;
			if (_innerRS is IByteReader)
			{
				retval = ((IByteReader)_innerRS).HasNativeValue(i, dataType);
			}
			else
			{
				retval = false;
			}
			return retval;
		}

		/// <summary>
		/// Expects the inner set to implement IByteReader; the cast fails otherwise.
		/// </summary>
		public bool ReadBinaryChunk(int i, out byte[] buffer, out int offset, out int count, out System.Text.Encoding encoding)
		{
			return ((IByteReader)_innerRS).ReadBinaryChunk(i, out buffer, out offset, out count, out encoding);
		}
	}
}
