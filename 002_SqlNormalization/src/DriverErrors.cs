using System;
using System.Collections.Generic;
using System.Data.Common;

using EvdeFen.Sql;

namespace SqlNormalization
{
	/**
		* Processes EvdeFen.Sql.DriverException and EvdeFen.Sql.ErrorRecord objects.
		*/
	internal class DriverErrors
	{
		/**
		 * Convenience method - gets 'exception.code' from the ErrorRecord.
		 */
		public static string GetErrorCode(EvdeFen.Sql.ErrorRecord p_cErr, System.Exception p_ex)
		{
			string sQueryId = null;

			if (p_cErr != null)
			{
				sQueryId = p_cErr.FindProperty("exception.code");
			}

			if (StringHelper.IsNullOrEmpty(sQueryId) && p_ex is EvdeFen.Sql.DriverException)
			{
				sQueryId = ((EvdeFen.Sql.DriverException)p_ex).FindFirstProperty("exception.code");
			}

			if (StringHelper.IsNullOrEmpty(sQueryId) && p_ex is CodedException)
			{
				sQueryId = ((CodedException)p_ex).GetCode();
			}

			return StringHelper.NullToEmpty(sQueryId, "");
		}

		/**
		 * Convenience method - gets the message from the ErrorRecord or the exception.
		 */
		public static string GetErrorMessage(EvdeFen.Sql.ErrorRecord p_cErr, System.Exception p_ex)
		{
			string sMsg = null;

			if (p_cErr != null)
			{
				sMsg = p_cErr.Message();
			}

			if (StringHelper.IsNullOrEmpty(sMsg) && p_ex != null)
			{
				sMsg = StringHelper.GetMessage(p_ex);
			}

			return StringHelper.NullToEmpty(sMsg, "");
		}

		/**
		 * Converts the ErrorRecord into an ErrorInfo, or null if no SQL state applies.
		 */
		public static ErrorInfo BuildErrorInfo(EvdeFen.Sql.ErrorRecord p_cErr, System.Exception p_exExtra)
		{
			string sState;
			int nNative;

			int nCode = p_cErr.Code();
			int nVendorCode = p_cErr.VendorCode();

			if (nVendorCode == 0)
			{
				nVendorCode = nCode;
			}

			switch (p_cErr.Code())
			{
				case ErrorCodes.TCP_AUTH_FAILED:
				case ErrorCodes.OAUTH_NO_ACCESS_TOKEN:
				case ErrorCodes.OAUTH_TOKEN_EXPIRED:
				case ErrorCodes.HTTP_AUTH_FAILED:
					sState = "42506";
					nNative = 2;
					break;
				case ErrorCodes.SQL_MISSING_COLUMNS:
					{
						string sReqCols = p_cErr.FindProperty("exception.required_columns");
						nNative = 8;

						if (!StringHelper.IsNullOrEmpty(sReqCols))
						{
							sState = "07007";
							break;
						}
						else
						{
							sState = p_cErr.FindProperty("exception.sqlstate");
							if (!StringHelper.IsNullOrEmpty(sState))
							{
								// Found it.
								break;
							}
						}

						return null;
					}
				case ErrorCodes.TLS_SERVER_UNTRUSTED:
					sState = "08001";
					nNative = 7;
					break;
				case ErrorCodes.OAUTH_DECRYPT_FAILED:
				case ErrorCodes.OAUTH_MISSING_CLIENT_INFO:
				case ErrorCodes.OAUTH_MISSING_PROP:
				case ErrorCodes.OAUTH_INVALID_PROP:
				case ErrorCodes.CORE_CONNECTION_CONFIG:
					sState = "08001";
					nNative = 1;
					break;
				default:
					{
						sState = p_cErr.FindProperty("exception.sqlstate");
						nNative = 10;
						if (StringHelper.IsNullOrEmpty(sState))
						{
							sState = p_cErr.FindProperty("exception.server_sqlstate");
							nNative = 9;
						}

						if (StringHelper.IsNullOrEmpty(sState))
						{
							return null;
						}

						break;
					}
			}

			string sDetails = p_cErr.Format(false);

			return new ErrorInfo(nNative, sState, nVendorCode, sDetails);
		}

		/**
		 * Advanced method
		 */
		public static EvdeFen.Sql.DriverException CreateFromRecord(EvdeFen.Sql.ErrorRecord p_cErr)
		{
			return new EvdeFen.Sql.DriverException(p_cErr);
		}

		/**
		 * Convenience method (with retry behavior).
		 */
		public static EvdeFen.Sql.DriverException CreateDefault(EvdeFen.Sql.ErrorRecord p_cErr)
		{
			return CreateRetrying(p_cErr, null, null);
		}

