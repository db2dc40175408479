/*
 * A class whose only constructor is private, so no other code can create an instance.
 */
namespace SqlNormalization
{
    class NonCreatable
    {
        private NonCreatable()
        {
        }
    }
}
