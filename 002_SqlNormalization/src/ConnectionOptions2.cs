/*
 * Plain settings holder for a connection in which every field is public and mutable. RowLimit and
 * PortNumber default to -1, TimeoutSeconds to 60 and every string to null, and three static kind
 * codes are numbered 0 to 2.
 */
using System;
using System.Windows.Forms;
using System.Data.Common;

namespace SqlNormalization
{
    internal class ConnectionOptions2
    {
        static public int KindNone = 0;
        static public int KindSimple = 1;
        static public int KindComplex = 2;

        public int RowLimit = -1;
        public string Host = null;
        public string Database = null;
        public string UserName = null;
        public string Password = null;
        public string Driver = null;
        public string Url = null;
        public int TimeoutSeconds = 60;
        public int PortNumber = -1;
        public string Charset = null;
        public string Schema = null;
        public string Catalog = null;
        public string Alias = null;
        public string Location = null;
        public string Title = null;
        public string Footer = null;
        public string Version = null;
    }
}
