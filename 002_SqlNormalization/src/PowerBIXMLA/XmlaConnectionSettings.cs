using System;

namespace SqlNormalization.PowerBIXMLA
{
    internal sealed class XmlaConnectionSettings : ICloneable
    {
        private DpT server = new DpT();
        private DpT database = new DpT();
        private DpT userId = new DpT();
        private DpT password = new DpT();
        private DpT additionalHeaders = new DpT();
        private DpT applicationIntent = new DpT();
        private DpT authToken = new DpT();
        private DpT executeType = new DpT();
        private DpT rowsetFormat = new DpT();

        // Configuration properties - Basic settings
        private int authMechanism = 0; // AuthMechanism, 0 to 5

        /// <summary>
        /// Puts every setting back to its starting state. authMechanism returns to 0, the same
        /// value the field starts with.
        /// </summary>
        public void D()
        {
            this.server.k();
            this.database.k();
            this.userId.k();
            this.password.k();
            this.authMechanism = 0;
            this.additionalHeaders.k();
            this.applicationIntent.k();
            this.authToken.k();
            this.executeType.k();
            this.rowsetFormat.k();
        }

        // Server
        public string k()
        {
            return this.server.H();
        }

        /// <summary>
        /// This overload sets the server. The parameterless S() reads ExecuteType instead, so the
        /// two are not a getter and setter pair.
        /// </summary>
        public void S(string value)
        {
            this.server.T(value);
        }

        // Database
        public string Y()
        {
            return this.database.H();
        }

        public void X(string value)
        {
            this.database.T(value);
        }

        // User Id
        public string R()
        {
            return this.userId.H();
        }

        public void q(string value)
        {
            this.userId.T(value);
        }

        // Password
        public string H()
        {
            return this.password.H();
        }

        public void j(string value)
        {
            this.password.T(value);
        }

        // AuthMechanism
        public int v()
        {
            return this.authMechanism;
        }

        public void U(int value)
        {
            bool condition;
            // The range is 0 to 5 inclusive, so -1 and 6 are rejected.
            condition = value >= 0 && !(value > 5);
            if (!condition)
            {
                // Throws before the assignment, so a rejected value leaves the current mechanism
                // in place.
                throw new DIA(202, "Invalid AuthMechanism, must be 0, 1, 2, 3, 4, or 5.");
            }

            this.authMechanism = value;
        }

        // AdditionalHeaders
        public string g()
        {
            return this.additionalHeaders.H();
        }

        /// <summary>
        /// This writes AdditionalHeaders, which is read back through g(), not through H().
        /// </summary>
        public void H(string value)
        {
            this.additionalHeaders.T(value);
        }

        // ApplicationIntent
        public string a()
        {
            return this.applicationIntent.H();
        }

        public void n(string value)
        {
            this.applicationIntent.T(value);
        }

        // AuthToken
        public string C()
        {
            return this.authToken.H();
        }

        public void f(string value)
        {
            this.authToken.T(value);
        }

        // ExecuteType
        public string S()
        {
            return this.executeType.H();
        }

        public void I(string value)
        {
            this.executeType.T(value);
        }

        // RowsetFormat
        public string m()
        {
            return this.rowsetFormat.H();
        }

        public void p(string value)
        {
            this.rowsetFormat.T(value);
        }

        // ICloneable implementation
        public object Clone()
        {
            // MemberwiseClone is shallow, so each DpT holder is replaced with a new one carrying
            // the same value; the copy and the original can then be changed independently.
            XmlaConnectionSettings copy = (XmlaConnectionSettings)this.MemberwiseClone();
            copy.server = CopyHolder(this.server);
            copy.database = CopyHolder(this.database);
            copy.userId = CopyHolder(this.userId);
            copy.password = CopyHolder(this.password);
            copy.additionalHeaders = CopyHolder(this.additionalHeaders);
            copy.applicationIntent = CopyHolder(this.applicationIntent);
            copy.authToken = CopyHolder(this.authToken);
            copy.executeType = CopyHolder(this.executeType);
            copy.rowsetFormat = CopyHolder(this.rowsetFormat);
            return copy;
        }

        private static DpT CopyHolder(DpT source)
        {
            DpT holder = new DpT();
            holder.T(source.H());
            return holder;
        }
    }
}
