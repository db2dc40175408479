/*
 * Four public flags; IsActive and IsEnabled start true, IsDeleted and IsDirty false.
 */
namespace SqlNormalization {
    internal sealed class TableFlags {
        public bool IsActive = true;
        public bool IsEnabled = true;
        public bool IsDeleted = false;
        public bool IsDirty = false;
    }
}
