/*
 * Compares two codes by which one appears first in a fixed ranking list.
 */
namespace SqlNormalization {
    internal sealed class ValueOrderChecker {
        private static readonly int[] Order = new int[]{5, 17, 8, 15, 7, 21, 20, 12, 19, 11, 18, 10, 2, 14, 3, 16, 6, 1, 1, 1, 1, 9};
        /// <summary>
        /// Scans Order from the start, returning false at the first entry equal to first and true
        /// at the first entry equal to second. Because first is tested before second, equal
        /// arguments give false, and codes absent from the list also give false. Example: first 8,
        /// second 17 meets 17 at index 1 before 8 at index 2, so it returns true.
        /// </summary>
        public static bool PrefersSecond(int first, int second) {
            for (int e = 0; e < Order.Length; e++) {
                int d = Order[e];
                bool g = d != first;
                if (!g) {
                    return false;
                }

                g = d != second;
                if (!g) {
                    return true;
                }
            }

            return false;
        }
    }
}
