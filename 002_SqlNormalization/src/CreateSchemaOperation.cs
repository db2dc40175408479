/*
 * Builds a schema script for one table and returns it through one of three outputs: a file path, a
 * supplied stream, or a base64 value set on the request. Execute stores the request and connection
 * in fields, then calls WriteScript, which looks up the table and its columns and writes the info
 * block, set attributes and per-method operation blocks. WriteInfo gathers each column's
 * attributes into maps with a shared width table so that every column line can be padded into
 * aligned text columns. Execute must run first, because the other instance methods read Request,
 * Connection and CurrentTable.
 */
namespace SqlNormalization {
    internal class CreateSchemaOperation : AuthRequest {
        /// <summary>
        /// Set from the request's "connection" object in Execute; WriteScript and WriteInfo read
        /// and change its properties later, so they are only valid after Execute has assigned it.
        /// </summary>
        protected internal DataConnection Connection;
        
        protected internal IDocumentStore Request;
        
        /// <summary>
        /// Assigned in WriteScript and then read by WriteInfo for the table type, which decides the
        /// readonly attribute of every column.
        /// </summary>
        protected internal EvdeFen.Sql.TableInfo CurrentTable;
        
        /// <summary>
        /// Returned as a fixed string. Execute also reads CatalogName, SchemaName and rsdattr:*
        /// keys, which this text does not list.
        /// </summary>
        public string GetHelpText() {
            return "<rsb:info title=\"CreateSchema\" desc=\"Creates a schema file for the specified table.\">\r\n  <input name=\"TableName\"       desc=\"The name of the table.\" required=\"True\"/>\r\n  <input name=\"FileName\"        desc=\"The full file path and name of the schema to generate. If not set the FileData output is used instead.\" />\r\n  <input name=\"FileStream\"      desc=\"OutputStream to write the created schema.\"  streamoutput=\"true\"  />\r\n  <input name=\"SimplifyNames\"   desc=\"Whether to output simple names for columns or not. Default is to simplify.\">\r\n  <input name=\"GetOp\"           desc=\"The name of the op used for executing a get.\"/>\r\n  <input name=\"PostOp\"          desc=\"The name of the op used for executing an insert.\"/>\r\n  <input name=\"MergeOp\"         desc=\"The name of the op used for executing an update.\"/>\r\n  <input name=\"DeleteOp\"        desc=\"The name of the op used for executing a delete.\"/>\r\n  <input name=\"GetDeletedOp\"    desc=\"The name of the op used for executing a getdeleted.\"/>\r\n  <output name=\"Result\"         desc=\"Returns Success or Failure.\"/>\r\n  <output name=\"FileData\"       desc=\"The generated schema encoded in base64. Only returned if FileName is not set.\"/>\r\n</rsb:info>";
        }
        
        /// <summary>
        /// Chooses the first output that applies: a non-empty FileName wins over FileStream, and
        /// FileStream wins over the base64 "filedata" value. The "result" value is set to success
        /// only after that output step returns.
        /// </summary>
        public virtual void Execute(IDocumentStore request) {
            Request = request;
            Connection = (DataConnection)request.jo("connection");
            Connection.SetEnvironmentValue("createschema", "CreateSchema");
            string fileName = request.jk("FileName");
            if (!StringHelper.IsNullOrEmpty(fileName)) {
                // This second environment value is set only when the script will be written to a
                // named file.
                Connection.SetEnvironmentValue("diskio", "CreateSchema");
            }
            ByteStream stream = (ByteStream)request.jo("stream:FileStream");
            SqlTextBuilder builder = new SqlTextBuilder();
            WriteScript(builder);
            string script = builder.ToString();
            if (!StringHelper.IsNullOrEmpty(fileName)) {
                // Unless QQ(fileName, ".rsd", true) is true, ".rsd" is appended, so FileName
                // "orders" becomes "orders.rsd".
                if (!StringHelper.QQ(fileName, ".rsd", true)) {
                    fileName += ".rsd";
                }
                TextProcessor.K(request, script, fileName, 2, false);
            }
            else if (stream != null) {
                try {
                    stream.os(StringHelper.pe(script));
                }
                catch (System.IO.IOException ex) {
                    // Only IOException is wrapped here, into a CORE error record that carries
                    // exception.code 500 and the original message.
                    throw DriverErrors.Refine(ex, new EvdeFen.Sql.ErrorRecord.Builder().WithSource(EvdeFen.Sql.ErrorSource.CORE).WithMessage(StringHelper.GetMessage(ex)).WithProperty("exception.code", "500").Build());
                }
                finally {
                    // The stream is always passed to bq, even after a failed write, and any
                    // exception from that call is discarded so it cannot replace the IOException
                    // being thrown or the success path.
                    try {
                        stream.bq();
                    }
                    catch (System.Exception) {
                    }
                }
            }
            else {
                request.XN("filedata", StringHelper.ToBase64(script));
            }
            request.XN("result", "success");
            request.Na();
        }
        
