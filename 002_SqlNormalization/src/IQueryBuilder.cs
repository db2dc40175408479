/*
 * Applies a SqlCriteria using a MetaInfoReader and returns nothing.
 */
using EvdeFen.Sql;
namespace SqlNormalization
{
    internal interface IQueryBuilder
    {
        void Apply(MetaInfoReader reader, EvdeFen.Sql.SqlCriteria criteria);
    }
}
