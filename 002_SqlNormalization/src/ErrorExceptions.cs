using System;
using EvdeFen.Sql;

namespace SqlNormalization
{
    /// <summary>
    /// The errors that DriverErrors and DriverException sort by behaviour: the coded ones a caller
    /// may receive, and the ones lower layers throw to ask for a retry or a credential refresh.
    /// </summary>
    public class RetryException : CodedException
    {
        internal int maximumRequests = -1;
        private int retryWaitTimeMs = -1;

        public RetryException(string code, string message) : base(code, message) { }

        public int H() { return maximumRequests; }
        public int n() { return retryWaitTimeMs; }
        public void K(int waitTimeMs) { retryWaitTimeMs = waitTimeMs; }
    }

    public class RefreshCredentialException : CodedException
    {
        public RefreshCredentialException(string code, string message) : base(code, message) { }
    }

    public class RefreshOAuthException : RefreshCredentialException
    {
        public RefreshOAuthException(string code, string message) : base(code, message) { }
    }

    public class RefreshCredentialFileException : RefreshCredentialException
    {
        public RefreshCredentialFileException(string code, string message) : base(code, message) { }
    }

    public class UnsupportedOperationException : CodedException
    {
        public UnsupportedOperationException(string code, string message) : base(code, message) { }
    }

    public class MetadataException : CodedException
    {
        public MetadataException(string code, string message) : base(code, message) { }
    }

    public class CredentialRefreshRequiredException : Exception
    {
        public CredentialRefreshRequiredException(string message) : base(message) { }
    }

    public class OAuthRefreshRequiredException : CredentialRefreshRequiredException
    {
        public OAuthRefreshRequiredException(string message) : base(message) { }
    }

    public class CredentialFileRefreshRequiredException : CredentialRefreshRequiredException
    {
        public CredentialFileRefreshRequiredException(string message) : base(message) { }
    }

    public class RetryRequiredException : Exception
    {
        private readonly int retryWaitTimeMs;
        private readonly int maximumRequests;
        private readonly RetryConfig matchedRetryConfig;

        public RetryRequiredException(string message, int retryWaitTimeMs, int maximumRequests, RetryConfig matchedRetryConfig) : base(message)
        {
            this.retryWaitTimeMs = retryWaitTimeMs;
            this.maximumRequests = maximumRequests;
            this.matchedRetryConfig = matchedRetryConfig;
        }

        public int GetRetryWaitTimeMs() { return retryWaitTimeMs; }
        public int GetMaximumRequests() { return maximumRequests; }
        public RetryConfig GetMatchedRetryConfig() { return matchedRetryConfig; }
    }

    /// <summary>
    /// Thrown when a value can't be encoded for a test report.
    /// </summary>
    public class ConnectionTestException : Exception
    {
        public ConnectionTestException(Exception inner) : base(inner.Message, inner) { }
    }
}
