namespace SqlNormalization.PowerBIXMLA {
    using EvdeFen.Sql;

    /// <summary>
    /// Offers custom behavior for value conversion and type reporting.
    /// </summary>
    internal class XrJ : XvA {
        public XrJ(Xvw accessor, ColumnInfo column, XJl context) : base(accessor, column, context) {}

        /// <summary>
        /// On the direct path, signed values are widened to long or int and unsigned ones to ulong
        /// or uint, keeping the numeric value; for example a short of -5 becomes the long -5.
        /// </summary>
        protected override XAp Vl(XAo state, XAp value) {
            bool direct = state.sF();
            object raw;
            int kind;
            XAp result;
            if(direct) {
                raw = value.sB();
                kind = value.sW();
                if(kind == XAG.Xa.cbr.H()) {
                    raw = (long)((int)raw);
                }
                else {
                    if(kind == XAG.Xa.y.H()) {
                        raw = (long)((short)raw);
                    }
                    else {
                        if(kind == XAG.Xa.s.H()) {
                            raw = (int)((sbyte)raw);
                        }
                        else {
                            if(kind == XAG.Xa.c.H()) {
                                raw = (ulong)((uint)raw);
                            }
                            else {
                                if(kind == XAG.Xa.I.H()) {
                                    raw = (ulong)((ushort)raw);
                                }
                                else {
                                    if(kind == XAG.Xa.r.H()) {
                                        raw = (uint)((byte)raw);
                                    }
                                }
                            }
                        }
                    }
                }

                state.ud(raw);
            } else {
                // Otherwise the value is converted through the shared converter using this
                // column's settings.
                state.ud(XAG.v(state, value, a()).sB());
            }
            state.R();
            result = state;
            return result;
        }

        public override int yd() {
            int baseType = base.yd();
            int result;
            // Remaps type codes: 14 becomes 11, both 10 and 11 become 12, and all others pass
            // through unchanged.
            switch (baseType) {
                case 14:
                    result = 11;
                    break;
                case 10:
                case 11:
                    result = 12;
                    break;
                case 12:
                case 13:
                default:
                    result = baseType;
                    break;
            }
            return result;
        }

        public override int Vo(int type, bool flag) {
            // The incoming flag is ignored and replaced by whether the type is not 7.
            return base.Vo(type, !(type == 7));
        }

        public override int Gd(int type, int size, bool flag) {
            return base.Gd(type, size, !(type == 7));
        }

        /// <summary>
        /// Always reports true regardless of column.
        /// </summary>
        public override bool yr() {
            return true;
        }
    }
}
