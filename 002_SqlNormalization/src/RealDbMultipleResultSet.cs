/*
 * Runs a prepared database command and walks the result sets its reader returns, one at a time,
 * while also exposing the command's output and return parameters. The constructor executes the
 * command at once: if the first result has columns it is wrapped in a RealDbQueryResultSet,
 * otherwise only its records-affected count is kept. Cursor and metadata calls forward to that
 * current wrapper, and NextResult advances the shared reader and builds a new wrapper over it.
 * Output values are read live from the command or from a cache that the CacheSPOutputMode option
 * fills at a chosen moment, so with caching they appear only after that moment.
 */
using EvdeFen.Sql;
using System;
using System.Data;
using System.Data.Common;

namespace SqlNormalization
{
    internal class RealDbMultipleResultSet : EvdeFen.Sql.IResultSet, EvdeFen.Sql.ISPResultSet, EvdeFen.Sql.IMultipleResultSet
    {
        private EvdeFen.Sql.RealDbOption options;
        private RealDbDataAccess dataAccess;
        private EvdeFen.Sql.SpParameterInfo[] outputParameters;
        private KeyedMap<string, object> cachedOutputValues;
        /// <summary>
        /// Shared by the reader and the parameter reads; disposed in Close after the reader.
        /// </summary>
        protected internal System.Data.Common.DbCommand command = null;
        private System.Data.Common.DbDataReader reader = null;
        /// <summary>
        /// Wrapper over the reader's current result; null when the first result had no columns or
        /// after NextResult passes the last result, which makes the cursor methods return false and
        /// GetColumnCount return 0.
        /// </summary>
        private RealDbQueryResultSet currentResultSet = null;
        /// <summary>
        /// Holds the records-affected count only when the first result had no columns; otherwise
        /// the count comes from currentResultSet.
        /// </summary>
        private int rowsAffected = -1;
        private bool convertValues = true;
        private ValueConverter2 converter = null;

        public RealDbMultipleResultSet(System.Data.Common.DbCommand dbCommand, EvdeFen.Sql.QueryParameterCollection parameters, RealDbDataAccess access)
        {
            command = dbCommand;
            dataAccess = access;
            options = access.GetRealDbOptions();
            bool executeResultSet = true;
            int recordsAffected = -1;
            // ExecuteReader runs the command here, so construction itself executes the statement
            // and any failure propagates to the caller unwrapped.
            System.Data.Common.DbDataReader dbDataReader = command.ExecuteReader();
            // FieldCount 0 means the first result carries no rows: e.g. an UPDATE touching 3 rows
            // gives FieldCount 0 and RecordsAffected 3, and GetRowsAffected then returns 3.
            if (dbDataReader.FieldCount <= 0)
            {
                executeResultSet = false;
                recordsAffected = dbDataReader.RecordsAffected;
            }
            reader = dbDataReader;
            if (executeResultSet)
            {
                // The wrapper gets no command, so disposing the command stays with this class's
                // Close; -1 leaves the wrapper's own rows-affected count unknown.
                currentResultSet = new RealDbQueryResultSet(null, dbDataReader, -1, dataAccess);
                currentResultSet.SetConvertValues(convertValues);
            }
            else
            {
                rowsAffected = recordsAffected;
            }
            // Runs whether or not there was a result set, so outputParameters is set to an array
            // here, empty when no output parameters exist.
            outputParameters = parseParameterInfo(parameters);
            // ConnectionAdapter2 connections supply their own date/time settings for output
            // conversion; any other connection, or a null access, gets a fresh default converter.
            if (access != null && access.dataConnection is ConnectionAdapter2)
            {
                converter = ((ConnectionAdapter2)access.dataConnection).GetDateTimeSettings();
            }
            else
            {
                converter = ValueConverter2.Default.CreateConverter();
            }
            // Every mode except no-cache allocates the cache, but only the before-read mode fills
            // it here, while the reader is open and before any row has been read.
            if (options.CacheSPOutputMode != EvdeFen.Sql.RealDbOption.CACHE_MODE_NO_CACHE)
            {
                cachedOutputValues = new KeyedMap<string, object>();
                if (options.CacheSPOutputMode == EvdeFen.Sql.RealDbOption.CACHE_MODE_BEFORE_READ && outputParameters.Length > 0)
                {
                    EvdeFen.Sql.SpParameterInfo[] array = outputParameters;
                    for (int j = 0; j < array.Length; j++)
                    {
                        EvdeFen.Sql.SpParameterInfo spParameterInfo = array[j];
                        cachedOutputValues.put(spParameterInfo.GetParameterName(), dataAccess.ReadParameterValue(command.Parameters[spParameterInfo.GetParameterName()]));
                    }
                }
            }
        }

