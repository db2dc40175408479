/*
 * Wraps a forward-only data reader as a result set and turns raw field values into the library's
 * value types on demand. Column descriptions are built lazily by GetMetadata, through
 * RealDbDataAccess or, when none is given, from the reader's schema table, and they stay cached
 * until NextResult moves on. A value read first fetches the raw field and applies boolean markers
 * and string-to-column-type parsing, then maps date and time values to DateValue, then converts to
 * the requested type code. Conversion failures for type codes listed in the ignoretypeerrors
 * connection property are logged and turned into null instead of being thrown.
 */
using EvdeFen.Sql;
using System;
using System.Data;
using System.Data.Common;

namespace SqlNormalization
{
    internal class RealDbQueryResultSet : EvdeFen.Sql.IResultSet, EvdeFen.Sql.IMultipleResultSet
    {
        private RealDbDataAccess dataAccess;
        private ValueConverter2 converter;
        /// <summary>
        /// converter parses strings into column types on read and formats the string output for
        /// codes 16 and 23; defaultConverter does the final conversion to other requested types.
        /// </summary>
        private ValueConverter2 defaultConverter;
        /// <summary>
        /// null means no conversion errors are ignored, an empty array means every type is ignored,
        /// and otherwise only the listed type codes are.
        /// </summary>
        private int[] ignoredErrorTypes;
        private System.Data.Common.DbCommand command = null;
        /// <summary>
        /// Set to null by Close, after which Next and NextResult return false.
        /// </summary>
        private System.Data.IDataReader reader = null;
        private int rowsAffected = -1;
        /// <summary>
        /// Starts at -1 and rises by one per row read; NextResult resets it.
        /// </summary>
        private int rowIndex = -1;
        private bool convertValues = true;
        /// <summary>
        /// Cached column descriptions, filled by GetMetadata and cleared by NextResult so the next
        /// result is described afresh.
        /// </summary>
        private EvdeFen.Sql.ColumnInfo[] metadata = null;

        private EvdeFen.Sql.SqlStatement sqlStatement;

        public RealDbQueryResultSet(System.Data.Common.DbCommand cmd, System.Data.IDataReader dataReader, int affected, RealDbDataAccess access)
            : this(cmd, dataReader, null, affected, access)
        {
        }

        public RealDbQueryResultSet(System.Data.Common.DbCommand cmd, System.Data.IDataReader dataReader, EvdeFen.Sql.SqlStatement statement, int affected, RealDbDataAccess access)
        {
            reader = dataReader;
            rowsAffected = affected;
            rowIndex = -1;
            dataAccess = access;
            ignoredErrorTypes = null;
            sqlStatement = statement;
            metadata = null;
            command = cmd;
            if (dataAccess != null)
            {
                if (dataAccess.dataConnection is ConnectionAdapter2)
                {
                    converter = ((ConnectionAdapter2)dataAccess.dataConnection).GetDateTimeSettings();
                    defaultConverter = ((ConnectionAdapter2)dataAccess.dataConnection).GetDefaultDateSettings();
                }
                else
                {
                    converter = ValueConverter2.Default.CreateConverter();
                    defaultConverter = ValueConverter2.Default.CreateConverter();
                }
                // A value like "12,4" yields [12, 4]; a "*" anywhere replaces the array with an
                // empty one, meaning every type is ignored, and entries parsed before it are
                // discarded.
                string text = dataAccess.dataConnection.GetConnectionProperty("ignoretypeerrors");
                if (!StringHelper.IsNullOrEmpty(text))
                {
                    string[] array = StringHelper.Split(text, ',');
                    ignoredErrorTypes = new int[array.Length];
                    for (int j = 0; j < array.Length; j++)
                    {
                        string text2 = array[j];
                        if (text2.Equals("*"))
                        {
                            ignoredErrorTypes = new int[0];
                            break;
                        }
                        ignoredErrorTypes[j] = ColumnFactory.parseInt(text2);
                    }
                }
            }
            else
            {
                converter = ValueConverter2.Default.CreateConverter();
                defaultConverter = ValueConverter2.Default.CreateConverter();
            }
        }

