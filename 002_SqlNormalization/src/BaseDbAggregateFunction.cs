using EvdeFen.Sql;

namespace SqlNormalization
{
    internal abstract class AggregateFunction : ScalarFunctionBase
    {
        /// <summary>
        /// Represents AVG aggregate function
        /// </summary>
        public static string AvgName = "AVG";

        /// <summary>
        /// Represents STDEV aggregate function
        /// </summary>
        public static string StDevName = "STDEV";

        /// <summary>
        /// Represents STDEVP aggregate function
        /// </summary>
        public static string StDevPName = "STDEVP";

        /// <summary>
        /// Represents VAR aggregate function
        /// </summary>
        public static string VarName = "VAR";

        /// <summary>
        /// Represents VARP aggregate function
        /// </summary>
        public static string VarPName = "VARP";

        /// <summary>
        /// Represents MEDIAN aggregate function
        /// </summary>
        public static string MedianName = "MEDIAN";

        /// <summary>
        /// Represents SUM aggregate function
        /// </summary>
        public static string SumName = "SUM";

        /// <summary>
        /// Represents MAX aggregate function
        /// </summary>
        public static string MaxName = "MAX";

        /// <summary>
        /// Represents MIN aggregate function
        /// </summary>
        public static string MinName = "MIN";

        /// <summary>
        /// Represents COUNT aggregate function
        /// </summary>
        public static string CountName = "COUNT";

        /// <summary>
        /// Represents COUNT_BIG aggregate function
        /// </summary>
        public static string CountBigName = "COUNT_BIG";

        /// <summary>
        /// Represents STRING_AGG aggregate function
        /// </summary>
        public static string StringAggName = "STRING_AGG";

        /// <summary>
        /// Represents RANK aggregate function
        /// </summary>
        public static string RankName = "RANK";

        /// <summary>
        /// Represents DENSE_RANK aggregate function
        /// </summary>
        public static string DenseRankName = "DENSE_RANK";

        /// <summary>
        /// Represents ROW_NUMBER aggregate function
        /// </summary>
        public static string RowNumberName = "ROW_NUMBER";

        /// <summary>
        /// Represents NTILE aggregate function
        /// </summary>
        public static string NTileName = "NTILE";

        /// <summary>
        /// Represents PERCENT_RANK aggregate function
        /// </summary>
        public static string PercentRankName = "PERCENT_RANK";

        /// <summary>
        /// Represents LAG aggregate function
        /// </summary>
        public static string LagName = "LAG";

        /// <summary>
        /// Fixed result type given by binding, with exactly one argument; -99 in the other
        /// constructors lets the result type follow the argument.
        /// </summary>
        protected AggregateFunction(string name, int binding) : base(name, binding, 1, 1) { }
        protected AggregateFunction(string name) : base(name, -99, 1, 1) { }
        protected AggregateFunction(string name, int minNumOfArgs, int maxNumOfArgs)
            : base(name, -99, minNumOfArgs, maxNumOfArgs) { }

        protected virtual IFunctionArg BuildResultArgument(IFunctionArg[] args)
        {
            ColumnInfo ci = args[0].GetDynamicBinding();
            int binding = GetReturnDataType(args);
            // Result takes the fixed binding type if one was given, else the argument's data type, and
            // the argument's column size; with no column metadata, null makes Prepare fall back to the static value.
            return (ci != null) ? new FunctionArgument(new MetaInfo(-1, "", "", "", "", GetName(), GetName(), binding != -99 ? binding : ci.GetDataType(), 0, ci.GetColumnSize(), 0, 0, false, false, false, true, true, false, false, null, null, null), null) : null;
        }

        public override bool IsSetFunction()
        {
            return true;
        }

        /// <summary>
        /// Always returns null: aggregates are computed on the server, not evaluated row by row
        /// here.
        /// </summary>
        public override object Evaluate(FunctionEvaluationContext context, object[] args)
        {
            return null;
        }

        public override bool IsServerSideFunction()
        {
            return true;
        }

        public override bool IsAggregateFunction()
        {
            return true;
        }

