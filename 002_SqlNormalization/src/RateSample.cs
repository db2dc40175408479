using System.Text;

namespace SqlNormalization
{
	internal class RateSample
	{
		public virtual int GetSize()
		{
			return 0;
		}
		public override string ToString()
		{
			StringBuilder builder = new StringBuilder();
			builder.Append("first_sent_time=").Append(this.firstSentTime).Append(", sent_time=").Append(this.sentTime).Append(", p.rtt=").Append(this.rtt).Append(", p.delivered=").Append(this.delivered);
			return builder.ToString();
		}
		public double deliveredTime = 0d;
		public double sentTime = 0d;
		public double priorInFlight = 0d;
		public long delivered = 0L;
		public double firstSentTime = 0d;
		public bool isAppLimited = false;
		public double rtt = 0d;
		public RateSample()
		{
		}
	}
}