        /// <summary>
        /// Forwards to the current result set and returns false when there is none; any failure,
        /// including the wrapper's own unsupported-move error, is rethrown as a CodedException
        /// carrying only the formatted message.
        /// </summary>
        public bool Previous()
        {
            bool result;
            try
            {
                if (currentResultSet != null)
                {
                    bool flag = currentResultSet.Previous();
                    result = flag;
                }
                else
                {
                    result = false;
                }
            }
            catch (Exception ex)
            {
                throw new CodedException("RealMultipleResultSet", ErrorFormatter.GetMessage(ex));
            }
            return result;
        }

        /// <summary>
        /// False here means either the end of the current result or no current result; NextResult
        /// must be called to reach later results.
        /// </summary>
        public bool Next()
        {
            bool result;
            try
            {
                if (currentResultSet != null)
                {
                    bool flag = currentResultSet.Next();
                    result = flag;
                }
                else
                {
                    result = false;
                }
            }
            catch (Exception ex)
            {
                throw new CodedException("RealMultipleResultSet", ErrorFormatter.GetMessage(ex));
            }
            return result;
        }

        /// <summary>
        /// Same forwarding and wrapping as Next; RealDbQueryResultSet rejects absolute moves, so
        /// with a current result this always ends in a CodedException.
        /// </summary>
        public bool Absolute(int p)
        {
            bool result;
            try
            {
                if (currentResultSet != null)
                {
                    bool flag = currentResultSet.Absolute(p);
                    result = flag;
                }
                else
                {
                    result = false;
                }
            }
            catch (Exception ex)
            {
                throw new CodedException("RealMultipleResultSet", ErrorFormatter.GetMessage(ex));
            }
            return result;
        }

        /// <summary>
        /// Closes the wrapper, then the shared reader, then the command; errors from disposing the
        /// command are swallowed.
        /// </summary>
        public void Close()
        {
            if (currentResultSet != null)
            {
                currentResultSet.Close();
            }
            if (reader != null)
            {
                reader.Close();
            }
            if (command != null)
            {
                try
                {
                    command.Dispose();
                }
                catch (Exception)
                {
                }
            }
        }

        /// <summary>
        /// Returns null, not an empty array, when there is no current result set.
        /// </summary>
        public EvdeFen.Sql.ColumnInfo[] GetMetadata()
        {
            EvdeFen.Sql.ColumnInfo[] result;
            try
            {
                if (currentResultSet != null)
                {
                    EvdeFen.Sql.ColumnInfo[] array = currentResultSet.GetMetadata();
                    result = array;
                }
                else
                {
                    result = null;
                }
            }
            catch (Exception ex)
            {
                throw new CodedException("RealMultipleResultSet", ErrorFormatter.GetMessage(ex));
            }
            return result;
        }

        /// <summary>
        /// Unlike the cursor methods these forward with no null check and no exception wrapping, so
        /// they need a current result set to exist.
        /// </summary>
        public object GetValue(int columnIndex)
        {
            return currentResultSet.GetValue(columnIndex);
        }

        public object GetValue(int columnIndex, int dataType)
        {
            return currentResultSet.GetValue(columnIndex, dataType);
        }

