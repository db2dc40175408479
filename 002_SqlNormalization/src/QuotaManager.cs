/*
 * Enforces a per-period call limit for a connection, keeping the running count in a file.
 * LimiterFactory returns a no-op NullLimiter when the APICallLimit option is missing, its M() is
 * zero or less, or P(connection) is false; otherwise it returns a FileQueryLimiter over the
 * connection's writable directory. Tally only counts calls in memory. Enforce, under a named lock,
 * reads the file, resets it when its date lies in a different period, throws once the stored count
 * has reached the limit, and otherwise adds the pending calls to the file and clears them. The
 * file holds a yyyy-MM-dd date line, then a count line.
 */
using System;
using System.Threading;

using EvdeFen.Sql;

namespace SqlNormalization
{
	internal class LimiterFactory
	{
		public static ConnectionContext2 CreateLimiter(DataConnection connection)
		{
			ApiLimitOption option = (ApiLimitOption)connection.GetDbOptionValue(DbOptions.APICallLimit);
			if (option == null) {
				return new NullLimiter();
			}

			if (option.M() <= 0 || !option.P(connection)) {
				return new NullLimiter();
			}

			return new FileQueryLimiter(connection.GetWritableDirectory(), option.M(), option.C());
		}
	}

	internal sealed class NullLimiter : ConnectionContext2
	{
		public void Enforce()
		{
		}

		public void Tally()
		{
		}
	}

	internal sealed class FileQueryLimiter : ConnectionContext2
	{
		private LimitPeriod period;
		private string limitFile;
		private NamedLock fileLock;
		private int limit = 0;
		private CallCounter pendingCalls = new CallCounter(0);

		internal FileQueryLimiter(string directory, int limit, LimitPeriod period)
		{
			this.limit = limit;
			this.period = period;

			if (this.limit != 0) {
				// The lock name comes from the directory string's hash, so limiters built for the
				// same directory string use the same name.
				fileLock = new NamedLock(1, directory.GetHashCode().ToString());
				SetLimitFile(directory);
			}
		}

		public void Tally()
		{
			// limitFile stays null when the directory is empty or StringHelper.xj returns an empty
			// path; then Tally and Enforce do nothing.
			if (limitFile == null) {
				return;
			}

			pendingCalls.Increment();
		}

		public void Enforce()
		{
			if (limitFile == null) {
				return;
			}

			fileLock.n();

			try {
				LimitRecord record = this.ReadLimitFile();
				int count = this.GetCurrentCount(record);
				// Read again because GetCurrentCount may have rewritten the file with a zero count
				// and today's date.
				record = this.ReadLimitFile();

				// Only persisted calls are counted here, not pending ones: with limit 100, a
				// stored count of 100 throws. Any period other than day or month is reported as
				// "week", including isoWeek.
				if (limit > 0 && count >= limit) {
					string periodName = period == LimitPeriod.day ? "day" : period == LimitPeriod.month ? "month" : "week";
					string msg = "Query limit exceeded. Current: {0}, Limit: {1}/{2}";
					throw DriverErrors.CreateFromRecord(new ErrorRecord(ErrorSource.Remoting, ErrorCodes.HTTP_LIMIT_EXCEEDED, StringHelper.FormatString(msg, new string[] { count.ToString(), limit.ToString(), periodName })));
				}

				// A file with no date line, such as a missing file, is still written so it gets
				// today's date.
				if (pendingCalls.Current() <= 0 && record.Date != null) {
					return;
				}

				int total = record.Count + pendingCalls.Current();
				WriteLimitFile(total, record.Date);
				pendingCalls.Assign(0);
			} finally {
				fileLock.O();
			}
		}

		private void SetLimitFile(string directory)
		{
			if (StringHelper.IsNullOrEmpty(directory)) {
				return;
			}

			string path = StringHelper.xj(directory);

			if (!StringHelper.IsNullOrEmpty(path)) {
				limitFile = path;
			} else {
				limitFile = null;
			}
		}

