/*
 * Implements the HoppingWindow window function. The constructor first normalises the call's
 * argument list. CreateMetaInfo then checks that window size and hop are constants with 1 <= hop
 * <= window. Each BuildNode call then advances a chain of HoppingNode objects, opening a new node
 * every hop calls and closing each node after window-size calls. The newest node is kept in wnd
 * between calls, so the order of BuildNode calls carries the window state.
 */
using EvdeFen.Sql;

namespace SqlNormalization {
    internal class HoppingWindow : WindowFunctionBase {
        public HoppingWindow(SqlFormulaColumn function, IExpressionBase operation) : this(function, operation, 4, "HoppingWindow") { }

        private int windowSize = 1;
        private int hopSize = 1;
        private int offset = 0;
        private int maxParams = 4;

        /// <summary>
        /// maxParams bounds how many arguments GetParameters accepts and copies: 4 for
        /// HoppingWindow and 3 when TumblingWindow calls this constructor.
        /// </summary>
        protected HoppingWindow(SqlFormulaColumn function, IExpressionBase operation, int maxParams, string function_name) : base(
            GetParameters(function, maxParams), function_name, operation) {
            this.maxParams = maxParams;
        }

        protected override MetaInfo CreateMetaInfo(IQueryContext buildContext) {
  
            MetaInfo functionMeta = base.CreateMetaInfo(buildContext);

            IOperand window = GetChildren().ItemAt(1);

            if (!window.IsConstant() || window.IsNull()) {
                throw DriverErrors.CreateFromRecord(new ErrorRecord(ErrorCodes.SQL_SYNTAX_ERROR,
                    "Wrong " + GetAliasPrefix() + " parameter value"));
            }

            windowSize = (int) window.GetValue();

            // With only two children no hop was supplied, so the hop equals the window size and
            // the windows do not overlap.
            if (GetChildren().GetCount() == 2) {
                hopSize = windowSize;
            } else {
                IOperand hop = GetChildren().ItemAt(2);

                if (!hop.IsConstant() || hop.IsNull()) {
                    throw DriverErrors.CreateFromRecord(new ErrorRecord(ErrorCodes.SQL_SYNTAX_ERROR,
                        "Wrong " + GetAliasPrefix() + " parameter value"));
                }

                hopSize = (int) hop.GetValue();
            }

            // Out-of-range values such as window 0, or window 10 with hop 15, raise a syntax
            // error.
            if (windowSize <= 0 || hopSize > windowSize || hopSize < 1) {
                throw DriverErrors.CreateFromRecord(new ErrorRecord(ErrorCodes.SQL_SYNTAX_ERROR,
                    "Wrong " + GetAliasPrefix() + " parameter value"));
            }

            return functionMeta;
        }

        protected override IValueNode BuildNode(ItemCollection<IValueNode> parameters, object groupHash) {
  
            IValueNode ret;

            // A node is created on the first call, or when Advance on the current node reports
            // that it has just reached its hop. The old node is passed as prev so it keeps
            // counting until it fills. windowSize goes into the node's hops field and hopSize into
            // span.
            if (wnd == null || wnd.Advance(groupHash)) {
                wnd =
                    new HoppingNode(null, windowSize, hopSize, wnd);
            }

            ret = wnd;

            

            return ret;
        }

        protected override IValueNode BuildRootNode(ItemCollection<IValueNode> parameters) {
            return null;
        }

