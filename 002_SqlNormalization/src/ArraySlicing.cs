/*
 * Hands out the slicing mode's jagged string array itself, not a copy.
 */
using EvdeFen.Sql;

namespace SqlNormalization {
	internal partial class ArraySlicing : SlicingMode {
		internal string[][] GetRows() {
			return this.r;
		}
	}
}
