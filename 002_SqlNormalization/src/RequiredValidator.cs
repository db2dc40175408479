/*
 * Fails for null or an empty string. Any other value passes, including whitespace-only strings and
 * values that are not strings.
 */
namespace SqlNormalization {
	internal class RequiredValidator : IFactory {
		private RequiredValidator() {
		}

		public ValidationResult Validate(ValidationContext context, object value, ValueConverter2 converter) {
			bool missing = value == null || value is string && ((string)value).Length == 0;
			if (missing) {
				return ValidationResult.Failure("Property is required to have a value to establish a connection.");
			}
			return ValidationResult.Success();
		}

		private static readonly RequiredValidator instance = new RequiredValidator();
	}
}