        /// <summary>
        /// Catalog and schema go through NullToEmpty with a null fallback. The table name is passed
        /// on as given. The metadata lookups run before any text is written, so a lookup failure
        /// leaves the builder untouched.
        /// </summary>
        protected internal virtual void WriteScript(SqlTextBuilder builder) {
            string catalog = StringHelper.NullToEmpty(Request.jk("CatalogName"), null);
            string schema = StringHelper.NullToEmpty(Request.jk("SchemaName"), null);
            string table = Request.jk("TableName");
            try {
                // The _ignore_generateschemafiles property is set to true only around the table
                // and column lookups and back to false afterwards. A failure to set it in either
                // direction is ignored.
                Connection.SetConnectionProperty("_ignore_generateschemafiles", "true");
            }
            catch (System.Exception) {
            }
            CurrentTable = GetTableInfo(catalog, schema, table);
            // When FileName is set, the table name derived from it replaces the metadata name.
            // That name then becomes the title of the info element.
            CurrentTable = WithTableName(CurrentTable, Request.jk("FileName"));
            EvdeFen.Sql.ColumnInfo[] columns = GetColumns(catalog, schema, table);
            try {
                Connection.SetConnectionProperty("_ignore_generateschemafiles", "false");
            }
            catch (System.Exception) {
            }
            builder.Append("<api:script xmlns:api=\"http://apiscript.com/ns?v1\" xmlns:xs=\"http://www.rsbscript.example/ns/rsbscript/2\" xmlns:other=\"http://apiscript.com/ns?v1\">\r\n");
            WriteInfo(builder, CurrentTable, columns);
            WriteSetAttributes(builder);
            // The operations are written in a fixed order. An op input that is missing or empty
            // produces no block, because BuildOperationScript returns "" for it.
            WriteOperation(builder, "GET", Request.jk("GetOp"), CurrentTable);
            WriteOperation(builder, "POST", Request.jk("PostOp"), CurrentTable);
            WriteOperation(builder, "MERGE", Request.jk("MergeOp"), CurrentTable);
            WriteOperation(builder, "DELETE", Request.jk("DeleteOp"), CurrentTable);
            WriteOperation(builder, "GETDELETED", Request.jk("GetDeletedOp"), CurrentTable);
            builder.Append("</api:script>");
        }
        
        protected internal virtual void WriteOperation(SqlTextBuilder builder, string method, string operation, EvdeFen.Sql.TableInfo table) {
            // For a table whose type matches VIEW, only the GET block is written; POST, MERGE,
            // DELETE and GETDELETED are skipped even when their op names are given.
            if (!StringHelper.IsKeyMatch(table.GetTableType(), "VIEW") || StringHelper.IsKeyMatch("GET", method)) {
                builder.Append(BuildOperationScript(method, operation));
            }
        }
        
        protected internal virtual void WriteSetAttributes(SqlTextBuilder builder) {
            IPropertyBag attributes = Request.NV();
            // Each key matching rsdattr:* is passed to StringSlicer.n with the prefix length, 8,
            // and the result names an attribute that takes that key's value.
            foreach (string key in Request.NN().jp("rsdattr:*")) {
                attributes.ME(StringSlicer.n(key, "rsdattr:".Length), Request.jk(key));
            }
            if (attributes != null) {
                foreach (string name in attributes.Nh()) {
                    // If jl throws a CodedException for a name, the literal text NULL is written
                    // as the value instead of aborting the script.
                    string value = "NULL";
                    try {
                        value = attributes.jl(name);
                    }
                    catch (CodedException) {
                    }
                    // Backslashes are doubled before output, but quotes in the value are not
                    // changed here.
                    value = EscapeBackslashes(value);
                    builder.Append("  <api:set attr=\"").Append(StringHelper.QF(name, false, true)).Append("\" value=\"").Append(value).Append("\" />\r\n");
                }
            }
        }
        
