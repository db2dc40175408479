/*
 * Builds computed SELECT-list columns, a one-row result set over a keyed record, and a container
 * that combines condition items. FormulaColumn.CreateColumn picks the column class from the
 * formula name, or builds a DistinctFromColumn for distinct-from expressions. ColumnBase holds the
 * child operands, the query context and cached metadata. Bind must run before any value
 * evaluation, because it stores the context and builds the metadata that GetValue and
 * GetSourceValue hand to the subclass hooks. FormulaColumn evaluates its children, feeds their
 * values to the mapped function and wraps the result with the metadata's data type. ConditionSet
 * combines lists of ConditionItem pairwise, and Normalize folds them into one merged item that
 * IsResolved, IsEmpty and ToString read.
 */
namespace SqlNormalization {
	/// <summary>
	/// Shows one record as a forward-only result set with a single row. LoadRow fills the values,
	/// and Next then returns true once, until the next LoadRow or Absolute(-1).
	/// </summary>
	internal sealed class ColumnResultSet : EvdeFen.Sql.IResultSet {
		/// <summary>
		/// -1 means before the row and 0 means on it; no other value is reached.
		/// </summary>
		private int _position = -1;
		private EvdeFen.Sql.ColumnInfo[] _columns;
		private SqlNormalization.IValueNode[] _result;
		private SqlNormalization.IExpressionVector[] _columnNames;
		/// <summary>
		/// Chooses which empty marker, EmptyResult.n or EmptyResult.u, stands in for columns the
		/// loaded record does not contain.
		/// </summary>
		private bool _fallback;
		/// <summary>
		/// Wraps one value in an expression vector made with ClauseBuilder.H. LoadRow uses these
		/// vectors as keys when it looks up each column in a record.
		/// </summary>
		public static SqlNormalization.IExpressionVector CreateWithDefault(SqlNormalization.IValueNode x) {
			var v = SqlNormalization.ClauseBuilder.H(true, "", null, new int[] { 1 }, new int[] { 1 });
			v.lE(x);
			return v;
		}
		/// <summary>
		/// Names are matched to columns by position, so columnNames needs at least columns.Length
		/// items. The key vectors are built once here, so LoadRow only does lookups.
		/// </summary>
		public ColumnResultSet(EvdeFen.Sql.ColumnInfo[] columns, SqlNormalization.ItemCollection<string> columnNames, bool fallback) {
			_columns = columns;
			_result = new SqlNormalization.IValueNode[_columns.Length];
			_columnNames = new SqlNormalization.IExpressionVector[_columns.Length];
			for (int i = 0; i < _columns.Length; i++) {
				_columnNames[i] = CreateWithDefault(new SqlNormalization.DataValueWrapper(columnNames.ItemAt(i),16,false));
			}
			_fallback = fallback;
		}
		/// <summary>
		/// The node's value must be a NullKeyMap, or the cast throws InvalidCastException. Values
		/// are rebuilt for every column, and the position is reset so Next yields the new row once.
		/// </summary>
		public void LoadRow(SqlNormalization.IValueNode x) {
		    var record = (SqlNormalization.NullKeyMap) x.GetValue();
			for (int i = 0; i < _columns.Length; i++) {
				if (record.ContainsKey(_columnNames[i])) {
					// Only the first item stored under the key is used, even if more are present.
					_result[i] = record.FindValue(_columnNames[i]).ItemAt(0);
				}
				else {
					_result[i] = _fallback ? SqlNormalization.EmptyResult.n: SqlNormalization.EmptyResult.u;
				}
		     }
			_position = -1;
		}
		/// <summary>
		/// The set cannot move backwards.
		/// </summary>
		public bool Previous() {
			return false;
		}
		/// <summary>
		/// Called from -1, it moves to 0 and returns true; every later call returns false. For
		/// example, after LoadRow the sequence Next, Next gives true, then false.
		/// </summary>
		public bool Next() {
			if (_position + 1 > 0) {
				return false;
			}
			_position++;
			return true;
		}
		/// <summary>
		/// Only -1 is accepted, which rewinds to before the row. Any other row, including 0,
		/// returns false and leaves the position unchanged.
		/// </summary>
		public bool Absolute(int row) {
			if (row == -1) {
				_position = -1;
				return true;
			}
			return false;
		}
		public void Close() {
		}
		public EvdeFen.Sql.ColumnInfo[] GetMetadata() {
			return _columns;
		}
		public object GetValue(int columnIndex) {
			// An index out of range gives null rather than an exception. The position is not
			// checked, so values can be read before Next is called.
			if (!(columnIndex >= 0 && columnIndex < _columns.Length)) {
				return null;
			}
			return _result[columnIndex];
		}
		public object GetValue(int columnIndex, int offset) {
			// The offset has no effect because there is only one row.
			return GetValue(columnIndex);
		}
		public int GetColumnCount() {
			return _columns.Length;
		}
		public int GetRowsAffected() {
			return 0;
		}
		/// <summary>
		/// Watchers are not stored, since this set never produces another page.
		/// </summary>
		public void AddNextPageWatcher(EvdeFen.Sql.INextPageWatcher fn) {
		}
	}
	/// <summary>
	/// Base for computed columns. It keeps a lazily created child list, the context given to Bind
	/// and metadata cached per ordinal. Evaluating before Bind hands null metadata to the subclass
	/// hooks.
	/// </summary>
	internal abstract class ColumnBase : ExpressionNode {
		private EvdeFen.Sql.MetaInfo _metaInfo;
		private SqlNormalization.ItemCollection<SqlNormalization.IOperand> _listSelectColumn;
		private SqlNormalization.IQueryContext _paramInfo;
		internal ColumnBase(EvdeFen.Sql.SqlColumn column,string name,SqlNormalization.IExpressionBase selectColumnRef):base(name, selectColumnRef) {
			this.rh(column);
		}
		protected SqlNormalization.IQueryContext GetProvider() {
			return _paramInfo;
		}
		protected abstract EvdeFen.Sql.MetaInfo CreateMetaInfo(SqlNormalization.IQueryContext dataManipulationContext);
		/// <summary>
		/// Metadata comes from v(ordinal) on first use. Later requests with a different ordinal
		/// replace the cache with a copy made by MetaInfo.CreateFrom. For example, metadata built
		/// at -1 and then requested at 3 becomes a copy at 3, and a second request at 3 returns
		/// that same object.
		/// </summary>
		protected override EvdeFen.Sql.MetaInfo GetMetaInfo(int ordinal, int length) {
			if (_metaInfo == null) {
				_metaInfo = this.v(ordinal);
				return _metaInfo;
			}
			if (_metaInfo.GetOrdinal() != ordinal) {
				_metaInfo = EvdeFen.Sql.MetaInfo.CreateFrom(ordinal, _metaInfo);
			}
			return _metaInfo;
		}
		public override int ResolveOrdinal() {
			// Once metadata exists, its ordinal takes precedence over the base class result.
			if (_metaInfo != null) {
				return _metaInfo.GetOrdinal();
			}
			return base.ResolveOrdinal();
		}
		/// <summary>
		/// A null pa appends pb. Otherwise only the first child that is the same reference as pa is
		/// replaced, and if pa is not found the list stays unchanged.
		/// </summary>
		public override void ReplaceChild(SqlNormalization.IOperand pa, SqlNormalization.IOperand pb) {
			var _sqlSelectColumns = this.GetChildren();
			if (pa == null) {
				_sqlSelectColumns.Add(pb);
				return;
			}
			for (int i = 0; i < _sqlSelectColumns.GetCount(); i++) {
				var thisValue = _sqlSelectColumns.ItemAt(i);
				if (thisValue == pa) {
					_sqlSelectColumns.SetAt(i,pb);
					break;
				}
			}
		}
		/// <summary>
		/// True only when every child is constant; a column with no children counts as resolved.
		/// </summary>
		public override bool AreChildrenResolved() {
			foreach ( SqlNormalization.IExpressionBase af in this.GetChildren()) {
				if (!af.IsConstant() ) {
					return false;
				}
			}
			return true;
		}
		/// <summary>
		/// Created on first access, so callers never get null and all of them share and change the
		/// same list.
		/// </summary>
		public override SqlNormalization.ItemCollection<SqlNormalization.IOperand> GetChildren() {
			if (this._listSelectColumn == null) {
				this._listSelectColumn = new SqlNormalization.ItemCollection<SqlNormalization.IOperand>();
			}
			return this._listSelectColumn;
		}
		/// <summary>
		/// The context is stored before CreateMetaInfo runs, so metadata code in a subclass can
		/// already read it through GetProvider.
		/// </summary>
		public override void Bind(SqlNormalization.IQueryContext paramInfo) {
			this._paramInfo = paramInfo;
			this._metaInfo = this.CreateMetaInfo(paramInfo);
		}
		protected abstract SqlNormalization.IValueNode EvaluateValue(SqlNormalization.IExpressionCollection a, EvdeFen.Sql.MetaInfo metaInfo);
		protected override SqlNormalization.IValueNode GetValue(SqlNormalization.IExpressionCollection records) {
			// Both evaluation paths pass the metadata cached by Bind; subclasses decide how the
			// two paths differ.
			return this.EvaluateValue(records, _metaInfo);
		}
		protected abstract SqlNormalization.IValueNode EvaluateSourceValue(SqlNormalization.IExpressionCollection a, EvdeFen.Sql.MetaInfo metaInfo);
		public override SqlNormalization.IValueNode GetSourceValue(SqlNormalization.IExpressionCollection record) {
			return this.EvaluateSourceValue(record, _metaInfo);
		}
	}
	/// <summary>
	/// Evaluates a formula by turning its children into arguments for the function from the column
	/// mapping. It is also the base for the special-cased formulas that CreateColumn returns.
	/// </summary>
	internal class FormulaColumn : SqlNormalization.ColumnBase {
		private readonly SqlNormalization.ColumnMapping _fn;
		protected string alias;
		/// <summary>
		/// Starts at int.MaxValue and changes only when SetMaxRows runs while Mk() is null.
		/// </summary>
		private int _selectRecords = int.MaxValue;
		protected readonly EvdeFen.Sql.FormulaEvaluationContext _formulaEvalContext;
		private readonly EvdeFen.Sql.FunctionEvaluationContext _functionEvalContext;
		/// <summary>
		/// The checks run in order and ignore case: _ROW_NUMBER_ first, then the JSON names, then
		/// CASE, and otherwise a plain FormulaColumn. For example, "json_sum" gives a
		/// JsonFunctionColumn. Any other expression type returns null.
		/// </summary>
		public static SqlNormalization.IOperand CreateColumn(EvdeFen.Sql.SqlExpression expression, ConnectionBase connection, SqlNormalization.IExpressionBase selectColumnRef) {
			if (expression is EvdeFen.Sql.SqlFormulaColumn) {
				var column = (EvdeFen.Sql.SqlFormulaColumn)expression;
				var name = column.GetColumnName();
				// The mapping and the evaluation context are made before dispatch, so every
				// formula subclass is built with them.
				var mapping = SqlNormalization.ExpressionBuilder.Default.Translate(column);
				var formulaEvalContext = connection.wN();
				if (SqlNormalization.StringComparisons.EqualsIgnoreCase(name, "_ROW_NUMBER_")) {
					return new SqlNormalization.RowNumberColumn(column, mapping, selectColumnRef, formulaEvalContext);
				}
				if (SqlNormalization.StringComparisons.ContainsIgnoreCase(SqlNormalization.JsonFunctionColumn.JsonFunctionNames, name)) {
					return new SqlNormalization.JsonFunctionColumn(column, name, mapping, selectColumnRef, formulaEvalContext);
				}
				if (SqlNormalization.StringComparisons.EqualsIgnoreCase(name, "CASE")) {
					return new SqlNormalization.CaseColumn(column, mapping, selectColumnRef, formulaEvalContext);
				}
				return new SqlNormalization.FormulaColumn(column, mapping, name, selectColumnRef, formulaEvalContext);
			}
			if (expression is EvdeFen.Sql.SqlDistinctFromColumn) {
				return new SqlNormalization.DistinctFromColumn((EvdeFen.Sql.SqlDistinctFromColumn)expression, selectColumnRef);
			}
			return null;
		}
		/// <summary>
		/// A blank alias falls back to the formula name. A formula with no parameters gets one
		/// NullColumn child; EvaluateFormula skips it, so the function receives no arguments while
		/// the child list is still not empty.
		/// </summary>
		public FormulaColumn(EvdeFen.Sql.SqlFormulaColumn column, SqlNormalization.ColumnMapping fn, string name, SqlNormalization.IExpressionBase selectColumnRef, EvdeFen.Sql.FormulaEvaluationContext formulaEvalContext):base(column, name, selectColumnRef) {
			alias = column.GetAlias();
			if (SqlNormalization.StringComparisons.IsBlank(alias)) {
				alias = name;
			}
			_formulaEvalContext = formulaEvalContext;
			_functionEvalContext = new ForwardingContext(formulaEvalContext);
			_fn = fn;
			if (column.GetParameters().Size() == 0) {
				ReplaceChild(null,new NullColumn(this));
			}
		}
		/// <summary>
		/// Leaves the mapping and contexts null. Subclasses that use this constructor override
		/// CreateMetaInfo and EvaluateFormula, because the base versions dereference them.
		/// </summary>
		public FormulaColumn(EvdeFen.Sql.SqlColumn column, SqlNormalization.IExpressionBase selectColumnRef):base(column, column.GetColumnName(), selectColumnRef) {
			alias = column.GetAlias();
			if (SqlNormalization.StringComparisons.IsBlank(alias)) {
				alias = column.GetColumnName();
			}
			_fn = null;
			_formulaEvalContext = null;
			_functionEvalContext = null;
		}
		/// <summary>
		/// Children are evaluated against the context first, so their metadata exists when XU
		/// derives the return type. XU gets a MetadataContext that resolves column metadata from
		/// these children before asking the outer context.
		/// </summary>
		protected override EvdeFen.Sql.MetaInfo CreateMetaInfo(SqlNormalization.IQueryContext dataManipulationContext) {
			foreach (SqlNormalization.IOperand _sqlSelectRecordColumn in this.GetChildren()) {
				_sqlSelectRecordColumn.Evaluate(dataManipulationContext);
			}
			var returnType = _fn.XU(new MetadataContext(_formulaEvalContext, this.GetChildren()));

			// The derived type is also given to the function context, so the function can use it
			// while evaluating.
			_functionEvalContext.SetFunctionResultDataType(returnType);
			// The ordinal stays -1 until GetMetaInfo is asked for a real ordinal and makes a copy.
			// The data type goes through ConvertToSignedDataType.
			return new EvdeFen.Sql.MetaInfo(-1, "", "", null, null, XZ(), alias, EvdeFen.Sql.UnsignedDataTypes.ConvertToSignedDataType(returnType.DataType), 0, returnType.ColumnSize, returnType.Precision, returnType.Scale, false, false, false, true, true, false, false, null, null, null);
		}
		public override void SetMaxRows(int rapaFlags) {
			// When Mk() exists the limit is passed to it, and the local field keeps its earlier
			// value.
			if (Mk() != null) {
				Mk().lb(rapaFlags);
				return;
			}
			this._selectRecords = rapaFlags;
		}
		public override int GetMaxRows() {
			return _selectRecords;
		}
		protected override SqlNormalization.IValueNode EvaluateValue(SqlNormalization.IExpressionCollection a, EvdeFen.Sql.MetaInfo metaInfo) {
			return EvaluateFormula(a, metaInfo, false);
		}
		protected override SqlNormalization.IValueNode EvaluateSourceValue(SqlNormalization.IExpressionCollection nextPage, EvdeFen.Sql.MetaInfo metaInfo) {
			return EvaluateFormula(nextPage, metaInfo, true);
		}
		/// <summary>
		/// Collects argument values in child order, skipping NullColumn children, and calls the
		/// function from XY through the forwarding context. For the listed function types the
		/// result is converted to the metadata's type and scale; other results are wrapped as
		/// returned. GetProvider must already be set by Bind.
		/// </summary>
		protected virtual SqlNormalization.IValueNode EvaluateFormula(SqlNormalization.IExpressionCollection a, EvdeFen.Sql.MetaInfo metaInfo, bool fallback) {
			var args = new SqlNormalization.ItemCollection<object>();
			var _sqlSelectColumns = this.GetChildren();
			for (int i = 0; i < _sqlSelectColumns.GetCount(); i++) {
				var col = _sqlSelectColumns.ItemAt(i);
				if (col is NullColumn) {
					continue;
				}
				// The index passed is the child's position, which counts skipped NullColumn
				// entries, not the position in args.
				var arg = EvaluateArgument(i, a, col, fallback);
				args.Add(arg);
			}
			var fn = _fn.XY(_formulaEvalContext);
			object result = fn.Evaluate(_functionEvalContext, args.ToArrayOf(typeof(object)));
			if (fn is FunctionTypeOne || fn is SqlNormalization.SqlOperationParser || fn is FunctionTypeThree || fn is SqlNormalization.IsNullFunction || fn is FunctionTypeFive || fn is FunctionTypeSix || fn is FunctionTypeSeven) {
				result = _formulaEvalContext.GetConverter().GetValueAsObject(result, metaInfo.GetDataType(), metaInfo.GetScale(), null);
			}
			return new SqlNormalization.DataValueWrapper(result, metaInfo.GetDataType(), GetProvider().UsesRsbTime());
		}
		protected virtual object EvaluateArgument(int idx, SqlNormalization.IExpressionCollection a, SqlNormalization.IOperand col, bool fallback) {
			// A child that yields no node becomes a null argument.
			SqlNormalization.IValueNode v = EvaluateChild(col, a, fallback);
			if (v != null) {
				return v.GetValue();
			}
			return null;
		}
		protected SqlNormalization.IValueNode EvaluateChild(SqlNormalization.IOperand col, SqlNormalization.IExpressionCollection a, bool fallback) {
			// Selects the child's path: EvaluateValue for the source-value path, and lw for the
			// regular path.
			if (fallback) {
				return col.EvaluateValue(a);
			}
			return col.lw(a);
		}
		protected EvdeFen.Sql.FormulaEvaluationContext GetFormulaContext() {
			return _formulaEvalContext;
		}
		/// <summary>
		/// Forwards connection, comparer and converters to the wrapped context. The base
		/// constructor casts the connection to ConnectionBase, so a context with any other
		/// connection type throws InvalidCastException.
		/// </summary>
		internal sealed class ForwardingContext : SqlNormalization.ProviderEvaluationContext {
			private readonly EvdeFen.Sql.FormulaEvaluationContext _formulaEvalContext;
			public ForwardingContext(EvdeFen.Sql.FormulaEvaluationContext formulaEvalContext):base((ConnectionBase)formulaEvalContext.GetConnection()) {
				this._formulaEvalContext = formulaEvalContext;
			}
			public override EvdeFen.Sql.IDataConnection GetConnection() {
				return _formulaEvalContext.GetConnection();
			}
			public override EvdeFen.Sql.IValueComparer GetComparer() {
				return _formulaEvalContext.GetComparer();
			}
			public override EvdeFen.Sql.IValueConverter GetConverter() {
				return _formulaEvalContext.GetConverter();
			}
			public override EvdeFen.Sql.IValueConverter GetClientConverter() {
				return _formulaEvalContext.GetClientConverter();
			}
			public override EvdeFen.Sql.ICoreTypeConverter GetInvariantTypeConverter() {
				return _formulaEvalContext.GetInvariantTypeConverter();
			}
		}
		/// <summary>
		/// Placeholder child for formulas without parameters. Evaluate does nothing, both value
		/// paths return EmptyResult.u, and ET makes a new instance tied to the same Mk().
		/// </summary>
		private sealed class NullColumn : SqlNormalization.DerivedTableBase {
			public NullColumn(SqlNormalization.IExpressionBase selectColumnRef):base(new EvdeFen.Sql.SqlValueExpression(EvdeFen.Sql.SqlValueType.NULL,(string)null),selectColumnRef,(string)null) {}
			public override void Evaluate(SqlNormalization.IQueryContext paramInfo) {
			}
			public override SqlNormalization.IValueNode lw(SqlNormalization.IExpressionCollection record) {
	return SqlNormalization.EmptyResult.u;
			}
			public override SqlNormalization.IValueNode EvaluateValue(SqlNormalization.IExpressionCollection record) {
	return SqlNormalization.EmptyResult.u;
			}
			protected override SqlNormalization.ISubQuery ET() {
	return new NullColumn(Mk());
			}
		}
		/// <summary>
		/// Used only while XU derives the return type. It forwards everything to the wrapped
		/// context except GetMetadata, which first searches the formula's own children.
		/// </summary>
		private sealed class MetadataContext : EvdeFen.Sql.FormulaEvaluationContext {
			private readonly EvdeFen.Sql.FormulaEvaluationContext _formulaEvalContext;
			private readonly SqlNormalization.ItemCollection<SqlNormalization.IOperand> _selectColumns;
			public MetadataContext(EvdeFen.Sql.FormulaEvaluationContext formulaEvalContext,SqlNormalization.ItemCollection<SqlNormalization.IOperand> selectColumns) {
				this._formulaEvalContext = formulaEvalContext;
				this._selectColumns = selectColumns;
			}
			public override EvdeFen.Sql.IDataConnection GetConnection() {
				return _formulaEvalContext.GetConnection();
			}
			public override EvdeFen.Sql.IValueConverter GetConverter() {
				return _formulaEvalContext.GetConverter();
			}
			public override EvdeFen.Sql.IValueConverter GetClientConverter() {
				return _formulaEvalContext.GetClientConverter();
			}
			public override EvdeFen.Sql.ICoreTypeConverter GetInvariantTypeConverter() {
				return _formulaEvalContext.GetInvariantTypeConverter();
			}
			public override EvdeFen.Sql.IValueComparer GetComparer() {
				return _formulaEvalContext.GetComparer();
			}
			public override EvdeFen.Sql.ColumnInfo GetMetadata(EvdeFen.Sql.SqlColumn column) {
				// A column without a table passes a null table alias, and then a column under any
				// table alias can match.
				var _metaInfo = LookupMetadata(_selectColumns,column.GetAlias(),(column.GetTable() == null) ? null : column.GetTable().GetAlias());
				return ((_metaInfo == null) ? _formulaEvalContext.GetMetadata(column) : _metaInfo);
			}
			public override EvdeFen.Sql.IFunction GetFunction(EvdeFen.Sql.SqlFormulaColumn function) {
				return _formulaEvalContext.GetFunction(function);
			}
			public override bool GetAcceptSourceDateTimeString() {
	return this._acceptSourceDateTimeString;
			}
			public override SqlNormalization.KeyedMap<string,object> GetPreEvaluateValues() {
				return _formulaEvalContext.GetPreEvaluateValues();
			}
			/// <summary>
			/// Searches depth-first: each operand's inner keys are scanned, and any key with child
			/// rows is searched recursively. A leaf matches when it is a non-constant
			/// IJoinCondition whose alias prefix equals the name ignoring case, and the table alias
			/// is blank or equal. The first match wins and is returned at ordinal -1.
			/// </summary>
			private EvdeFen.Sql.MetaInfo LookupMetadata(SqlNormalization.ItemCollection<SqlNormalization.IOperand> columns,string name,string tablename) {
				foreach(SqlNormalization.IOperand column in columns) {
					var columnSelectRecord = column.GetInnerKeys();
					for (int i = 0; i < columnSelectRecord.Length; i++) {
						var col = columnSelectRecord[i];
						var _sqlSelectRecordColumns = col.GetChildRows();
						if (_sqlSelectRecordColumns != null) {
							var found = LookupMetadata(_sqlSelectRecordColumns,name,tablename);
							if (found != null) {
								return found;
							}
						} else {
							if (col is SqlNormalization.IJoinCondition && !col.IsConstant() && SqlNormalization.StringComparisons.EqualsIgnoreCase(col.GetAliasPrefix(), name) && ((SqlNormalization.StringComparisons.IsBlank(tablename) || SqlNormalization.StringComparisons.EqualsIgnoreCase(col.GetTableAlias(), tablename)))) {
								return col.GetMetaInfo(-1, 0);
							}
						}
					}
				}
				return null;
			}
		}
	}
	/// <summary>
	/// The regular path always yields a null value of the column's type. The source path writes a
	/// running counter into the record at this column's ordinal.
	/// </summary>
	internal sealed class RowNumberColumn : SqlNormalization.FormulaColumn {
		private int currentLimit;
		public RowNumberColumn(EvdeFen.Sql.SqlFormulaColumn column, SqlNormalization.ColumnMapping fn, SqlNormalization.IExpressionBase selectColumnRef, EvdeFen.Sql.FormulaEvaluationContext formulaEvalContext):base(column, fn, "_ROW_NUMBER_", selectColumnRef, formulaEvalContext) {
		}
		protected override SqlNormalization.IValueNode EvaluateValue(SqlNormalization.IExpressionCollection a, EvdeFen.Sql.MetaInfo metaInfo) {
			return new SqlNormalization.DataValueWrapper(null,metaInfo.GetDataType(),false);
		}
		protected override SqlNormalization.IValueNode EvaluateSourceValue(SqlNormalization.IExpressionCollection record, EvdeFen.Sql.MetaInfo metaInfo) {
			// The counter starts at 0 and is never reset in this instance, so three source
			// evaluations write 0, 1 and 2.
			record.@is(ResolveOrdinal()).SetOwner(currentLimit++);
			return SqlNormalization.EmptyResult.u;
		}
	}
	internal sealed class CaseColumn : SqlNormalization.FormulaColumn {
		public CaseColumn(EvdeFen.Sql.SqlFormulaColumn column, SqlNormalization.ColumnMapping fn, SqlNormalization.IExpressionBase selectColumnRef, EvdeFen.Sql.FormulaEvaluationContext formulaEvalContext):base(column, fn, "CASE", selectColumnRef, formulaEvalContext) {}
        /// <summary>
        /// Child 0 is the compared operand, followed by pairs of match value and result, with an
        /// optional final result. If child 0 evaluates to EmptyResult.u, each match value is
        /// instead compared with ResultState.v. For example, with six children [x,w1,t1,w2,t2,e], a
        /// miss on w1 and w2 leaves i at 5, so e is used. With five children and no match, the
        /// value stays null.
        /// </summary>
        protected override SqlNormalization.IValueNode EvaluateFormula(SqlNormalization.IExpressionCollection a, EvdeFen.Sql.MetaInfo metaInfo, bool fallback) {
            var _sqlSelectColumns = this.GetChildren();
            var size = _sqlSelectColumns.GetCount();
            bool predicate = false;
            var _first = _sqlSelectColumns.ItemAt(0);
            var firstValue = EvaluateChild(_first, a, fallback);
            // This compares references, so only the EmptyResult.u instance itself switches to the
            // comparison with ResultState.v.
            var isCase = firstValue != SqlNormalization.EmptyResult.u;
            var param = GetProvider();
            object value = null;
            int i = 1;
            // The check i + 1 < size stops at a lone trailing child, which is then treated as the
            // final result rather than a match value.
            for (; i + 1 < size; ) {
                var _current = _sqlSelectColumns.ItemAt(i++);
                var nextValue = EvaluateChild(_current, a, fallback);
                if (isCase) {
                    predicate = firstValue.CompareWith(nextValue, param) == 0;
                } else {
                    predicate = nextValue.CompareWith(SqlNormalization.ResultState.v, param) == 0;
                }
                if (predicate) {
                    var _resultRow = _sqlSelectColumns.ItemAt(i);
                    var _valueResult = EvaluateChild(_resultRow, a, fallback);
                    value = _valueResult.GetValue();
                    break;
                }
                i++;
            }
            // Reached only when nothing matched. i < size means a trailing child remains, and that
            // child is the final result.
            if (!predicate && i < size) {
                var _resultRow = _sqlSelectColumns.ItemAt(i);
                var _valueResult = EvaluateChild(_resultRow, a, fallback);
                value = _valueResult.GetValue();
            }
            // A null value is not converted, so an unmatched CASE with no final result gives a
            // null-valued wrapper of the column's type.
            if (value != null) {
                value = GetFormulaContext().GetConverter().GetValueAsObject(value, metaInfo.GetDataType(), metaInfo.GetScale(), null);
            }
            return new SqlNormalization.DataValueWrapper(value, metaInfo.GetDataType(), param.UsesRsbTime());
        }
    }
	/// <summary>
	/// Always reports BOOLEAN metadata. Its value is the first child's lw result, passed on
	/// unchanged, on both paths and without going through any function.
	/// </summary>
	internal sealed class DistinctFromColumn : SqlNormalization.FormulaColumn {
		public DistinctFromColumn(EvdeFen.Sql.SqlDistinctFromColumn column, SqlNormalization.IExpressionBase selectColumnRef):base((EvdeFen.Sql.SqlColumn)column, selectColumnRef) {}
		protected override EvdeFen.Sql.MetaInfo CreateMetaInfo(SqlNormalization.IQueryContext dataManipulationContext) {
			var intType = EvdeFen.Sql.ResultDataType.BOOLEAN;
			return new EvdeFen.Sql.MetaInfo(-1, "", "", null, null, XZ(), alias, intType.DataType, 0, intType.ColumnSize, intType.Precision, intType.Scale, false, false, false, true, true, false, false, null, null, null);
		}
		/// <summary>
		/// Needs at least one child. That child is evaluated after the base Bind has built the
		/// metadata.
		/// </summary>
		public override void Bind(SqlNormalization.IQueryContext paramInfo) {
			base.Bind(paramInfo);
			GetChildren().ItemAt(0).Evaluate(paramInfo);
		}
		protected override SqlNormalization.IValueNode EvaluateFormula(SqlNormalization.IExpressionCollection a, EvdeFen.Sql.MetaInfo metaInfo, bool fallback) {
			return GetChildren().ItemAt(0).lw(a);
		}
	}
	internal sealed class JsonFunctionColumn : FormulaColumn {
        public JsonFunctionColumn(EvdeFen.Sql.SqlFormulaColumn column, string name, SqlNormalization.ColumnMapping fn, SqlNormalization.IExpressionBase selectColumnRef, EvdeFen.Sql.FormulaEvaluationContext formulaEvalContext):base(column, fn, name, selectColumnRef, formulaEvalContext) {
        }
        /// <summary>
        /// For a first argument that is an IJoinCondition, the function receives a cached
        /// JsonQueryOptions object instead of the string. The string is stored only when a.ik()
        /// differs from the value last stored, and a blank string sends EmptyResult.u instead.
        /// </summary>
        protected override object EvaluateArgument(int idx, SqlNormalization.IExpressionCollection a, SqlNormalization.IOperand col, bool fallback) {
            if (idx == 0 && col is SqlNormalization.IJoinCondition) {
                var colContext = GetCacheColumnContext((SqlNormalization.IJoinCondition)col);
                var execCountIdx = a.ik();
                var hasCount = colContext.IsStored(execCountIdx);
                if (!hasCount) {
                    // Casts the child's value to string, so any other value type throws
                    // InvalidCastException.
                    var key = (string)base.EvaluateArgument(idx, a, col, fallback);
                    if (!SqlNormalization.StringComparisons.IsBlank(key)) {
                        colContext.Store(execCountIdx, key);
                    } else {
                        return SqlNormalization.EmptyResult.u;
                    }
                }
                return colContext.options;
            }
            return base.EvaluateArgument(idx, a, col, fallback);
        }
        public static string[] JsonFunctionNames = new string[] { "JSON_EXTRACT", "JSON_COUNT", "JSON_SUM", "JSON_MIN", "JSON_MAX" };
        /// <summary>
        /// Entries live in the provider's property map, so JsonFunctionColumn instances in one
        /// context share an entry when their first argument renders to the same column text. An
        /// entry is created on first use.
        /// </summary>
        private JsonStateEntry GetCacheColumnContext(SqlNormalization.IJoinCondition col) {
            var context = GetProvider();
            var _columnContextMap = context.GetProperties();
            JsonStateEntry colContext;
            var key = BuildColContextKeyName(col);
            if (_columnContextMap.ContainsKey((object)key)) {
                colContext = (JsonStateEntry)_columnContextMap.v(key);
            } else {
                colContext = new JsonStateEntry();
                _columnContextMap.v(key, (object)colContext);
            }
            return colContext;
        }
        private static string BuildColContextKeyName(SqlNormalization.IJoinCondition col) {
            // The key is a fixed prefix plus the SQL text of a one-column list built from iF() and
            // iZ().
            var c = new EvdeFen.Sql.SqlGeneralColumn(col.iF(), col.iZ());
            var sqlSelectColumns = new EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn>();
            sqlSelectColumns.Add(c);
            var sbd = EvdeFen.Sql.SqlBuilder.CreateBuilder();
    		var colBlock = sbd.BuildColumns(sqlSelectColumns);
            return "JSONCoreFunc:QueryContextStateStoreKey:" + colBlock;
        }
        /// <summary>
        /// Keeps one options object per key. The first Store creates it; later stores call y() on
        /// the existing object before applying the same settings and the new key.
        /// </summary>
        private sealed class JsonStateEntry {
            public JsonQueryOptions options;
            public void Store(int execCountIdx, string key) {
                if (this.options == null) {
                    this.options = new JsonQueryOptions((EngineOptions)null);
                } else {
                    this.options.y();
                }
    			options.y(true);
    			options.Pw("CacheContent=False");
    			options.Pw("FireEventsOnBrackets=True");
    			options.Pw("StringProcessingOptions=1");
    			options.K(key);
                this.execCountIdx = execCountIdx;
            }
            public bool IsStored(int execCountIdx) {
                return this.execCountIdx == execCountIdx;
            }
            /// <summary>
            /// -1 makes IsStored false until the first Store, unless ik() itself returns -1.
            /// </summary>
            private int execCountIdx = -1;
        }
    }
    /// <summary>
    /// Only the Instance field holds an object, since the constructor is private and used only
    /// there.
    /// </summary>
    internal class DefaultHolder {
        private enum Placeholder {Default,Other}
        private DefaultHolder.Placeholder _type;
        private DefaultHolder(DefaultHolder.Placeholder type) {
            _type = type;
        }
        public static DefaultHolder Instance = new DefaultHolder(DefaultHolder.Placeholder.Default);
    }
    internal class ConditionSet {
        /// <summary>
        /// Current condition items; Normalize may shrink this list.
        /// </summary>
        private SqlNormalization.ItemCollection<ConditionItem> _columnByTable;
        /// <summary>
        /// Set only by Normalize. IsResolved and IsEmpty dereference it, so they need Normalize to
        /// have run.
        /// </summary>
        private ConditionItem _mergedRecords;
        /// <summary>
        /// Combined with OR whenever two sets are merged or intersected.
        /// </summary>
        private bool _complexedQueryLeftRightJoin;
        public ConditionSet(SqlNormalization.ItemCollection<ConditionItem> m, bool complexedQueryLeftRightJoin) {
            _columnByTable = m;
            _complexedQueryLeftRightJoin = complexedQueryLeftRightJoin;
        }

