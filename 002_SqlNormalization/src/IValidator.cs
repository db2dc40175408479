/*
 * Validates a string value against a LogFile and returns a bool.
 */
namespace SqlNormalization
{
    internal interface IValidator
    {
        bool Validate(LogFile file, string value);
    }
}
