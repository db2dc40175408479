/*
 * Sends outbound AS4 messages and receipts over the channel inherited from As4Channel, either
 * posting them to the URL or writing them to the PostToFile path. SendRequest, SendReceipt and
 * ResendReceipt each build an OutboundMessage and pass it to PostRequest, then dispose it in a
 * finally block. Unless posting to a file, each then wraps the returned bytes in ijc and parses
 * the response. GetProperty both reads and writes named settings; writing ResponseFile loads a
 * saved response from disk and processes it like a live one. Events are forwarded to a
 * MessageListener owner when one was given.
 */
using System;
using System.IO;


namespace SqlNormalization
{
	/// <summary>
	/// The "HTTP". The AS4 sender class. Provides the ability to send AS4 messages.
	/// </summary>
	internal sealed class As4Client : As4Channel
	{
		/// <summary>
		/// Set only when the constructor's owner is a MessageListener; every Set* override checks
		/// it for null before forwarding.
		/// </summary>
		private MessageListener listener = null;		// the associated AS4 object (null for application coded direct access)
		/// <summary>
		/// When IsPostingToFile is true for this value, each send method returns right after
		/// posting and reads no response.
		/// </summary>
		private string postToFile = null;		// the posting file if stream mode
		private bool includeHeaders = true;		// whether or not to include headers
		/// <summary>
		/// Filled by PostRequest from PP("POST"); GetProperty only exposes it for reading.
		/// </summary>
		private string messageHeaders = null;		// the headers to send
		private string responseFile = null;		// the response file
		/// <summary>
		/// If this is empty when ResponseFile is set, it is rebuilt from the leading lines of that
		/// file.
		/// </summary>
		private string responseHeaders = null;		// the response headers from the other machine

		/// <summary>
		/// constructor from a client
		/// </summary>
		public As4Client(object owner, object context) : base("AS4Client", owner, context)
		{
			if(owner is MessageListener) listener = (MessageListener)owner;	// if constructor is called from somewhere else, it will just be null
		}

		protected internal override Channel CreateChannel(RequestInfo request, ConnectionOptions options, int mode, int flags)
		{
			// Kept in iit, which the receipt methods later read u() and v() from.
			iit = base.CreateChannel(request, options, mode, flags);
			return iit;
		}

		/// <summary>
		/// Send the message
		/// </summary>
		public void SendRequest()
		{
			wL();

			// The URL check runs before any state is reset, so a missing URL leaves HV, iit and
			// ijn untouched.
			if(CryptoUtil.SW(uO()))
			{
				f(0, "URL is required.");
				throw new AuthMechanismException(1211, "URL is required.");
			}
			// HV starts empty so that, after mg runs, an HV still empty falls back to o.
			HV = "";
			iit.n();
			ijn = 0;

			// A request passes empty related values, while both receipt methods pass iit.u() and
			// iit.v() instead.
			OutboundMessage message = f(b, "", "", false, true);

			try
			{
				PostRequest(message);
				try
				{
					mg(message.pL());
					if(CryptoUtil.SW(HV)) HV = o;
				}
				catch(Exception)
				{
					f(0, "Could not build user message.");
					throw new AuthMechanismException(1206, "Could not build user message.");
				}
			}
			finally
			{
				// The message is released through py even when posting or building fails.
				if(message != null) message.py();
			}

			if(IsPostingToFile()) return;
			// The raw reply bytes from ny() become the response stream, and nF() supplies the
			// header text.
			ijc = new ByteArrayStream(ny());
			ad(nF());
			wt();
			// wQ runs here only when ijn is 1 after wt; ProcessResponse calls wQ unconditionally.
			if(ijn == 1) wQ();
			nJ(ut());

			nn(iiu);
		}

