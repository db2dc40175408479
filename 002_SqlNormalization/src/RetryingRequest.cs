/*
 * Wraps an IResultCursor and runs Execute or ExecuteQuery again when the inner cursor throws a
 * CodedException that DriverErrors classifies as retryable or as needing a credential refresh.
 * HandleError sorts each failure into three outcomes: retry (it returns the error), credential
 * refresh (it may run recovery and returns null, so the loop tries again), or fatal (it rethrows).
 * ShouldRetry enforces the attempt limit and sleeps, using either a wait time taken from the error
 * or a doubling backoff. RecordRetry counts and logs each retry. A success resets the counters and
 * clears the error list that GetErrors exposes.
 */
using EvdeFen.Sql;
using System.Threading;

namespace SqlNormalization
{

    class RetryingRequest : IResultCursor
    {
        private IDataConnection connection;
        private int attempts;
        private int waitTime;
        private int maxRetries;
        private int credentialRefreshes;
        protected internal IResultCursor Inner;
        /// <summary>
        /// Holds each retried error plus the one that ran out of attempts; it is cleared after a
        /// success.
        /// </summary>
        private ItemCollection<CodedException> errors;
        /// <summary>
        /// The retry wait and the limit come from connection properties, then provider
        /// configuration, then built-in defaults.
        /// </summary>
        public RetryingRequest(
            IDataConnection dataConnection, IResultCursor inner) : this(dataConnection, inner, RetryingRequest.GetRetryWaitTime(dataConnection), RetryingRequest.GetMaxRetries(dataConnection))
        {

        }
        public RetryingRequest(
            IDataConnection dataConnection, IResultCursor inner, int retryWaitTime, int maximumRetries)
        {
            connection = dataConnection;
            Inner = inner;
            this.errors = new ItemCollection<CodedException>();
            attempts = 0;
            waitTime = retryWaitTime;
            maxRetries = maximumRetries;
            credentialRefreshes = 0;
        }
        /// <summary>
        /// Sleeps the calling thread; because it is virtual, a subclass can replace the delay.
        /// </summary>
        protected internal virtual void Pause(int milliseconds)
        {
            Thread.Sleep(milliseconds);
        }
        /// <summary>
        /// Returns null for any connection that is not a DataConnection, and the OAuth recovery
        /// step is then skipped.
        /// </summary>
        protected internal virtual IRefreshable GetRecovery()
        {
            if (!(connection is DataConnection))
            {
                return null;
            }
            return RetryingDataAccess.FindInstance((DataConnection)connection);
        }
        private CodedException HandleError(CodedException error, bool reexecute)
        {
            // Errors already marked as retryable skip the credential checks and go straight to
            // ShouldRetry.
            if (DriverErrors.HasRetryBehavior((System.Exception)error))
            {
                return error;
            }
            CodedException refreshError = DriverErrors.AsRefreshCredentialException((System.Exception)error);
            bool refreshOAuth = DriverErrors.HasRefreshOAuthBehavior((System.Exception)refreshError);
            if (refreshOAuth)
            {
                IRefreshable recovery = GetRecovery();
                if (recovery != null)
                {
                    recovery.Recover();
                }
            }
            // A credential refresh returns null, so the loop tries again without pausing and
            // without counting an attempt. The first refresh sets the count to 1 and returns null;
            // the second rethrows, with the OAuth refresh behavior removed if recovery ran and
            // there was no re-execution.
            if (refreshError != null)
            {
                if (reexecute)
                {
                    // On the ExecuteQuery path, the statement runs again right here; if that
                    // throws, the exception escapes to the caller.
                    ExecuteInner();
                }
                credentialRefreshes++;
                if (credentialRefreshes >= 2)
                {
                    if (refreshOAuth && !reexecute)
                    {
                        throw DriverErrors.RemoveRefreshOAuthBehavior(error);
                    }
                    throw error;
                }
                return null;
            }
            CodedException retryError = DriverErrors.AsRetryException((System.Exception)error);
            if (retryError != null)
            {
                return retryError;
            }
            // Errors that are neither retryable nor credential-related end the call at once.
            throw error;
        }
        private bool ShouldRetry(CodedException error)
        {
            // A request limit carried by the error replaces maxRetries for the rest of this
            // object's life, because success does not reset it.
            int maximumRequests = DriverErrors.GetMaximumRequests(error);
            if (maximumRequests > 0)
            {
                maxRetries = maximumRequests;
            }
            // Running out of attempts does not throw: the error is recorded and the caller's loop
            // exits normally.
            if (attempts >= maxRetries)
            {
                this.errors.Add(error);
                return false;
            }
            // A positive hint from the error sets the wait and turns off doubling for this round.
            // A negative hint doubles the wait afterwards, so 2000 ms becomes 4000 and then 8000.
            // A hint of 0 keeps the current wait without doubling it.
            int retryWait = DriverErrors.GetRetryWaitTimeMs(error);
            if (retryWait > 0)
            {
                waitTime = retryWait;
            }
            this.Pause(waitTime);
            if (retryWait < 0)
            {
                waitTime = waitTime * 2;
            }
            return true;
        }
        /// <summary>
        /// Returns normally even after giving up, so callers have to check GetErrors to see whether
        /// it failed.
        /// </summary>
        public void Execute()
        {
            bool succeeded = false;
            while (!RetriesExhausted())
            {
                CodedException retryError = null;
                try
                {
                    Inner.Execute();
                    succeeded = true;
                    attempts = 0;
                    waitTime = RetryingRequest.GetRetryWaitTime(connection);
                    credentialRefreshes = 0;
                    break;
                }
                catch (CodedException ex)
                {
                    retryError = HandleError(ex, false);
                }
                if (retryError != null)
                {
                    if (ShouldRetry(retryError))
                    {
                        this.RecordRetry(retryError);
                        continue;
                    }
                    break;
                }
            }
            if (succeeded)
            {
                this.errors.Clear();
            }
        }
        /// <summary>
        /// Runs the inner statement once with no retry handling; HandleError and ExecuteQuery use
        /// it to re-execute before the next fetch.
        /// </summary>
        public void ExecuteInner()
        {
            Inner.Execute();
        }
        public ItemCollection<IPropertyBag> ExecuteQuery()
        {
            bool succeeded = false;
            ItemCollection<IPropertyBag> results = null;
            while (!RetriesExhausted())
            {
                CodedException retryError = null;
                try
                {
                    results = Inner.ExecuteQuery();
                    succeeded = true;
                    attempts = 0;
                    credentialRefreshes = 0;
                    waitTime = RetryingRequest.GetRetryWaitTime(connection);
                    break;
                }
                catch (CodedException ex)
                {
                    retryError = HandleError(ex, true);
                }
                if (retryError != null)
                {
                    if (ShouldRetry(retryError))
                    {
                        this.RecordRetry(retryError);
                        // The statement is re-executed before the next ExecuteQuery attempt, and a
                        // failure here escapes the retry loop.
                        ExecuteInner();
                        continue;
                    }
                    break;
                }
            }
            if (succeeded)
            {
                this.errors.Clear();
            }
            // Stays null if no attempt succeeded.
            return results;
        }
        public ItemCollection<CodedException> GetErrors()
        {
            return this.errors;
        }

