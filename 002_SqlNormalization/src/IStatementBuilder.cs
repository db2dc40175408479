/*
 * Statement builder with Begin and Add setup calls and three Build overloads that differ only in
 * their middle argument: a name array, a property bag or a template string. Property bags can be
 * read and set by name.
 */
namespace SqlNormalization
{
    internal interface IStatementBuilder
    {
        void Begin(string name);

        void Add(string name, string type, string value);

        string Build(string name, string[] names, string[] values);

        string Build(string name, IPropertyBag properties, string[] values);

        string Build(string name, string template, string[] values);

        IPropertyBag GetProperties(string name);

        void SetProperties(string name, IPropertyBag properties);
    }
}
