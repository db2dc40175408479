using SqlNormalization;

namespace EvdeFen.Sql
{
    /// <summary>
    /// A retry rule's wait time and request limit; -1 leaves the value of the error as it is.
    /// </summary>
    public class RetryConfig
    {
        private readonly int retryWaitTimeMs;
        private readonly int maximumRequests;

        public RetryConfig(int retryWaitTimeMs, int maximumRequests)
        {
            this.retryWaitTimeMs = retryWaitTimeMs;
            this.maximumRequests = maximumRequests;
        }

        public int P()
        {
            return retryWaitTimeMs;
        }

        public int y()
        {
            return maximumRequests;
        }

        /// <summary>
        /// Applies this rule to a retry error.
        /// </summary>
        public void J(RetryException ex)
        {
            if (retryWaitTimeMs != -1) ex.K(retryWaitTimeMs);
            if (maximumRequests != -1) ex.maximumRequests = maximumRequests;
        }
    }
}
