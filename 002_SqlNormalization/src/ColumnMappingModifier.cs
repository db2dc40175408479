/*
 * ColumnMappingModifier rewrites column references through an ordered rule list. It keeps the
 * first rewrite that IsUnsupportedRewrite accepts, then lets the base visitor continue on the
 * result. ColumnMappingRule instances are asked through CanRewriteColumn and RewriteColumn, each
 * with a fresh context that carries the current clause. Other rules are asked through
 * IsMappedColumn and MapColumnExpression, and only on plain column visits.
 */
using System.Collections;
using System.Collections.Generic;

using EvdeFen.Sql;

namespace SqlNormalization
{
	internal sealed class ColumnMappingModifier : SqlModifier
	{
		private readonly IList<ColumnMapping2> rules;
		private IFunctionResolver resolver;

		public ColumnMappingModifier(IList<ColumnMapping2> rules, IFunctionResolver resolver)
		{
			this.rules = rules;
			this.resolver = resolver;
		}

		protected override SqlExpression Visit(SqlExpression expr)
		{
			// Formula columns reach only ColumnMappingRule rules here. A rejected or absent
			// rewrite leaves expr unchanged for base.Visit.
			if(expr is SqlFormulaColumn)
			{
				foreach(var rule in rules)
				{
					if(rule is ColumnMappingRule)
					{
						var rule2 = (ColumnMappingRule)(rule);
						var p = new ColumnMappingContext();
						p.Clause = _clause;
						
						var col = (SqlColumn)(expr);
						
						if(rule2.CanRewriteColumn(col, p))
						{
							var result = rule2.RewriteColumn(col, p);
							
							if(!IsUnsupportedRewrite(col, result))
							{
								expr = result;
								break;
							}
						}
					}
				}
			}
			
			return base.Visit(expr);
		}

		protected override SqlColumn Visit(SqlColumn col)
		{
			foreach(var rule in rules)
			{
				if(rule is ColumnMappingRule)
				{
					var rule2 = (ColumnMappingRule)(rule);
					var p = new ColumnMappingContext();
					p.Clause = _clause;
					
					if(rule2.CanRewriteColumn(col, p))
					{
						var result = (SqlColumn)(rule2.RewriteColumn(col, p));
						
						if(!IsUnsupportedRewrite(col, result))
						{
							col = result;
							break;
						}
					}
				}
				else
				{
					if(rule.IsMappedColumn(col))
					{
						var mapped = (SqlColumn)(rule.MapColumnExpression(col));
						
						if(!IsUnsupportedRewrite(col, mapped))
						{
							col = mapped;
							break;
						}
					}
				}
			}
			
			return base.Visit(col);
		}

		/// <summary>
		/// A rewrite is rejected only when a resolver is set, the replacement is a formula column,
		/// and its resolved function is not server-side. A column matched by any FormulaRewriters
		/// rewriter is always accepted, and with no resolver every rewrite is accepted.
		/// </summary>
		private bool IsUnsupportedRewrite(SqlColumn column, SqlExpression replacement)
		{
			bool ret;
			
			if(this.IsRewriterColumn(column))
			{
				ret = false;
			}
			else if(resolver != null && replacement is SqlFormulaColumn)
			{
				var function1 = resolver.ResolveFunction((SqlFormulaColumn)(replacement), false);
				
				if(function1.IsServerSideFunction())
				{
					ret = false;
				}
				else
				{
					ret = true;
				}
			}
			else
			{
				ret = false;
			}
			
			return ret;
		}

		private bool IsRewriterColumn(SqlColumn column)
		{
			using(var rewriters = FormulaRewriters.Rewriters.GetItemEnumerator())
			{
				while(rewriters.MoveNext())
				{
					if(rewriters.Current.IsMappedColumn(column))
					{
						return true;
					}
				}
			}
			
			return false;
		}
	}
}