        protected internal virtual void WriteInfo(SqlTextBuilder builder, EvdeFen.Sql.TableInfo table, EvdeFen.Sql.ColumnInfo[] columns) {
            // Simplification needs both settings: UseSimpleNames is checked only when the
            // SimplifyNames result is true, so either one yielding false turns simplification off.
            bool simplify = StringHelper.Qc(Request.jk("SimplifyNames"), true);
            if (simplify) {
                simplify = StringHelper.Qc(Connection.GetConnectionProperty("UseSimpleNames"), true);
            }
            // FormatName keeps null or empty names as they are, so the catalog and schema
            // attributes below are simply left out when metadata has no value.
            string catalog = FormatName(simplify, table.GetCatalogName(), true, false, false);
            string schema = FormatName(simplify, table.GetSchemaName(), false, true, false);
            string title = FormatName(simplify, table.GetTableName(), false, false, true);
            builder.Append("  <api:info title=\"" + title + "\" ");
            if (!StringHelper.IsNullOrEmpty(catalog)) {
                builder.Append("other:catalog=\"" + catalog + "\" ");
            }
            if (!StringHelper.IsNullOrEmpty(schema)) {
                builder.Append("other:schema=\"" + schema + "\" ");
            }
            // The extra attributes come from table metadata names starting with "other:". The
            // version attribute is then always appended after them.
            SqlTextBuilder extra = new SqlTextBuilder();
            WriteExtraAttributes(table, extra);
            if (extra.P() > 0) {
                extra.Append(" ");
            }
            extra.Append(" other:version=\"").Append("20").Append("\"");
            // The remark goes through nI twice before it becomes the description attribute.
            builder.Append("description=\"" + StringHelper.nI(StringHelper.nI(table.GetRemark())) + "\"" + extra.ToString() + ">\r\n");
            // A single width table is shared by all columns, so every attribute slot is padded to
            // the longest text seen for that attribute in any column.
            KeyedMap<string, int> widths = new KeyedMap<string, int>();
            ItemCollection<KeyedMap<string, string>> attrLines = new ItemCollection<KeyedMap<string, string>>();
            ItemCollection<KeyedMap<string, string>> inputLines = new ItemCollection<KeyedMap<string, string>>();
            // Columns whose IsPseudoColumn extra info yields true become input lines, and all
            // others become attr lines. An exception while reading that flag counts the column as
            // a normal attr column.
            foreach (EvdeFen.Sql.ColumnInfo column in columns) {
                bool isPseudo = false;
                try {
                    isPseudo = StringHelper.Qc(column.GetExtraInfo("IsPseudoColumn"), false);
                }
                catch (System.Exception) {
                }
                if (isPseudo) {
                    inputLines.Add(BuildColumnAttributes(widths, column, CurrentTable.GetTableType(), simplify));
                }
                else {
                    attrLines.Add(BuildColumnAttributes(widths, column, CurrentTable.GetTableType(), simplify));
                }
            }
            // This fixed list sets the slot order on every line. Names seen only in the width
            // table, such as other:* extras, are added after it in the order fn returns them.
            ItemCollection<string> attributeNames = new ItemCollection<string>();
            attributeNames.Add("name");
            attributeNames.Add("xs:type");
            attributeNames.Add("key");
            attributeNames.Add("isrequired");
            attributeNames.Add("columnsize");
            attributeNames.Add("precision");
            attributeNames.Add("scale");
            attributeNames.Add("readonly");
            attributeNames.Add("references");
            attributeNames.Add("description");
            attributeNames.Add("isnullable");
            foreach (string name in StringHelper.fn<int>(widths)) {
                if (!attributeNames.Contains(name)) {
                    attributeNames.Add(name);
                }
            }
            // Three spaces separate the widest value of each slot from the next slot.
            int padding = 3;
            for (int i = 0; i < attrLines.GetCount(); i++) {
                builder.Append(BuildColumnLine(padding, widths, attributeNames, attrLines.ItemAt(i), false));
            }
            // Input lines are written after a blank line. They use the same width table and slot
            // order as the attr lines, so both groups line up.
            if (inputLines.GetCount() > 0) {
                builder.Append("\r\n");
                for (int i = 0; i < inputLines.GetCount(); i++) {
                    builder.Append(BuildColumnLine(padding, widths, attributeNames, inputLines.ItemAt(i), true));
                }
            }
            builder.Append("  </api:info>\r\n\r\n");
        }
        
        /// <summary>
        /// Only names starting with "other:" are copied, case-insensitively, and they are written
        /// lowercased. For example, Other:Source="x" becomes other:source="x", with the value
        /// passed through nI.
        /// </summary>
        protected internal static void WriteExtraAttributes(EvdeFen.Sql.TableInfo table, SqlTextBuilder builder) {
            builder.W(0);
            foreach (string name in StringHelper.FormatString(table.ListExtraInfoNames())) {
                if (name.ToLower().StartsWith("other:")) {
                    string value = table.GetExtraInfo(name);
                    builder.Append(" " + name.ToLower() + "=\"" + StringHelper.nI(value) + "\"");
                }
            }
        }
        
