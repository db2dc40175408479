/*
 * Reader contract with a per-cell native-value test and a chunk read that returns buffer, offset,
 * length and Encoding through out parameters.
 */
using System.Text;
namespace SqlNormalization
{
    internal interface IByteReader
    {
        bool HasNativeValue(int row, int column);

        bool ReadBinaryChunk(int column, out byte[] buffer, out int offset, out int length, out Encoding encoding);
    }
}
