namespace SqlNormalization.PowerBIXMLA {
    using EvdeFen.Sql;

    internal class XrN : XrJ {
        public XrN(Xvw accessor, ColumnInfo column, XJl context) : base(accessor, column, context) { }

        protected virtual long oK(XAo state) {
            return state.T();
        }

        protected virtual object oz(XAp value) {
            return value.sB();
        }

        /// <summary>
        /// Converts only when state is non-null and not direct; a null state is returned as null.
        /// </summary>
        protected override XAp uQ(XAo state) {
            XAp raw, result;
            bool convert = (state != null && !state.sF());
            if(convert) {
                raw = XAG.j(state, oK(state));
                state.ud(oz(raw));
                result = state;
            } else {
                result = state;
            }
            return result;
        }

        /// <summary>
        /// Computes the type once: 7 stays 7 and every other base type reports 8; -99 marks the
        /// value as not yet computed.
        /// </summary>
        public override int yd() {
            int baseType, result;
            bool cached = (cachedType != -99);
            if(cached) {
                result = cachedType;
            } else {
                baseType = base.yd();
                cachedType = (baseType == 7) ? 7 : 8;
                result = cachedType;
            }
            return result;
        }

        private int cachedType = -99;
    }
}