        /// <summary>
        /// Wraps one new ConditionItem built from these arguments, with the flag false unless
        /// given.
        /// </summary>
        public ConditionSet(bool required, string name, bool? unique, SqlNormalization.KeyedSet clientProvider):this(required,name,unique,clientProvider,false) {}
        public ConditionSet(bool required, string name, bool? unique, SqlNormalization.KeyedSet clientProvider, bool complexedQueryLeftRightJoin):this(new ConditionItem(required,name,unique,false,clientProvider),complexedQueryLeftRightJoin) {
        }
        private ConditionSet(ConditionItem x, bool complexedQueryLeftRightJoin) {
            _columnByTable = new SqlNormalization.ItemCollection<ConditionItem>();
            _columnByTable.Add(x);
            this._complexedQueryLeftRightJoin = complexedQueryLeftRightJoin;
        }
		public bool GetFlag() {
			return _complexedQueryLeftRightJoin;
		}

        /// <summary>
        /// Calls S for every pair across the two sets, and S appends into one shared list. For
        /// example, 2 items and 3 items give 6 calls. Neither input set is changed.
        /// </summary>
        public ConditionSet Merge(ConditionSet lr, SqlNormalization.IQueryContext env) {
            var newColumns = new SqlNormalization.ItemCollection<ConditionItem>();
            foreach (var tbl1 in _columnByTable) {
                foreach (var tbl2 in lr._columnByTable) {
                    tbl1.S(tbl2, newColumns, env);
                }
            }

            return new ConditionSet(newColumns, this._complexedQueryLeftRightJoin || lr._complexedQueryLeftRightJoin);
        }

