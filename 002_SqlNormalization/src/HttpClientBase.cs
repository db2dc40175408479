using EvdeFen.Sql;

namespace SqlNormalization
{
	/// <summary>
	/// A simple HTTP client.
	/// </summary>
	internal abstract class HttpClientBase
	{
		/// <summary>
		/// Holds the body across calls; nothing in this class clears it, so later requests add to
		/// earlier data.
		/// </summary>
		protected internal ParameterSet responseBuffer = new ParameterSet();
		protected internal CodedException error;

		public HttpClientBase() : base()
		{
		}

		/// <summary>
		/// End the request and wait for the response.
		/// </summary>
		public string SendRequest(HttpRequestHandler request, string method)
		{
			return SendRequestBody(request, method, null);
		}

		/// <summary>
		/// End the request and wait for the response.
		/// </summary>
		public string SendRequestBody(HttpRequestHandler request, string method, string encoding)
		{
			// BeginRequest and EndRequest from the subclass wrap the send, and the body is read
			// only after EndRequest.
			this.BeginRequest(request);
			request.SendRequest(method);
			this.EndRequest(request);
			return this.CollectResponse(encoding);
		}

		/// <summary>
		/// Ends the request and wait for a response. Identical to a GET request.
		/// </summary>
		public string Get(HttpRequestHandler request)
		{
			return SendRequestBody(request, "GET", null);
		}

		/// <summary>
		/// End a request without writing.
		/// </summary>
		public string ReadResponse()
		{
			return this.CollectResponse(null);
		}

		/// <summary>
		/// Returns the response collected so far.
		/// </summary>
		public string CollectResponse(string encoding)
		{
			// A failure during writing surfaces only when the response is collected.
			if (error != null) {
				throw error;
			}

			// Without an encoding the buffer's default text is returned; otherwise the encoding is
			// set on the buffer first.
			if (StringHelper.IsNullOrEmpty(encoding)) {
				return responseBuffer.m();
			} else {
				responseBuffer.B(encoding);
				return responseBuffer.B();
			}
		}

		public void OnStatus(int code, string text)
		{
		}

		public void OnHeader(string name, int code, string value)
		{
		}

		public void OnRedirect(int code, string location)
		{
		}

		public void OnCode(int code)
		{
		}

		public void OnReason(int code, string reason)
		{
		}

		public virtual void OnCookie(string name, string value)
		{
		}

		public void OnProgress(int code, string name, string value)
		{
		}

		public virtual void OnFlags(string value, bool[] flags)
		{
		}

		public void OnSubmit(string name, string value, string domain, string path, string expires, bool secure)
		{
		}

		public void OnPayload(byte[] data, string name, string value, string extra, bool[] flags)
		{
		}

		public void OnTrailer(string value)
		{
		}

		public void OnLimit(int value)
		{
		}

		public void OnEvent(string name, int code, string value)
		{
		}

		public virtual void WriteChunk(int kind, byte[] buffer, int offset, int length)
		{
			// Only kind 1 is kept; after the first failure later chunks are dropped so the stored
			// error stays the one reported.
			if (kind != 1 || error != null) {
				return;
			}

			try {
				responseBuffer.O(buffer, offset, length);
			} catch (CodedException ex) {
				// The failure is kept and rethrown by CollectResponse, not here.
				error = ex;
			}
		}

		protected internal abstract void BeginRequest(HttpRequestHandler requestProperties);
		protected internal abstract void EndRequest(HttpRequestHandler requestProperties);
	}
}
