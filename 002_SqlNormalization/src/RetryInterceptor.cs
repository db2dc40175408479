/*
 * Wraps calls in retries when B is also an exception filter. Invoke repeats a delegate call while
 * the failure converts to a retry or credential-refresh exception, the attempt limit has not been
 * passed and the filter's O returns true, logging and sleeping between attempts. When the limit or
 * the kind of error ends the loop, the failure goes to the filter's m, then it is rethrown without
 * its invocation wrapper.
 */
using EvdeFen.Sql;
using System;
using System.Threading;

namespace SqlNormalization
{

    class RetryInterceptor :RequestInterceptor
    {
        public override void CreateHandler()
        {
            // When B is not an IExceptionFilter, M is cleared and no retrying handler is built.
            if (!(B is IExceptionFilter))
            {
                M = null;
                return;
            }
            M = new RetryingInvoker(B, (IExceptionFilter)B, N);
        }

        sealed class RetryingInvoker : InvocationHandler
        {
            private int retryWaitTime;
            private int maxRetries;
            private IDataAccess dataAccess;
            private IExceptionFilter filter;
            private IDataConnection connection;
            public RetryingInvoker(
                IDataAccess access, IExceptionFilter exceptionFilter, IDataConnection dataConnection)
            {
                this.dataAccess = access;
                this.filter = exceptionFilter;
                connection = dataConnection;
                // The wait time and retry limit come from the same connection and global settings
                // that RetryingRequest uses, read once when the handler is built.
                retryWaitTime = RetryingRequest.GetRetryWaitTime(dataConnection);
                maxRetries = RetryingRequest.GetMaxRetries(dataConnection);
            }
            public override object Invoke(
                Delegate method, object[] args)
            {
                object result = null;
                int attempt = 0;
                int wait = retryWaitTime;
                Exception failure = null;
                Exception retryError = null;
                while (true)
                {
                    try
                    {
                        attempt++;
                        // DynamicInvoke wraps an exception from the target in a
                        // TargetInvocationException, which is why the inner exception is the one
                        // kept and rethrown.
                        result = method.DynamicInvoke(args);
                        failure = null;
                        break;
                    }
                    catch (Exception ex)
                    {
                        CodedException retryException = DriverErrors.AsRetryException(ex);
                        CodedException refreshException = DriverErrors.AsRefreshCredentialException(ex);
                        // The counter includes the first call, so with a limit of 4 the call runs
                        // up to 5 times, and the fifth failure ends the loop.
                        if (attempt > maxRetries || (retryException == null && refreshException == null))
                        {
                            failure = ex.InnerException != null ? ex.InnerException : ex;
                            this.filter.m(failure);
                            break;
                        }

                        if (retryException != null)
                        {
                            // A positive wait carried by the error replaces the wait for this
                            // attempt and every later attempt of the call. Refresh errors keep the
                            // current wait.
                            if (DriverErrors.GetRetryWaitTimeMs(retryException) > 0)
                            {
                                wait = DriverErrors.GetRetryWaitTimeMs(retryException);
                            }
                            retryError = retryException;
                        }
                        else
                        {
                            retryError = refreshException;
                        }

                        if (connection.GetLogger() != null)
                        {
                            ILogger logger = connection.GetLogger();
                            int level = 1;
                            LogModule module = LogModule.Core;
                            string format = "Retrying the request attempt number [{0}] after finding error: {1}";
                            object[] formatArgs = new object[2];
                            formatArgs[0] = attempt;
                            formatArgs[1] = StringHelper.GetMessage(retryError);
                            logger.Log(level, (ILogModule)module, MessageFormatter.L(format, formatArgs), new object[0]);
                        }
                        
                        // The sleep comes before the filter is asked, so even a refused retry
                        // costs one full wait.
                        Thread.Sleep(wait);
                        // When O returns false the loop ends without calling m, unlike the limit
                        // case above.
                        if (!this.filter.O(retryError))
                        {
                            failure = ex.InnerException != null ? ex.InnerException : ex;
                            break;
                        }
                    }
                }
                if (failure != null)
                {
                    throw failure;
                }
                return result;
            }
        }
    }
}
