/*
 * Writes log lines to a file that is rotated by size, keeping at most a set number of matching
 * files in its folder. Open, Write and Close hold the monitor on LogDestination.q. fileSize is
 * refreshed from LogFile(bdh).B() on open, on each flush and on close, while pendingBytes counts
 * what has been written since. Before each line, RotateIfNeeded compares their sum with maxSize.
 */
using System;
using System.IO;
using System.Text;
using System.Threading;

namespace SqlNormalization
{
	sealed class RollingFileDestination : LogDestination
	{
		private long maxSize;

		private int maxFiles;

		private long fileSize;

		private long pendingBytes;

		private string fileMask;

		private TextWriter writer = null;

		public RollingFileDestination(string name, string target, long maxSize, int maxFiles, DataTypeList types) : base(name, target, types)
		{
			this.maxSize = maxSize;
			// A count of 1 is raised to 2.
			this.maxFiles = maxFiles == 1 ? 2 : maxFiles;
			this.fileSize = 0;
			this.pendingBytes = 0;
		}

		protected internal override void Open()
		{
			bool lockTaken = false;
			Monitor.Enter(LogDestination.q, ref lockTaken);
			try
			{
				if (writer != null) { return; }
				writer = new StreamWriter(bdh, true, Encoding.UTF8);
				fileSize = new LogFile(bdh).B();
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
					RotateIfNeeded();
					writer.WriteLine(s);
					pendingBytes += StringHelper.pe(s).Length;
					if (n || pendingBytes > 512000L)
					{
						writer.Flush();
						pendingBytes = 0L;
						fileSize = new LogFile(bdh).B();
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
				fileSize = new LogFile(bdh).B();
				pendingBytes = 0L;
				writer = null;
			}
			finally
			{
				if (lockTaken) { Monitor.Exit(LogDestination.q); }
			}
		}

		protected internal void RotateIfNeeded()
		{
			// A maxSize of 0 or less turns rotation off.
			if (maxSize <= 0)
			{
				return;
			}
			if (pendingBytes + fileSize >= maxSize)
			{
				if (maxFiles > 0)
				{
					// Old files are pruned first; then StringHelper.t is called on bdh and a new
					// writer is opened.
					DeleteOldestFiles();
				}
				Close();
				StringHelper.t(bdh);
				Open();
			}
		}

		/// <summary>
		/// Sorts the files matching GetFileMask by last access time, oldest first, using an
		/// insertion sort that moves names and times together. It then deletes the oldest num -
		/// maxFiles + 1 files; with maxFiles 3 and 5 files, 3 are deleted. Nothing is deleted when
		/// fewer than maxFiles files match.
		/// </summary>
		private void DeleteOldestFiles()
		{
			var path = StringHelper.fr(bdh);
			string[] files = null;
			DateTime[] accessTimes = null;
			int num = 0;
			files = StringHelper.B(path, GetFileMask());
			if (files != null)
			{
				num = files.Length;
				if (num >= maxFiles)
				{
					accessTimes = new DateTime[num];
					for (int i = 0; i < num; i++)
					{
						accessTimes[i] = File.GetLastAccessTime(files[i]);
					}
					for (int i = 1; i < num; i++)
					{
						for (int n = i; n > 0 && accessTimes[n].CompareTo(accessTimes[n - 1]) < 0; n--)
						{
							DateTime time = accessTimes[n];
							accessTimes[n] = accessTimes[n - 1];
							accessTimes[n - 1] = time;
							string temp = files[n];
							files[n] = files[n - 1];
							files[n - 1] = temp;
						}
					}
					for (int j = 0; j <= num - maxFiles; j++)
					{
						StringHelper.ft(files[j]);
					}
				}
			}
		}

		/// <summary>
		/// Replaces each '.' in the Q(bdh) string with '*.', so 'app.log' gives 'app*.log'. The
		/// mask is computed once and cached in fileMask.
		/// </summary>
		private string GetFileMask()
		{
			string text;
			if (fileMask == null)
			{
				var fileName = StringHelper.Q(bdh);
				SqlTextBuilder builder = new SqlTextBuilder();
				for (int i = 0; i < fileName.Length; i++)
				{
					if ('.' == fileName[i])
					{
						builder.Append("*.");
					}
					else
					{
						builder.Append(fileName[i]);
					}
				}
				fileMask = builder.ToString();
			}
			text = fileMask;
			return text;
		}
	}
}
