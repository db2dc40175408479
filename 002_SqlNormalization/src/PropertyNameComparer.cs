/*
 * Orders and looks up property descriptions held in property bags: items compare by Category and
 * then by Name with string CompareTo and are keyed by Name. A failed index or name lookup becomes
 * a PROPERTY driver exception. PropertyNames holds a fixed list of property field names.
 */
using System;

using EvdeFen.Sql;

namespace SqlNormalization {
	internal class PropertyNameComparer : ColumnCollectionBase<IPropertyBag> {
		public override int CompareItems(IPropertyBag left, IPropertyBag right) {
			int result;
			// A null on either side compares as equal.
			bool missing = left == null || right == null;
			if (!missing) {
				string[] keys = new string[] { "Category", "Name" };
				int comparison = 0;
				// Name is compared only when the categories are equal; a CodedException from jl
				// ends the loop and keeps the comparison so far, for example 0 if Category cannot
				// be read.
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
				result = comparison;
			} else {
				result = 0;
			}
			return result;
		}
		protected internal override string GetKey(IPropertyBag item) {
			string key;
			// Bags whose Name cannot be read are keyed by the empty string, so several such items
			// share one key.
			try {
				key = item.jl("Name");
			} catch (CodedException) {
				key = "";
			}
			return key;
		}
		protected internal override void ThrowIndexOutOfRange(int index) {
			throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.PROPERTY, "Invalid porperty index [{0}].", new object[] { index });
		}
		protected internal override void ThrowKeyNotFound(string name) {
			throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.PROPERTY, "Invalid property name '{0}'.", new object[] { name });
		}
		internal static readonly string[] PropertyNames = new string[] { "Name", "ShortDescription", "Type", "Values", "Default", "Category", "Required", "Value", "IsSessionProperty", "Sensitivity", "PropertyName", "Ordinal", "CatOrdinal", "Hierarchy", "alias", "display", "placeholder", "usercredential" };
	}
}
