/*
 * Single-method contract that accepts one NodeInfo per Write call.
 */
namespace SqlNormalization
{
    internal interface IArchiveWriter
    {
        void Write(NodeInfo node);
    }
}
