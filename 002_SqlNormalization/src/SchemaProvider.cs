/*
 * Gives schema listing and schema lookup by calling through ProxyBase on a wrapped target. On
 * first use, EnsureInitialized passes slot 0 with "listSchemas" and no parameter types, and slot 1
 * with "getSchema" and one string parameter, to this.L. The public methods then call this.u with
 * those slot indexes. Both public methods catch every exception, log a warning when a logger is
 * set, and return an empty list or null.
 */
using EvdeFen.Sql;
using System;
using System.Collections.Generic;

namespace SqlNormalization
{
    class SchemaProvider : ProxyBase, IKeyLister
    {
        /// <summary>
        /// Volatile so the unlocked first check sees a true value written under the lock by another
        /// thread.
        /// </summary>
        private volatile bool initialized;
        private ILogger logger;
        private object syncRoot;
        public SchemaProvider(
            object target) : base(target, 2)
        {
            initialized = false;
            syncRoot = new object();
        }
        public ItemCollection<string> ListSchemas()
        {
            try
            {
                EnsureInitialized();
                object result = this.u(0, new object[0]);
                // A null result or any result that is not a List<string> gives an empty
                // collection.
                if (result is List<string>)
                {
                    List<string> schemas = (List<string>)result;
                    return new ItemCollection<string>((IEnumerable<string>)schemas);
                }
                return new ItemCollection<string>();
            }
            catch (Exception ex)
            {
                if (this.logger != null)
                {
                    ILogger log = this.logger;
                    int level = 3;
                    ILogModule module = LogModule.MetaSchema.WithCode("ListSchemas");
                    string format = "Warning: {0}";
                    object[] args = new object[1];
                    args[0] = StringHelper.GetMessage((Exception)ex);
                    log.Log(level, module, MessageFormatter.L(format, args), new object[0]);
                }
                return new ItemCollection<string>();
            }
        }
        public string GetSchema(string name)
        {
            try
            {
                EnsureInitialized();
                int methodIndex = 1;
                object[] args = new object[1];
                args[0] = name;
                // A result that is not a string makes the cast throw; the catch below turns that
                // into a logged warning and a null return.
                return (string)this.u(methodIndex, args);
            }
            catch (Exception ex)
            {
                if (this.logger != null)
                {
                    ILogger log = this.logger;
                    int level = 3;
                    ILogModule module = LogModule.MetaSchema.WithCode("GetSchema");
                    string format = "Warning: {0}";
                    object[] args = new object[1];
                    args[0] = StringHelper.GetMessage((Exception)ex);
                    log.Log(level, module, MessageFormatter.L(format, args), new object[0]);
                }
                return null;
            }
        }
        /// <summary>
        /// Double-checked: once the flag is set, the volatile read skips the lock, and the second
        /// check inside the lock stops two racing threads from both making the calls.
        /// </summary>
        private void EnsureInitialized()
        {
            if (initialized)
            {
                return;
            }
            lock (syncRoot)
            {
                if (initialized)
                {
                    return;
                }
                // The flag is set only after the slots are registered, so a failing registration
                // is retried on the next call.
                this.L(0, "listSchemas", new Type[0]);
                int methodIndex = 1;
                string methodName = "getSchema";
                Type[] parameterTypes = new Type[1];
                parameterTypes[0] = typeof(string);
                this.L(methodIndex, methodName, parameterTypes);
                initialized = true;
            }
        }
    }
}
