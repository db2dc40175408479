/*
 * Time-span slicing mode that collects lower and upper bound expressions by matching each
 * expression's name against two stored strings, then links every lower expression with every upper
 * one. It also holds a table, two date values, a set of extra conditions and a duration in
 * seconds.
 */
using System;
using EvdeFen.Sql;

namespace SqlNormalization {
	internal partial class TimeSpanSlicing : SlicingMode {
		protected override void Validate(SlicingMode.RestrictionKind kind) {
			// Any kind other than TimeSpan is rejected with a plain System.Exception.
			bool invalid = kind != SlicingMode.RestrictionKind.TimeSpan;
			if (invalid) {
				throw new System.Exception("Slicing type should be Restriction.TimeSpan.");
			}
		}
		internal void AddExpressions(ConstantRef expression, bool isLower) {
			// An expression joins r only when isLower is set and its K().iZ() equals
			// GetLowerBound() ignoring case. An upper expression joins l only when that name
			// equals IsRowBased(). Expressions that match neither are dropped.
			bool lower = isLower && StringComparisons.EqualsIgnoreCase(this.GetLowerBound(), ((TypedSlicingExpression<IJoinCondition>)expression).K().iZ());
			if (lower) {
				this.r.Add(expression);
			}
			bool upper = !isLower && StringComparisons.EqualsIgnoreCase(this.IsRowBased(), ((TypedSlicingExpression<IJoinCondition>)expression).K().iZ());
			if (upper) {
				this.l.Add(expression);
			}
			// After each add, every pair in r × l is linked again with y and L. With 2 lowers and
			// 3 uppers that is 6 passes, and pairs linked by earlier calls are linked again.
			using (ItemEnumerator<ConstantRef> lowers = this.r.GetItemEnumerator()) {
				while (lowers.MoveNext()) {
					ConstantRef low = lowers.Current;
					using (ItemEnumerator<ConstantRef> uppers = this.l.GetItemEnumerator()) {
						while (uppers.MoveNext()) {
							ConstantRef high = uppers.Current;
							low.y(low);
							low.L(high);
							high.y(low);
							high.L(high);
						}
					}
				}
			}
		}
		internal void SetTable(EvdeFen.Sql.SqlTable table) {
			this.I = table;
		}
		internal EvdeFen.Sql.SqlTable GetSize() {
			return this.I;
		}
		/// <summary>
		/// Returns true when r has items, and IsRightEmpty returns true when l has items.
		/// </summary>
		internal bool IsLeftEmpty() {
			return !this.r.IsEmpty();
		}
		internal bool IsRightEmpty() {
			return !this.l.IsEmpty();
		}
		internal DateValue GetLeftOperator() {
			return this.dda;
		}
		internal DateValue HasMode() {
			return this.ddb;
		}
		internal void AddCondition(EvdeFen.Sql.SqlExpression condition) {
			this.ddc.Add(condition);
		}
		internal bool ContainsCondition(EvdeFen.Sql.SqlExpression condition) {
			return this.ddc.Contains(condition);
		}
		public long GetDurationSeconds() {
			return this.C;
		}
		public string GetLowerBound() {
			return this.h;
		}
		public string IsRowBased() {
			return this.B;
		}
		public override string ToString() {
			string text;
			// With C = 3600, h "a" and B "b", this gives "<SlicingMode:TimeSpan(3600 s, a/b)>".
			text = "<SlicingMode:" + SlicingMode.RestrictionKind.TimeSpan + "(" + this.C + " s, " + this.h + "/" + this.B + ")>";
			return text;
		}
	}
}
