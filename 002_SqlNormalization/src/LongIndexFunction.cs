/*
 * Same as IndexFunction, except it reports type 12 and stores the accumulator's long reading
 * without narrowing it to int.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
	class LongIndexFunction : IndexFunction
	{
		public LongIndexFunction(FunctionContext s, IQueryContext f) : base(s, f)
		{
		}
		
		protected override System.Object ReadIndex(AccumulatorBase o)
		{
			return o.e();
		}
		
		public override int Mh()
		{
			return 12;
		}
    }
}
