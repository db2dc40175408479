namespace SqlNormalization
{
	internal sealed class TurnClientAdapter : TurnClient
	{
		private ReliableConnection connection = null;
		public TurnClientAdapter(ReliableConnection connection, TurnListener listener, object owner) : base(listener, owner)
		{
			this.connection = connection;
		}
		public override void OnError(int code, string description)
		{
			this.connection.OnError(code, description);
		}
		public override void NotifyDone()
		{
			this.connection.OnReset();
		}
		public override void OnAttribute(int type, byte[] value, bool mandatory, bool[] handled)
		{
			base.OnAttribute(type, value, mandatory, handled);
		}
	}
}
