/*
 * Orders and keys property bags by their ColumnName value: CompareItems compares the two names
 * with string CompareTo, and GetKey returns the name for lookups.
 */
using System;

using EvdeFen.Sql;

namespace SqlNormalization {
	internal class ColumnNameComparer : ColumnCollectionBase<IPropertyBag> {
		public override int CompareItems(IPropertyBag left, IPropertyBag right) {
			int result;
			// A null on either side counts as equal and returns 0.
			bool missing = left == null || right == null;
			if (!missing) {
				string[] keys = new string[] { "ColumnName" };
				int comparison = 0;
				try {
					for (int i = 0; i < keys.Length; i++) {
						string leftValue = left.jl(keys[i]);
						string rightValue = right.jl(keys[i]);
						comparison = leftValue.CompareTo(rightValue);
						if (comparison != 0) {
							break;
						}
					}
				} catch (CodedException) {
				}
				// If jl throws a CodedException, the loop ends and the last comparison stands,
				// which is 0 when the first lookup fails.
				result = comparison;
			} else {
				result = 0;
			}
			return result;
		}
		protected internal override string GetKey(IPropertyBag item) {
			string key;
			try {
				key = item.jl("ColumnName");
			} catch (CodedException) {
				// Items whose ColumnName cannot be read are keyed by the empty string.
				key = "";
			}
			return key;
		}
	}
}