		/**
		 * Convenience method (with retry behavior).
		 */
		public static EvdeFen.Sql.DriverException CreateWithCause(EvdeFen.Sql.ErrorRecord p_cErr, System.Exception p_ex)
		{
			return CreateRetrying(p_cErr, null, p_ex);
		}

		public static EvdeFen.Sql.DriverException CreateWithRetryConfig(EvdeFen.Sql.ErrorRecord p_cErr, RetryConfig p_cRetryConfig)
		{
			return CreateRetrying(p_cErr, p_cRetryConfig, null);
		}

		/**
		 * Convenience method (with retry behavior).
		 */
		public static EvdeFen.Sql.DriverException CreateRetrying(EvdeFen.Sql.ErrorRecord p_cErr, RetryConfig p_cRetryConfig, System.Exception p_ex)
		{
			EvdeFen.Sql.DriverException retExcep =
				DriverErrors.Refine(p_ex, p_cErr).SetBehavior(new EvdeFen.Sql.ErrorBehavior.Retry());

			if (p_cRetryConfig != null)
			{
				DriverErrors.ApplyRetryConfig(retExcep, p_cRetryConfig);
			}

			return retExcep;
		}

		public static EvdeFen.Sql.DriverException CreateUnsupported(EvdeFen.Sql.ErrorRecord p_cErr)
		{
			return CreateUnsupportedException(p_cErr, null);
		}

		/**
		 * Convenience method (with unsupported behavior).
		 */
		public static EvdeFen.Sql.DriverException CreateUnsupportedException(EvdeFen.Sql.ErrorRecord p_cErr, System.Exception p_ex)
		{
			return 
				DriverErrors.Refine(p_ex, p_cErr).SetBehavior(new EvdeFen.Sql.ErrorBehavior.Unsupported());
		}

		/**
		 * Convenience method (with fatal error behavior - default).
		 */
		[Obsolete]
		public static EvdeFen.Sql.DriverException CreateWrapped(EvdeFen.Sql.ErrorRecord p_cErr, System.Exception p_ex)
		{
			return DriverErrors.Refine(p_ex, p_cErr);
		}

		public static EvdeFen.Sql.DriverException CreateKeyNotFound(EvdeFen.Sql.ErrorRecord p_cErr, System.Exception p_ex)
		{
			return 
				DriverErrors.Refine(p_ex, p_cErr).SetBehavior(new EvdeFen.Sql.ErrorBehavior.KeyNotFound());
		}

		/**
		 * Convenience method (with fatal error behavior - default).
		 */
		[Obsolete]
		public static EvdeFen.Sql.DriverException CreateLegacy(EvdeFen.Sql.ErrorRecord p_cErr)
		{
			return DriverErrors.CreateFromRecord(p_cErr);
		}

		/**
		 * Convenience method (with fatal error behavior - default).
		 */
		[Obsolete]
		public static EvdeFen.Sql.DriverException CreateLegacyWrapped(EvdeFen.Sql.ErrorRecord p_cErr, System.Exception p_ex)
		{
			return DriverErrors.Refine(p_ex, p_cErr);
		}

		public static CodedException ToOmExceptionRefined(System.Exception p_ex, EvdeFen.Sql.ErrorRecord p_err)
		{
			CodedException retEx;
			if (p_ex is CodedException)
			{
				retEx = (CodedException)p_ex;
			}
			else
			{
				retEx = EvdeFen.Sql.DriverException.Refine(p_ex, p_err);
			}

			return retEx;
		}

		public static CodedException ToOmException(System.Exception p_ex)
		{
			return ToOmExceptionRefined(p_ex, EvdeFen.Sql.ErrorRecord.FromException(p_ex).Build());
		}

		public static CodedException ToOmExceptionFromSource(System.Exception p_ex, EvdeFen.Sql.ErrorSource p_errSource)
		{
			return ToOmExceptionRefined(p_ex, EvdeFen.Sql.ErrorRecord.FromException(p_ex)
															.WithSource(p_errSource)
															.BuildDefaults());
		}

		public static System.Exception ToSystemException(CodedException p_ex)
		{
			return 
				new System.Exception(DriverErrors.GetErrorMessage(null, p_ex), p_ex);
		}

		/**
		 * Throw a driver exception with the given message.
		 */
		public static EvdeFen.Sql.DriverException ThrowDriverException(string p_sMsg)
		{
			throw DriverErrors.CreateFromRecord(
				new EvdeFen.Sql.ErrorRecord.Builder().WithMessage(p_sMsg).Build()
			);
		}

