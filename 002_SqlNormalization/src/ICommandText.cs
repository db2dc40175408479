/*
 * Formats text from an IPropertyBag, optionally with string values, and exposes a prefix and a
 * name.
 */
namespace SqlNormalization
{
    internal interface ICommandText
    {
        string Format(IPropertyBag properties, string[] values);

        string Format(IPropertyBag properties);

        string GetPrefix();

        string GetName();
    }
}