        public void SetConvertValues(bool value)
        {
            convertValues = value;
        }

        /// <summary>
        /// The reader moves forward only; the error is reported through ExceptionMessageBuilder,
        /// and false is returned only if that call returns.
        /// </summary>
        public bool Previous()
        {
            ExceptionMessageBuilder.error("RealDbQueryResultSet", "Moving previous is not supported by current cursor.", new object[0]);
            return default(bool);
        }

        /// <summary>
        /// Reaching the end returns false without closing anything; reader exceptions are rethrown
        /// with the original as the inner exception.
        /// </summary>
        public bool Next()
        {
            try
            {
                bool flag = reader != null && reader.Read();
                if (flag)
                {
                    rowIndex++;
                }
                return flag;
            }
            catch (Exception ex)
            {
                throw new CodedException("RealDbQueryResultSet", ErrorFormatter.GetMessage(ex), ex);
            }
        }

        public bool Absolute(int p)
        {
            throw new CodedException("RealDbQueryResultSet", ExceptionMessageBuilder.makeMessage("Moving absolute is not supported by current cursor.", new object[0]));
        }

        /// <summary>
        /// The reader reference is cleared even if closing it throws, and errors from disposing the
        /// command are ignored.
        /// </summary>
        public void Close()
        {
            try
            {
                if (reader != null)
                {
                    reader.Close();
                }
            }
            finally
            {
                reader = null;
            }
            try
            {
                if (command != null)
                {
                    command.Dispose();
                }
            }
            catch (Exception)
            {
            }
            command = null;
        }

        /// <summary>
        /// With no reader the metadata is an empty array, cached like any other, so GetColumnCount
        /// returns 0.
        /// </summary>
        public EvdeFen.Sql.ColumnInfo[] GetMetadata()
        {
            if (metadata == null)
            {
                ItemCollection<MetaInfo> list;
                if (reader == null)
                {
                    list = new ItemCollection<EvdeFen.Sql.MetaInfo>();
                }
                else if (dataAccess == null)
                {
                    list = setDefaultMetadataList(reader, sqlStatement);
                }
                else
                {
                    list = dataAccess.ReadMetaInfos(reader, sqlStatement);
                }
                metadata = list.ToArrayOf(typeof(EvdeFen.Sql.MetaInfo));
            }
            return metadata;
        }

        public object GetValue(int columnIndex)
        {
            return getValueInternal(columnIndex);
        }

        public object GetValue(int columnIndex, int dataType)
        {
            return getValueInternal(columnIndex, dataType);
        }

        /// <summary>
        /// Any failure while building metadata is swallowed and reported as 0 columns.
        /// </summary>
        public int GetColumnCount()
        {
            int num = 0;
            try
            {
                num = GetMetadata().Length;
            }
            catch (Exception)
            {
            }
            return num;
        }

        public int GetRowsAffected()
        {
            return rowsAffected;
        }

        public void AddNextPageWatcher(INextPageWatcher nextPageWatcher)
        {
        }

        /// <summary>
        /// Type code -99 with scale 0 is the no-conversion path: the value comes back as fetched,
        /// apart from the date mapping.
        /// </summary>
        private object getValueInternal(int i)
        {
            return getValueInternal(i, -99, 0);
        }

        /// <summary>
        /// Chooses a scale from column metadata: for code 7 the column's scale is used only when
        /// the column is itself type 7, otherwise -1; codes 8 and 15 take the column's scale; other
        /// codes and an out-of-range index use 0.
        /// </summary>
        private object getValueInternal(int i, int dataType)
        {
            int scale = 0;
            EvdeFen.Sql.ColumnInfo[] columns = GetMetadata();
            if (i > -1 && columns != null && i < columns.Length)
            {
                switch (dataType)
                {
                    case 7:
                        if (columns[i].GetDataType() != 7)
                        {
                            scale = -1;
                        }
                        else
                        {
                            scale = columns[i].GetScale();
                        }
                        break;
                    case 8:
                    case 15:
                        scale = columns[i].GetScale();
                        break;
                }
            }
            return getValueInternal(i, dataType, scale);
        }