        /// <summary>
        /// A pair that e cannot combine (null result) keeps both items; otherwise the combined item
        /// is kept. The HashSet drops repeats under ConditionItem's equality, and the result
        /// follows the set's enumeration order, not input order.
        /// </summary>
        public ConditionSet Intersect(ConditionSet rhs) {
            var records = new System.Collections.Generic.HashSet<ConditionItem>();
            foreach (var tbl1 in _columnByTable) {
                foreach (var tbl2 in rhs._columnByTable) {
                    var merged = tbl1.e(tbl2, false);
                    if (merged == null) {
                        records.Add(tbl1);
                        records.Add(tbl2);
                    } else {
                        records.Add(merged);
                    }
                }
            }

            var r = new SqlNormalization.ItemCollection<ConditionItem>();
            foreach (var record in records) {
                r.Add(record);
            }

            return new ConditionSet(r,this._complexedQueryLeftRightJoin || rhs._complexedQueryLeftRightJoin);
        }

        /// <summary>
        /// Folds from the left: each step combines the running item with the next item's lZ()
        /// through S and keeps the first item S produced. The set must have at least one item, and
        /// each S call must add one. With a single item, the result is that item's lZ().
        /// </summary>
        public ConditionSet Reduce(SqlNormalization.IQueryContext context) {
            var first = _columnByTable.ItemAt(0).lZ();
            var newColumns = new SqlNormalization.ItemCollection<ConditionItem>();
            for (int i = 1; i < _columnByTable.GetCount(); i++) {
                first.S(_columnByTable.ItemAt(i).lZ(), newColumns, context);
                first = newColumns.ItemAt(0);
                newColumns.Clear();
            }
            return new ConditionSet(first, this._complexedQueryLeftRightJoin);
        }

