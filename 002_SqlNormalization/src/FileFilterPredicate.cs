/*
 * Predicate type that takes a CodedException and a ResultSinkHandle and returns a bool.
 */
namespace SqlNormalization
{
    internal delegate bool FileFilterPredicate(CodedException error, ResultSinkHandle handle);
}
