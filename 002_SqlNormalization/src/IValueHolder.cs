/*
 * Public holder returning an object value, with a has-value test.
 */
namespace SqlNormalization
{
    public interface IValueHolder
    {
        object GetValue();

        bool HasValue();
    }
}