        /// <summary>
        /// If the first argument is a formula column, it must be named Duration (any case), and the
        /// call is kept unchanged. Otherwise the first argument must be a plain column followed by
        /// at least one more argument. The call is then rebuilt with the column's name as a string
        /// literal, followed by the remaining arguments up to maxArgs. No arguments, too many
        /// arguments, or a first argument that is not a column all raise a syntax error.
        /// </summary>
        private static SqlFormulaColumn GetParameters(SqlFormulaColumn function, int maxArgs) {
  
            SqlCollection<SqlExpression> paramsX = function.GetParameters();

            if (paramsX == null ||
                paramsX.Size() > maxArgs ||
                paramsX.Size() < 1) {
                throw DriverErrors.CreateFromRecord(new ErrorRecord(ErrorCodes.SQL_SYNTAX_ERROR,
                    "Wrong parameters in function " + function.GetColumnName()));
            }

            SqlExpression param1 = paramsX.Get(0);

            if (!(param1 is SqlColumn)) {
                throw DriverErrors.CreateFromRecord(new ErrorRecord(ErrorCodes.SQL_SYNTAX_ERROR,
                    "Wrong parameters in function " + function.GetColumnName()));
            }

            string param1Name = ((SqlColumn) param1).GetColumnName();

            SqlFormulaColumn ret;

            if (param1 is SqlFormulaColumn) {
                if (StringComparisons.EqualsIgnoreCase(param1Name, "Duration")) {
                    ret = function;
                } else {
                    throw DriverErrors.CreateFromRecord(new ErrorRecord(ErrorCodes.SQL_SYNTAX_ERROR,
                        "Wrong parameters in function " + function.GetColumnName()));
                }
            } else {
                if (paramsX.Size() < 2) {
                    throw DriverErrors.CreateFromRecord(new ErrorRecord(ErrorCodes.SQL_SYNTAX_ERROR,
                        "Wrong parameters in function " + function.GetColumnName()));
                }

                // rebuild HoppingWindow(Duration, ...)
                SqlCollection<SqlExpression> newParams = new SqlCollection<SqlExpression>();
                // The same expression objects for the later arguments are placed in the new list
                // after this literal.
                newParams.Add(new SqlValueExpression(SqlValueType.STRING, param1Name));

                for (int i = 1; i < maxArgs && i < paramsX.Size(); i++) {
                    newParams.Add(paramsX.Get(i));
                }

                ret = new SqlFormulaColumn(function.GetColumnName(), newParams);
            }

            

            return ret;
        }

        /// <summary>
        /// Newest node of the chain, carried from one BuildNode call to the next.
        /// </summary>
        private HoppingNode wnd;

                /// <summary>
                /// One window instance: it counts the Advance calls it has received and links
                /// through prev to the previous still-open window. GetNodeAt and GetDepth walk the
                /// chain from newest to oldest.
                /// </summary>
                public sealed class HoppingNode : WindowNodeBase {
            public HoppingNode(object groupHash, int hops, int span, HoppingNode prev) {
                this.groupHash = groupHash;
                this.hops = hops;
                this.span = span;

                // A predecessor that is already done is not linked, so finished windows drop out
                // of the chain.
                this.prev = prev == null || prev.IsDone() ? null : prev;
            }

            public override IExpressionNode GetNodeAt(int depth) {
                return depth == 0 ? this : (prev == null ? null : prev.GetNodeAt(depth - 1));
            }

            public override int GetDepth() {
                return prev == null ? 1 : prev.GetDepth() + 1;
            }

                        /// <summary>
                        /// Counts one call here and in every linked predecessor. It returns true
                        /// once, on the call where the count first reaches span. Example with hops
                        /// 4 and span 2: node A, created on call 1, counts calls 2 and 3 and
                        /// returns true on call 3, so node B opens with A as prev. On call 5, A
                        /// reaches 4 and is marked done, while B reaches 2, unlinks A and triggers
                        /// node C.
                        /// </summary>
                        public bool Advance(object groupHash) {
  
                currentRows++;

                if (prev != null) {
                    prev.Advance(groupHash);
                }

                // Reaching hops calls closes this node and, through MarkDone, every node behind
                // it.
                if (IsFull(groupHash)) {
                    MarkDone();
                }

                // When hops equals span this holds from the first call, so a tumbling chain never
                // grows beyond one linked node.
                if (CanReleasePrevious(groupHash)) {
                    prev = null; // release
                }

                return TryComplete(groupHash);
            }

            public override void MarkDone() {
                base.MarkDone();

                if (prev != null) {
                    prev.MarkDone();
                }

                prev = null; // release
            }
            private bool IsFull(object groupHash) {
  
                return currentRows >= hops;
            }

            private bool TryComplete(object groupHash) {
  
                bool completeNext = !complete && currentRows >= span;

                if (completeNext) {
                    complete = true;
                }

                

                return completeNext;
            }

            private bool CanReleasePrevious(object groupHash) {
  
                return currentRows >= hops - span;
            }


            private HoppingNode prev;
            private readonly object groupHash;
            private readonly int hops;
            private readonly int span;
            private bool complete = false;
            private int currentRows = 0;
        }
    }
}
