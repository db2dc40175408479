/*
 * Evaluates a function whose first argument is a column holding a query string. The engine built
 * from that string is cached in the evaluation context's row state under the column name. On each
 * call it is passed as argument 0, together with freshly computed remaining arguments.
 * FunctionState owns that engine and disposes it in Reset.
 */
using System;

using EvdeFen.Sql;

namespace SqlNormalization
{
  internal sealed class ExpressionFunction : FunctionColumn
  {
    public ExpressionFunction(SqlFormulaColumn column, String functionName, ItemCollection<ColumnMapping> expressions) : base(column, functionName, expressions)
    {
      // empty
    }

    public override object ComputeValue(FormulaEvaluationContext context, IResultSet row)
    {
      // We need to preserve the last state, to avoid reevaluating the same expression multiple times 
      if (ArgumentCount() > 0)
        {
          ColumnMapping expression = GetArgument(0);
          // Only a ColumnExpression first argument gets cached state; any other first argument
          // falls back to the base evaluation.
          if (expression is ColumnExpression)
            {
              String evalColumnName = ((ColumnExpression) expression).ColumnName();
              ExpressionFunction.FunctionState state = (ExpressionFunction.FunctionState) context.GetRowState(evalColumnName);
              if (state == null)
                {
                  String version = (String)  expression.ComputeValue(context, row);
                  // A null or empty query string returns NULL without storing state, so the column
                  // is read again on the next call.
                  if (StringHelper.IsNullOrEmpty(version))
                    {
                      return null;
                    }
        
                  state = new ExpressionFunction.FunctionState();
                  state.SetQuery(version);

                  context.SetRowState(evalColumnName, state);
                }
        
              IFunction evaluator = GetFunction(context);
              // Argument 0 is the cached engine rather than the column value, while arguments from
              // index 1 on are recomputed on every call.
              arguments[0] = state.engine;
              for (int i = 1; i < arguments.Length; ++i)
                {
                  arguments[i] = GetArgument(i).ComputeValue(context, row);
                }
              
              return evaluator.Evaluate(CreateEvaluationContext(context), arguments);
            }

          return base.ComputeValue(context, row);
        }

      // With no arguments the function yields NULL.
      return null;
    }

    // The state instance is stored in the context as the state of a specific column.
    internal sealed class FunctionState : IReleasable
    {
      public readonly JsonQueryOptions engine;

      /// <summary>
      /// Builds the engine with no base options and applies a fixed set of option strings before
      /// any query is set.
      /// </summary>
      public FunctionState()
      {
        engine = new JsonQueryOptions((EngineOptions) null);
        engine.y(true);
        engine.Pw("CacheContent=False");
        engine.Pw("FireEventsOnBrackets=True");
        engine.Pw("StringProcessingOptions=1");
      }

      public void SetQuery(String evaluationVersion)
      {
        engine.K(evaluationVersion);
      }

      /// <summary>
      /// Disposes the engine held by this state.
      /// </summary>
      public void Reset()
      {
        engine.Dispose();
      }
    }
  };
}
