/*
 * Keeps a 64-bit running total that several threads can add to, read and reset atomically through
 * Interlocked calls.
 */
using System.Threading;

namespace SqlNormalization
{
	public class AtomicCounter
	{
		private long _value;

		public AtomicCounter()
		{
			_value = 0L;
		}

		public void AddValue(long amount)
		{
			Interlocked.Add(ref _value, amount);
		}

		public long GetValue()
		{
			return Interlocked.Read(ref _value);
		}

		public void Reset()
		{
			Interlocked.Exchange(ref _value, 0L);
		}
	}
}
