/*
 * Shared Int64 values; MaxUInt is 4294967295, the largest unsigned 32-bit value.
 */
using System;
using System.Security.Principal;

namespace SqlNormalization {
    internal sealed class NumericBounds {
        public static Int64 Zero = 0x0000000000000000L;
        public static Int64 MaxUInt = 0x00000000FFFFFFFFL;
        public static Int64 One = 0x0000000000000001L;
    }
}
