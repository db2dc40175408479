/*
 * Declares a class whose only member is an empty constructor.
 */
namespace SqlNormalization
{
    internal class ConnectionDefaults
    {
        public ConnectionDefaults()
        {
        }
    }
}
