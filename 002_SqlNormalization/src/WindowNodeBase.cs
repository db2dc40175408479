/*
 * Base for window nodes: a single-level node chain and a done flag that only MarkDone sets and
 * nothing here clears. Each instance passes the next counter value to its base.
 */
namespace SqlNormalization {
    internal abstract class WindowNodeBase : DataValueWrapper, IExpressionNode, IValueNode {
        public WindowNodeBase() : base(counter++, nOn.Mr, false) {
  

            
        }

        public virtual IExpressionNode GetNodeAt(int depth) {
            // Any depth of zero or less, including a negative one, returns this node.
            IExpressionNode ret = depth > 0 ? null : this;

            

            return ret;
        }

        public virtual int GetDepth() {
            int ret = 1;

            

            return ret;
        }

        public bool IsDone() {
            bool ret = canceled;

            

            return ret;
        }

                public virtual void MarkDone() {
            canceled = true;
        }

        private static int counter = 0;
        private bool canceled = false;
    }
}
