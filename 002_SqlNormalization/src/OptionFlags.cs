/*
 * Static tests of single bits in an integer flag word; each method returns true when its bit is
 * set, whatever the other bits hold.
 */
namespace SqlNormalization {
    internal class OptionFlags {
        public static bool HasOptionTwo(int flags) {
            return (flags & 2) > 0;
        }

        /// <summary>
        /// For example, flags 10 (8 + 2) passes this test and HasOptionTwo but fails the four and
        /// sixteen tests.
        /// </summary>
        public static bool HasOptionEight(int flags) {
            return (flags & 8) > 0;
        }

        public static bool HasOptionFour(int flags) {
            return (flags & 4) > 0;
        }

        public static bool HasOptionSixteen(int flags) {
            return (flags & 16) > 0;
        }
    }
}