		/// <summary>
		/// Ack a receipt
		/// </summary>
		public void ResendReceipt()
		{
			wL();

			OutboundMessage message;
			// When the current channel is the same object as iiu, it is reset through n() before
			// its values are read.
			if(iit == iiu) iit.n();
			message = f("", iit.u(), iit.v(), true, false);
			try
			{
				PostRequest(message);
			}
			finally
			{
				if(message != null) message.py();
			}
			ijn = 0;

			if(IsPostingToFile()) return;
			ijc = new ByteArrayStream(ny());
			ad(nF());
			ProcessResponse();
		}

		/// <summary>
		/// Shared by ResendReceipt and the ResponseFile setter, which both put the response in ijc
		/// and the headers through ad beforehand.
		/// </summary>
		private void ProcessResponse()
		{
			wt();
			wQ();
			nJ(gz());
		}

		/// <summary>
		/// Send the receipt.
		/// </summary>
		public void SendReceipt()
		{
			wL();

			// Error 705 is raised before anything is built or posted.
			if(iit == null) throw new AuthMechanismException(705, "There is no receipt to send.");
			OutboundMessage message = f("", iit.u(), iit.v(), false, false);
			try
			{
				PostRequest(message);
			}
			finally
			{
				if(message != null) message.py();
			}
			ijn = 0;

			if(IsPostingToFile()) return;
			ijc = new ByteArrayStream(ny());
			ad(nF());
			wt();
			if(ijn == 1) wQ();
			nJ(HC);
		}

		private bool IsPostingToFile()
		{
			return!CryptoUtil.SW(postToFile);
		}

		/// <summary>
		/// Gathers items into the header set, builds POST headers, and takes the body straight from
		/// the message when ut() is true, otherwise serializes it through a MessageWriter. The body
		/// is then sent with hC, or written with aaw.K to postToFile, with includeHeaders passed
		/// along.
		/// </summary>
		private void PostRequest(OutboundMessage message)
		{
			ItemList items = new ItemList();
			MessageWriter writer = null;
			EdiStream stream;
			try
			{
				message.hJ(items);
				hZ(items.u());
				messageHeaders = PP("POST");		// prepare headers to send to server

				message.Et(messageHeaders);			// post headers to server

				stream = null;
				if(ut())
				{
					stream = message.Cy();			// get a stream for the wire
				}
				else
				{
					writer = new MessageWriter(HM, "");
					message.Em(writer.n());
					message.rK();
					writer.A();
					stream = writer.H();
				}
				if(!IsPostingToFile())
				{
					hC(stream);
				}
				else
				{
					aaw.K(Py("POST"), includeHeaders, stream, uE(), postToFile);
				}

				if(M == 1) nF(message.pL());		// to log

				// R(uO()) runs only for a wire post, never in file mode.
				if(!IsPostingToFile()) R(uO());
			}
			catch(Exception ex)
			{
				String contentType = nb();
				if(contentType.Contains("text/xml") || contentType.Contains("application/soap+xml"))
				{
					// This means the receiver returned an error message--BUT we can
					// deal with this as a valid return because it is VALID XML.
					return;
				}
				// Any other failure logs the error, the nF() header text and the raw reply bytes,
				// then throws 1212.
				String error = "Unable to post request: " + AuthMechanismException.v(ex);
				f(0, error);
				f(0, nF());
				byte[] response = ny();
				f(0, CryptoUtil.SC(response));
				throw new AuthMechanismException(1212, error);
			}
			finally
			{
				// writer is only non-null on the serializing branch, so only that branch is
				// released here.
				if(writer != null) writer.P();
			}
		}
		/// <summary>
		/// Each branch returns the current value when L() is true; otherwise it stores the new
		/// value and falls through to return "". Unknown names go to the base class.
		/// </summary>
		protected internal override string GetProperty(ParameterReader parameter)
		{
			if(parameter.H("AuthScheme"))
			{
				if(parameter.L()) return"" + uQ();
				wm(parameter.n());
			}
			else if(parameter.H("User"))
			{
				if(parameter.L()) return al() ?? "";
				hs(parameter.P());
			}
			else if(parameter.H("Password"))
			{
				if(parameter.L()) return aN() ?? "";
				hh(parameter.P());
			}
			else if(parameter.H("PostToFile"))
			{
				if(parameter.L()) return postToFile;
				postToFile = parameter.P();
			}
			else if(parameter.H("IncludeHeaders"))
			{
				if(parameter.L()) return includeHeaders ? "True" : "False";
				includeHeaders = parameter.f();
			}
			else if(parameter.H("MessageHeaders") && parameter.L()) return messageHeaders;
			else if(parameter.H("ResponseHeaders"))
			{
				if(parameter.L()) return responseHeaders;
				responseHeaders = parameter.P();
			}
			else if(parameter.H("ResponseFile"))
			{
				if(parameter.L()) return responseFile;
				EdiStream stream = null;
				responseFile = parameter.P();
				try
				{
					stream = new PathStream(responseFile);
					if(CryptoUtil.SW(responseHeaders))	// then no headers were written.,
					{
						// we're going to have go through & find the headers.
						responseHeaders = "";
						string line;
						while(true)
						{
							// Lines are joined with CRLF until an empty line or the end of the
							// stream; lines "A: 1", "B: 2", "" give "A: 1\r\nB: 2\r\n".
							line = nw(stream);
							if(line.Length > 0)
							{
								responseHeaders += line;
								responseHeaders += "\r\n";
							}
							else break;
							if(stream.Uh() <= 0) break;
						}
					}
					ad(responseHeaders);
					// The file stream becomes the response stream, so ProcessResponse reads the
					// body from it; it is closed in finally, with an IOException on close ignored.
					ijc = stream;
					ProcessResponse();
				}
				catch(Exception ex)
				{
					throw new AuthMechanismException(ex);
				}
				finally
				{
					if(stream != null)
					{
						try
						{
							stream.UZ();
						}
						catch(IOException)
						{
						}
					}
				}
			}
			else return base.GetProperty(parameter);
			return "";
		}
		protected internal override void ResetState()
		{
			base.ResetState();
		}

