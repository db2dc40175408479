/*
 * Represents an ORDER BY, GROUP or OVER clause and holds its order specifications. Which label it
 * gets depends on whether it has a parent element and a partition list. The constructor copies the
 * order list and registers the order and partition expressions through rh. BindArguments lazily
 * creates the ClauseBuilder that most other members delegate to, so it must run before Evaluate,
 * EvaluateValue, GetChildRows and similar calls. specMap links key expressions to order specs, and
 * the two signature methods produce lowercase text keys for the order and partition lists.
 */
namespace SqlNormalization {
    using System;
    using System.Collections.Generic;
    using EvdeFen.Sql;

    internal sealed class OrderingClause : IOrderedBase, IOperand {
        private ClauseBuilder builder;
        private bool partitioned;
        private SqlCollection<SqlOrderSpec> orderSpecs;
        private KeyedMap<IExpressionBase, SqlOrderSpec> specMap;

        public OrderingClause(SqlCollection<SqlExpression> partitionBy, SqlCollection<SqlOrderSpec> orderBy, IExpressionBase parentElement)
            : base(parentElement == null ? partitionBy == null ? "ORDER BY" : "GROUP" : partitionBy == null
                      ? "OVER(ORDER BY)" : "OVER(PARTITION BY)", parentElement) {
            // An empty partition list counts as unpartitioned, although it still selects the GROUP
            // or PARTITION BY label above.
            partitioned = partitionBy != null && partitionBy.Size() > 0;
            // An empty or null order list leaves orderSpecs null, which is what HasOrderSpecs
            // tests. Copying means a later RemoveOrderKey never changes the caller's list.
            if (orderBy != null && orderBy.Size() > 0) {
                orderSpecs = new SqlCollection<SqlOrderSpec>();
                foreach (SqlOrderSpec orderSpec in orderBy) {
                    orderSpecs.Add(orderSpec);
                }
            }

            if (HasOrderSpecs()) {
                foreach (SqlOrderSpec orderSpec in orderSpecs) {
                    rh(orderSpec);
                }
            }

            if (partitioned) {
                foreach (SqlExpression expr in partitionBy) {
                    rh(expr);
                }
            }
        }

        public SqlCollection<SqlOrderSpec> GetOrderSpecs() {
            return orderSpecs;
        }

        public override ItemCollection<IOperand> GetChildRows() {
            return builder.GetChildRows();
        }

        protected override MetaInfo ResolveMetaInfo(int start, int length) {
            return builder.GetMetaInfo(start, length);
        }

        protected override IValueNode ResolveValue(IExpressionCollection lookahead) {
            return builder.lw(lookahead);
        }

        public override void BindArguments(IOperand orig, IOperand newChild) {
            if (builder == null) {
                builder = ClauseBuilder.H(partitioned, XZ(), this, null, null);
            }

            builder.BindArguments(orig, newChild);
            // When a keyed argument is replaced, its order spec is re-keyed to the new argument,
            // so FindOrderSpec and RemoveOrderKey still find it.
            if (orig != null && specMap != null && specMap.ContainsKey(orig)) {
                SqlOrderSpec tmpOrderSpec = specMap.v(orig);
                specMap.u(orig);
                specMap.v(newChild, tmpOrderSpec);
            }
        }

        public override void Evaluate(IQueryContext rs) {
            if (this.HasOrderSpecs()) {
                int[] tmpFactor = new int[orderSpecs.Size()];
                int[] tmpCmp = new int[orderSpecs.Size()];
                int index = 0;
                foreach (SqlOrderSpec tmpOrderSpec in orderSpecs) {
                    // Each key gets a factor of -1 for descending and 1 otherwise. Its null sign
                    // is 1 for nulls-first and -1 otherwise, multiplied by that factor. DESC NULLS
                    // FIRST gives factor -1 and sign -1; ascending without nulls-first gives 1 and
                    // -1.
                    tmpFactor[index] = tmpOrderSpec.GetOrder().Equals(SortOrder.Desc) ? -1 : 1;
                    tmpCmp[index] = tmpOrderSpec.IsNullsFirst() ? 1 : -1;
                    tmpCmp[index] *= tmpFactor[index];
                    ++index;
                }

                builder.L(tmpFactor, tmpCmp);
            }

            builder.Evaluate(rs);
        }

        public override IValueNode EvaluateValue(IExpressionCollection lookahead) {
            return this.builder.d(lookahead);
        }

        public override bool IsConstant() {
            return builder.IsConstant();
        }

        public override bool IsPartitioned() {
            // Also true when Mk() is non-null and reports partitioning. The stored flag covers
            // this clause's own partition list.
            return Mk() != null && Mk().IsPartitioned() || partitioned;
        }

