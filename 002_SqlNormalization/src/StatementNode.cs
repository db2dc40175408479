/*
 * Builds a tree node that pairs a TNode with a SQL statement and a list of child visitor targets.
 * Visiting is post-order: every child is visited before this node's value is dispatched. Apply
 * first registers this statement's tables with the planner at the depth given by the GetInner
 * chain. It then walks StatementNode children so each child's ApplyAt runs before its parent's,
 * and finally tells the planner to keep alias case.
 */
using System;
using EvdeFen.Sql;

namespace SqlNormalization
{
	internal abstract class StatementNode<TNode> : DelegatingVisitor<TNode>
    {
		#region members
		private ItemCollection<IVisitorTarget<TNode>> children;
		private SqlStatement statement;
		private TNode node;
		#endregion
		
		#region constructor
		protected StatementNode(TNode a, SqlStatement b, IVisitorTarget<TNode> cb) 
			: base(cb) {
			children	= new ItemCollection<IVisitorTarget<TNode>>();
			statement	= b;
			node		= a;
		}
		#endregion
		
		#region members
		
		private SqlTable FindTable() {
			return GetStatementTable(GetStatement());
		}

		#endregion
		
		#region accessors
		
		internal TNode GetNode() {
			return node;
		}

		public ItemCollection<IVisitorTarget<TNode>> GetChildren() {
			return children;
		}
		
		public SqlStatement GetStatement() {
			return statement;
		}

		#endregion
		
		#region helpers
		protected int CountDepth() {
			int depth = 0;
            // Counts links in the GetInner chain. A node with no inner node gets 0, and one whose
            // inner node has no inner node of its own gets 1.
            for (
                var tmp = GetInner();
                tmp != null;
                ++depth, tmp = tmp.GetInner() 
                )
            {
            }
			return depth;
		}

		#endregion
		
		#region methods of EnumerableExprSuper
		
		protected void ClearChildren() {
			// Any exception from ClearCollection, including from an override, is swallowed. The
			// caller continues, and the children may be left uncleared.
			try {
				ClearCollection(children); 
			} catch(Exception) {
			}
		}

		protected virtual void ClearCollection(ItemCollection<IVisitorTarget<TNode>> items) {
            items.Clear();
		}

        protected override void Accept<L>(IEvaluator<L, TNode> a)
        {
            foreach (IVisitorTarget<TNode> child in GetChildren())
            {
                child.VisitNode<L>(a);
            }
            // Children are visited first; only then is this node's own value dispatched.
            a.Dispatch2222(this, this.GetNode());
		}

		#endregion

		#region methods of SqlStatementBuilder

		public void Apply(IQueryPlanner planner) {
			ApplyTables(planner);
            ApplyRecursive(0, planner);
            planner.SetKeepAliasCase(true);
		}

		public void ApplyTables(IQueryPlanner planner) {
			ItemCollection<SqlTable> tables = GetTables(planner, GetStatement());
			planner.SetTablesAtLevel(this.CountDepth(), tables);
		}

        private void ApplyRecursive(int depth, IQueryPlanner planner)
        {
            foreach (object obj in GetChildren())
            {
                var child = (IVisitorTarget<TNode>) obj;
                // Children that are not StatementNode instances are skipped and never get ApplyAt.
                // Depth here starts at 0 for the node Apply is called on, whatever CountDepth
                // returns.
                if (child is StatementNode<TNode>)
                {
                    ((StatementNode<TNode>)child).ApplyRecursive(depth + 1, planner);
                }
            }
            this.ApplyAt(depth, planner);
        }

		protected virtual ItemCollection<SqlTable> GetTables(IQueryPlanner planner, SqlStatement st) {
			ItemCollection<SqlTable> list = new ItemCollection<SqlTable>();
            SqlTable table = this.FindTable();
            // A statement without a table yields an empty list, not a null entry.
            if (table != null)
            {
                list.Add(table);
            }
            return list;
		}
        protected abstract void ApplyAt(int depth, IQueryPlanner planner);

		protected virtual SqlTable GetStatementTable(SqlStatement st) {
			return st.GetTable();
		}

        #endregion

    }
}