		protected internal override void Release()
		{
			base.Release();
		}

		public override void SetProperty(string name, string value)
		{
			// SetProperty calls base before forwarding, SetHeader and SetAttachment forward first,
			// and the remaining overrides only forward, doing nothing without a listener.
			base.SetProperty(name, value);
			if(listener != null) listener.Nq(name, value);
		}
		public override void SetHeader(string value1, string value2, string value3, string value4)
		{
			if(listener != null) listener.ga(value1, value2, value3, value4);
			base.SetHeader(value1, value2, value3, value4);
		}
		public override void SetAttachment(string value1, string value2, string value3, byte[] data)
		{
			if(listener != null) listener.gV(value1, value2, value3, data);
			base.SetAttachment(value1, value2, value3, data);
		}
		public override void SetError(int code, string description)
		{
			if(listener != null) listener.Ng(code, description);
		}
		public override void SetWarning(int code, string description)
		{
			if(listener != null) listener.No(code, description);
		}
		public override void SetStatus(int status)
		{
			if(listener != null) listener.bqX(status);
		}
		public override void SetResponseCode(int code, string description)
		{
			if(listener != null) listener.NT(code, description);
		}
		public override void SetTraceLine(string direction, string message)
		{
			if(listener != null) listener.NX(direction, message);
		}
		public override void SetEventDetails(string value1, string value2, string value3, string value4, string value5, bool flag)
		{
			if(listener != null) listener.bq(value1, value2, value3, value4, value5, flag);
		}
		public override void SetLevel(int level)
		{
			if(listener != null) listener.bqM(level);
		}
		public override void SetChunk(int index, long offset, int length, byte[] data)
		{
			if(listener != null) listener.gj(index, offset, length, data);
		}
		public override void SetFlags(string name, string[] values, string value, bool[] flags)
		{
			if(listener != null) listener.gU(name, values, value, flags);
		}
	}
}