		private int GetCurrentCount(LimitRecord record)
		{
			// With no stored date the count is kept and never reset.
			if (record.Date == null) {
				return record.Count;
			}

			try {
				DateTimeValue lastDate = this.ParseDate(record.Date);
				DateTimeValue today = DateTimeValue.y();
				bool reset = false;

				// An unparseable date forces a reset.
				if (lastDate == null) {
					reset = true;
				} else {
					switch (period) {
						case LimitPeriod.day:

							if (lastDate.R() != today.R() || lastDate.d() != today.d() || lastDate.c() != today.c()) {
								reset = true;
							}

							break;
						case LimitPeriod.week:
							DateTimeValue lastWeek = this.StartOfWeek(lastDate);
							DateTimeValue thisWeek = this.StartOfWeek(today);

							if (lastWeek.R() != thisWeek.R() || lastWeek.d() != thisWeek.d() || lastWeek.c() != thisWeek.c()) {
								reset = true;
							}

							break;
						case LimitPeriod.isoWeek:
							DateTimeValue lastIsoWeek = StartOfMondayWeek(lastDate);
							DateTimeValue thisIsoWeek = StartOfMondayWeek(today);

							if (lastIsoWeek.R() != thisIsoWeek.R() || lastIsoWeek.d() != thisIsoWeek.d() || lastIsoWeek.c() != thisIsoWeek.c()) {
								reset = true;
							}

							break;
						case LimitPeriod.month:

							// Month compares only R and d, while day and the week cases also
							// compare c.
							if (lastDate.R() != today.R() || lastDate.d() != today.d()) {
								reset = true;
							}

							break;
					}
				}

				if (reset) {
					// A reset persists a zero count with today's date and starts the new period at
					// zero.
					WriteLimitFile(0, FormatDate(today));
					return 0;
				}

				return record.Count;
			} catch (DriverException) {
				throw;
			}
		}

		private void WriteLimitFile(int count, string date)
		{
			string dateText = date;

			// A null or empty date is replaced by today's, so the first line is always a date.
			if (StringHelper.IsNullOrEmpty(date)) {
				dateText = FormatDate(DateTimeValue.y());
			}

			try {
				StringHelper.S(dateText + "\n" + count, limitFile, false, "UTF-8");
			} catch (CodedException ex) {
				throw DriverErrors.CreateFromRecord(new ErrorRecord(ErrorSource.CORE, StringHelper.pK("Writing limit file is failed. Message: {0}", StringHelper.GetMessage(ex))));
			}
		}

		private DateTimeValue StartOfMondayWeek(DateTimeValue date)
		{
			DateTime value = date.K();
			// Shifts back to Monday: Sunday gives offset 6, Monday 0, Wednesday 2.
			int offset = ((int)(value.DayOfWeek - 1) + 7)%7;
			return DateTimeValue.H(value.AddDays(-offset));
		}

		public DateTimeValue StartOfWeek(DateTimeValue date)
		{
			DateTime value = date.K();
			// Shifts back to Sunday: Sunday gives offset 0, Saturday 6.
			int offset = ((int)value.DayOfWeek + 7)%7;
			return DateTimeValue.H(value.AddDays(-offset));
		}

		private LimitRecord ReadLimitFile()
		{
			if (!StringHelper.W(limitFile)) {
				// When StringHelper.W rejects the path the record is empty: count 0 and no date.
				return new LimitRecord(0, null);
			}

			try {
				string text = StringHelper.ReadText(limitFile, "UTF-8");
				string[] lines = text == null ? new string[0] : StringSlicer.v(text, "\n");
				string date = null;
				int count = 0;

				if (lines != null) {
					// A blank first line leaves the date null; a blank second line leaves the
					// count at 0.
					if (lines.Length > 0 && !StringHelper.IsNullOrEmpty(lines[0].Trim())) {
						date = lines[0].Trim();
					}

					if (lines.Length > 1 && !StringHelper.IsNullOrEmpty(lines[1].Trim())) {
						count = int.Parse(lines[1].Trim());
					}
				}

				return new LimitRecord(count, date);
			} catch (CodedException ex) {
				throw DriverErrors.CreateFromRecord(new ErrorRecord(ErrorSource.CORE, StringHelper.pK("Reading limit file is failed. Message: {0}", StringHelper.GetMessage(ex))));
			}
		}

		private string FormatDate(DateTimeValue date)
		{
			return date.S("yyyy-MM-dd");
		}

		public DateTimeValue ParseDate(string text)
		{
			try {
				return DateTimeValue.Q(text, "yyyy-MM-dd");
			} catch (CodedException) {
				// Returning null lets GetCurrentCount treat a bad date as a reset instead of
				// failing.
				return null;
			}
		}

		private sealed class CallCounter
		{
			private int value;

			public CallCounter(int initial)
			{
				value = initial;
			}

			public CallCounter() : this(0)
			{
			}

			public int Current()
			{
				return value;
			}

			public int Increment()
			{
				// Returns the value before the increment.
				return Interlocked.Increment(ref value) - 1;
			}

			public void Assign(int newValue)
			{
				Interlocked.Exchange(ref value, newValue);
			}
		}
	}

	internal sealed class LimitRecord
	{
		public int Count;
		public string Date;

		internal LimitRecord(int count, string date)
		{
			Count = count;
			Date = date;
		}
	}
}
