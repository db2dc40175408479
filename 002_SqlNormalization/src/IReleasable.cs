/*
 * Public Reset contract. IHandlerRegistry stores implementations of it by name.
 */
namespace SqlNormalization
{
    public interface IReleasable
    {
        void Reset();
    }
}
