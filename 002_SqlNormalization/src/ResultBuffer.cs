/*
 * Accumulates integer entries in a growable array, tracking how many are valid and how many are
 * pending. Append merges another buffer's entries onto the end of this one and carries over its
 * failure, if it has one, after EnsureSize has grown the array.
 */
using System;
using SqlNormalization;

namespace SqlNormalization
{
    internal class ResultBuffer
    {
        public ResultBuffer()
        {
            ValidCount = 0;
            PendingCount = 0;
        }

        public void Append(ResultBuffer sqd)
        {
            // Grow before copying so the other buffer's entries fit after this one's. For example,
            // 1000 stored entries plus 100 incoming ones need 1100 slots, so a 1024 array doubles
            // to 2048.
            EnsureSize(sqd.ValidCount + sqd.PendingCount);
            if (sqd.Items != null)
            {
                Clock.ArrayCopy(sqd.Items, 0, Items, ValidCount + PendingCount, sqd.ValidCount + sqd.PendingCount);
            }
            else
            {
                for (int i = 0; i < sqd.ValidCount; i++)
                {
                    Items[ValidCount + PendingCount + i] = 1;
                }
            }
            this.ValidCount += sqd.ValidCount;
            this.PendingCount += sqd.PendingCount;
            // A later failure replaces an earlier one, while a null failure leaves the existing
            // one in place.
            if (sqd.Failure != null)
                this.Failure = sqd.Failure;
        }

        private void EnsureSize(int newsize)
        {
            if (Items == null)
                Items = new int[1024];
            while (Items.Length < newsize + ValidCount + PendingCount)
            {
                if (Items.Length == Int32.MaxValue)
                {
                    //Maximum array length reached
                    break;
                }

                int twiceSize = Items.Length * 2;

                //Fix for overflow
                if (twiceSize < 0)
                    twiceSize = Int32.MaxValue;

                int[] tmp = new int[twiceSize];
                Clock.ArrayCopy(Items, 0, tmp, 0, ValidCount + PendingCount);
                Items = tmp;
            }
        }

        public int ValidCount;
        public int PendingCount;
        public Exception Failure;
        public int[] Items;
    }
}
