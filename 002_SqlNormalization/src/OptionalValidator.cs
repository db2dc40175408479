/*
 * Null values pass without any check, and any other value goes to the wrapped RangeValidator,
 * whose result is returned as it is.
 */
namespace SqlNormalization {
	internal class OptionalValidator : IFactory {
		private readonly RangeValidator inner;

		public ValidationResult Validate(ValidationContext context, object value, ValueConverter2 converter) {
			bool hasValue = value != null;
			if (hasValue) {
				return this.inner.Validate(context, value, converter);
			}
			return ValidationResult.Success();
		}
	}
}
