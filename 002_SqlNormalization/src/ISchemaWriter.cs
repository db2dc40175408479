/*
 * Writer with Begin and End pairs for schemas and tables, plus column, key, index and comment
 * writes.
 */
namespace SqlNormalization
{
    internal interface ISchemaWriter
    {
        void BeginSchema(string name);

        void EndSchema();

        void BeginTable(string name);

        void WriteColumn(int type, string name);

        void WriteKey(string name);

        void WriteIndex(string name);

        void EndTable();

        void WriteComment(string text);
    }
}
