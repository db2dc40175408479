/*
 * Five public boolean flags; IsVisible and IsEditable start true, the other three false.
 */
namespace SqlNormalization {
    internal sealed class ColumnFlags {
        public bool IsVisible = true;
        public bool IsEditable = true;
        public bool IsRequired = false;
        public bool IsHidden = false;
        public bool IsLocked = false;
    }
}
