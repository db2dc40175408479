/*
 * Builds text from properties and values, and returns the current text.
 */
namespace SqlNormalization
{
    internal interface ITextBuilder
    {
        string Build(IPropertyBag properties, string[] values);

        string GetText();
    }
}
