/*
 * Obsolete LogSink subclass whose two constructors only forward to the base, the second casting
 * its callbacks to IStatementWriter.
 */
using EvdeFen.Sql;
using System;

namespace SqlNormalization
{
    [global::System.Obsolete]
    internal class LegacyOAuthConnector : LogSink
    {
        [global::System.Obsolete]
        public LegacyOAuthConnector() : base()
        {
        }

        [global::System.Obsolete]
        public LegacyOAuthConnector(IHttpCallbacks callbacks) : base((IStatementWriter)callbacks)
        {
        }
    }
}
