namespace EvdeFen.Sql
{
    /// <summary>
    /// Specifies how an exception should be processed upon thrown.
    /// </summary>
    /// <remarks>
    ///    <para>
    ///        When an exception is thrown, the behavior indicates how
    ///        to process the exception, indicating how it should be dealt with
    ///        in terms of stopping the query / cancelling the operation, to
    ///        retry, refresh the credentials, or otherwise try again.
    ///        Specific classes can override the base ErrorBehavior class
    ///        to provide more tuned configuration options.
    ///    </para>
    /// </remarks>
    public abstract class ErrorBehavior
    {

        protected ErrorBehavior() { }

        /// <summary>
        /// Specifies that the error can should be retried automatically. If a configuration
        /// has been provided, the matchedRetryConfig member will be set with the retry
        /// configuration details.
        /// </summary>
        public class Retry : ErrorBehavior
        {
            public int maximumRequests = -1;
            public int retryWaitTimeMs = -1;
            public RetryConfig
                matchedRetryConfig = null;

            public Retry() { }

            public Retry(int retryWaitTimeMs)
            {
                this.retryWaitTimeMs = retryWaitTimeMs;
            }

        }

        public class RefreshCredential : ErrorBehavior
        {
            public RefreshCredential() { }
        }

        public class RefreshCredentialFile : RefreshCredential
        {
            public RefreshCredentialFile() { }
        }

        public class RefreshOAuth : RefreshCredential
        {

            public RefreshOAuth() { }

        }

        public class Unsupported : ErrorBehavior
        {

            public Unsupported() { }

        }

        public class KeyNotFound : ErrorBehavior
        {
            public KeyNotFound() { }
        }

    }
}
