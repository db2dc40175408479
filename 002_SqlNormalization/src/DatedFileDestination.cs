/*
 * Writes log lines to a file. When the calendar period changes, it moves the current file aside
 * under a name carrying the finished period and starts a new one. Open, Write and Close all hold
 * the monitor on LogDestination.q, which RollingFileDestination also takes. Because Monitor is
 * reentrant, Write can call Close and Open while holding it. RollingPeriod tracks the period
 * string, and Write checks it before every line.
 */
using System;
using System.IO;
using System.Text;
using System.Threading;

namespace SqlNormalization
{
	sealed class DatedFileDestination : LogDestination
	{
		private long pendingBytes;

		private RollingPeriod period = null;

		private TextWriter writer = null;

		public DatedFileDestination(string name, string target, string periodName, DataTypeList types) : base(name, target, types)
		{
			pendingBytes = 0L;
			this.period = new RollingPeriod(periodName);
		}

		protected internal override void Open()
		{
			bool lockTaken = false;
			Monitor.Enter(LogDestination.q, ref lockTaken);
			try
			{
				// A repeated Open call keeps the existing writer.
				if (writer != null) { return; }
				// Opens bdh in append mode, so new lines are added to any existing file.
				writer = new StreamWriter(bdh, true, Encoding.UTF8);
				pendingBytes = 0L;
			}
			finally
			{
				if (lockTaken) { Monitor.Exit(LogDestination.q); }
			}
		}

		protected internal override void Write(int level, string s, bool n)
		{
			bool lockTaken = false;
			Monitor.Enter(LogDestination.q, ref lockTaken);
			try
			{
				if (writer != null && s != null)
				{
					RollIfPeriodChanged();
					writer.WriteLine(s);
					pendingBytes += StringHelper.pe(s).Length;
					// Output is flushed when the caller passes n, or when pendingBytes has grown
					// past 512000 since the last flush.
					if (n || pendingBytes > 512000L)
					{
						writer.Flush();
						pendingBytes = 0L;
					}
				}
			}
			finally
			{
				if (lockTaken) { Monitor.Exit(LogDestination.q); }
			}
		}

		protected internal override void Close()
		{
			bool lockTaken = false;
			Monitor.Enter(LogDestination.q, ref lockTaken);
			try
			{
				if (writer != null)
				{
					writer.Close();
				}
				pendingBytes = 0L;
				writer = null;
			}
			finally
			{
				if (lockTaken) { Monitor.Exit(LogDestination.q); }
			}
		}

		private void RollIfPeriodChanged()
		{
			if (!period.PeriodChanged())
			{
				return;
			}
			// The writer is closed before ArchiveCurrentFile runs, and Open then creates a fresh
			// writer on bdh.
			Close();
			ArchiveCurrentFile();
			Open();
		}

		/// <summary>
		/// Builds the archive name by splitting the H() string at its first dot and inserting '-'
		/// plus the completed period before the rest. For example, 'app.log' becomes 'app-P.log'
		/// for period P. While StringHelper.H holds for the candidate, the loop tries
		/// 'app-P_1.log', then 'app-P_2.log', and so on.
		/// </summary>
		private void ArchiveCurrentFile()
		{
			var fileInfo = new LogFile(bdh);
			int attempt = 0;
			while (true)
			{
				string completed = period.CompletedPeriod();
				if (attempt > 0)
				{
					completed = completed + "_" + attempt;
				}
				string text = fileInfo.H();
				string text2 = "";
				int num = text.IndexOf(".");
				if (num > -1)
				{
					text2 = StringSlicer.n(text, num + 1);
					text = StringSlicer.n(text, 0, num);
				}
				string text3 = text + "-" + completed;
				if (text2.Length > 0)
				{
					text3 = text3 + "." + text2;
				}
				LogFile parent = new LogFile(fileInfo.S(), text3);
				if (!StringHelper.H(parent))
				{
					fileInfo.f(parent);
					break;
				}
				attempt++;
			}
		}
		
		internal sealed class RollingPeriod
		{
			private static readonly string DailyFormat = "yyyy_MM_dd";
			/// <summary>
			/// The weekly form is the year and '_' followed by a two-digit week number, so week 7
			/// ends in '_07'.
			/// </summary>
			private static readonly string WeeklyFormat = "yyyy_";
			private static readonly string MonthlyFormat = "yyyy_MM";

			private string completedPeriod = null;
			private string currentPeriod = null;
			private string format = null;

			internal RollingPeriod(string periodName)
			{
				// A null, empty or DAILY name selects the daily format. A name that matches
				// nothing leaves format null, and PeriodChanged then never reports a change.
				if (StringHelper.IsNullOrEmpty(periodName) || StringHelper.QN("DAILY", periodName))
				{
					format = DailyFormat;
				}
				else if (StringHelper.QN("WEEKLY", periodName))
				{
					format = WeeklyFormat;
				}
				else if (StringHelper.QN("MONTHLY", periodName))
				{
					format = MonthlyFormat;
				}
			}

			public string CompletedPeriod()
			{
				return completedPeriod;
			}

			/// <summary>
			/// The first call only records the period and returns false. After that, a different
			/// period moves the old value into completedPeriod and returns true once per change.
			/// </summary>
			public bool PeriodChanged()
			{
				string now = GetCurrentPeriod();
				if (now == null)
				{
					return false;
				}
				if (currentPeriod == null)
				{
					currentPeriod = now;
					return false;
				}
				if (StringHelper.QN(currentPeriod, now))
				{
					return false;
				}
				completedPeriod = currentPeriod;
				currentPeriod = now;
				return true;
			}

			private string GetCurrentPeriod()
			{
				if (format == null)
				{
					return null;
				}
				if (StringHelper.QN(WeeklyFormat, format))
				{
					var now = DateTime.Now;
					// Weeks start on Monday, and week 1 is the week that contains the first day of
					// the year.
					int weekOfYear = System.Globalization.CultureInfo.InvariantCulture.Calendar.GetWeekOfYear(now, System.Globalization.CalendarWeekRule.FirstDay, DayOfWeek.Monday);
					return (now.ToString(format) + weekOfYear.ToString("D2"));
				}
				return DateTime.Now.ToString(format);
			}
		}
	}
}