        private object getValueInternal(int columnIndex, int dataType, int scale)
        {
            // The raw fetch runs first, so boolean markers and column-type parsing apply before
            // any date handling.
            object obj = getObjectInternal(columnIndex, dataType);
            // A column of type 17 sets used parts to 2 and type 5 to 1; other column types keep
            // the DateValue default.
            if (obj is DateTime)
            {
                DateValue timestampData = new DateValue((DateTime)obj);
                EvdeFen.Sql.ColumnInfo columnInfo = GetMetadata()[columnIndex];
                if (columnInfo.GetDataType() == 17)
                {
                    timestampData.setUsedParts(2);
                }
                else if (columnInfo.GetDataType() == 5)
                {
                    timestampData.setUsedParts(1);
                }
                obj = timestampData;
            }
            else
            {
                // A TimeSpan becomes a DateValue by adding its ticks to ColumnFactory.offset, with
                // used parts set to 2.
                if (obj is TimeSpan)
                {
                    DateValue timeData = new DateValue(((TimeSpan)obj).Ticks + ColumnFactory.offset, false, false);
                    timeData.setUsedParts(2);
                    obj = timeData;
                }
            }
            // A DateTimeOffset is reduced to its UTC DateTime, so the offset itself is dropped.
            if (obj is DateTimeOffset)
            {
                obj = new DateValue(((DateTimeOffset)obj).UtcDateTime);
            }
            object convert;
            try
            {
                // Many cases return the value unchanged: codes 1, -99 and 1002, date values for
                // codes 17, 5 and 6, TimeSpanValue for 17, decimals for 7, and any Guid or byte
                // array. Everything else is formatted as a string and parsed into the requested
                // type with the chosen scale.
                if (dataType == 16 || dataType == 23)
                {
                    convert = converter.ConvertToString(obj);
                }
                else if (dataType == 1)
                {
                    convert = obj;
                }
                else if (dataType == -99)
                {
                    convert = obj;
                }
                else if ((dataType == 17 || dataType == 5 || dataType == 6) && (obj is DateValue || obj is DateTime || obj is DateTimeValue))
                {
                    convert = obj;
                }
                else
                {
                    if (dataType == 17 && obj is TimeSpanValue)
                    {
                        convert = obj;
                    }
                    else
                    {
                        if (obj is Guid)
                        {
                            convert = obj;
                        }
                        else
                        {
                            if (dataType == 1002)
                            {
                                convert = obj;
                            }
                            else
                            {
                                if (dataType == 7 && obj is decimal)
                                {
                                    convert = obj;
                                }
                                else
                                {
                                    if (obj is byte[])
                                    {
                                        convert = obj;
                                    }
                                    else
                                    {
                                        string toString = defaultConverter.ConvertToString(obj);
                                        convert = defaultConverter.ConvertToObject(toString, dataType, scale);
                                    }
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Only conversion errors are caught here: for an ignored type the message is
                // logged at level 0 and null is returned, otherwise the original exception is
                // rethrown with its stack intact.
                if (arrayContains(dataType))
                {
                    if (dataAccess.dataConnection != null)
                    {
                        ILogger logger = dataAccess.dataConnection.GetLogger();
                        if (logger != null)
                        {
                            logger.Log(0, LogModule.SqlResultSet, ErrorFormatter.GetMessage(ex), new object[0]);
                        }
                    }
                    convert = null;
                }
                else
                {
                    throw;
                }
            }
            return convert;
        }

        /// <summary>
        /// A database null returns null before any marker or conversion logic runs.
        /// </summary>
        private object getObjectInternal(int i, int dataType)
        {
            object obj;
            try
            {
                if (reader.IsDBNull(i))
                {
                    obj = null;
                }
                else
                {
                    object value;
                    if (dataAccess == null)
                    {
                        value = reader.GetValue(i);
                    }
                    else
                    {
                        value = dataAccess.ReadFieldValue(reader, i, dataType);
                    }
                    // The marker strings "__0_false__" and "__1_true__" become booleans whatever
                    // convertValues or the column type says.
                    string text = value is string ? ((string)value) : null;
                    if (text != null && text.Equals("__0_false__"))
                    {
                        obj = false;
                    }
                    else
                    {
                        if (text != null && text.Equals("__1_true__"))
                        {
                            obj = true;
                        }
                        else
                        {
                            if (!convertValues)
                            {
                                obj = value;
                            }
                            else
                            {
                                // Parsing by column type applies only once metadata is loaded; a
                                // plain GetValue before any GetMetadata call returns the raw
                                // value.
                                if (value != null && metadata != null)
                                {
                                    EvdeFen.Sql.ColumnInfo columnInfo = metadata[i];
                                    // For column type 3, a string is true only if it is exactly
                                    // "true", "1" or the true marker, so "TRUE" or "yes" give
                                    // false; non-strings go through Convert.ToBoolean.
                                    if (columnInfo.GetDataType() == 3)
                                    {
                                        if (text != null)
                                        {
                                            if (text == "true" || text == "1" || text == "__1_true__")
                                            {
                                                value = true;
                                            }
                                            else
                                            {
                                                value = false;
                                            }
                                        }
                                        else
                                        {
                                            value = Convert.ToBoolean(value);
                                        }
                                    }
                                    else
                                    {
                                        // A string in a column of another type is parsed into that
                                        // column's type and scale, unless the caller asked for
                                        // code 16.
                                        if (value is string && dataType != 16)
                                        {
                                            string stringValue = value as string;
                                            obj = converter.ConvertToObject(stringValue, columnInfo.GetDataType(), columnInfo.GetScale());
                                            return obj;
                                        }
                                    }
                                }
                                obj = value;
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Logs message and stack trace when data access is present, then rethrows with the
                // column index appended, e.g. "... ColumnIndex: 2.".
                if (dataAccess != null)
                {
                    object[] array = new object[2];
                    array[0] = ErrorFormatter.GetMessage(ex);
                    array[1] = StringHelper.GetStackTrace(ex);
                    dataAccess.LogMessage(RealDbDataAccess.ErrorLogLevel, "RealDbQueryResultSet.getObjectInternal is failed.. Error: {0}, Trace: {1}", array);
                }
                string message = ErrorFormatter.GetMessage(ex) + " ColumnIndex: " + i + ".";
                throw new CodedException("RealDbQueryResultSet", message, ex);
            }
            return obj;
        }

        /// <summary>
        /// An empty array matches every type and null matches none; otherwise the code must appear
        /// in the list.
        /// </summary>
        private bool arrayContains(int i)
        {
            bool result;
            if (ignoredErrorTypes == null)
            {
                result = false;
            }
            else
            {
                if (ignoredErrorTypes.Length == 0)
                {
                    result = true;
                }
                else
                {
                    result = false;
                    int[] array = ignoredErrorTypes;
                    for (int j = 0; j < array.Length; j++)
                    {
                        int num = array[j];
                        if (num == i)
                        {
                            result = true;
                            break;
                        }
                    }
                }
            }
            return result;
        }

        /// <summary>
        /// Builds column descriptions from the reader's schema table. The table name comes from the
        /// parsed statement when its column count matches the reader's, else from BaseTableName,
        /// falling back to TableName if that lookup throws. Optional schema columns that are absent
        /// give defaults: the position for Ordinal, 0 for sizes, false for flags, and nullability
        /// as the opposite of IsKey.
        /// </summary>
        private static ItemCollection<MetaInfo> setDefaultMetadataList(System.Data.IDataReader dataReader, EvdeFen.Sql.SqlStatement statement)
        {
            DataTable schemaTable = dataReader.GetSchemaTable();
            int fieldCount = dataReader.FieldCount;
            ItemCollection<MetaInfo> columns = new ItemCollection<MetaInfo>();
            for (int j = 0; j < fieldCount; j++)
            {
                int num = j;
                DataRow dataRow = schemaTable.Rows[num];
                Type dataType = (Type)dataRow["DataType"];
                string baseCatalogName = null;
                try
                {
                    baseCatalogName = (dataRow["BaseCatalogName"] as string);
                }
                catch (Exception)
                {
                }
                string baseSchemaName = dataRow["BaseSchemaName"] as string;
                string text = null;
                if (statement != null && statement.GetColumns() != null && statement.GetColumns().Size() == fieldCount)
                {
                    SqlTable sqlTable = RealDbDataAccess.GetResolvedTable(statement, j);
                    if (sqlTable != null)
                    {
                        text = sqlTable.GetName();
                    }
                }
                if (text == null)
                {
                    try
                    {
                        text = (dataRow["BaseTableName"] as string);
                    }
                    catch
                    {
                        try
                        {
                            text = (dataRow["TableName"] as string);
                        }
                        catch
                        {
                        }
                    }
                }
                string text3 = dataRow["ColumnName"] as string;
                bool flag = false;
                if (schemaTable.Columns.IndexOf("IsKey") > -1)
                {
                    flag = RealDbDataAccess.ToBooleanOrDefault(dataRow["IsKey"], false);
                }
                // The CLR type is mapped to a DbType whose numeric value becomes the column's type
                // code, and its name is stored under the SystemDataType property.
                int num2 = (int)ConnectionHelpers.GetDbType(dataType);
                string dataTypeName = ConnectionHelpers.ToTypeName((System.Data.DbType)num2);
                ItemCollection<string> properties = new ItemCollection<string>();
                properties.Add("SystemDataType");
                properties.Add(dataTypeName);
                columns.Add(new EvdeFen.Sql.MetaInfo((schemaTable.Columns.IndexOf("Ordinal") <= -1) ? j : RealDbDataAccess.ToInt32OrDefault(dataRow["Ordinal"], num), baseCatalogName, baseSchemaName, text, text, text3, text3, num2, 0, (schemaTable.Columns.IndexOf("ColumnSize") <= -1) ? 0 : RealDbDataAccess.ToInt32OrDefault(dataRow["ColumnSize"], 0), (schemaTable.Columns.IndexOf("NumericPrecision") <= -1) ? 0 : RealDbDataAccess.ToInt32OrDefault(dataRow["NumericPrecision"], 0), (schemaTable.Columns.IndexOf("NumericScale") <= -1) ? 0 : RealDbDataAccess.ToInt32OrDefault(dataRow["NumericScale"], 0), false, false, false, (schemaTable.Columns.IndexOf("IsNullable") <= -1) ? (!flag) : RealDbDataAccess.ToBooleanOrDefault(dataRow["IsNullable"], !flag), (schemaTable.Columns.IndexOf("IsReadOnly") > -1) && RealDbDataAccess.ToBooleanOrDefault(dataRow["IsReadOnly"], false), flag, schemaTable.Columns.IndexOf("IsAutoIncrement") > -1 && RealDbDataAccess.ToBooleanOrDefault(dataRow["IsAutoIncrement"], false), null, null, properties));
            }
            return columns;
        }

        /// <summary>
        /// Clears cached metadata and both counters before moving, so the next GetMetadata
        /// describes the new result.
        /// </summary>
        public bool NextResult()
        {
            bool result;
            if (reader == null)
            {
                result = false;
            }
            else
            {
                prepareMetadata();
                result = reader.NextResult();
            }
            return result;
        }

        public bool IsSPResult()
        {
            return false;
        }

        private void prepareMetadata()
        {
            metadata = null;
            rowIndex = -1;
            rowsAffected = -1;
        }
    }
}
