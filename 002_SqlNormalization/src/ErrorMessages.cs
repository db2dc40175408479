/*
 * Resolves error and log message keys to text, and builds coded exceptions from them. The instance
 * constructor fills a map in which each key maps to its display text. Localize returns that text
 * only for the translation language named by ErrorKeys, and the key itself otherwise. The static
 * helpers pass the single Instance, created by the static constructor, to ErrorKeys, and
 * CreateException first appends "DataAccess" to the module name.
 */
using System;

namespace SqlNormalization
{
    internal class ErrorMessages : IStringResolver
    {
        protected internal ErrorMessages()
        {
            this.messages = new KeyedMap<string, string>();
            // This entry's value differs from its key only by the capital C in "Connection", so it
            // is the only entry whose localized text differs from the key.
            this.messages.v("The '{0}' connection is not opened", "The '{0}' Connection is not opened");
            this.messages.v("The IDataConnection must be set.", "The IDataConnection must be set.");
            this.messages.v("The '{0}' connection open failed: {1}", "The '{0}' connection open failed: {1}");
            this.messages.v("The '{0}' data type is not supported.", "The '{0}' data type is not supported.");
            this.messages.v("The query string is empty.", "The query string is empty.");
            this.messages.v("The merge operation is not supported in {0} data base.", "The merge operation is not supported in {0} data base.");
            this.messages.v("The drop table operation is not supported in {0} data base.", "The drop table operation is not supported in {0} data base.");
            this.messages.v("The create temp table operation is not supported in {0} data base.", "The create temp table operation is not supported in {0} data base.");
            this.messages.v("'{0}' operation is not supported in '{1}' database.", "'{0}' operation is not supported in '{1}' database.");
            this.messages.v("Failed to create the temp table '{0}'. Error message: [{1}].", "Failed to create the temp table '{0}'. Error message: [{1}].");
            this.messages.v("Failed to merge temp table '{0}' to table '{1}'. Error message: [{2}].", "Failed to merge temp table '{0}' to table '{1}'. Error message: [{2}].");
            this.messages.v("Executed query: DROP TABLE [{0}].", "Executed query: DROP TABLE [{0}].");
            this.messages.v("Failed to drop table [{0}]. Error message: [{1}].", "Failed to drop table [{0}]. Error message: [{1}].");
            this.messages.v("The value [{0}] for column [{1}] is not suitable for type: [{2}].", "The value [{0}] for column [{1}] is not suitable for type: [{2}].");
            this.messages.v("Prepared Parameters: {0}.", "Prepared Parameters: {0}.");
            this.messages.v("[Parameter Column:{0}, DataType:{1}, Value:{2}]", "[Parameter Column:{0}, DataType:{1}, Value:{2}]");
            this.messages.v("Started transaction", "Started transaction");
            this.messages.v("Ended transaction", "Ended transaction");
            this.messages.v("Executing merge from [{0}] to [{1}]", "Executing merge from [{0}] to [{1}]");
            this.messages.v("Cache server or cache driver does not support batch operations. Using single statements.", "Cache server or cache driver does not support batch operations. Using single statements.");
            this.messages.v("Column name '{0}' does not match the name '{1}' found in the cache.", "Column name '{0}' does not match the name '{1}' found in the cache.");
            this.messages.v("Column {0} datatype '{1}' does not match the datatype found in the cache.", "Column {0} datatype '{1}' does not match the datatype found in the cache.");
            this.messages.v("Column {0} size ({1}) does not match the column size found in the cache ({2}).", "Column {0} size ({1}) does not match the column size found in the cache ({2}).");
            this.messages.v("Data time [{0}] does not fall within the expected range.", "Data time [{0}] does not fall within the expected range.");
            this.messages.v("The data type {0} is not supported in DDL statement.", "The data type {0} is not supported in DDL statement.");
            this.messages.v("Drop Table is not supported in Provider Access. Please use the With Truncate option instead or drop the table from the database.", "Drop Table is not supported in Provider Access. Please use the With Truncate option instead or drop the table from the database.");
            this.messages.v("The '{0}' system table does not support.", "The '{0}' system table does not support.");
            this.messages.v("The '{0}' metadata query does not support. Such as SELECT * FROM sys_datatypes.", "The '{0}' metadata query does not support. Such as SELECT * FROM sys_datatypes.");
            this.messages.v("Azure Synapse does not support merging with column counts over 1020.", "Azure Synapse does not support merging with column counts over 1020.");
            this.messages.v("Columns of merge statement cannot be null or empty.", "Columns of merge statement cannot be null or empty.");
            this.messages.v("Column criteria of merge statement cannot be null or empty", "Column criteria of merge statement cannot be null or empty");
        }

        /// <summary>
        /// Starts from the key, so any source other than ErrorKeys.TranslationLanguage, or any key
        /// without text in the map, returns the key unchanged. A null source throws
        /// NullReferenceException from Equals.
        /// </summary>
        public string Localize(string source, string key)
        {
            string text = key;
            bool flag2 = source.Equals(ErrorKeys.TranslationLanguage);
            if (flag2)
            {
                // The text from v replaces the key only when it is neither null nor empty.
                string text2 = this.messages.v(key);
                bool flag3 = !StringHelper.IsNullOrEmpty(text2);
                if (flag3)
                {
                    text = text2;
                }
            }
            return text;
        }

        public static string FormatMessage(string key, params object[] args)
        {
            return ErrorKeys.Localize(ErrorMessages.Instance, key, args);
        }

        /// <summary>
        /// The module name is qualified before it reaches ErrorKeys. For example, module "Oracle"
        /// becomes "OracleDataAccess".
        /// </summary>
        public static CodedException CreateException(string module, string key, params object[] args)
        {
            return ErrorKeys.CreateException(ErrorMessages.Instance, ErrorMessages.QualifyModule(module), key, args);
        }

        private static string QualifyModule(string module)
        {
            return module + "DataAccess";
        }

        /// <summary>
        /// Runs before the first access to any static member, so Instance exists when FormatMessage
        /// and CreateException use it.
        /// </summary>
        static ErrorMessages()
        {
            ErrorMessages.Instance = new ErrorMessages();
        }

        /// <summary>
        /// Public and assignable, so replacing it changes the resolver that FormatMessage and
        /// CreateException pass on.
        /// </summary>
        public static ErrorMessages Instance;

        /// <summary>
        /// Field initializers run before the constructor body, so this null is always replaced by
        /// the map the constructor builds.
        /// </summary>
        private KeyedMap<string, string> messages = null;
    }
}