        public override bool HasOrderSpecs() {
            return orderSpecs != null;
        }

        public override bool RequiresOrdering() {
            return Mk() != null && Mk().RequiresOrdering() || builder != null && builder.RequiresOrdering();
        }

        public override bool IsWindowFunction() {
            return Mk() != null && Mk().IsWindowFunction() || builder != null && builder.IsWindowFunction();
        }

        public override void ApplyFilter(IScopeTable rs) {
            if (builder != null) {
                builder.lj(rs);
            }
        }

        public override string GetAliasPrefix() {
            return null;
        }

        public override string GetTableAlias() {
            return null;
        }

        public override int GetMinRank() {
            return Int32.MaxValue;
        }

        public override int GetMaxRank() {
            return Int32.MaxValue;
        }

        internal void MoveKeyToFront(IOperand acsChosen) {
            if (builder == null) {
                return;
            }
            for (int tmpIndex = 0; tmpIndex < builder.GetCount(); ++tmpIndex) {
                IValueNode tmpMatch = builder.ItemAt(tmpIndex);
                IExpressionBase tmpCmpObj = acsChosen;
                // Climbs from acsChosen through the Mk() chain, comparing each element by
                // reference with the builder item. The first match is moved to index 0, and the
                // method returns.
                while (tmpCmpObj.Mk() != null) {
                    if (tmpMatch == tmpCmpObj) {
                        IValueNode tmpMoved = builder.ItemAt(tmpIndex);
                        builder.RemoveAt(tmpIndex);
                        builder.InsertAt(0, tmpMoved);
                        return;
                    }

                    tmpCmpObj = tmpCmpObj.Mk();
                }
            }
        }

        public override IExpressionBase[] GetInnerKeys() {
            return builder.GetInnerKeys();
        }

        public void RemoveOrderKey(IOperand field) {
            // Only keys present in specMap are removed. Removing the last spec sets orderSpecs to
            // null, so HasOrderSpecs becomes false and Evaluate no longer passes sort factors.
            if (this.HasOrderSpecs() && specMap != null && specMap.ContainsKey(field)) {
                SqlOrderSpec tmpMatch = specMap.v(field);
                builder.Remove(field);
                orderSpecs.Remove(tmpMatch);
                if (orderSpecs.Size() == 0) {
                    orderSpecs = null;
                }

                u(tmpMatch);
            }
        }

        public void SetSpecMap(KeyedMap<IExpressionBase, SqlOrderSpec> orderMap) {
            this.specMap = orderMap;
        }

        public SqlOrderSpec FindOrderSpec(IExpressionBase field) {
            // specMap is read without a null check, so SetSpecMap must have been called first.
            return this.specMap.ContainsKey(field) ? this.specMap.v(field) : null;
        }

        public ItemCollection<IOperand> GetKeyList() {
            ItemCollection<IOperand> result;
            // Returns null rather than an empty list when no builder exists or it holds no keys.
            if (builder == null || builder.GetCount() == 0) {
                result = null;
            } else {
                result = new ItemCollection<IOperand>();
                for (int i = 0; i < builder.GetCount(); ++i) {
                    IOperand key = (IOperand) builder.ItemAt(i);
                    result.Add(key);
                }
            }

            return result;
        }

        public string GetSpecSignature() {
            if (orderSpecs == null || orderSpecs.IsEmpty()) {
                return "";
            }

            SqlTextBuilder b = new SqlTextBuilder();
            SqlBuilder tmpBuilder = SqlBuilder.CreateBuilder();
            foreach (SqlOrderSpec spec in orderSpecs) {
                // Each spec adds "expr@order@" followed by "{nulls_first}" or "{}" and ";". The
                // whole text is lowercased, so specs differing only in letter case give equal
                // signatures.
                b.Append(tmpBuilder.BuildExpr(spec.GetExpr()));
                b.Append("@").Append(spec.GetOrder());
                b.Append("@").Append(spec.IsNullsFirst() ? "{nulls_first}" : "{}").Append(";");
            }

            return b.ToString().ToLower();
        }

        public string GetKeySignature() {
            // An unpartitioned clause gives an empty signature. Otherwise the result is each
            // child's XZ() text followed by ";", lowercased.
            if (!this.partitioned) {
                return "";
            }

            SqlTextBuilder b = new SqlTextBuilder();
            using (ItemEnumerator<IOperand> cols = GetChildRows().GetItemEnumerator()) {
                while (cols.MoveNext()) {
                    IExpressionBase col = cols.Current;
                    b.Append(col.XZ()).Append(";");
                }
            }

            return b.ToString().ToLower();
        }
    }
}
