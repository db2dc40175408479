/*
 * Window aggregate that stores its first input after widening small integer kinds and folds each
 * later input in with ConfigRoot.A. Its result type maps code 14 to 11, and 10 or 11 to 12.
 * Accumulation calls W on the accumulator after every input.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
	class TypedColumnFunction : WindowFunctionBase2 {
        public TypedColumnFunction(FunctionContext s, ColumnInfo cInfo, IQueryContext f) : base(s, cInfo, f) {
        }

        protected override IValueNode ga(AccumulatorBase o, IValueNode v) {
            bool x = o.IsNull();
            if (x) {
                System.Object value = v.GetValue();
                int vt = v.GetSortOrder();
                // Each branch unboxes with the exact type the sort-order kind carries. For
                // example, a boxed short becomes a boxed long and a boxed byte becomes a boxed
                // uint; kinds not listed are stored unchanged.
                if (vt == ConfigRoot.Hf.w.Xh()) {
                    value = (long) ((int) value);
                } else if (vt == ConfigRoot.Hf.q.Xh()) {
                    value = (long) ((short) value);
                } else if (vt == ConfigRoot.Hf.f.Xh()) {
                    value = (int) ((sbyte) value);
                } else if (vt == ConfigRoot.Hf.C.Xh()) {
                    value = (ulong) ((uint) value);
                } else if (vt == ConfigRoot.Hf.s.Xh()) {
                    value = (ulong) ((ushort) value);
                } else if (vt == ConfigRoot.Hf.I.Xh()) {
                    value = (uint) ((byte) value);
                }

                o.SetOwner(value);
            } else {
                o.SetOwner(ConfigRoot.A(o, v, u()).GetValue());
            }

            o.W();
            return o;
        }
        
        public override int Mh()
        {
        	int type = base.Mh();
        	
			// Example: base type 14 becomes 11, 10 or 11 becomes 12, and 7 is returned unchanged.
			switch (type)
			{
				case 14:
					return 11;
				case 10:
				case 11:
					return 12;
				default:
					return type;
			}
        }
		
		public override int gj(int requestedReturnType, bool s)
		{
			// The caller's flag s is ignored; base receives true unless the requested type is 7.
			return base.gj(requestedReturnType, !(requestedReturnType == 7));
		}

		public override int wb(int p, int c, bool s)
		{
			// As in gj, s is ignored and base receives true unless p is 7.
			return base.wb(p, c, !(p == 7));
		}

		public override bool MZ() {
			return true;
		}
    }
}
