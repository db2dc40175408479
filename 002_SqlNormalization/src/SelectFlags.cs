/*
 * Five public permission flags; only AllowRead starts true, and all the others start false.
 */
namespace SqlNormalization {
    internal sealed class SelectFlags {
        public bool AllowRead = true;
        public bool AllowWrite = false;
        public bool AllowDelete = false;
        public bool AllowUpdate = false;
        public bool AllowExecute = false;
    }
}
