/*
 * Public registry of IReleasable handlers keyed by name, with add, get, remove and RunAndClear.
 */
namespace SqlNormalization
{
    public interface IHandlerRegistry
    {
        void Add(string name, IReleasable handler);

        IReleasable Get(string name);

        void Remove(string name);

        void RunAndClear();
    }
}
