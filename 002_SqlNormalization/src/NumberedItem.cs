/*
 * Adds a Number, starting at 1, to an ItemBase, and hands its text form to an ItemDescriber given
 * both.
 */
using System.Xml.Serialization;

namespace SqlNormalization {
    internal class NumberedItem : ItemBase {
        internal int Number = 1;
        internal NumberedItem() {}
        public override string ToString(){ ItemDescriber describer = new ItemDescriber((ItemBase)this, Number); return describer.ToString(); }
    }
} // namespace SqlNormalization
