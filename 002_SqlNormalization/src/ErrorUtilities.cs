/*
 * Empty internal class with no members and no state.
 */
using EvdeFen.Sql;

namespace SqlNormalization {
    internal class ErrorUtilities {
    }
}
