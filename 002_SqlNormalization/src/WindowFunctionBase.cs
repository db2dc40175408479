/*
 * Provides the common base for windowing functions used as query columns. CreateWindow checks the
 * surrounding expression and chooses the concrete window class by name. CreateMetaInfo evaluates
 * each argument against the build context. The two Evaluate overrides turn the child operands, in
 * order, into value nodes and hand them to the subclass's BuildNode or BuildRootNode.
 */
using EvdeFen.Sql;

namespace SqlNormalization {
    internal abstract class WindowFunctionBase : ColumnBase {
        public static IOperand CreateWindow(SqlFormulaColumn function, IExpressionBase operation) {
  
            // The loop replaces operation with Mk() until Mk() returns null, then requires
            // HasJoin() on the result. Otherwise a syntax error names the HAVING clause when
            // IsOptional() is true and the WHERE clause when it is false.
            if (operation != null && operation.IsComplete()) {
                while (operation.Mk() != null) {
                    operation = operation.Mk();
                }

                if (!operation.HasJoin()) {
                    throw DriverErrors.CreateFromRecord(new ErrorRecord(ErrorCodes.SQL_SYNTAX_ERROR,
                        "Window function is not allowed in " + (operation.IsOptional() ? "HAVING clause" : "WHERE clause")));
                }
            }

            IOperand ret;

            // Names are compared without regard to case, so tumblingwindow also creates a
            // TumblingWindow; any other name is reported as not supported.
            if (StringComparisons.EqualsIgnoreCase(function.GetColumnName(), "TumblingWindow")) {
                ret = new TumblingWindow(function, operation);
            } else if (StringComparisons.EqualsIgnoreCase(function.GetColumnName(), "HoppingWindow")) {
                ret = new HoppingWindow(function, operation);
            } else {
                throw DriverErrors.CreateFromRecord(new ErrorRecord(ErrorCodes.SQL_QUERY_NOT_SUPPORTED,
                    "Unsupported windowing function " + function.GetColumnName()));
            }

            

            return ret;
        }
        public SqlFormulaColumn GetFormulaColumn() {
  
            return function;
        }

        protected WindowFunctionBase(SqlFormulaColumn function, string function_name, IExpressionBase operation) : base(function, function_name, operation) {
            this.function = function;
        }

                /// <summary>
                /// Each child is evaluated only for its effect on the build context, and null
                /// metadata is returned. HoppingWindow validates its constant arguments after this
                /// runs.
                /// </summary>
                protected override MetaInfo CreateMetaInfo(IQueryContext buildContext) {
  
            {
                var iterator = GetChildren().GetItemEnumerator();
                try {
                    while (iterator.MoveNext()) {
                        IOperand param = iterator.get_Current();
                        param.Evaluate(buildContext);
                    }
                } finally {
                    if (iterator != null) {
                        ((System.IDisposable) iterator).Dispose();
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// Each child is converted with lw(stamp), and the node is built with a null group hash.
        /// </summary>
        protected override IValueNode EvaluateValue(IExpressionCollection stamp, MetaInfo functionMeta) {
  
            ItemCollection<IValueNode> parameters = new ItemCollection<IValueNode>();

            {
                var iterator = GetChildren().GetItemEnumerator();
                try {
                    while (iterator.MoveNext()) {
                        IOperand param = iterator.get_Current();

                        IValueNode extractor = param.lw(stamp);

                        parameters.Add(extractor);
                    }
                } finally {
                    if (iterator != null) {
                        ((System.IDisposable) iterator).Dispose();
                    }
                }
            }
            return BuildNode(parameters, null);
        }

        /// <summary>
        /// Same walk, but it uses each child's EvaluateValue and passes the results to
        /// BuildRootNode.
        /// </summary>
        protected override IValueNode EvaluateSourceValue(IExpressionCollection stamp, MetaInfo functionMeta) {
  
            ItemCollection<IValueNode> parameters = new ItemCollection<IValueNode>();

            {
                var iterator = GetChildren().GetItemEnumerator();
                try {
                    while (iterator.MoveNext()) {
                        IOperand param = iterator.get_Current();

                        IValueNode extractor = param.EvaluateValue(stamp);

                        parameters.Add(extractor);
                    }
                } finally {
                    if (iterator != null) {
                        ((System.IDisposable) iterator).Dispose();
                    }
                }
            }
            return BuildRootNode(parameters);
        }

                protected abstract IValueNode BuildNode(ItemCollection<IValueNode> parameters, object groupHash);

                protected abstract IValueNode BuildRootNode(ItemCollection<IValueNode> parameters);

        /// <summary>
        /// Holds the column given to the constructor; for HoppingWindow this is the call already
        /// rewritten by GetParameters.
        /// </summary>
        private SqlFormulaColumn function;
    }
}
