/*
 * Channel-based writer: writes byte data with a last flag, reports an Exception per channel, and
 * flushes.
 */
using System;
namespace SqlNormalization
{
    internal interface IChunkWriter
    {
        void Flush();

        void Write(int channel, byte[] data, bool last);

        void Fail(int channel, Exception error);
    }
}
