/*
 * Counter contract with increment, decrement and a read that returns a long.
 */
namespace SqlNormalization
{
    internal interface ICounter
    {
        void Increment();

        void Decrement();

        long GetValue();
    }
}
