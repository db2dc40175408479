using System;

using EvdeFen.Sql;

namespace SqlNormalization
{
	/**
	 * Parses and stores the options for a HTTP test file.
	 */
	internal class HttpTestConfig
	{				
		/////////////////////////////////////////////////
		// Flags parsed from the .httptest file.
		/////////////////////////////////////////////////

		// Match the response status code.
		public bool HasStatusCode = false;

		// Match the response status message.
		public bool HasStatusMessage = false;

		// Match the servers response headers.
		public bool HasResponseHeaders = false;

		// Match the request headers.
		public bool HasRequestHeaders = false;

		// Match the servers response contents.
		public bool HasResponseLines = false;

		// Match the remainder of the requests sent to the server.
		public bool HasRequestLines = false;
		
		// Validate the URL.
		public bool ValidateUrl = false;

		// Validate the HTTP method.
		public bool ValidateHttpMethod = false;

		// Validate request headers.
		public bool ValidateRequestHeaders = false;

		// Ignore the line order.
		public bool IgnoreOrder = false;

		// Set up case insensitive validation.
		public bool CaseInsensitive = false;

		// Encode the generated request.
		public bool EncodeRequest = false;

		// Encode the received response.
		public bool EncodeResponse = false;

		// Should the connection be reset?
		public bool ResetConnection = false;

		// Was the request interrupted?
		public bool Interrupted = false;

		public Nullable<bool> PrimaryFlag = new Nullable<bool>();

		public Nullable<bool> SecondaryFlag = new Nullable<bool>();

		public ParameterSet Options = new ParameterSet();

		/////////////////////////////////////////////////
		// Values parsed from the .httptest file.
		/////////////////////////////////////////////////

		// Headers to skip when validating request headers.
		public string SkipHeaders = null;

		// URL parameters to skip.
		public string SkipUrlParameters = null;

		// Request elements to skip.
		public string SkipRequestElements = null;

		// The line separator.
		public string LineSeparator = null;

		// HTTP test file name.
		public string HttpTestFile = null;

		public string FileName = null;

		public string Annotation = null;

		public string Remark = null;

		public string Comment = null;

		public string TokenMask = "";

		/**
		 * Provides a list of HTTP options from the test file.
		 *
		 * @param c_sHttpTest the HTTP test file to load.
		 * @param p_sFileName the file name to store.
		 * @param p_sIgnoreFields the comma separated option fields.
		 * @return a list of HTTP flag options.
		 */
		public static HttpTestConfig Parse(string c_sHttpTest, string p_sFileName, string p_sIgnoreFields)
		{
			string sHttpTest = null;

			HttpTestConfig cHttpFlags = new HttpTestConfig();

			bool bIsValid = !(StringHelper.IsNullInput(new LogFile(c_sHttpTest)));

			if (bIsValid)
			{
				sHttpTest = StringHelper.ReadText(c_sHttpTest, "utf-8");
			}

			cHttpFlags.LineSeparator = "\r\n";
			if (bIsValid)
			{
				if (!sHttpTest.Contains("\r\n"))
				{
					if (sHttpTest.Contains("\n"))
					{
						cHttpFlags.LineSeparator = "\n";
					}
				}
			}
			
			cHttpFlags.HttpTestFile = c_sHttpTest;

			cHttpFlags.FileName = p_sFileName;

			// If the skip fields are empty, there's no point in going any further.
			if (StringHelper.IsNullOrEmpty(p_sIgnoreFields)) {
				cHttpFlags.HasRequestLines = true;
				cHttpFlags.HasResponseLines = true;
				return cHttpFlags;
			}

			// Parse the skip header array.
			string[] saFields = StringHelper.SplitList(p_sIgnoreFields, ",");
			foreach (string sField in saFields)
			{
				// StatusCode
				if (StringHelper.IsKeyMatch(sField, "StatusCode"))
				{
					cHttpFlags.HasStatusCode = true;
				}

				// StatusMessage
				if (StringHelper.IsKeyMatch(sField, "StatusMessage"))
				{
					cHttpFlags.HasStatusMessage = true;
				}

				// RequestHeaders
				else if (StringHelper.IsKeyMatch(sField, "RequestHeaders"))
				{
					cHttpFlags.HasRequestHeaders = true;
				}

				// ResponseHeaders
				else if (StringHelper.IsKeyMatch(sField, "ResponseHeaders"))
				{
					cHttpFlags.HasResponseHeaders = true;
				}

				// RequestLines
				else if (StringHelper.IsKeyMatch(sField, "RequestLines"))
				{
					cHttpFlags.HasRequestLines = true;
				}
				
				// ResponseLines
				else if (StringHelper.IsKeyMatch(sField, "ResponseLines"))
				{
					cHttpFlags.HasResponseLines = true;
				}

				// ValidateUrl
				else if (StringHelper.IsKeyMatch(sField, "ValidateUrl"))
				{
					cHttpFlags.ValidateUrl = true;
				}

				// ValidateHttpMethod
				else if (StringHelper.IsKeyMatch(sField, "ValidateHttpMethod"))
				{
					cHttpFlags.ValidateHttpMethod = true;
				}


				// ValidateRequestHeaders
				else if (StringHelper.IsKeyMatch(sField, "ValidateRequestHeaders"))
				{
					cHttpFlags.ValidateRequestHeaders = true;
				}

				// IgnoreOrder
				else if (StringHelper.IsKeyMatch(sField, "IgnoreOrder"))
				{
					cHttpFlags.IgnoreOrder = true;
				}

				// CaseInsensitive
				else if (StringHelper.IsKeyMatch(sField, "CaseInsensitive"))
				{
					cHttpFlags.CaseInsensitive = true;
				}

				// EncodeRequest
				else if (StringHelper.IsKeyMatch(sField, "EncodeRequest"))
				{
					cHttpFlags.EncodeRequest = true;
				}

				// EncodeResponse
				else if (StringHelper.IsKeyMatch(sField, "EncodeResponse"))
				{
					cHttpFlags.EncodeResponse = true;
				}

				// ResetConnection
				else if (StringHelper.IsKeyMatch(sField, "ResetConnection"))
				{
					cHttpFlags.ResetConnection = true;
				}

				// Interrupted
				else if (StringHelper.IsKeyMatch(sField, "Interrupted"))
				{
					cHttpFlags.Interrupted = true;
				}

				// Token mask.
				else if (StringHelper.StartsWithPrefix(sField, "TokenMask=", true))
				{
					cHttpFlags.TokenMask = StringSlicer.n(sField, 10);
				}

				// Ignore URL parameters.
				else if (StringHelper.StartsWithPrefix(sField, "SkipURLParameters=", true))
				{
					cHttpFlags.SkipUrlParameters = StringSlicer.n(sField, 18);
				}

				// Skip request lines.
				else if (StringHelper.StartsWithPrefix(sField, "SkipRequestElements=", true))
				{
					cHttpFlags.SkipRequestElements = StringSlicer.n(sField, 20);
				}

				// Skip headers in validation of request headers.
				else if (StringHelper.StartsWithPrefix(sField, "SkipHeaders=", true))
				{
					cHttpFlags.SkipHeaders = StringSlicer.n(sField, 12);
				}
			}

			return cHttpFlags;
		}
		
