/*
 * A non-null string must satisfy PatternMatcher.L for the stored pattern, or it fails with a
 * message naming both the value and the pattern. A new matcher is built on each call, and values
 * that are not strings pass.
 */
namespace SqlNormalization {
	internal class PatternValidator : IFactory {
		private readonly string pattern;

		public ValidationResult Validate(ValidationContext context, object value, ValueConverter2 converter) {
			bool skip = value == null || !(value is string);
			if (skip == false) {
				PatternMatcher matcher = new PatternMatcher(pattern);
				bool matches = matcher.L(value.ToString());
				if (matches == false) {
					return ValidationResult.Failure("Value '" + value + "' does not match required pattern: '" + this.pattern + "'.");
				}
			}
			return ValidationResult.Success();
		}
	}
}