		/**
		 * Process exceptions -- DriverException or not.
		 */
		public static EvdeFen.Sql.DriverException Refine(System.Exception p_ex, EvdeFen.Sql.ErrorRecord p_errLater)
		{
			EvdeFen.Sql.DriverException retEx;
			if (p_ex is EvdeFen.Sql.DriverException)
			{
				retEx = EvdeFen.Sql.DriverException.Refine(
					(EvdeFen.Sql.DriverException)p_ex,
					p_errLater
				);
			}
			else
			{
				if (p_ex != null)
				{
					EvdeFen.Sql.DriverException exRefined = EvdeFen.Sql.DriverException.Refine(
						p_ex,
						EvdeFen.Sql.ErrorRecord.FromException(p_ex)
					);

					retEx = EvdeFen.Sql.DriverException.Refine(
						exRefined,
						p_errLater
					);
				}
				else
				{
					retEx = new EvdeFen.Sql.DriverException(p_errLater);
				}
			}

			return retEx;
		}

		public static CodedException FindBehaviorException(System.Exception p_ex, System.Type p_cErrBehaviorType, System.Type p_cInterfaceType, bool p_bCheckAnywayIfNotDriverException)
		{
			CodedException retEx;

			if ((p_ex is EvdeFen.Sql.DriverException))
			{
				if (p_cErrBehaviorType == null)
				{
					retEx = null;
				}
				else
				{
					EvdeFen.Sql.DriverException exDriver = (EvdeFen.Sql.DriverException)p_ex;
					bool bMatch = p_cErrBehaviorType.IsInstanceOfType(exDriver.GetBehavior());
					retEx = bMatch ? exDriver : null;
				}
			}
			else if (p_bCheckAnywayIfNotDriverException)
			{
				retEx = (CodedException)StringHelper.CastException(p_ex, p_cInterfaceType);
			}
			else if (p_cInterfaceType.IsInstanceOfType(p_ex))
			{
				retEx = (CodedException)p_ex;
			}
			else
			{
				retEx = null;
			}

			return retEx;
		}

		public static bool HasRetryBehavior(System.Exception p_ex)
		{
			return FindBehaviorException(p_ex, typeof(EvdeFen.Sql.ErrorBehavior.Retry), typeof(RetryException), false) != null;
		}

		public static bool HasRefreshOAuthBehavior(System.Exception p_ex)
		{
			return FindBehaviorException(p_ex, typeof(EvdeFen.Sql.ErrorBehavior.RefreshOAuth), typeof(RefreshOAuthException), false) != null;
		}

		public static bool HasUnsupportedBehavior(System.Exception p_ex)
		{
			return FindBehaviorException(p_ex, typeof(EvdeFen.Sql.ErrorBehavior.Unsupported), typeof(UnsupportedOperationException), false) != null;
		}

		public static bool IsFatalForMetadata2(System.Exception p_ex)
		{
			bool bRet;

			if (p_ex is EvdeFen.Sql.DriverException)
			{
				bRet = ((EvdeFen.Sql.DriverException)p_ex).IsFatalForMetadata();
			}
			else
			{
				bRet = FindBehaviorException(p_ex, null, typeof(MetadataException), false) != null;
			}

			return bRet;
		}

		public static CodedException AsRetryException(System.Exception p_ex)
		{
			return FindBehaviorException(p_ex, typeof(EvdeFen.Sql.ErrorBehavior.Retry), typeof(RetryException), true);
		}

		public static CodedException AsRefreshCredentialException(System.Exception p_ex)
		{
			return FindBehaviorException(p_ex, typeof(EvdeFen.Sql.ErrorBehavior.RefreshCredential), typeof(RefreshCredentialException), true);
		}

		/**
			* Returns the Exception as RefreshOAuthException if it is one or has been set
			* to the RefreshOAuth ErrorBehavior.
			*
			* @param p_ex the exception.
			* @return the exception, if it matches.
			*/
		public static CodedException AsRefreshOAuthException(System.Exception p_ex)
		{
			return FindBehaviorException(p_ex, typeof(EvdeFen.Sql.ErrorBehavior.RefreshOAuth), typeof(RefreshOAuthException), true);
		}

		public static CodedException AsRefreshCredentialFileException(System.Exception p_ex)
		{
			return FindBehaviorException(p_ex, typeof(EvdeFen.Sql.ErrorBehavior.RefreshCredentialFile), typeof(RefreshCredentialFileException), true);
		}

		/**
		 * Returns the Exception as KeyNotFoundException if it is one or has been set
		 * to the KeyNotFound ErrorBehavior.
		 *
		 * @param p_ex the exception.
		 * @return the exception, if it matches.
		 */
		public static CodedException AsKeyNotFoundException(System.Exception p_ex)
		{
			return FindBehaviorException(p_ex, typeof(EvdeFen.Sql.ErrorBehavior.KeyNotFound), typeof(KeyNotFoundException), true);
		}

