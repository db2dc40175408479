/*
 * Caches this column function's type code on first use and rewrites each non-null accumulator with
 * a value built from the accumulator's long reading.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
	class CachedTypeFunction : TypedColumnFunction
	{
		private int cachedType = -99;

		public CachedTypeFunction(FunctionContext s, ColumnInfo cInfo, IQueryContext f) : base(s, cInfo, f)
		{
		}
		
		protected virtual long ReadLong(AccumulatorBase o)
		{
			return o.e();
		}
		
		protected virtual System.Object ReadObject(IValueNode o)
		{
			return o.GetValue();
		}

		protected override IValueNode lM(AccumulatorBase o)
		{
			if (o == null || o.IsNull())
			{
				return o;
			}
			
			IValueNode v = ConfigRoot.J(o, ReadLong(o));
			o.SetOwner(ReadObject(v));
			return o;
		}
		
		public override int Mh()
		{
			if (this.cachedType != -99)
			{
				return this.cachedType;
			}
			
			int type = base.Mh();
			// The base type collapses to two codes: 7 stays 7 and any other code becomes 8. The
			// sentinel -99 means nothing is cached yet.
			this.cachedType = (type == 7?7:8);
			return this.cachedType;
		}

    }
}
