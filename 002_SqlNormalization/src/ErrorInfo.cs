namespace SqlNormalization
{
    /// <summary>
    /// An error as a SQL state with its native and vendor codes and its details.
    /// </summary>
    public class ErrorInfo
    {
        public readonly int NativeError;
        public readonly string SqlState;
        public readonly int VendorCode;
        public readonly string Details;

        public ErrorInfo(int nativeError, string sqlState, int vendorCode, string details)
        {
            NativeError = nativeError;
            SqlState = sqlState;
            VendorCode = vendorCode;
            Details = details;
        }
    }
}
