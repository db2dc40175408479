using System.Net.Sockets;

using CSkit40;

namespace SqlNormalization.PowerBIXMLA {
    /// <summary>
    /// A cursor through a dataset that keeps track of metadata and positioning.
    /// </summary>
    internal sealed class DataCursor : UGp {
        #region Attributes
        /// <summary>
        /// contains consolidated stream metadata.
        /// </summary>
        public DwJ Metadata = new DwJ();
        /// <summary>
        /// Contains a block of data from input sources.
        /// </summary>
        public DpT DataBlock = new DpT();
        /// <summary>
        /// The position of the next record to read in from input sources.
        /// </summary>
        public int NextRecordPosition;
        #endregion
        #region Constructors
        /// <summary>
        /// Creates an instance.
        /// </summary>
        public DataCursor() {
            // Zero is the first record, so a new cursor reads from the start. The field would
            // already be zero by default, so this line only makes the starting position explicit.
            NextRecordPosition = 0;
        }
        #endregion
    }
}
