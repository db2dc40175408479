/*
 * Join step that can replay rows. When the last fetched row matched, TryFlush queues it. On a
 * miss, the queue is either set up for replay or discarded, and the row may be held. NextRow
 * serves queued rows first while replaying, then the held row, and only then pulls a new row from
 * the join operator. CollectUnmatched restarts replay of whatever is still queued and adds nothing
 * to the output.
 */
namespace SqlNormalization {
    using System.Collections.Generic;
    using EvdeFen.Sql;

    internal class QueuedJoinStep : JoinStep {
        private Queue<IExpressionCollection> pendingRows = new Queue<IExpressionCollection>();
        private IExpressionCollection heldRow = null;
        private bool replaying = false;
        private int remaining = 0;
        private bool firstCall = true;
        private IExpressionCollection lastRow = default(IExpressionCollection);

        internal QueuedJoinStep(IJoinOperator itemMatcher) : base(itemMatcher) {
        }

        private IExpressionCollection NextPending() {
            IExpressionCollection retValue;
            // Dequeues only while replaying with rows left to replay. Otherwise it hands out the
            // held row once and clears it, returning null when none is held.
            if (remaining > 0 && replaying) {
                retValue = pendingRows.Dequeue();
                --remaining;
            } else {
                retValue = heldRow;
                heldRow = null;
            }

            return retValue;
        }

        private bool BufferRow(IExpressionCollection temp, bool hitKey, bool caretBisected) {
            bool retValue;
            // A matched row is queued for later replay and the method returns false.
            if (hitKey) {
                pendingRows.Enqueue(temp);
                retValue = false;
            } else {
                // A miss with the split flag set empties the queue, stops replay and keeps any row
                // already held, returning false. A miss without it holds this row, arms replay of
                // every queued row and returns true.
                if (caretBisected) {
                    pendingRows.Clear();
                    replaying = false;
                    if (null == heldRow) {
                        heldRow = temp;
                    }
                } else {
                    heldRow = temp;
                    replaying = true;
                }

                remaining = pendingRows.Count;
                retValue = !caretBisected;
            }

            return retValue;
        }

        public override bool ShouldEmitOnMiss() {
            return false;
        }

        public override bool IsFirstCall() {
            // True only for the very first call on this instance.
            bool result = firstCall;
            firstCall = false;
            return result;
        }

        public override IExpressionCollection NextRow(IExpressionCollection pkSoFar) {
            IExpressionCollection next = this.NextPending();
            IExpressionCollection tmpRetVal;
            if (null == next) {
                next = base.NextRow(pkSoFar);
            }

            lastRow = next;
            tmpRetVal = next;
            return tmpRetVal;
        }

        public override bool TryFlush(bool hitKey) {
            // The match result fills BufferRow's hitKey parameter, and the caller's hitKey fills
            // its caretBisected parameter.
            return BufferRow(lastRow, IsMatched(), hitKey);
        }

        public override void CollectUnmatched(IExpressionCollection firstAire, ItemCollection<IExpressionCollection> output) {
            remaining = pendingRows.Count;
            replaying = remaining > 0;
        }
    }
}
