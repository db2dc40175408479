using EvdeFen.Sql;

namespace SqlNormalization {
    /// <summary>
    /// Tumbling windows allow at most three parameters; with no hop argument the hop equals the
    /// window size.
    /// </summary>
    internal sealed class TumblingWindow : HoppingWindow {
        public TumblingWindow(SqlFormulaColumn function, IExpressionBase operation) : base(function, operation, 3, "TumblingWindow") { }
        protected override MetaInfo CreateMetaInfo(IQueryContext buildContext) {
  
            return base.CreateMetaInfo(buildContext);
        }
    }
}
