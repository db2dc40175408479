/*
 * Declares an internal class that has no members.
 */
namespace SqlNormalization
{
    internal class EmptyHolder
    {
    }
}