        public int GetColumnCount()
        {
            int columnCount;
            if (currentResultSet != null)
            {
                columnCount = currentResultSet.GetColumnCount();
            }
            else
            {
                columnCount = 0;
            }
            return columnCount;
        }

        /// <summary>
        /// Prefers the wrapper's count, which is -1 for wrappers built in this class; the stored
        /// count applies only when there is no current result.
        /// </summary>
        public int GetRowsAffected()
        {
            int affected;
            if (currentResultSet != null)
            {
                affected = currentResultSet.GetRowsAffected();
            }
            else
            {
                affected = rowsAffected;
            }
            return affected;
        }

        public void AddNextPageWatcher(INextPageWatcher nextPageWatcher)
        {
        }

        /// <summary>
        /// Advances the shared reader and replaces the current wrapper without closing the old one.
        /// One cache mode fills before the first advance; two others fill only once the last result
        /// has been passed.
        /// </summary>
        public bool NextResult()
        {
            if (options.CacheSPOutputMode == EvdeFen.Sql.RealDbOption.CACHE_MODE_BEFORE_FIRST_RESULT_SET_CLOSE && outputParameters.Length > 0)
            {
                // Filling only while the cache is empty means the first NextResult call captures
                // the values and later calls leave them unchanged.
                if (cachedOutputValues.size() == 0)
                {
                    EvdeFen.Sql.SpParameterInfo[] array = outputParameters;
                    for (int j = 0; j < array.Length; j++)
                    {
                        EvdeFen.Sql.SpParameterInfo spParameterInfo = array[j];
                        cachedOutputValues.put(spParameterInfo.GetParameterName(), dataAccess.ReadParameterValue(command.Parameters[spParameterInfo.GetParameterName()]));
                    }
                }
            }
            // Each later result gets a wrapper even when it has no columns, unlike the
            // constructor's FieldCount check.
            if (reader != null && reader.NextResult())
            {
                currentResultSet = new RealDbQueryResultSet(null, reader, -1, dataAccess);
                currentResultSet.SetConvertValues(convertValues);
            }
            else
            {
                currentResultSet = null;
                // With CloseResultOnEnd the reader is closed as soon as no results remain; Close
                // still calls reader.Close afterwards.
                if (options.CloseResultOnEnd && reader != null)
                {
                    reader.Close();
                }
                // Both modes fill here, after the optional close above; every call that reaches
                // this branch reads the parameters again and rewrites the same keys.
                if ((options.CacheSPOutputMode == EvdeFen.Sql.RealDbOption.CACHE_MODE_AFTER_CLOSE || options.CacheSPOutputMode == EvdeFen.Sql.RealDbOption.CACHE_MODE_BEFORE_ALL_RESULT_SET_CLOSE) && outputParameters.Length > 0)
                {
                    EvdeFen.Sql.SpParameterInfo[] array2 = outputParameters;
                    for (int k = 0; k < array2.Length; k++)
                    {
                        EvdeFen.Sql.SpParameterInfo spParameterInfo2 = array2[k];
                        cachedOutputValues.put(spParameterInfo2.GetParameterName(), dataAccess.ReadParameterValue(command.Parameters[spParameterInfo2.GetParameterName()]));
                    }
                }
            }
            return currentResultSet != null;
        }

        /// <summary>
        /// Checks the current wrapper rather than this object; with no current result it is false.
        /// </summary>
        public bool IsSPResult()
        {
            bool result;
            if (currentResultSet != null && currentResultSet is EvdeFen.Sql.ISPResultSet)
            {
                result = true;
            }
            else
            {
                result = false;
            }
            return result;
        }

        public EvdeFen.Sql.SpParameterInfo[] GetOutputParameters()
        {
            return outputParameters;
        }

