/*
 * Rewrites parsed SQL statements through SqlModifier subclasses that override Visit hooks, plus a
 * string cache. OrderByRewriter resolves ORDER BY aliases against the select list and returns null
 * for items that sort by a constant string or by a table-less, single-constant subquery.
 * CriteriaRewriter turns CASE formulas used as conditions into comparisons with 1.
 * SubQueryRewriter replaces subqueries in the column and ORDER BY clauses with built subquery
 * columns. SqlNameCache holds strings in a KeyedMap under keys that compare characters from either
 * a string or a SqlTextBuilder.
 */
using EvdeFen.Sql;
using SqlNormalization;

namespace SqlNormalization {
  internal sealed class OrderByRewriter : SqlModifier {
    /// <summary>
    /// A plain column reference is first resolved by alias: exactly one evaluatable select-list
    /// match replaces it, otherwise the spec is kept. A wildcard matches any alias, so ORDER BY x
    /// over SELECT x, * finds two matches and keeps the spec. A bare or wrapped subquery with no
    /// table and one constant column gives null, as does any evaluatable expression whose value
    /// type is STRING.
    /// </summary>
    protected override SqlOrderSpec Visit(SqlOrderSpec orderSpec) {
      SqlExpression expression = orderSpec.GetExpr();
      bool flag = expression is SqlGeneralColumn;
      if (flag) {
        string alias = ((SqlGeneralColumn)expression).GetAlias();
        // The comparer is one static instance, so its alias must be set right before FetchElement
        // uses it.
        AliasComparer.SetAlias(alias);
        SqlCollection<SqlColumn> matches = new SqlCollection<SqlColumn>();
        SqlUtilities.FetchElement<SqlColumn>(_statement.GetColumns(), matches, AliasComparer);
        flag = matches.Size() != 1 || !matches.Get(0).IsEvaluatable();
        if (flag) {
          return orderSpec;
        }
        expression = matches.Get(0).GetExpr();
      }
      SqlQueryStatement sqlQueryStatement = null;
      flag = expression is SqlSubQueryExpression;
      if (flag) {
        sqlQueryStatement = ((SqlSubQueryExpression)expression).GetQuery();
      } else {
        flag = expression is SqlSubQueryColumn;
        if (flag) {
          // A SqlSubQueryColumn is expected to wrap a SqlSubQueryExpression; any other wrapped
          // expression makes this cast throw.
          SqlSubQueryExpression sqlSubQueryExpression = (SqlSubQueryExpression)((SqlSubQueryColumn)expression).GetExpr();
          sqlQueryStatement = sqlSubQueryExpression.GetQuery();
        }
      }
      flag = sqlQueryStatement != null && SqlUtilities.IsNoTable(sqlQueryStatement.GetTableName());
      if (flag) {
        SqlCollection<SqlColumn> columns = sqlQueryStatement.GetColumns();
        flag = columns.Size() != 1 || !SqlUtilities.IsConstantColumn(columns.Get(0));
        if (!flag) {
          return null;
        }
      }
      flag = expression.IsEvaluatable() && expression.Evaluate().GetValueType() == SqlValueType.STRING;
      if (!flag) {
        return orderSpec;
      }
      return null;
    }

    private static ColumnAliasComparer<SqlColumn> AliasComparer = new ColumnAliasComparer<SqlColumn>();

    /// <summary>
    /// Matches a column whose alias key-matches the stored alias, or any wildcard column; a null
    /// column never matches.
    /// </summary>
    private sealed class ColumnAliasComparer<T> : ISqlElementComparable<T> where T : SqlColumn {
      private string _alias;

      public void SetAlias(string alias) {
        _alias = alias;
      }

      public int CompareTo(T column) {
        bool flag = column == null;
        if (flag) {
          return -1;
        }
        flag = StringHelper.IsKeyMatch(_alias, column.GetAlias());
        if (flag) {
          return 0;
        }
        flag = column is SqlWildcardColumn;
        if (flag) {
          return 0;
        }
        return -1;
      }
    }
  }

