/*
 * A string passes at once when StringHelper.IsKeyMatch holds against context.q. Otherwise
 * StringHelper.QW must find it among the comma-split entries of context.o, or the failure lists
 * context.o. Values that are not strings always pass.
 */
namespace SqlNormalization {
	internal class ValueListValidator : IFactory {
		private ValueListValidator() {
		}

		public ValidationResult Validate(ValidationContext context, object value, ValueConverter2 converter) {
			bool isString = value is string;
			if (isString) {
				bool matches = StringHelper.IsKeyMatch((string)value, context.q);
				if (matches) {
					return ValidationResult.Success();
				}
				string[] allowed = StringHelper.SplitList(context.o, ",");
				bool found = StringHelper.QW(allowed, (string)value, true);
				if (found == false) {
					return ValidationResult.Failure("The value '" + value + "' is not allowed. " + "Possible values are: '" + context.o + "'");
				}
			}
			return ValidationResult.Success();
		}

		public static ValueListValidator Instance = new ValueListValidator();
	}
}
