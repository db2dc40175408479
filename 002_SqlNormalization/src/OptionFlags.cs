/*
 * Static helpers that each test one bit of an integer flag word, returning true when bit value 2,
 * 4, 8 or 16 is set; flags 10, for example, sets 2 and 8.
 */
namespace SqlNormalization {
    internal class OptionFlags {
        public static bool HasOptionTwo(int flags) {
            bool isSet = (flags & 2) > 0;
            return isSet;
        }

        public static bool HasOptionEight(int flags) {
            bool isSet = (flags & 8) > 0;
            return isSet;
        }

        public static bool HasOptionFour(int flags) {
            bool isSet = (flags & 4) > 0;
            return isSet;
        }

        public static bool HasOptionSixteen(int flags) {
            bool isSet = (flags & 16) > 0;
            return isSet;
        }
    }
}