        /// <summary>
        /// With maxRetries 4, ShouldRetry stops at the fifth failure, when attempts is already 4,
        /// so there are at most five executions; this check adds a second bound on the loop.
        /// </summary>
        private bool RetriesExhausted()
        {
            if (credentialRefreshes > 2)
            {
                return true;
            }
            if (attempts > maxRetries)
            {
                return true;
            }
            return false;
        }
        /// <summary>
        /// Only a DataConnection gets the log line; the count and the error list are updated for
        /// every connection.
        /// </summary>
        private void RecordRetry(
            CodedException error)
        {
            attempts++;
            this.errors.Add(error);
            if (connection is DataConnection)
            {
                DataConnection dataConnection = (DataConnection)connection;
                int level = 2;
                LogModule module = LogModule.InfoConnect;
                string format = "Retrying the request attempt number [{0}] after finding error: {1}";
                object[] args = new object[2];
                args[0] = attempts;
                args[1] = StringHelper.GetMessage((System.Exception)error);
                dataConnection.LogMessage(level, module, MessageFormatter.L(format, args), new object[0]);
            }
        }
        /// <summary>
        /// A property value of 0 or more wins. A negative value, or a CodedException while reading
        /// it, falls through to the provider setting and then to 2000 ms.
        /// </summary>
        public static int GetRetryWaitTime(
            IDataConnection dataConnection)
        {
            int value = 0;
            try
            {
                value = StringHelper.ParseInt(dataConnection.GetConnectionProperty("RetryWaitTime"), -1);
            }
            catch (CodedException)
            {
                value = -1;
            }
            if (value > -1)
            {
                return value;
            }
            else if(DataProvider.OptionBuilder.GetConfigAsInteger(DbOptions.RetryWaitTime) > -1)
            {
                return DataProvider.OptionBuilder.GetConfigAsInteger(DbOptions.RetryWaitTime);
            }
            else
            {
                return 2000;
            }
        }
        /// <summary>
        /// Same lookup order as GetRetryWaitTime, with a final default of 4 retries.
        /// </summary>
        public static int GetMaxRetries(
            IDataConnection dataConnection)
        {
            int value = 0;
            try
            {
                value = StringHelper.ParseInt(dataConnection.GetConnectionProperty("MaximumRequestRetries"), -1);
            }
            catch (CodedException)
            {
                value = -1;
            }
            if (value > -1)
            {
                return value;
            }
            else if (DataProvider.OptionBuilder.GetConfigAsInteger(DbOptions.MaximumRequestRetries) > -1)
            {
                return DataProvider.OptionBuilder.GetConfigAsInteger(DbOptions.MaximumRequestRetries);
            }
            else
            {
                return 4;
            }
        }
    }
}