	internal sealed class CriteriaRewriter : SqlModifier
  {
    /// <summary>
    /// Only in the CRITERIA clause, a CASE formula with a non-zero, even parameter count whose last
    /// parameter is a SqlCriteria gets NUMBER 1 and NUMBER 0 appended (2 parameters become 4)
    /// before the base visitor runs.
    /// </summary>
    protected override SqlColumn Visit(SqlColumn column)
    {
      bool flag = _clause != CLAUSE_TYPE.CRITERIA || !IsCaseFormula(column);
      if (!flag)
      {
        SqlFormulaColumn sqlFormulaColumn = (SqlFormulaColumn)column;
        SqlCollection<SqlExpression> parameters = sqlFormulaColumn.GetParameters();
        flag = parameters.Size() > 0 && parameters.Size() % 2 == 0;
        if (flag)
        {
          SqlExpression sqlExpression = parameters.Get(parameters.Size() - 1);
          flag = sqlExpression is SqlCriteria;
          if (flag)
          {
            parameters.Add(new SqlValueExpression(SqlValueType.NUMBER, "1"));
            parameters.Add(new SqlValueExpression(SqlValueType.NUMBER, "0"));
          }
        }
      }
      return base.Visit(column);
    }
    /// <summary>
    /// CASE-formula operands of a plain condition become "formula = 1", and a new SqlCondition is
    /// built only when an operand changed by reference. "formula IS TRUE" becomes "formula = 1"
    /// only when the right side is the exact shared true instance, since it is compared by
    /// reference.
    /// </summary>
    protected override SqlConditionNode Visit(SqlConditionNode node)
    {
      bool flag = node is SqlCondition;
      if (flag)
      {
        SqlCondition condition = (SqlCondition)node;
        SqlExpression left = WrapCaseFormula(condition.GetLeft());
        SqlExpression right = WrapCaseFormula(condition.GetRight());
        flag = left != condition.GetLeft() || right != condition.GetRight();
        if (flag)
        {
          node = new SqlCondition(left, condition.GetLogicOp(), right);
        }
      }
      else
      {
        flag = node is SqlCriteria;
        if (flag)
        {
          SqlCriteria criteria = (SqlCriteria)node;
          flag = IsCaseFormula(criteria.GetLeft()) && criteria.GetOperator() == ComparisonType.IS && criteria.GetRight() == SqlValueExpression.GetTrueValueInstance();
          if (flag)
          {
            node = new SqlCriteria(criteria.GetLeft(), ComparisonType.EQUAL, new SqlValueExpression(SqlValueType.NUMBER, "1"));
          }
        }
      }
      return base.Visit(node);
    }
		private SqlExpression WrapCaseFormula(SqlExpression expression)
    {
      bool flag = IsCaseFormula(expression);
      if (flag)
      {
        return new SqlCriteria(expression, ComparisonType.EQUAL, new SqlValueExpression(SqlValueType.NUMBER, "1"));
      }
      return expression;
    }
    /// <summary>
    /// True only for a formula column whose name key-matches "CASE"; any other expression,
    /// including null, fails the type test.
    /// </summary>
    private bool IsCaseFormula(SqlExpression expression)
    {
      return expression is SqlFormulaColumn sqlFormulaColumn && StringHelper.IsKeyMatch("CASE", sqlFormulaColumn.GetColumnName());
    }
  }

	internal sealed class SqlNameCache
	{
		/// <summary>
		/// _lookupKey is reused on every call and points at the caller's builder. A new
		/// string-backed CacheKey is therefore made for the stored entry, since storing the lookup
		/// key would let the next SetSource change that entry's key.
		/// </summary>
		public string GetCachedText(SqlTextBuilder builder)
		{
			_lookupKey.SetSource(builder);
			string text = _cache.v(_lookupKey);
			bool flag = text != null;
			string text2;
			if (flag)
			{
				text2 = text;
			}
			else
			{
				text2 = builder.ToString();
				_cache.v(new CacheKey(text2), text2);
			}
			return text2;
		}

		private readonly KeyedMap<CacheKey, string> _cache = new KeyedMap<CacheKey, string>();
		private readonly CacheKey _lookupKey = new CacheKey();

		/// <summary>
		/// Reads characters from a string or, when no string is set, from a builder; setting either
		/// source clears the other and the cached hash.
		/// </summary>
		private sealed class CacheKey
		{
			private SqlTextBuilder _builder;
			private string _text;
			private int _length;
			private int _hash = 0;
			private bool _hashComputed = false;

			internal CacheKey()
			{
			}

			internal CacheKey(string text)
			{
				SetText(text);
			}

			internal void SetSource(SqlTextBuilder builder)
			{
				_builder = builder;
				_length = builder.P();
				_text = null;
				_hash = 0;
				_hashComputed = false;
			}

			internal void SetText(string text)
			{
				_text = text;
				_length = text.Length;
				_builder = null;
				_hash = 0;
				_hashComputed = false;
			}

			/// <summary>
			/// Computes 31 * hash + char over the first _length characters and caches the result;
			/// "AB" gives 31 * 65 + 66 = 2081. Both source kinds use the same formula, so equal
			/// text gives equal hashes.
			/// </summary>
			public override int GetHashCode()
			{
				bool flag = _hashComputed;
				if (!flag)
				{
					_hash = 0;
					for (int i = 0; i < _length; i++)
					{
						_hash = 31 * _hash + CharAt(i);
					}
					_hashComputed = true;
				}
				return _hash;
			}

			/// <summary>
			/// Keys are equal when their lengths match and every character matches, whichever
			/// source each one reads from.
			/// </summary>
			public override bool Equals(object obj)
			{
				bool flag = obj is CacheKey;
				if (!flag)
				{
					return false;
				}
				CacheKey other = (CacheKey)obj;
				flag = _length == other._length;
				if (!flag)
				{
					return false;
				}
				for (int i = 0; i < _length; i++)
				{
					flag = CharAt(i) == other.CharAt(i);
					if (!flag)
					{
						return false;
					}
				}
				return true;
			}

			private char CharAt(int index)
			{
				bool flag = _text == null;
				if (!flag)
				{
					return _text[index];
				}
				return _builder.S(index);
			}
		}
	}

	internal sealed class SubQueryRewriter : SqlModifier
	{
		/// <summary>
		/// In the COLUMNS or ORDERBY clause, a subquery expression becomes a SqlSubQueryColumn
		/// holding the SqlBuilder text and the original expression, and it is returned without
		/// calling the base visitor. In every other clause the base visitor handles it.
		/// </summary>
		protected override SqlExpression Visit(SqlExpression expression)
		{
			bool flag = expression is SqlSubQueryExpression && (_clause == CLAUSE_TYPE.COLUMNS || _clause == CLAUSE_TYPE.ORDERBY);
			SqlExpression sqlExpression;
			if (flag)
			{
				SqlSubQueryExpression query = (SqlSubQueryExpression)expression;
				sqlExpression = new SqlSubQueryColumn(SqlBuilder.CreateBuilder().Build(query.GetQuery()), false, query);
			}
			else
			{
				sqlExpression = base.Visit(expression);
			}
			return sqlExpression;
		}
	}
}
