using System;

namespace SqlNormalization
{
    /// <summary>
    /// Array and time helpers, with the members that the files in the build call.
    /// </summary>
    internal static class Clock
    {
        /// <summary>
        /// Copies length items from source (at sourceIndex) to destination (at destinationIndex).
        /// </summary>
        internal static void ArrayCopy(Array source, int sourceIndex, Array destination, int destinationIndex, int length)
        {
            Array.Copy(source, sourceIndex, destination, destinationIndex, length);
        }

        internal static void L(Array source, int sourceIndex, Array destination, int destinationIndex, int length)
        {
            ArrayCopy(source, sourceIndex, destination, destinationIndex, length);
        }
    }
}
