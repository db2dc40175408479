/*
 * A plain holder of a name, schema, catalog, kind and position in public fields.
 */
namespace SqlNormalization
{

    class ObjectDescriptor
    {
        public string Name;
        public string Schema;
        public string Catalog;
        public string Kind;
        public int Position;
    }
}
