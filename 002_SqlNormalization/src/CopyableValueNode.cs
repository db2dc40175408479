/*
 * Keeps the object it was built from: XF builds a new node from that object and passes SetOwner
 * this node's current value, while Xh passes the original object back to SetOwner.
 */
#pragma warning disable 1591

using System;

namespace SqlNormalization
{
	class CopyableValueNode : AccumulatorBase
	{

		Object source;

		public CopyableValueNode(Object from) : base(from)
		{
			this.source = from;
		}

		protected override AccumulatorBase XF()
		{
			CopyableValueNode np = new CopyableValueNode(this.source);

			np.SetOwner(GetValue());

			return (AccumulatorBase) np;
		}

		protected override void Xh()
		{
			this.SetOwner(source);
		}
	}
}
