/*
 * Five public boolean flags; IsOpen and IsClosed start true, the others false.
 */
namespace SqlNormalization {
    internal sealed class ExtendedTableFlags {
        public bool IsOpen = true;
        public bool IsClosed = true;
        public bool IsPending = false;
        public bool IsBusy = false;
        public bool IsFailed = false;
    }
}
