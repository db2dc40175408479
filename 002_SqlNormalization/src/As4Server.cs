using System;
using System.Text;
using System.IO;

namespace SqlNormalization
{
	/// <summary>
	/// The AS4 receiver class. Provides the ability to receive AS4 messages and respond to them.
	/// </summary>
	internal sealed class As4Server : As4Channel
	{
		private bool usePrintWriter = true;		// use print writer
		private string responseToFile = "";		// response to file
		private bool responseToString = false;		// response to be String
		private string responseHeaders = "";		// response headers
		private string responseBody = "";		// response content
		private string requestFile = "";	// file posted to us
		private bool updateOriginalMessage = false;		// update original message in response
		private bool useResponseEnd = false;	// use end
		private int responseCode = 0;		// response code
		private ServerListener listener = null;

		/// <summary>
		/// constructor from a client.
		/// </summary>
		public As4Server(object owner, object context) : base("AS4Server", owner, context)
		{
			if(owner is ServerListener) listener = (ServerListener)owner;
		}

		/// <summary>
		/// Read the request from the sender.
		/// </summary>
		public void ReadRequest()
		{
			// Returns at once if the request is already read (ijn of 1 or more), so repeated calls
			// do not read the stream again.
			if(ijn >= 1) return;	// we've just about already read it.
			wL();

			f(1, "Reading request.");
			U = false;
			// A RequestFile takes priority over any input stream set earlier; U records that the
			// data comes from a file.
			if(!CryptoUtil.SW(requestFile))
			{
				try
				{
					ijc = new PathStream(requestFile);
					U = true;
				}
				catch(IOException ex)
				{
					throw new AuthMechanismException(751, AuthMechanismException.v(ex));
				}
			}
			// Without a file or a stream set through SetInputStream, there is nothing to read.
			if(ijc == null)
			{
				f(2, "Getting request stream from HTTP context.");
				throw new AuthMechanismException(704, "There is not a current HTTP Context.");
			}
			// Headers come from the context k when it already has entries; otherwise they can only
			// be read from the file, up to the first empty line.
			if(k.Count <= 0)			// only get it from HTTP environment if not done so yet.
			{
				if(U)			// if we already know our data is coming from a file....
				{
					StringBuilder headers = new StringBuilder();
					try
					{
						f(2, "Reading header string from stream.");
						string line;
						while(true)
						{
							line = nw(ijc);
							if(line.Length > 0)
							{
								headers.Append(line);
								headers.Append("\r\n");
							}
							else break;
							if(ijc.Uh() <= 0) break;
						}
					}
					catch(Exception ex)
					{
						throw new AuthMechanismException(ex);
					}
					SetRequestText(headers.ToString());
				}
				else throw new AuthMechanismException(704, "There is not a current HTTP Context.");
			}
			wt();
			f(1, "Finished reading request.");
		}

		/// <summary>
		/// Acknowledge the request
		/// </summary>
		public void SendAcknowledgment()
		{
			// At ijn 4 or higher an Ack has already gone out, so this returns without sending.
			if(ijn >= 4)
			{
				f(2, "Request was already acknowledged, no Ack will be sent.");
				return;
			}
			// When M is 0 no 200 OK is sent here.
			if(M != 0)
			{
				if(M == 2) f(1, "200 OK returned to client (no receipt requested).");
				else if(M == 1) f(1, "200 OK returned to client.\r\nAsynchronous receipt to sender requested.");

				try
				{
					SendOkResponse();
				}
				finally
				{
					// State is set to 4 and F is closed even if the response fails, so an Ack is
					// never tried twice.
					ijn = 4;
					F.L();
				}
			}
		}

		/// <summary>
		/// Complete the request, reading it first if that was not done yet.
		/// </summary>
		public void CompleteRequest()
		{
			// Reads and processes the request only when ijn is below 2, so a request already
			// processed is not read again.
			if(ijn < 2) ReceiveRequest();
			nn(iiu);
		}

		/// <summary>
		/// Sets the raw input stream where we'll read the raw bytes from.
		/// </summary>
		public void SetInputStream(EdiStream stream)
		{
			ijc = stream;
		}

		public AttributeList GetHttpContext()
		{
			return k;
		}

		protected internal override string GetProperty(ParameterReader parameter)
		{
			if(parameter.H("UsePrintWriter"))
			{
				if(parameter.L()) return "" + usePrintWriter;
				usePrintWriter = parameter.f();
			}
			else if(parameter.H("responseToFile"))
			{
				if(parameter.L()) return responseToFile ?? "";
				responseToFile = parameter.P();
			}
			else if(parameter.H("responseToString"))
			{
				if(parameter.L()) return"" + responseToString;
				responseToString = parameter.f();
				// Switching string output on also calls J(2).
				if(responseToString) J(2);
			}
			else if(parameter.H("responseHeaders"))
			{
				if(parameter.L()) return responseHeaders ?? "";
				responseHeaders = parameter.P();
			}
			else if(parameter.H("responseBody"))
			{
				if(parameter.L()) return responseBody ?? "";
				responseBody = parameter.P();
			}
			else if(parameter.H("RequestFile"))
			{
				if(parameter.L()) return requestFile ?? "";
				requestFile = parameter.P();
			}
			else if(parameter.H("updateOriginalSoapMessage"))
			{
				if(parameter.L()) return"" + updateOriginalMessage;
				updateOriginalMessage = parameter.f();
			}
			else if(parameter.H("responseCode"))
			{
				if(parameter.L()) return "" + responseCode;
				responseCode = parameter.n();
			}
			else if(parameter.H("UseResponseEnd"))
			{
				if(parameter.L()) return"" + useResponseEnd;
				useResponseEnd = parameter.f();
			}
			else return base.GetProperty(parameter);

			return "";
		}

