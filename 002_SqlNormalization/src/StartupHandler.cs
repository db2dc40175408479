/*
 * A sealed HandlerBase subclass; its constructor forwards both arguments, then calls bqU(1).
 */
using System;
using System.Data.Common;
using System.Transactions;
using System.Windows.Forms;
namespace SqlNormalization
{
    sealed class StartupHandler : HandlerBase
    {
    /// <summary>
    /// The base constructor runs before bqU(1), so its setup is complete by then.
    /// </summary>
    public StartupHandler(Object s, Object ac) : base (s, ac) { bqU(1); }
    }
}
