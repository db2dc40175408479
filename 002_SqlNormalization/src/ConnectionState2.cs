namespace SqlNormalization
{
    /// <summary>
    /// The licence state the provider reports its usage under: node id, serial, beta flag, result
    /// code, product code and build. LicenseValidator turns reporting off for a serial it does not
    /// accept.
    /// </summary>
    internal sealed class ConnectionState2
    {
        internal readonly string NodeId;
        internal readonly string Serial;
        internal readonly bool IsBeta;
        internal readonly int Code;
        internal readonly string ProductCode;
        internal readonly string Build;
        internal bool ReportingEnabled = true;

        internal ConnectionState2(string nodeId, string serial, bool isBeta, int code, string productCode, string build)
        {
            NodeId = nodeId;
            Serial = serial;
            IsBeta = isBeta;
            Code = code;
            ProductCode = productCode;
            Build = build;
        }

        internal void y(bool enabled)
        {
            ReportingEnabled = enabled;
        }
    }
}