		private void SendResponse()
		{
			HV = "";
			// Must be read before ijn is reset, because it shows whether the request was just
			// received.
			bool wasRead = ijn == 2;
			ijn = 0;

			bool found = false;

			int index;
			if(iir != null)
			{
				for(index = 0; index < iir.Count; index++)
				{
					MessagePart part = (MessagePart)iir[index];
					if(part.ld())
					{
						found = true;
						break;
					}
				}
			}

			// A received pull request with no matching message part, when bit 1 of ni() is set,
			// adds error EBMS:0006 saying the MPC is empty.
			if(wasRead && !found && 1 == (1 & ni()))
			{
				ErrorMessage error = new ErrorMessage("EBMS:0006", 0, "The MPC " + Ho + " is empty.", "EmptyMessagePartitionChannel");
				error.t(gz());
				iis.Add(error);
			}
			String related, relatedInfo;
			related = "";
			relatedInfo = "";
			// Only when M is 0 does the response refer to the current channel's ids, and only if
			// iit.O() is false.
			if(M == 0 && iit != null && !iit.O())
			{
				related = iit.u();
				relatedInfo = iit.v();
			}

			OutboundMessage message = f(a, related, relatedInfo, false, found);

			MessageWriter writer = null;
			try
			{
				ItemList items = new ItemList();
				message.hJ(items);
				writer = new MessageWriter(HM, "");
				message.Em(writer.n());
				message.rK();
				writer.A();
				if(M == 1) nF(message.pL());		// to log

				WriteResponse(items.ToString(), writer);

				// When updateOriginalSoapMessage is set, the built response also replaces the
				// stored message.
				if(updateOriginalMessage) mg(message.pL()) ;
			}
			catch(Exception ex)
			{
				String error = "Could not send response: " + AuthMechanismException.v(ex);
				f(0, error);
				throw new AuthMechanismException(1206, error);
			}
			finally
			{
				if(message != null) message.py();
				if(writer != null) writer.P();
			}
		}

		protected internal override void ResetState()
		{
			base.ResetState();
			r = "";
			iin = "";
		}

		public override void SetProperty(string name, string value)
		{
			base.SetProperty(name, value);
			if(listener != null) listener.NM(name, value);
		}
		public override void SetHeader(string value1, string value2, string value3, string value4)
		{
			if(listener != null) listener.gs(value1, value2, value3, value4);
			base.SetHeader(value1, value2, value3, value4);
		}
		public override void SetAttachment(string value1, string value2, string value3, byte[] data)
		{
			if(listener != null) listener.gY(value1, value2, value3, data);
			base.SetAttachment(value1, value2, value3, data);
		}
		public override void SetResponseCode(int code, string description)
		{
			if(listener != null) listener.Ni(code, description);
		}
		public override void SetFlags(string name, string[] values, string value, bool[] flags)
		{
			if(listener != null) listener.gh(name, values, value, flags);
		}

		/// <summary>
		/// Gets the Request sent from the sender. This is a complete combination of headers and payload.
		/// </summary>
		public String GetRequestText()
		{
			return nt();
		}

		public void SetRequestText(string text)
		{
			ad(text);
		}

		public void RespondAndClose()
		{
			try
			{
				SendResponse();
			}
			finally
			{
				// F is closed even when sending the response throws.
				F.L();
			}
		}

		/// <summary>
		/// If a response file is set, write the output to it.
		/// Otherwise for string, accumulate it.
		/// </summary>
		/// <param name="headers">The headers</param>
		/// <param name="writer">The payload</param>
		protected internal void WriteResponse(string headers, MessageWriter writer)
		{
			// A response file takes priority over string output; with neither set, this fails with
			// error 721.
			if(!CryptoUtil.SW(responseToFile))
			{
				ByteBuffer buffer = new ByteBuffer();
				try
				{
					writer.H(buffer);
					aaw.e(headers, buffer.n(), responseToFile);
				}
				catch(Exception ex)
				{
					throw new AuthMechanismException(ex);
				}
			}
			else if (responseToString)
			{
				responseHeaders = headers;
				ByteBuffer buffer = new ByteBuffer();
				try
				{
					writer.H(buffer);
					responseBody = CryptoUtil.So(buffer.n());
				}
				catch (System.Exception ex)
				{
					throw new AuthMechanismException(ex);
				}
			}
			else
			{
				throw new AuthMechanismException(721, "There is no HTTP environment in which to send a response.");
			}
		}

		/// <summary>
		/// Send out 200 OK to client.
		/// </summary>
		protected internal void SendOkResponse()
		{
			bool toFile = !CryptoUtil.SW(responseToFile);
			string status = "200 OK";
			if (toFile)
			{
				byte[] data = CryptoUtil.SH(status);
				aaw.e("", data, responseToFile);
			}
			else if (responseToString)
			{
				// Gives the status text's length as Content-Length; "200 OK" is 6 characters, so
				// the header is "Content-Length: 6".
				responseHeaders = "Content-Length: " + status.Length;
				responseBody = status;
			}
			else
			{
				throw new AuthMechanismException(721, "There is no HTTP environment in which to send a response.");
			}
		}

		/// <summary>
		/// Read and process the request from the received stream.
		/// </summary>
		public void ReceiveRequest()
		{
			ReadRequest();
			wQ();
		}
	}
}
