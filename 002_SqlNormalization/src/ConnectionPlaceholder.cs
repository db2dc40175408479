/*
 * Declares an empty internal class with no members or behavior.
 */
namespace SqlNormalization {
    internal class ConnectionPlaceholder {
    }

}
