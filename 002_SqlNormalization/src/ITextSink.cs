/*
 * Sink that takes one AddField call per string field and an EndRow call per row.
 */
namespace SqlNormalization
{
    internal interface ITextSink
    {
        void AddField(string value);

        void EndRow();
    }
}