        /// <summary>
        /// When always is false, an empty value adds nothing. That entry is then absent from the
        /// map and does not count towards the width table. For example, key is only written for key
        /// columns.
        /// </summary>
        private static void AddAttribute(KeyedMap<string, int> widths, KeyedMap<string, string> attributes, string name, string value, bool always) {
            if (value.Length > 0 || always) {
                value = EscapeBackslashes(value);
                string text = name + "=\"" + value + "\"";
                UpdateWidth(widths, name, text);
                attributes.v(name, text);
            }
        }
        
        /// <summary>
        /// Keeps the largest text length per attribute name. For example, a stored 12 and a new
        /// text of length 9 keep 12, while a new text of length 15 raises it to 15.
        /// </summary>
        private static void UpdateWidth(KeyedMap<string, int> widths, string name, string text) {
            int width = 0;
            if (widths.ContainsKey(name)) {
                width = widths.v(name);
            }
            widths.v(name, System.Math.Max(text.Length, width));
        }
        
        /// <summary>
        /// The name, xs:type and description attributes are always present; the others appear only
        /// with a non-empty value. Every added text also updates the shared widths for later
        /// alignment.
        /// </summary>
        protected internal static KeyedMap<string, string> BuildColumnAttributes(KeyedMap<string, int> widths, EvdeFen.Sql.ColumnInfo column, string tableType, bool simplify) {
            KeyedMap<string, string> attributes = new KeyedMap<string, string>();
            string columnName = simplify ? StringHelper.nr(column.GetColumnName()) : StringHelper.QF(column.GetColumnName(), false, true);
            AddAttribute(widths, attributes, "name", columnName, true);
            AddAttribute(widths, attributes, "xs:type", ColumnFactory.c(column.GetDataType()), true);
            AddAttribute(widths, attributes, "key", column.GetIsKey() ? "true" : "", false);
            AddAttribute(widths, attributes, "isrequired", StringHelper.NullToEmpty(column.GetExtraInfo("IsRequired"), ""), false);
            string[] sizes = GetSizeInfo(column);
            AddAttribute(widths, attributes, "columnsize", sizes[0], false);
            AddAttribute(widths, attributes, "precision", sizes[1], false);
            AddAttribute(widths, attributes, "scale", sizes[2], false);
            AddAttribute(widths, attributes, "readonly", GetReadonlyValue(column, tableType), false);
            AddAttribute(widths, attributes, "references", StringHelper.NullToEmpty(column.GetReference(), ""), false);
            AddAttribute(widths, attributes, "description", StringHelper.nI(StringHelper.NullToEmpty(column.GetDescription(), "")), true);
            AddAttribute(widths, attributes, "isnullable", column.GetIsNullable() ? "true" : "", false);
            // Extra info names beginning with "other:" are lowercased and always added, even when
            // empty. Their values go through nI twice.
            foreach (string name in column.ListExtraInfoNames()) {
                string lowerName = name.ToLower();
                if (lowerName.StartsWith("other:")) {
                    string value = column.GetExtraInfo(name);
                    AddAttribute(widths, attributes, lowerName, StringHelper.nI(StringHelper.nI(value)), true);
                }
            }
            return attributes;
        }
        
        /// <summary>
        /// The three slots are columnsize, precision and scale, and the data type code decides
        /// which are filled. Slots left as "" are later skipped by AddAttribute. Unlisted codes
        /// fill all three.
        /// </summary>
        private static string[] GetSizeInfo(EvdeFen.Sql.ColumnInfo column) {
            string[] sizes = new string[] { "", "", "" };
            switch (column.GetDataType()) {
            case 8:
            case 10:
            case 11:
            case 12:
            case 14:
            case 15:
                sizes[0] = string.Concat(column.GetColumnSize());
                sizes[1] = string.Concat(column.GetPrecision());
                break;
            case 1:
            case 3:
            case 5:
            case 16:
                sizes[0] = string.Concat(column.GetColumnSize());
                break;
            case 7:
            case 21:
                sizes[0] = string.Concat(column.GetColumnSize());
                sizes[1] = string.Concat(column.GetPrecision());
                sizes[2] = string.Concat(column.GetScale());
                break;
            case 6:
            case 17:
                sizes[0] = string.Concat(column.GetColumnSize());
                sizes[2] = string.Concat(column.GetScale());
                break;
            default:
                sizes[0] = string.Concat(column.GetColumnSize());
                sizes[1] = string.Concat(column.GetPrecision());
                sizes[2] = string.Concat(column.GetScale());
                break;
            }
            return sizes;
        }
        
