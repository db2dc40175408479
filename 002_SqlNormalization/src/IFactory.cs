/*
 * Validates a value under a ValidationContext using ValueConverter2 and returns a
 * ValidationResult.
 */
namespace SqlNormalization
{
    internal interface IFactory
    {
        ValidationResult Validate(ValidationContext context, object value, ValueConverter2 converter);
    }
}