		public static int GetMaximumRequests(CodedException p_ex)
		{
			int ret;

			if (p_ex is EvdeFen.Sql.DriverException)
			{
				EvdeFen.Sql.ErrorBehavior behavior = ((EvdeFen.Sql.DriverException)p_ex).GetBehavior();

				if (behavior is EvdeFen.Sql.ErrorBehavior.Retry)
				{
					ret = ((EvdeFen.Sql.ErrorBehavior.Retry)behavior).maximumRequests;
				}
				else
				{
					ret = -1;
				}
			}
			else if (p_ex is RetryException)
			{
				ret = ((RetryException)p_ex).H();
			}
			else
			{
				ret = -1;
			}

			return ret;
		}

		public static int GetRetryWaitTimeMs(CodedException p_ex)
		{
			int ret;

			if (p_ex is EvdeFen.Sql.DriverException)
			{
				EvdeFen.Sql.ErrorBehavior behavior = ((EvdeFen.Sql.DriverException)p_ex).GetBehavior();

				if (behavior is EvdeFen.Sql.ErrorBehavior.Retry)
				{
					ret = ((EvdeFen.Sql.ErrorBehavior.Retry)behavior).retryWaitTimeMs;
				}
				else
				{
					ret = -1;
				}
			}
			else if (p_ex is RetryException)
			{
				ret = ((RetryException)p_ex).n();
			}
			else
			{
				ret = -1;
			}

			return ret;
		}

		public static void SetRetryWaitTimeMs(CodedException p_ex, int p_nRetryWaitTimeMs)
		{
			if (p_ex is EvdeFen.Sql.DriverException)
			{
				EvdeFen.Sql.ErrorBehavior behavior = ((EvdeFen.Sql.DriverException)p_ex).GetBehavior();

				if (behavior is EvdeFen.Sql.ErrorBehavior.Retry)
				{
					((EvdeFen.Sql.ErrorBehavior.Retry)behavior).retryWaitTimeMs = p_nRetryWaitTimeMs;
				}
			}
			else if (p_ex is RetryException)
			{
				((RetryException)p_ex).K(p_nRetryWaitTimeMs);
			}
		}

		public static void ApplyRetryConfig(CodedException p_ex, RetryConfig p_cRetryConfig)
		{
			if (p_ex is EvdeFen.Sql.DriverException && ((EvdeFen.Sql.DriverException)p_ex).GetBehavior() is EvdeFen.Sql.ErrorBehavior.Retry)
			{
				EvdeFen.Sql.ErrorBehavior.Retry p_cRetry =
					((EvdeFen.Sql.ErrorBehavior.Retry)((EvdeFen.Sql.DriverException)p_ex).GetBehavior());

				p_cRetry.matchedRetryConfig = p_cRetryConfig;

				if (p_cRetryConfig.P() != -1)
				{
					p_cRetry.retryWaitTimeMs = p_cRetryConfig.P();
				}

				if (p_cRetryConfig.y() != -1)
				{
					p_cRetry.maximumRequests = p_cRetryConfig.y();
				}
			}
			else if (p_ex is RetryException)
			{
				p_cRetryConfig.J((RetryException)p_ex);
			}
		}

		public static CodedException RemoveBehavior(CodedException p_ex, System.Type p_cErrBehaviorType)
		{
			CodedException ret;

			if (p_ex is EvdeFen.Sql.DriverException)
			{
				EvdeFen.Sql.DriverException exDriver = (EvdeFen.Sql.DriverException)p_ex;

				bool bMatch = p_cErrBehaviorType.IsInstanceOfType(exDriver.GetBehavior());

				if (bMatch)
				{
					exDriver.SetBehavior(null);
				}

				ret = exDriver;
			}
			else
			{
				ret = new CodedException(p_ex.GetCode(), p_ex.GetBaseMessage());
			}

			return ret;
		}

		public static CodedException RemoveRetryBehavior(CodedException p_ex)
		{
			return RemoveBehavior(p_ex, typeof(EvdeFen.Sql.ErrorBehavior.Retry));
		}

		public static CodedException RemoveRefreshOAuthBehavior(CodedException p_ex)
		{
			return RemoveBehavior(p_ex, typeof(EvdeFen.Sql.ErrorBehavior.RefreshOAuth));
		}

		public static string GetFirstErrorCode(CodedException p_ex)
		{
			string ret;
			if (p_ex is EvdeFen.Sql.DriverException)
			{
				ret = ((EvdeFen.Sql.DriverException)p_ex).FindFirstProperty("exception.code");
			}
			else
			{
				ret = p_ex.GetCode();
			}

			return ret;
		}
	}

	/**
	 * Provides functions for adapters to create and manipulate ErrorRecord/DriverExceptions.
	 */
	internal class LegacyDriverErrors : DriverErrors
	{
	}
}
