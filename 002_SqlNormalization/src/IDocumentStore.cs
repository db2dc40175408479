/*
 * Path-addressed document contract. It covers the header, body, footer and current property bags,
 * counted and indexed value access, attributes and object slots. Delete, Insert, Select and
 * Enumerate each come as a ladder of overloads.
 */
namespace SqlNormalization
{
    internal interface IDocumentStore
    {
        IPropertyBag GetHeader();

        IPropertyBag GetBody();

        IPropertyBag GetFooter();

        int GetCount(string path);

        string GetValue(string path);

        string GetValue(string path, int index);

        void SetValue(string path, string value);

        void SetValue(string path, string value, int index);

        void Remove(string path);

        IPropertyBag GetCurrent();

        void Reset();

        void SetAttribute(string path, string value);

        string GetAttribute(string path);

        void Delete(string path);

        /// <summary>
        /// Each Delete overload adds one argument to the one before: first the filter, then a
        /// BatchBase, then options, then headers.
        /// </summary>
        void Delete(string path, IPropertyBag filter);

        void Delete(string path, IPropertyBag filter, BatchBase batch);

        void Delete(string path, IPropertyBag filter, BatchBase batch, IPropertyBag options);

        void Delete(string path, IPropertyBag filter, BatchBase batch, IPropertyBag options, IPropertyBag headers);

        void Insert(string path);

        /// <summary>
        /// Insert follows the same ladder as Delete, with values in place of the filter.
        /// </summary>
        void Insert(string path, IPropertyBag values);

        void Insert(string path, IPropertyBag values, BatchBase batch);

        void Insert(string path, IPropertyBag values, BatchBase batch, IPropertyBag options);

        void Insert(string path, IPropertyBag values, BatchBase batch, IPropertyBag options, IPropertyBag headers);

        IPropertyBag[] Select(string path, IPropertyBag filter);

        IPropertyBag[] Select(string path, IPropertyBag filter, IPropertyBag options);

        /// <summary>
        /// Execute returns an untyped object for a path.
        /// </summary>
        object Execute(string path);

        /// <summary>
        /// These overloads address the store by AuthRequest instead of by path. This Delete ladder
        /// stops at options and has no headers form.
        /// </summary>
        void Delete(AuthRequest request);

        void Delete(AuthRequest request, IPropertyBag filter);

        void Delete(AuthRequest request, IPropertyBag filter, BatchBase batch);

        void Delete(AuthRequest request, IPropertyBag filter, BatchBase batch, IPropertyBag options);

        /// <summary>
        /// Select by AuthRequest mirrors the path-based Select pair, with and without options.
        /// </summary>
        IPropertyBag[] Select(AuthRequest request, IPropertyBag filter);

        IPropertyBag[] Select(AuthRequest request, IPropertyBag filter, IPropertyBag options);

        object GetObject(string key);

        void SetObject(string key, object value);

        /// <summary>
        /// Enumerate returns an IPropertyEnumerator, whose SetStore accepts an IDocumentStore.
        /// </summary>
        IPropertyEnumerator Enumerate(AuthRequest request, IPropertyBag filter);

        IPropertyEnumerator Enumerate(string path, IPropertyBag filter);
    }
}
