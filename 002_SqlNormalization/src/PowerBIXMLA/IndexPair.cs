namespace SqlNormalization.PowerBIXMLA
{
    /// <summary>
    /// Holds two integers; fields are public and mutable, so no invariant ties them.
    /// </summary>
    internal sealed class IndexPair
    {
        public int First;
        public int Second;

        public IndexPair()
        {
        }

        /// <summary>
        /// Shared by all instances; null until assigned elsewhere.
        /// </summary>
        internal static byte[] Table = null;
    }
}