        /// <summary>
        /// For views this returns "", so no readonly attribute is written. Other table types always
        /// get an explicit true or false.
        /// </summary>
        private static string GetReadonlyValue(EvdeFen.Sql.ColumnInfo column, string tableType) {
            if (StringHelper.IsKeyMatch(tableType, "VIEW")) {
                return "";
            }
            return column.GetIsReadonly() ? "true" : "false";
        }
        
        /// <summary>
        /// The catalog, schema and table flags do not affect the result: a name is only simplified
        /// with nr or passed through QF, depending on simplify.
        /// </summary>
        protected internal virtual string FormatName(bool simplify, string name, bool isCatalog, bool isSchema, bool isTable) {
            if (StringHelper.IsNullOrEmpty(name)) {
                return name;
            }
            return simplify ? StringHelper.nr(name) : StringHelper.QF(name, false, true);
        }
        
        /// <summary>
        /// Each backslash is doubled and every other character is copied unchanged. For example,
        /// a\b becomes a\\b, and null or empty input is returned as it is.
        /// </summary>
        private static string EscapeBackslashes(string value) {
            if (StringHelper.IsNullOrEmpty(value)) {
                return value;
            }
            SqlTextBuilder escaped = new SqlTextBuilder();
            foreach (char ch in value) {
                if (ch == '\\') {
                    escaped.Append('\\');
                }
                escaped.Append(ch);
            }
            return escaped.ToString();
        }
        
        /// <summary>
        /// If either the method or the op name is empty, this returns "", which is how WriteScript
        /// leaves out operations that were not requested.
        /// </summary>
        private static string BuildOperationScript(string method, string operation) {
            if (StringHelper.IsNullOrEmpty(method) || StringHelper.IsNullOrEmpty(operation)) {
                return "";
            }
            string template = "\r\n  <api:script method=\"{0}\">\r\n    <api:call op=\"{1}\">\r\n      <api:push/>\r\n    </api:call>\r\n  </api:script>\r\n";
            return string.Format(template, method, operation);
        }
        
        /// <summary>
        /// Both line prefixes are twelve characters long, so attr and input lines start their first
        /// slot in the same column.
        /// </summary>
        protected internal static string BuildColumnLine(int padding, KeyedMap<string, int> widths, ItemCollection<string> names, KeyedMap<string, string> attributes, bool isInput) {
            SqlTextBuilder line = new SqlTextBuilder(isInput ? "    <input  " : "    <attr   ");
            using (ItemEnumerator<string> enumerator = names.GetItemEnumerator()) {
                while (enumerator.MoveNext()) {
                    string name = enumerator.Current;
                    if (attributes.ContainsKey(name)) {
                        string text = attributes.v(name);
                        // The text is padded to the slot width plus padding. For example, width 14
                        // and text length 10 with padding 3 give 7 trailing spaces.
                        line.Append(text).Append(Spaces(widths.v(name) + padding - text.Length));
                    }
                    else if (widths.ContainsKey(name) && widths.v(name) > 0) {
                        line.Append(Spaces(widths.v(name) + padding));
                    }
                }
            }
            line.Append("/>\r\n");
            return line.ToString();
        }
        
        private static string Spaces(int count) {
            return new string(' ', count);
        }
        
        /// <summary>
        /// GetColumns and GetTableInfo are virtual so that a subclass can supply metadata
        /// differently. WriteScript calls both between the two property switches.
        /// </summary>
        protected internal virtual EvdeFen.Sql.ColumnInfo[] GetColumns(string catalog, string schema, string table) {
            return ConnectionHelpers.GetColumnsOrThrow(Connection, null, schema, table);
        }
        
        protected internal virtual EvdeFen.Sql.TableInfo GetTableInfo(string catalog, string schema, string table) {
            return ConnectionHelpers.GetTableInfo(Connection, catalog, schema, table, true, false);
        }
        
        /// <summary>
        /// Builds a copy of the table with its name taken from ff(fileName) and every other field
        /// kept. If FileName is empty, or building the copy throws, the original table is returned.
        /// </summary>
        public EvdeFen.Sql.TableInfo WithTableName(EvdeFen.Sql.TableInfo table, string fileName) {
            if (StringHelper.IsNullOrEmpty(fileName)) {
                return table;
            }
            try {
                string tableName = StringHelper.ff(fileName);
                return EvdeFen.Sql.TableInfo.CreateFrom(table, table.GetCatalogName(), table.GetSchemaName(), tableName, table.GetTableType(), table.GetProperties(), table.GetRemark(), table.GetIsHidden());
            }
            catch (System.Exception) {
                return table;
            }
        }
    }
}
