/*
 * Single Print call that takes one string and returns nothing.
 */
namespace SqlNormalization
{
    internal interface IPrinter
    {
        void Print(string text);
    }
}
