/*
 * Prints each non-null line to the console while holding the shared LogDestination.q lock, so
 * lines from concurrent writers do not interleave; opening and closing need no work.
 */
using System;
using System.Threading;

namespace SqlNormalization
{
	sealed class ConsoleDestination : LogDestination
	{
		public ConsoleDestination(string name, string target, DataTypeList types) : base(name, target, types)
		{
		}

		protected internal override void Write(int level, string s, bool n)
		{
			bool lockTaken = false;
			Monitor.Enter(LogDestination.q, ref lockTaken);
			try
			{
				if (s != null)
				{
					Console.WriteLine(s);
				}
			}
			finally
			{
				if (lockTaken) { Monitor.Exit(LogDestination.q); }
			}
		}

		protected internal override void Close()
		{}

		protected internal override void Open()
		{}
	}
}
