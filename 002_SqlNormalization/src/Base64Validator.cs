/*
 * Accepts any non-string value. A string passes only if StringHelper.pY runs on it without
 * throwing, and any exception becomes a failure that quotes the value.
 */
namespace SqlNormalization {
	using System;
	internal class Base64Validator : IFactory {
		private Base64Validator() {
		}

		public ValidationResult Validate(ValidationContext context, object value, ValueConverter2 converter) {
			bool isString = value is string;
			if (isString) {
				string text = (string)value;
				try {
					StringHelper.pY(text);
				} catch (Exception) {
					return ValidationResult.Failure("Invalid BASE64 value '" + value + "'.");
				}
			}
			return ValidationResult.Success();
		}

		private static Base64Validator instance = new Base64Validator();
	}
}
