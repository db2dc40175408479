/*
 * Turns a fresh GUID's 32-bit hash code into a lowercase hexadecimal identifier string.
 */
namespace SqlNormalization
{

    class IdGenerator
    {
        public static string GenerateId()
        {
            return System.Guid.NewGuid().GetHashCode().ToString("x");
        }
    }
}
