/*
 * Exposes a SqlParser array, a rewrite flag and a row limit.
 */
using EvdeFen.Sql;
namespace SqlNormalization
{
    internal interface IParserSet
    {
        SqlParser[] GetParsers();

        bool GetRequiresRewrite();

        int GetRowLimit();
    }
}