        public override IFunctionArg Prepare(IFunctionArg[] args)
        {
            // The argument count must lie within the min and max counts given to the constructor.
            if (args.Length < GetMinArgs() || args.Length > GetMaxArgs())
            {
                throw DriverErrors.CreateFromRecord(new ErrorRecord(ErrorCodes.SQL_SYNTAX_ERROR, "Wrong list of parameters in the aggregate function " + GetName()));
            }
            IFunctionArg fa = BuildResultArgument(args);
            if (fa != null) return fa;
            SqlValue value = args[0].GetStaticBinding();
            if (value == null)
            {
                // A missing static value is replaced by the SQL null value, so the result argument
                // always carries a value.
                value = SqlValue.GetNullValueInstance();
            }
            return new FunctionArgument(null, value);
        }
    }

    internal sealed class CountFunction : AggregateFunction
    {
        public CountFunction() : base(CountName, 11) { }
    }

    internal sealed class CountBigFunction : AggregateFunction
    {
        public CountBigFunction() : base(CountBigName, 12) { }
    }

    internal sealed class SumFunction : AggregateFunction
    {
        public SumFunction() : base(SumName) { }
        protected override IFunctionArg BuildResultArgument(IFunctionArg[] args)
        {
            ColumnInfo ci = args[0].GetDynamicBinding();
            if (ci == null) return null;
            int dataType = ci.GetDataType();
            // Widens the result type so sums of small types have room: type 14 becomes 11, and
            // types 10 and 11 become 12; other types stay the same.
            switch (dataType)
            {
                case 14:
                    dataType = 11;
                    break;
                case 10:
                case 11:
                    dataType = 12;
                    break;
            }
            return new FunctionArgument(new MetaInfo(-1, "", "", "", "", GetName(), GetName(), dataType, 0, ci.GetColumnSize(), 0, 0, false, false, false, true, true, false, false, null, null, null), null);
        }
    }

    internal class StatisticalAggregate : AggregateFunction
    {
        public StatisticalAggregate() : base(AvgName) { }
        protected StatisticalAggregate(string name) : base(name) { }

        protected override IFunctionArg BuildResultArgument(IFunctionArg[] args)
        {
            ColumnInfo ci = args[0].GetDynamicBinding();
            if (ci == null) return null;
            int dataType = ci.GetDataType();
            // Type 7 keeps its type; every other input type gives type 8, so AVG of an integer
            // column returns type 8 and not an integer.
            switch (dataType)
            {
                case 7:
                    break;
                default:
                    dataType = 8;
                    break;
            }
            return new FunctionArgument(new MetaInfo(-1, "", "", "", "", GetName(), GetName(), dataType, 0, ci.GetColumnSize(), 0, 0, false, false, false, true, true, false, false, null, null, null), null);
        }
    }

    internal sealed class MedianFunction : StatisticalAggregate
    {
        public MedianFunction() : base(MedianName) { }
    }

    internal sealed class StDevFunction : StatisticalAggregate
    {
        public StDevFunction() : base(StDevName) { }
    }

    internal sealed class StDevPFunction : StatisticalAggregate
    {
        public StDevPFunction() : base(StDevPName) { }
    }

    internal sealed class VarFunction : StatisticalAggregate
    {
        public VarFunction() : base(VarName) { }
    }

    internal sealed class VarPFunction : StatisticalAggregate
    {
        public VarPFunction() : base(VarPName) { }
    }

    internal sealed class MinFunction2 : AggregateFunction
    {
        public MinFunction2() : base(MinName) { }
    }

    internal sealed class MaxFunction2 : AggregateFunction
    {
        public MaxFunction2() : base(MaxName) { }
    }

    internal sealed class StringAggFunction : AggregateFunction
    {
        public StringAggFunction() : base(StringAggName, 16) { }
    }

    internal sealed class RankFunction : AggregateFunction
    {
        public RankFunction() : base(RankName, 12) { }
    }

    internal sealed class DenseRankFunction : AggregateFunction
    {
        public DenseRankFunction() : base(DenseRankName, 12) { }
    }

    internal sealed class RowNumberFunction2 : AggregateFunction
    {
        public RowNumberFunction2() : base(RowNumberName, 12) { }
    }

    internal sealed class NTileFunction : AggregateFunction
    {
        public NTileFunction() : base(NTileName, 12) { }
    }

    internal sealed class PercentRankFunction : AggregateFunction
    {
        public PercentRankFunction() : base(PercentRankName, 8) { }
    }

    internal sealed class LagFunction2 : AggregateFunction
    {
        /// <summary>
        /// Declared with one to three arguments.
        /// </summary>
        public LagFunction2() : base(LagName, 1, 3) { }
    }
}
