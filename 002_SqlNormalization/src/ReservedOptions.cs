/*
 * Declares an empty internal class with no fields or methods.
 */
namespace SqlNormalization {
    internal class ReservedOptions {
    }
}
