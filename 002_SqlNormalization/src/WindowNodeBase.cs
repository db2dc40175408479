/*
 * Base class for window value nodes. Each instance takes the next number from a static counter, a
 * lone node reports depth 1, and MarkDone sets the flag that IsDone reports.
 */
namespace SqlNormalization {
    internal abstract class WindowNodeBase : DataValueWrapper, IExpressionNode, IValueNode {
        public WindowNodeBase() : base(counter++, nOn.Mr, false) {
  

            
        }

        public virtual IExpressionNode GetNodeAt(int depth) {
            return depth > 0 ? null : this;
        }

        public virtual int GetDepth() {
            return 1;
        }

        public bool IsDone() {
            return canceled;
        }

                public virtual void MarkDone() {
            canceled = true;
        }

        private static int counter = 0;
        private bool canceled = false;
    }
}
