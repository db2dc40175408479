/*
 * Row-counting result set that hands out named IMutableResultSet instances, registers them, loads
 * batches and exposes its IValueConverter.
 */
using EvdeFen.Sql;
namespace SqlNormalization
{
    internal interface IConvertingResultSet : IResultSet, IRowCounter
    {
        IMutableResultSet Acquire(string name);

        void Register(IMutableResultSet resultSet);

        bool LoadNextBatch();

        IValueConverter GetValueConverter();
    }
}
