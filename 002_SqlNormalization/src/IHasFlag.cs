/*
 * Single-method contract exposing one boolean through GetFlag.
 */
namespace SqlNormalization
{
    internal interface IHasFlag
    {
        bool GetFlag();
    }
}
