/*
 * Checks that a string converts to the column type named in context.w. It passes when there is no
 * type name, when the value is not a string and fixedType is undefined, or when the resolved type
 * is TypeNull or undefined. Only a CodedException from the converter becomes a failure, and other
 * exceptions propagate.
 */
namespace SqlNormalization {
	internal class TypeValidator : IFactory {
		private const int TypeUndefined = -99;
		private const int TypeNull = 16;

		private int fixedType = TypeUndefined;

		private TypeValidator() {
		}

		public ValidationResult Validate(ValidationContext context, object value, ValueConverter2 converter) {
			string typeName = context.w;
			bool skip = !(value is string) && fixedType == TypeUndefined || StringHelper.IsNullOrEmpty(typeName);
			if (skip == false) {
				int type = fixedType != TypeUndefined ? fixedType : ColumnFactory.e(typeName);
				bool convertible = type != TypeNull && type != TypeUndefined;
				if (convertible) {
					try {
						converter.ConvertToObject((string)value, type, -1);
					} catch (CodedException) {
						return ValidationResult.Failure("Invalid value '" + value + "' for the type '" + typeName + "'.");
					}
				}
			}
			return ValidationResult.Success();
		}

		static TypeValidator instance = new TypeValidator();
	}
}
