/*
 * Seven public boolean flags; IsNullable and IsUnique start true, and the remaining five start
 * false.
 */
namespace SqlNormalization {
    internal sealed class GroupFlags {
        public bool IsNullable = true;
        public bool IsUnique = true;
        public bool IsPrimary = false;
        public bool IsIndexed = false;
        public bool IsReadOnly = false;
        public bool IsComputed = false;
        public bool IsSorted = false;
    }
}
