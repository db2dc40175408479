/*
 * Single GetText call that takes no arguments and returns one string.
 */
namespace SqlNormalization
{
    internal interface IStringProvider
    {
        string GetText();
    }
}
