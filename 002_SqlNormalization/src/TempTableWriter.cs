/*
 * Copies rows into the batch table held in _table, either from literal or parameter value rows
 * (BindRows) or from the rows of a query run on the same connection (LoadQueryIntoTempTable).
 * PrepareConverters needs to run before BindRows, because ConvertValue reads the _converters array
 * it allocates. A ValueConverter5 is built only for non-parameter columns holding string literals
 * whose schema type is in a fixed set. Such a converter parses the string with one formatter and
 * writes the result back as text with the date-time formatter. Every other value is turned to a
 * string with the connection's culture.
 */
using EvdeFen.Sql;

namespace SqlNormalization {
    internal sealed class TempTableWriter
    {
        private readonly DataConnection _conn;
        private readonly BatchTable _table;
        private ValueConverter5[] _converters;
        private readonly System.Globalization.CultureInfo _culture;

        public TempTableWriter(DataConnection conn, BatchTable tableinfo) {
            this._conn = conn;
            _table = tableinfo;
            // The culture comes from the connection settings and is used for every value formatted
            // without a converter.
            this._culture = this._conn.GetSettings().G();
        }

        /// <summary>
        /// Allocates one slot per column, so the slot index matches the column index used by
        /// ConvertValue. Slots stay null where no conversion applies.
        /// </summary>
        public void PrepareConverters(SqlCollection<SqlColumn> cols, ColumnInfo[] metaData) {
            int size = cols.Size();
            _converters = new ValueConverter5[size];

            // With no metadata the array stays all null, and every literal falls back to culture
            // formatting.
            if (metaData == null)
                return;

            ValueConverter2 datetimeFormatter = this._conn.GetViewCommands().H();
            datetimeFormatter.Ek(true);
            SourceDataTimeFormats source = this._conn.GetTimeFormats();
            datetimeFormatter.gI(source.DateTimeFormat);
            // Date and time formats are applied only when the connection supplies non-empty ones.
            if (!StringHelper.IsNullOrEmpty(source.DateFormat))
            {
                datetimeFormatter.gt(source.DateFormat);
            }
            if (!StringHelper.IsNullOrEmpty(source.TimeFormat))
            {
                datetimeFormatter.gc(source.TimeFormat);
            }

            ValueConverter2 decimalFormatter = this._conn.GetTableCommands().H();
            decimalFormatter.Ek(true);

            ValueConverter2 intersFormatter = this._conn.GetProcCommands().H();
            intersFormatter.Ek(true);

            ColumnCollection schema = new ColumnCollection(metaData);

            // Example: columns (a, ?, b), where only b is a string literal whose schema type is in
            // the set, fill slot 2 and leave slots 0 and 1 null.
            for (int i = 0; i < size; i++) {
                SqlColumn col = cols.Get(i);
                if (col.IsValueParameter() || !(col.EvaluateValue().GetOriginalValue() is string))
                    continue;
                if (!schema.ContainsName(col.GetColumnName()))
                    continue;
                ColumnInfo ci = schema.ColumnByName(col.GetColumnName());
                int dataType = ci.GetDataType();
                if (!(dataType == 7 || dataType == 8 || dataType == 15 || dataType == 6 ||
                    dataType == 5 || dataType == 17))
                    continue;
                _converters[i] = new ValueConverter5(datetimeFormatter, decimalFormatter, intersFormatter, dataType,
                    ci.GetScale());
            }
        }

        /// <summary>
        /// Appends one row to _table for each expression row and returns the number of expression
        /// rows.
        /// </summary>
        public int BindRows(SqlCollection<SqlColumn> phCols, SqlCollection<SqlExpression[]> exprs_,
            QueryParameterCollection parameters) {
            SourceDataTimeFormats tf = this._conn.GetTimeFormats();
            int updateOptions = BatchUpdateValidator.GetUpdateOptionFlags(this._conn, 1);
            int columnCount = _table.y();

            // paramPos keeps counting across rows, so parameters are used up in order. Two rows
            // with three placeholder columns use six parameters.
            int paramPos = 0;

            foreach (SqlExpression[] exprs in exprs_) {
                DataTypeList vals = new DataTypeList(columnCount);
                vals.c(columnCount);
                for (int i = 0; i < phCols.Size(); i++) {
                    SqlColumn phCol = phCols.Get(i);
                    object val;
                    if (phCol.IsValueParameter()) {
                        // Running out of parameters, or meeting a null entry, stops the whole bind
                        // with a driver exception that names the placeholder.
                        if (paramPos >= parameters.Size())
                            throw DriverExceptionFactory.CreateDriverException(ErrorSource.STMT,
                                "Unable to bind the parameter: {0}.",
                                new object[] { ((SqlValueExpression)phCol.GetValueExpr()).GetParameterName() });
                        QueryParameter parameter = parameters.Get(paramPos++);
                        if (parameter == null)
                            throw DriverExceptionFactory.CreateDriverException(ErrorSource.STMT,
                                "Unable to bind the parameter: {0}.",
                                new object[] { ((SqlValueExpression)phCol.GetValueExpr()).GetParameterName() });
                        object originalValue = parameter.GetOriginalValue();
                        // Byte streams are passed through as they are. Every other parameter value
                        // becomes a string using the connection's time formats and culture.
                        if (originalValue is ByteStream) {
                            val = originalValue;
                        } else {
                            val = SqlValue.GetValueAsString(originalValue, null, tf, _culture);
                        }
                    } else {
                        val = ConvertValue(exprs[i].Evaluate(), i);
                    }
                    int index = _table.G(phCol.GetColumnName());
                    // Columns whose name lookup returns -1 are left out of the row. The
                    // empty-value option is applied to each value before it is stored.
                    if (index != -1) {
                        vals.n(index, BatchUpdateValidator.ApplyEmptyValueOption(val, updateOptions));
                    }
                }

                _table.O(vals);
            }

            return exprs_.Size();
        }