        /// <summary>
        /// In no-cache mode the named command parameter is read at call time; otherwise the value
        /// comes from the cache, so it is present only once the selected mode has filled it. Either
        /// way it passes through ConvertOutputValue.
        /// </summary>
        public object GetOutputValue(string name, int inputDataType)
        {
            object inputObject = null;
            if (options.CacheSPOutputMode == EvdeFen.Sql.RealDbOption.CACHE_MODE_NO_CACHE)
            {
                inputObject = dataAccess.ReadParameterValue(command.Parameters[name]);
            }
            else
            {
                inputObject = cachedOutputValues.get(name);
            }
            return ConvertOutputValue(inputObject, inputDataType);
        }

        /// <summary>
        /// Without caching, every command parameter is scanned and the last one with ReturnValue
        /// direction wins, giving null if there is none; with caching, the first descriptor whose
        /// param type is 3 supplies the cache key.
        /// </summary>
        public object GetReturnValue(int inputDataType)
        {
            object inputObject = null;
            if (options.CacheSPOutputMode == EvdeFen.Sql.RealDbOption.CACHE_MODE_NO_CACHE)
            {
                foreach (System.Data.Common.DbParameter dbParameter in command.Parameters)
                {
                    if (dbParameter.Direction == System.Data.ParameterDirection.ReturnValue)
                    {
                        inputObject = dataAccess.ReadParameterValue(dbParameter);
                    }
                }
            }
            else
            {
                for (int i = 0; i < outputParameters.Length; i++)
                {
                    if (outputParameters[i].GetParamType() == 3)
                    {
                        inputObject = cachedOutputValues.get(outputParameters[i].GetParameterName());
                        break;
                    }
                }
            }
            return ConvertOutputValue(inputObject, inputDataType);
        }

        /// <summary>
        /// Builds one descriptor per parameter whose direction is not 0, numbered by its 1-based
        /// position in the full collection; e.g. parameters [in a, out b] give one entry for b at
        /// position 2. Size and precision are fixed at 2000, and a null or input-only collection
        /// yields an empty array.
        /// </summary>
        private EvdeFen.Sql.SpParameterInfo[] parseParameterInfo(EvdeFen.Sql.QueryParameterCollection parameters)
        {
            ItemCollection<EvdeFen.Sql.SpParameterInfo> infos = new ItemCollection<EvdeFen.Sql.SpParameterInfo>();
            if (parameters != null)
            {
                for (int i = 0; i < parameters.Size(); i++)
                {
                    EvdeFen.Sql.QueryParameter queryParameter = parameters.Get(i);
                    if (queryParameter.GetDirection() != 0)
                    {
                        string name = queryParameter.GetName();
                        int dataType = queryParameter.GetDataType();
                        infos.Add(new EvdeFen.Sql.SpParameterInfo(i + 1, name, null, null, null, name, queryParameter.GetDirection(), dataType, 2000, 2000, ColumnSizeCalculator.getScale(dataType), true, false, RealDbDataAccess.GetTypeName(dataType), null, null));
                    }
                }
            }
            EvdeFen.Sql.SpParameterInfo[] result;
            if (infos.GetCount() > 0)
            {
                result = infos.ToArrayOf(typeof(EvdeFen.Sql.ColumnInfo));
            }
            else
            {
                result = new EvdeFen.Sql.SpParameterInfo[0];
            }
            return result;
        }

        /// <summary>
        /// DateTime values are wrapped in DateValue first so the converter sees that type. Type
        /// codes 16 and 23 produce a string, -99 returns the value unchanged, and any other code is
        /// turned into a string and parsed into that type with the scale ColumnSizeCalculator gives
        /// for it.
        /// </summary>
        protected internal object ConvertOutputValue(object inputObject, int inputDataType)
        {
            if (inputObject is DateTime)
            {
                inputObject = new DateValue((DateTime)inputObject);
            }
            object result;
            if (inputDataType == 16 || inputDataType == 23)
            {
                result = converter.ConvertToString(inputObject);
            }
            else
            {
                if (inputDataType == -99)
                {
                    result = inputObject;
                }
                else
                {
                    string toString = converter.ConvertToString(inputObject);
                    result = converter.ConvertToObject(toString, inputDataType, ColumnSizeCalculator.getScale(inputDataType));
                }
            }
            return result;
        }
    }
}
