/*
 * Lists schema names and looks up one schema string by name.
 */
using EvdeFen.Sql;
namespace SqlNormalization
{
    public interface IKeyLister
    {
        ItemCollection<string> ListSchemas();

        string GetSchema(string name);
    }
}