        /// <summary>
        /// Runs the query through a new statement engine and copies each result row into _table. It
        /// returns the number of rows copied, which is 0 for an empty result.
        /// </summary>
        public int LoadQueryIntoTempTable(SqlQueryStatement query, QueryParameterCollection parameters) {
            StatementBase engine = new DefaultOptions().qT(_conn, new SqlParser(query));
            IResultSet resultSet = engine.Execute(parameters);

            int ans = 0;

            while (resultSet.Next()) {
                // Wildcards are expanded again for each row. The column-count check therefore runs
                // only when there is at least one row.
                SqlCollection<SqlColumn> cols = ExpandColumns(query);
                if (cols.Size() != _table.y())
                    throw DriverExceptionFactory.CreateDriverException(ErrorSource.STMT,
                        "The query column count doesn't match the column count in the #TEMP table", new object[0]);

                DataTypeList vals = new DataTypeList(_table.y());
                vals.c(_table.y());
                for (int i = 0; i < cols.Size(); i++) {
                    // Each value is read with type code 16 and cast to string.
                    string val = (string)resultSet.GetValue(i, 16);
                    vals.n(i, val);
                }

                _table.O(vals);
                ans++;
            }

            return ans;
        }

        /// <summary>
        /// SQL NULL becomes null. A string literal that has a converter takes one of two routes
        /// depending on its value type. Anything else is formatted with the connection's culture.
        /// </summary>
        private string ConvertValue(SqlValue val, int index) {
            object o = val.GetOriginalValue();
            if (val.GetValueType() == SqlValueType.NULL)
                return null;
            if (o is string && _converters[index] != null) {
                // NUMBER literals are parsed with the formatter passed in third. All other types
                // use the second one.
                if (val.GetValueType() == SqlValueType.NUMBER)
                    return _converters[index].RoundTripTarget((string)o);
                return _converters[index].RoundTripSource((string)o);
            }
            return val.GetValueAsString(null, _culture);
        }

        /// <summary>
        /// Builds the column list with each wildcard replaced by column names. Given table columns
        /// x and y, the list (a, *) becomes a, x, y.
        /// </summary>
        private SqlCollection<SqlColumn> ExpandColumns(SqlQueryStatement query) {
            SqlCollection<SqlColumn> cols = new SqlCollection<SqlColumn>();
            SqlCollection<SqlColumn> qcols = query.GetColumns();

            for (int i = 0; i < qcols.Size(); i++) {
                SqlColumn qcol = qcols.Get(i);
                if (qcol is SqlWildcardColumn) {
                    ColumnInfo[] meta;
                    // For a temp table the names come from _table's metadata. Otherwise they come
                    // from the connection's catalog lookup on the query's table.
                    if (SqlUtilities.IsTempTable(query.GetTableName()))
                    {
                        meta = _table.I();
                    }else
                    {
                        SqlTable temp = query.GetTable();
                        meta = this._conn.GetColumns(temp.GetCatalog(), temp.GetSchema(), temp.GetName());
                    }
                    foreach (ColumnInfo ci in meta) {
                        cols.Add(new SqlGeneralColumn(ci.GetColumnName()));
                    }
                } else {
                    cols.Add(qcol);
                }
            }

            return cols;
        }
    }

    /// <summary>
    /// Holds the three formatters built in PrepareConverters together with one column's type code
    /// and scale.
    /// </summary>
    internal sealed class ValueConverter5
    {
        private readonly ValueConverter2 _dateTimeFormatter;
        private readonly ValueConverter2 _decimalFormatter;
        private readonly ValueConverter2 _intersFormatter;
        private readonly int _dataType;
        private readonly int _scale;

        /// <summary>
        /// The intersType argument is stored as the column's data type and passed on to both
        /// parsing routes.
        /// </summary>
        public ValueConverter5(ValueConverter2 datetimeFormatter, ValueConverter2 decimalFormatter, ValueConverter2 intersFormatter, int intersType,
            int scale) {
            _dateTimeFormatter = datetimeFormatter;
            _decimalFormatter = decimalFormatter;
            _intersFormatter = intersFormatter;
            _dataType = intersType;
            _scale = scale;
        }

        /// <summary>
        /// Output text always comes from the date-time formatter, whichever formatter parsed the
        /// input.
        /// </summary>
        public string ToStringValue(object dt) {
            return _dateTimeFormatter.ConvertToString(dt);
        }

        public object ToTargetValue(string s) {
            return _intersFormatter.ConvertToObject(s, _dataType, _scale);
        }

        public string RoundTripTarget(string s) {
            return ToStringValue(ToTargetValue(s));
        }

        public object ToSourceValue(string s) {
            return _decimalFormatter.ConvertToObject(s, _dataType, _scale);
        }

        public string RoundTripSource(string s) {
            return ToStringValue(ToSourceValue(s));
        }
    }
}
