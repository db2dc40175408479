/*
 * Enumerable of IPropertyBag with its own cursor: move, move-to, current, first and last. It also
 * has a store link, reset, error setting, a more-items test, and paging through page size, offset
 * and limit.
 */
using System.Collections;
using System.Collections.Generic;
namespace SqlNormalization
{
    internal interface IPropertyEnumerator : IEnumerable<IPropertyBag>, IEnumerable
    {
        bool MoveNext();

        bool MoveTo(int index);

        IPropertyBag GetCurrent();

        IPropertyBag GetFirst();

        void SetStore(IDocumentStore store);

        void Reset();

        void SetError(CodedException error);

        IPropertyBag GetLast();

        bool HasMore();

        int GetPageSize();

        void SetPageSize(int size);

        int GetOffset();

        void SetOffset(int offset);

        int GetLimit();

        void SetLimit(int limit);
    }
}