        /// <summary>
        /// Folds all items into one with e(other, true) and records whether any item reports lh().
        /// If any does, those items are dropped from the list, but the merged item was still built
        /// from all of them.
        /// </summary>
        public void Normalize() {
            var first = _columnByTable.ItemAt(0);
            var hasErrors = first.lh();


            for (int i = 1; i < _columnByTable.GetCount(); i++) {
                var other = _columnByTable.ItemAt(i);
                hasErrors = hasErrors || other.lh();

                first = first.e(other,true);
            }

            if (hasErrors) {
                SqlNormalization.ItemCollection<ConditionItem> columns = new SqlNormalization.ItemCollection<ConditionItem>();
                foreach (var o in _columnByTable) {
                    if (!o.lh()) {
                        columns.Add(o);
                    }
                }

                _columnByTable = columns;
            }

            _mergedRecords = first;
        }

        public bool IsResolved() {
            // Throws NullReferenceException if Normalize has not run.
            return _mergedRecords.ls();
        }

        public bool IsEmpty() {
            return _mergedRecords.lh();
        }

        public bool HasMultiple() {
            // Counts the current list, which Normalize may have shortened.
            return _columnByTable.GetCount() > 1;
        }

        public SqlNormalization.ItemCollection<ConditionItem> GetItems() {
            return _columnByTable;
        }

        public override string ToString() {
            // Normalizes lazily so the text always comes from a merged item.
            if (_mergedRecords == null) {
                Normalize();
            }
            return _mergedRecords.lU();
        }
    }
}