		/**
		 * Convert the flags back to the file format.
		 *
		 * @return the flags in the original file format.
		 */
		public override string ToString()
		{
			SqlTextBuilder sb = new SqlTextBuilder();

			if (HasStatusCode)
			{
				sb.Append("StatusCode");
			}

			if (HasStatusMessage)
			{
				AppendSeparator(sb);
				sb.Append("StatusMessage");
			}

			if (HasRequestHeaders)
			{
				AppendSeparator(sb);
				sb.Append("RequestHeaders");
			}
			if (HasResponseHeaders)
			{
				AppendSeparator(sb);
				sb.Append("ResponseHeaders");
			}

			if (HasRequestLines)
			{
				AppendSeparator(sb);
				sb.Append("RequestLines");
			}
			if (HasResponseLines)
			{
				AppendSeparator(sb);
				sb.Append("ResponseLines");
			}

			if (ValidateUrl)
			{
				AppendSeparator(sb);
				sb.Append("ValidateUrl");
			}

			if (ValidateHttpMethod)
			{
				AppendSeparator(sb);
				sb.Append("ValidateHttpMethod");
			}

			if (IgnoreOrder)
			{
				AppendSeparator(sb);
				sb.Append("IgnoreOrder");
			}

			if (ValidateRequestHeaders)
			{
				AppendSeparator(sb);
				sb.Append("ValidateRequestHeaders");
			}

			if (CaseInsensitive)
			{
				AppendSeparator(sb);
				sb.Append("CaseInsensitive");
			}

			if (EncodeRequest)
			{
				AppendSeparator(sb);
				sb.Append("EncodeRequest");
			}

			if (EncodeResponse)
			{
				AppendSeparator(sb);
				sb.Append("EncodeResponse");
			}

			if (ResetConnection)
			{
				AppendSeparator(sb);
				sb.Append("ResetConnection");
			}

			if (Interrupted)
			{
				AppendSeparator(sb);
				sb.Append("Interrupted");
			}

			if (!StringHelper.IsNullOrEmpty(LineSeparator))
			{
				AppendSeparator(sb);
				sb.Append("LineSeparator=").Append(LineSeparator);
			}

			if (!StringHelper.IsNullOrEmpty(HttpTestFile))
			{
				AppendSeparator(sb);
			    sb.Append("HttpTestFile=").Append(HttpTestFile);
			}

			if (!StringHelper.IsNullOrEmpty(SkipHeaders))
			{
				AppendSeparator(sb);
				sb.Append("SkipHeaders=").Append(SkipHeaders);
			}

			if (!StringHelper.IsNullOrEmpty(TokenMask))
			{
				AppendSeparator(sb);
				sb.Append("TokenMask=").Append(TokenMask);
			}

			if (!StringHelper.IsNullOrEmpty(SkipUrlParameters))
			{
				AppendSeparator(sb);
				sb.Append("SkipURLParameters=").Append(SkipUrlParameters);
			}

			if (!StringHelper.IsNullOrEmpty(SkipRequestElements))
			{
				AppendSeparator(sb);
				sb.Append("SkipRequestElements=").Append(SkipRequestElements);
			}

			return sb.ToString();
		}

		private void AppendSeparator(SqlTextBuilder sb)
		{
			if (sb.P() > 0)
			{
				sb.Append(",");
			}
		}
	}
}
