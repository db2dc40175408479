/*
 * Five public boolean flags; IncludeNulls and IncludeCount start true, the other three false.
 */
namespace SqlNormalization {
    internal sealed class JoinFlags {
        public bool IncludeNulls = true;
        public bool IncludeCount = true;
        public bool UseIndex = false;
        public bool IsOrdered = false;
        public bool IsCached = false;
    }
}
