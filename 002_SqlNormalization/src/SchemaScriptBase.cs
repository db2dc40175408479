/*
 * Writes a new .rsd schema file named after TableName into the folder given by the location input,
 * with subclasses supplying the column block, method block and per-method scripts. WriteSchemaFile
 * checks that the folder exists and that the target path stays inside it. It stops when the file
 * already exists, and it requires the eight parallel column inputs to have equal counts before
 * building the script. Request and Connection are assigned before any abstract method runs, so
 * subclass implementations can read them.
 */
namespace SqlNormalization {
    internal abstract class SchemaScriptBase : AuthRequest {
        protected internal IDocumentStore Request;
        
        protected internal DataConnection Connection;
        
        /// <summary>
        /// This array sets the order of the method blocks. A method whose script comes back empty
        /// is left out.
        /// </summary>
        public static string[] OperationNames = new string[] {"GET", "POST", "MERGE", "DELETE"};
        
        protected internal abstract string GetColumnsBlock();
        
        protected internal abstract string GetMethodsBlock();
        
        protected internal abstract string GetOperationScript(string method);
        
        public string GetHelpText() {
            return null;
        }
        
        public void Execute(IDocumentStore request) {
            this.WriteSchemaFile(request);
        }
        
        /// <summary>
        /// The AffectedTables value is set to "0" when an existing file is kept because of
        /// CreateNotExist, and to "1" after a successful write. Every other failure throws a driver
        /// exception.
        /// </summary>
        public void WriteSchemaFile(IDocumentStore request) {
            Request = request;
            Connection = (DataConnection)request.jo("connection");
            string location = request.jk("location");
            string tableName = request.jk("TableName");
            string description = "";
            bool createNotExist = StringHelper.Qc(request.jk("CreateNotExist"), false);
            // The file name is TableName plus ".rsd" within location. A TableName containing path
            // segments could point elsewhere, which the containment check below rejects.
            string path = StringHelper.O(location, tableName + ".rsd");
            if (!StringHelper.fU(location)) {
                throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.SCHEMA, "The {0} folder does not exist.", new object[] { location });
            }
            if (!IsInsideFolder(location, path)) {
                throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.SCHEMA, "The table name {0} is not valid.", new object[] { tableName });
            }
            // The write happens only when the file is absent. An existing file is an error unless
            // CreateNotExist yields true, in which case the request ends without writing.
            if (StringHelper.W(path)) {
                if (createNotExist) {
                    request.XN("AffectedTables", "0");
                    request.Na();
                }
                else {
                    throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.SCHEMA, "The {0} file exists.", new object[] { path });
                }
                return;
            }
            SqlTextBuilder script = new SqlTextBuilder();
            script.Append("<api:script xmlns:api=\"http://apiscript.com/ns?v1\" xmlns:xs=\"http://www.w3.org/2001/XMLSchema\" xmlns:other=\"http://apiscript.com/ns?v1\">\n\n");
            script.Append("  <api:info title=\"" + tableName + "\" desc=\"" + description + "\" other:version=\"20\" ");
            script.Append(this.GetInfoAttributes());
            script.Append(">\n");
            script.Append("    <!-- You can modify the name, type, and column size here.  The name must match the values in the api:script block below -->\n");
            int columnCount = Request.aZ("ColumnNames");
            // ColumnNames and the seven other column inputs are read as parallel lists, so any
            // count mismatch stops the process before GetColumnsBlock is called.
            if (columnCount != request.aZ("ColumnAutoIncrements") || columnCount != request.aZ("ColumnDataTypes") || columnCount != request.aZ("ColumnSizes") || columnCount != request.aZ("ColumnScales") || columnCount != request.aZ("ColumnIsKeys") || columnCount != request.aZ("ColumnIsNulls") || columnCount != request.aZ("ColumnDefaults")) {
                throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.CORE, "The count of attribute for columns does not match.", new object[0]);
            }
            script.Append(GetColumnsBlock());
            script.Append("  </api:info>\n\n");
            script.Append(this.GetMethodsBlock());
            foreach (string method in OperationNames) {
                string body = GetOperationScript(method);
                if (!StringHelper.IsNullOrEmpty(body)) {
                    script.Append("  <api:script method=\"").Append(method).Append("\">\n");
                    script.Append(body);
                    script.Append("  </api:script>\n");
                }
            }
            script.Append("</api:script>");
            // Any failure from the write or from setting the results is rethrown as a SCHEMA error
            // whose message includes the original message.
            try {
                TextProcessor.K(request, script.ToString(), path, 2, false);
                request.XN("AffectedTables", "1");
                request.Na();
            }
            catch (System.Exception ex) {
                throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.SCHEMA, "Writing CreateSchema script is failed. Error:{0}", new object[] { StringHelper.GetMessage(ex) });
            }
        }
        
        protected internal virtual string GetInfoAttributes() {
            return "";
        }
        
        /// <summary>
        /// Both paths are made absolute before a case-insensitive prefix test. For example, folder
        /// "schemas" with path "schemas/../x.rsd" resolves outside the folder, so the check returns
        /// false.
        /// </summary>
        private static bool IsInsideFolder(string folder, string path) {
            string basePath = System.IO.Path.GetFullPath(StringHelper.IsNullOrEmpty(folder) ? "." : folder);
            string separator = System.IO.Path.DirectorySeparatorChar.ToString();
            // The trailing separator stops a sibling folder with a longer name, such as schemas2
            // beside schemas, from passing the prefix test.
            if (!basePath.EndsWith(separator)) {
                basePath += separator;
            }
            string fullPath = System.IO.Path.GetFullPath(path);
            return fullPath.StartsWith(basePath, System.StringComparison.OrdinalIgnoreCase);
        }
    }
}
