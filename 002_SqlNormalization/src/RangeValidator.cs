/*
 * Checks that a string lies within optional inclusive bounds, either by its length when
 * checkLength is set or as a number converted with the column type named in context.w. Only
 * strings are checked. Anything it cannot compare passes: no type name, a non-numeric type, or a
 * null conversion result. A failed conversion is reported as not a valid number, and out-of-range
 * values get a message from BuildMessage.
 */
namespace SqlNormalization {
	using System;
	internal class RangeValidator : IFactory {
		private const int TypeUndefined = -99;
		private const int TypeInteger = 11;
		private const int TypeBigInt = 12;
		private const int TypeFloat = 15;
		private const int TypeDouble = 8;

		/// <summary>
		/// Either bound may be null to leave that side open. A set bound must be boxed as the same
		/// type as the converted value (int for length checks), because the casts below unbox and a
		/// different numeric type throws InvalidCastException.
		/// </summary>
		private readonly object minimum;
		private readonly object maximum;
		private bool checkLength;

		public ValidationResult Validate(ValidationContext context, object value, ValueConverter2 converter) {
			bool isString = value is string;
			if (isString) {
				object converted = null;
				int type = TypeUndefined;
				if (checkLength) {
					type = TypeInteger;
					// Length mode compares the character count; for example, abcd with maximum 3
					// fails.
					converted = ((string)value).Length;
				} else {
					string typeName = context.w;
					bool noType = StringHelper.IsNullOrEmpty(typeName);
					if (noType == false) {
						type = ColumnFactory.e(typeName);
						try {
							converted = converter.ConvertToObject(value, type, -1);
						} catch (Exception) {
							return ValidationResult.Failure("Value '" + value + "' is not a valid number.");
						}
					}
				}
				// Only these four type codes are compared, and TypeDouble is handled by the
				// default branch below.
				bool isNumeric = type == TypeInteger || type == TypeBigInt || type == TypeFloat || type == TypeDouble;
				bool canCompare = converted != null && type != TypeUndefined && isNumeric;
				if (canCompare == false) {
					return ValidationResult.Success();
				}
				bool outOfRange = false;
				switch (type) {
				case TypeInteger:
					{
						int number = (int)converted;
						// Bounds are inclusive, so a number equal to minimum or maximum passes.
						if (minimum != null && number < (int)minimum) {
							outOfRange = true;
						}
						if (maximum != null && number > (int)maximum) {
							outOfRange = true;
						}
						break;
					}
				case TypeBigInt:
					{
						long number = (long)converted;
						if (minimum != null && number < (long)minimum) {
							outOfRange = true;
						}
						if (maximum != null && number > (long)maximum) {
							outOfRange = true;
						}
						break;
					}
				case TypeFloat:
					{
						float number = (float)converted;
						if (minimum != null && number < (float)minimum) {
							outOfRange = true;
						}
						if (maximum != null && number > (float)maximum) {
							outOfRange = true;
						}
						break;
					}
				default:
					{
						double number = (double)converted;
						if (minimum != null && number < (double)minimum) {
							outOfRange = true;
						}
						if (maximum != null && number > (double)maximum) {
							outOfRange = true;
						}
						break;
					}
				}
				if (outOfRange) {
					string message = BuildMessage(value);
					return ValidationResult.Failure(message);
				}
			}
			return ValidationResult.Success();
		}

		/// <summary>
		/// Picks the wording by which bounds are set. Equal bounds give "exactly": with length
		/// bounds 3 and 3, the value ab gives: Length of value 'ab' must be exactly 3 characters.
		/// </summary>
		string BuildMessage(object value) {
			string message;
			string prefix = checkLength ? "Length of value '" + value + "'" : "Value '" + value + "'";
			bool hasBoth = minimum != null && maximum != null;
			if (hasBoth) {
				bool exact = minimum.Equals(maximum);
				if (exact) {
					message = prefix + (checkLength ? " must be exactly " + minimum + " characters." : " must be exactly " + minimum + ".");
				} else {
					string range = (checkLength ? " must be between " + minimum + " and " + maximum + " characters." : " is out of range [" + minimum + ", " + maximum + "].");
					message = prefix + range;
				}
			} else {
				if (minimum != null) {
					message = prefix + (checkLength ? " must not be less than " + minimum + " characters." : " must not be less than " + minimum + ".");
				} else {
					if (maximum != null) {
						message = prefix + (checkLength ? " must not exceed " + maximum + " characters." : " must not be greater than " + maximum + ".");
					} else {
						message = prefix + (checkLength ? " has an invalid length." : " is invalid.");
					}
				}
			}
			return message;
		}
	}
}
