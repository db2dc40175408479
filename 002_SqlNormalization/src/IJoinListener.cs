/*
 * Public callback that receives a MetaInfoReader and a SqlTable through Filter.
 */
namespace SqlNormalization
{
    public interface IJoinListener
    {
        void Filter(MetaInfoReader reader, EvdeFen.Sql.SqlTable table);
    }
}
