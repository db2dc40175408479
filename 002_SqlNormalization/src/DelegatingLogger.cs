/*
 * Logger that forwards formatted messages and settings to a LogFactory given at construction. Its
 * verbosity is read from the factory once, in the constructor. A null factory leaves it with no
 * destination, so IsEnabled rejects every message and the setter methods do nothing. Detach ends
 * the link to the factory, after which nothing is logged.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
    class DelegatingLogger : BaseCoreLogger
    {
        protected internal LogFactory destination;

        public DelegatingLogger(LogFactory factory, string connId) : base(connId)
        {
            if (factory != null)
            {
                destination = factory;
                _verbosity = factory.bb();
            }
        }

        public virtual void WriteEntry(CustomLogSink sink)
        {
            if (destination != null)
            {
                destination.m(sink);
            }
        }

        public virtual void WriteRecord(LogOptions options)
        {
            if (destination != null)
            {
                destination.O(options);
            }
        }

        public virtual void SetHost(string value)
        {
            if (destination != null)
            {
                destination.B(value);
            }
        }

        public virtual void SetUser(string value)
        {
            if (destination != null)
            {
                destination.P(value);
            }
        }

        public virtual void SetSource(string value)
        {
            if (destination != null)
            {
                destination.y(value);
            }
        }

        public override void SetModules(string modules)
        {
            // The module table is rebuilt locally first, and then the raw, unparsed string is
            // forwarded to the factory.
            base.SetModules(modules);
            if (destination != null)
            {
                destination.n(modules);
            }
        }

        protected override void SendToDestination(int level, string message)
        {
            // There is no null check here because this is reached only from Log after IsEnabled,
            // which requires HasDestination to be true.
            destination.e(level, message);
        }

        protected override bool HasDestination()
        {
            return destination != null;
        }

        protected override ILogModule AddLogModuleContext(ILogModule module)
        {
            // The base adds the connection ID first; then the thread ID from StringHelper.P() is
            // added if the module has none.
            module = base.AddLogModuleContext(module);
            if (module.ThreadId() == null)
            {
                module = module.WithThreadId(StringHelper.P());
            }
            return module;
        }

        /// <summary>
        /// Passes the factory's bk() value to LogFactory.J, drops the factory and the module table,
        /// and sets verbosity to 0. A second call only repeats the reset.
        /// </summary>
        public virtual void Detach()
        {
            bool flag = destination != null;
            if (flag)
            {
                LogFactory current = destination;
                LogFactory.J(current.bk());
                destination = null;
            }

            flag = _modules != null;
            if (flag)
            {
                _modules.Clear();
            }

            _modules = null;
            _verbosity = 0;
        }
    }
}
