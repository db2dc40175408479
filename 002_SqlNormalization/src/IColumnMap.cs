/*
 * Exposes a KeyedMap from string keys to ColumnMapEntry values.
 */
namespace SqlNormalization
{
    internal interface IColumnMap
    {
        KeyedMap<string, ColumnMapEntry> GetColumnMap();
    }
}
