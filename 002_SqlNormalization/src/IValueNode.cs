/*
 * Base value contract: a value, an owner and a tag, a null test, comparison under an
 * IQueryContext, a sort order and an int sentinel.
 */
namespace SqlNormalization
{
    internal interface IValueNode
    {
        object GetValue();

        void SetOwner(object owner);

        void SetTag(object tag);

        bool IsNull();

        int CompareWith(IValueNode other, IQueryContext context);

        int GetSortOrder();

        int GetSentinel();
    }
}
