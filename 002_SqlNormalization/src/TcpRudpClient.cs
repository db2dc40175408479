/*
 * Runs a TCP-to-RUDP bridge with encrypted payloads and a bandwidth/RTT-based congestion
 * controller. TcpRudpClient owns a TCP stream socket and a TcpRudpForwarder. The forwarder is a
 * RudpClientBase whose state, data and disconnect callbacks call back into the client (Connect,
 * WriteChunks, ResetOnError), while SendData pushes outgoing bytes through the forwarder. The
 * client's send and connect paths share counters and flags guarded by the lock object eeh, and one
 * waiting step runs on a background thread. CipherContext must be configured before it encrypts or
 * decrypts. BbrCongestionControl takes per-packet send and ack events and keeps its model in
 * fields guarded by syncRoot, and WindowedMaxFilter keeps its best recent delivery rate.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading;
using System.Transactions;

namespace SqlNormalization
{
	/// <summary>
	/// Holds the chosen cipher, the derived key and the sending IV. Configure must run first,
	/// because Encrypt and Decrypt use both the cipher and the key.
	/// </summary>
	internal sealed class CipherContext
	{
		/// <summary>
		/// The first cipher-name test that matches wins. Any other name, including an unknown one,
		/// falls through to the final default suite. Failures in either stage come out as
		/// ProtocolException.
		/// </summary>
		public void Configure(string cipherName, string password, string salt, bool reserved)
		{
			try
			{
				// The names are tried from the most specific one down, through CryptoUtil.pz.
				if (CryptoUtil.pz("AES256GCM", cipherName))
				{
					this.cipher = CipherSuiteFactory.d(4866);
				}
				else if (CryptoUtil.pz("AES128GCM", cipherName))
				{
					this.cipher = CipherSuiteFactory.d(4865);
				}
				else if (CryptoUtil.pz("AES256", cipherName))
				{
					this.cipher = CipherSuiteFactory.d(53);
				}
				else
				{
					this.cipher = CipherSuiteFactory.d(47);
				}
			}
			catch (Exception ex)
			{
				throw new ProtocolException(ex);
			}
			// The key length comes from the chosen cipher's c(), so the cipher must be picked
			// before the key is derived. The key is then loaded with a null IV.
			try
			{
				byte[] bytes = CryptoUtil.SH(salt);
				this.key = Pbkdf2Derivation.H(1024, "sha256", password, bytes, this.cipher.c());
				this.cipher.A(this.key, null);
			}
			catch (CryptographicException ex2)
			{
				throw new ProtocolException(ex2);
			}
		}

		/// <summary>
		/// Does nothing unless the cipher reports wx(). With generateIv it makes and stores a fresh
		/// IV for the next Encrypt. Without it, it reads the IV from the start of the received
		/// range and the tag from its last wL() bytes. This is the same layout that Decrypt strips.
		/// </summary>
		public void SetAuthentication(bool generateIv, byte[] buffer, int offset, int length)
		{
			if (!this.cipher.wx())
			{
				return;
			}
			int num = this.cipher.f();
			byte[] array = null;
			if (generateIv)
			{
				// A new sending IV is created on each call and kept for Encrypt.
				this.iv = RandomBytes.sJ(num);
				array = this.iv;
			}
			else
			{
				array = CryptoUtil.S(buffer, offset, num);
			}
			// The fixed label bytes are passed to the cipher's O() with the IV and, for received
			// data, the tag.
			byte[] bytes = CryptoUtil.SH("NSRUDP_tag");
			byte[] a2 = null;
			if (!generateIv)
			{
				// The tag sits at the end of the range, so it starts at offset + length - wL().
				a2 = CryptoUtil.S(buffer, offset + length - this.cipher.wL(), this.cipher.wL());
			}
			try
			{
				this.cipher.O(array, bytes, a2);
			}
			catch (Exception ex)
			{
				throw new ProtocolException(ex);
			}
		}

		/// <summary>
		/// Builds the plaintext as one pad-length byte, then that many zero bytes, then the data.
		/// The result is IV followed by ciphertext. Example: with count 10 and v() of 128 (a
		/// 16-byte block), 1 + 10 = 11 and 11 % 16 = 11, so the pad is 16 - 11 = 5 and the
		/// plaintext is 1 + 5 + 10 = 16 bytes.
		/// </summary>
		public byte[] Encrypt(byte[] buffer, int offset, int count)
		{
			byte[] result;
			try
			{
				int num = this.cipher.f();
				// When wx() is set, this IV is the one stored by SetAuthentication(true, ...).
				// Otherwise a fresh random IV replaces it for this call only.
				byte[] array = this.iv;
				if (!this.cipher.wx())
				{
					array = RandomBytes.sJ(num);
				}
				this.cipher.A(this.key, array);
				int num2 = 1 + count;
				int num3 = this.cipher.v() / 8;
				// No pad is needed when the length byte plus the data already fill whole blocks.
				int num4 = num2 % num3;
				if (num4 != 0)
				{
					num4 = num3 - num4;
				}
				PaddingBuffer paddingBuffer = new PaddingBuffer();
				paddingBuffer.z(num4);
				if (num4 > 0)
				{
					paddingBuffer.R(new byte[num4]);
				}
				paddingBuffer.e(buffer, offset, count);
				byte[] array2 = this.cipher.c(paddingBuffer.L());
				// The IV is written in front so that Decrypt can read it back from the first f()
				// bytes.
				byte[] array3 = new byte[num + array2.Length];
				ArrayUtil.H(array, 0, array3, 0, num);
				ArrayUtil.H(array2, 0, array3, num, array2.Length);
				result = array3;
			}
			catch (Exception ex)
			{
				throw new ProtocolException(ex);
			}
			return result;
		}

		/// <summary>
		/// Reverses Encrypt. It reads the IV from the first f() bytes, decrypts what lies between
		/// the IV and any trailing tag, then uses the first plaintext byte as the pad length to
		/// skip the padding.
		/// </summary>
		public byte[] Decrypt(byte[] buffer, int offset, int count)
		{
			byte[] result;
			try
			{
				int num = this.cipher.f();
				byte[] bytes = CryptoUtil.S(buffer, offset, num);
				this.cipher.A(this.key, bytes);
				// Example: with count 60, a 12-byte IV and a 16-byte tag, 60 - 12 - 16 = 32
				// ciphertext bytes are decrypted.
				int length = count - num;
				if (this.cipher.wx())
				{
					length -= this.cipher.wL();
				}
				byte[] data = CryptoUtil.S(buffer, offset + num, length);
				byte[] array = this.cipher.H(data);
				// The mask keeps the pad length in the range 0 to 255, and the data starts after
				// that many bytes plus the length byte itself.
				int num2 = array[0] & byte.MaxValue;
				int num3 = num2 + 1;
				result = CryptoUtil.S(array, num3, array.Length - num3);
			}
			catch (Exception ex)
			{
				throw new ProtocolException(ex);
			}
			return result;
		}

		private CipherSuiteFactory cipher = null;

		private byte[] key = null;

		private byte[] iv = null;
	}

	/// <summary>
	/// Turns the base connection's callbacks into calls on a RudpEventSink. When the owner isn't a
	/// sink, every event is dropped.
	/// </summary>
	internal class RudpClientBase : ReliableConnection
	{
		public RudpClientBase(object owner, object config) : base(owner, config)
		{
			if (owner is RudpEventSink)
			{
				this.sink = (RudpEventSink)owner;
			}
			this.LogName = "RUDPClient_" + this.GetHashCode();
		}

		public void RaiseError(int code, string description)
		{
			if (this.sink != null)
			{
				this.sink.P(code, description);
			}
		}

		public void RaiseMessage(string source, int level, string message)
		{
			if (this.sink != null)
			{
				this.sink.Y(source, level, message);
			}
		}

		public virtual void RaiseData(byte[] data)
		{
			if (this.sink != null)
			{
				this.sink.H(data);
			}
		}

		public void RaiseStatus(int code, string description)
		{
			if (this.sink != null)
			{
				this.sink.y(code, description);
			}
		}

		public override void RaiseFault(int code, string description)
		{
			if (this.sink != null)
			{
				this.sink.O(code, description);
			}
		}

		/// <summary>
		/// Connection info events are ignored here.
		/// </summary>
		public override void OnConnectionInfo(int code, string host, string description)
		{
		}

		public override void OnReset()
		{
			if (this.sink != null)
			{
				this.sink.A();
			}
		}

		public void RaiseInfo(string message)
		{
			if (this.sink != null)
			{
				this.sink.n(message);
			}
		}

		/// <summary>
		/// Each override below only reroutes the event to one of the Raise methods. Note the
		/// pairings: state changes go to RaiseError, disconnects to RaiseStatus, and writable
		/// events to OnReset.
		/// </summary>
		public override void LogDebug(string message)
		{
			this.RaiseInfo(message);
		}

		public override void OnStateChanged(int code, string description)
		{
			this.RaiseError(code, description);
		}

		public override void LogEvent(string source, int level, string message)
		{
			this.RaiseMessage(source, level, message);
		}

		public override void OnDataReceived(byte[] data)
		{
			this.RaiseData(data);
		}

		public override void OnDisconnected(int code, string description)
		{
			this.RaiseStatus(code, description);
		}

		public override void OnWritable()
		{
			this.OnReset();
		}

		private RudpEventSink sink = null;
	}

	/// <summary>
	/// Joins a TCP socket to an RUDP forwarder. Outgoing bytes pass through the forwarder in
	/// SendData. Incoming data arrives through the forwarder callbacks and goes into the hvs
	/// buffer. The field F takes the values 0 (cleared), 1 (connected through Connect) and 2 (set
	/// by a zero-length append).
	/// </summary>
	internal sealed class TcpRudpClient : RudpConnectionBase
	{
		public TcpRudpClient(TransportChannel channel, object owner, object config) : base(channel, null, config)
		{
			// The forwarder gets this client so that its callbacks can reach Connect, WriteChunks
			// and ResetOnError.
			this.forwarder = new TcpRudpForwarder(this, null, config);
			this.channel = channel;
			base.u(new Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp));
		}

		public void SetSendWindow(int size)
		{
			if (this.forwarder != null)
			{
				this.forwarder.sl(size);
			}
		}

		/// <summary>
		/// The code and description are not used. The connection is torn down with Tv() and base.ua
		/// gets a null error.
		/// </summary>
		public void ResetOnError(int code, string description)
		{
			this.Tv();
			base.ua(null);
		}

		/// <summary>
		/// Zeroes the buffer positions and F, then marks the forwarder's connection as open again.
		/// </summary>
		protected override void ClearState()
		{
			this.hvn.O = null;
			this.D = (this.hvu = (this.hvv = 0));
			this.F = 0;
			this.forwarder.SetConnectionOpen(true);
		}

		public override void OnRemoteMessage(string message)
		{
			this.forwarder.ML(message);
		}

		public override void OnRemoteStatus(int status)
		{
			this.forwarder.pc(status);
		}

		/// <summary>
		/// Runs under the eeh lock. A status of 0 starts the connection and a nonzero status tears
		/// it down, passing any stored error hvy to base.uu. Any exception escaping the inner block
		/// is wrapped and passed to base.uu rather than thrown.
		/// </summary>
		public void Connect(int status)
		{
			try
			{
				object obj = null;
				bool flag = false;
				try
				{
					Monitor.Enter(obj = this.eeh, ref flag);
					this.hxc = false;
					// Setting hvq and k lets a first SendData proceed and lets ProcessPending act.
					if (status == 0)
					{
						this.F = 1;
						bool flag2 = true;
						this.hvq = flag2;
						this.k = flag2;
						try
						{
							this.TR();
						}
						catch (ProtocolException ex)
						{
							// Error 303 with a non-empty path on hvn that doesn't exist on disk is
							// reported through base.uu after a best-effort Tv(). Any other
							// ProtocolException is rethrown to the outer catch.
							if (ex.O() == 303 && this.hvn.O().Length > 0 && !File.Exists(this.hvn.O()))
							{
								try
								{
									this.Tv();
								}
								catch
								{
								}
								base.uu(ex);
								return;
							}
							throw ex;
						}
						this.TS();
					}
					else
					{
						// Consumes the stored error, so a later SendData won't rethrow it.
						this.Tv();
						base.uu(this.hvy);
						this.hvy = null;
					}
					Synchronizer.u(this.eeh);
				}
				finally
				{
					if (flag)
					{
						Synchronizer.u(this.eeh);
						Monitor.Exit(obj);
					}
				}
			}
			catch (Exception ex2)
			{
				base.uu(new ProtocolException(ex2));
			}
		}

		/// <summary>
		/// Acts only when k marks pending data and TP() reports space. It clears k, points
		/// writeOffset back at hvv, and asks the forwarder to act via K(). A returned exception is
		/// recorded via sM and then either flags hwa or closes through K(false, false).
		/// </summary>
		public override void ProcessPending()
		{
			if (!this.k)
			{
				return;
			}
			int num = base.TP();
			if (num <= 0)
			{
				return;
			}
			this.k = false;
			int num2 = this.hvv;
			this.writeOffset = num2;
			Exception ex = this.forwarder.K();
			if (ex == null)
			{
				return;
			}
			this.sM(new ProtocolException(ex));
			try
			{
				if (this.hvz && this.fA())
				{
					this.hwa = true;
				}
				else
				{
					this.K(false, false);
				}
			}
			catch
			{
			}
		}

		/// <summary>
		/// Copies count bytes from data into hvs at writeOffset, then advances hvv by count through
		/// W and syncs writeOffset to it. A zero count moves F from 1 to 2 instead. Exceptions in
		/// the bookkeeping and TS() are ignored.
		/// </summary>
		protected void AppendBuffer(byte[] data, int offset, int count)
		{
			int num = count;
			// The copy is skipped only for an empty array. A zero count with a non-empty array
			// copies nothing anyway.
			if (data.Length > 0)
			{
				Array.Copy(data, offset, this.hvs, this.writeOffset, count);
				this.writeOffset += count;
			}
			try
			{
				if (num > 0)
				{
					this.hwh += num;
					this.hvv = this.W(this.hvv, num);
					this.writeOffset = this.hvv;
					this.k = true;
				}
				else if (this.F != 0)
				{
					this.F = 2;
				}
				this.TS();
			}
			catch
			{
			}
		}

		/// <summary>
		/// Feeds data into the buffer in pieces no larger than TP(). Between pieces it calls
		/// hvn.Vg() until space appears. Example: 10 bytes with TP() giving 4, then 4, then 2
		/// appends at offsets 0, 4 and 8. An empty array takes the first branch and appends zero
		/// bytes.
		/// </summary>
		public void WriteChunks(byte[] data)
		{
			int num = base.TP();
			if (num >= data.Length)
			{
				this.AppendBuffer(data, 0, data.Length);
				return;
			}
			int num2 = 0;
			while (num2 < data.Length)
			{
				this.AppendBuffer(data, num2, num);
				num2 += num;
				int num3 = data.Length - num2;
				if (num3 <= 0)
				{
					break;
				}
				// Each later piece is limited both by TP() and by the bytes left, so the last
				// piece never reads past the end.
				for (num = Math.Min(base.TP(), num3); num <= 0 && num2 < data.Length; num = Math.Min(base.TP(), num3))
				{
					this.hvn.Vg();
				}
			}
		}

		/// <summary>
		/// Hands buffer to the forwarder until count is used up. When blocking is false it does one
		/// pass. hvr counts the bytes accepted in this call. Error 135 from the forwarder means
		/// partial progress: blocking callers wait for hvq, and non-blocking ones get 135 back.
		/// </summary>
		public override void SendData(byte[] buffer, int offset, int count, int mode, bool blocking)
		{
			object obj = null;
			ThreadStart threadStart = null;
			this.hvr = 0;
			try
			{
				this.hvw = true;
				// ResetState compares this value with a fresh Synchronizer.u() and doesn't wait
				// when they match. While hvw is set, ResetState may wait for the send to finish.
				this.hvx = Synchronizer.u();
				while (count > 0)
				{
					bool flag = false;
					try
					{
						Monitor.Enter(obj = this.eeh, ref flag);
						// Blocking callers wait here, while no error is stored, until the
						// forwarder reports IsWorkerSendPending(). They use sl(T) when T is
						// positive and Vg() otherwise.
						while (this.hvy == null && blocking && this.forwarder != null && !this.forwarder.IsWorkerSendPending())
						{
							if (this.T > 0)
							{
								this.forwarder.sl(this.T);
							}
							else
							{
								this.forwarder.Vg();
							}
						}
						if (this.hvy != null)
						{
							throw this.hvy;
						}
						// The forwarder is checked again after Te(), so a send on a closed client
						// fails with 1117.
						this.Te();
						if (this.forwarder == null)
						{
							throw new ProtocolException(1117, "Action impossible while not connected.");
						}
					}
					finally
					{
						if (flag)
						{
							Monitor.Exit(obj);
						}
					}
					try
					{
						this.forwarder.gg(buffer, offset, count);
						// GetReadOffset() gives how many bytes gg accepted, and that count drives
						// every offset and counter below.
						int num = this.forwarder.GetReadOffset();
						this.hvn.sr(num);
						if (mode != 1)
						{
							byte[] array;
							// A copy is made only when fewer bytes than the whole buffer were
							// taken. Otherwise the original array is passed as is.
							if (num < buffer.Length)
							{
								array = CryptoUtil.S(buffer, offset, num);
							}
							else
							{
								array = buffer;
							}
							this.P(num, array);
						}
						this.hvr += num;
						offset += num;
						count -= num;
						bool flag2 = false;
						try
						{
							Monitor.Enter(obj = this.eeh, ref flag2);
							// The last-send time and the running total hwg are updated under the
							// lock, so other users of eeh see them together.
							this.hwk = Clock.L();
							this.hwg += num;
						}
						finally
						{
							if (flag2)
							{
								Monitor.Exit(obj);
							}
						}
						if (!blocking)
						{
							break;
						}
					}
					catch (Exception ex)
					{
						// Any error other than 135 is fatal. It clears hvw, resets a
						// still-connected forwarder and reports the error through base.ua before
						// rethrowing.
						if (ProtocolException.u(ex) != 135)
						{
							ProtocolException ex2 = new ProtocolException(ex);
							bool flag3 = false;
							try
							{
								Monitor.Enter(obj = this.eeh, ref flag3);
								this.hvw = false;
								if (this.forwarder.IsConnected())
								{
									this.ResetState();
									base.ua(ex2);
								}
							}
							finally
							{
								if (flag3)
								{
									Monitor.Exit(obj);
								}
							}
							throw ex2;
						}
						// A 135 error can still carry a partial write, so the accepted bytes are
						// counted before waiting.
						this.hvr += this.forwarder.GetReadOffset();
						offset += this.forwarder.GetReadOffset();
						count -= this.forwarder.GetReadOffset();
						bool flag4 = false;
						try
						{
							Monitor.Enter(obj = this.eeh, ref flag4);
							if (threadStart == null)
							{
								threadStart = new ThreadStart(this.RunSendWaiter);
							}
							// A new background thread runs WaitForSendReady each time; it later
							// sets hvq, which the blocking loop below waits on.
							new Thread(threadStart).Start();
							if (!blocking)
							{
								this.Sg();
								throw new ProtocolException(135, "Operation would block.");
							}
							while (!this.hvq)
							{
								try
								{
									this.forwarder.Vg();
								}
								catch (Exception ex3)
								{
									throw ex3;
								}
							}
							// hvq is cleared after each wait, so the next 135 must wait for a new
							// signal.
							this.hvq = false;
						}
						finally
						{
							if (flag4)
							{
								Monitor.Exit(obj);
							}
						}
					}
				}
				// On success hvq is left set, so the next call doesn't wait.
				this.hvq = true;
			}
			finally
			{
				this.hvw = false;
				this.hvx = null;
			}
		}

		/// <summary>
		/// Runs on the thread started by SendData. Under eeh it polls IsWorkerSendPending() until
		/// hvq becomes true or the forwarder is gone, calling Synchronizer.y(eeh, 10) on each pass.
		/// Errors inside the loop are ignored and the poll goes on.
		/// </summary>
		private void WaitForSendReady()
		{
			// Vk() is sampled once, before the lock. When it is zero, the loop also calls sl(1)
			// and TJ() runs at the end.
			bool flag = this.forwarder.Vk() > 0;
			object obj = null;
			bool flag2 = false;
			try
			{
				Monitor.Enter(obj = this.eeh, ref flag2);
				while (!this.hvq)
				{
					if (this.forwarder == null)
					{
						return;
					}
					try
					{
						this.hvq = this.forwarder.IsWorkerSendPending();
						Synchronizer.y(this.eeh, 10);
						if (!flag)
						{
							this.forwarder.sl(1);
						}
					}
					catch (Exception)
					{
					}
				}
				this.hvq = true;
				if (!flag)
				{
					this.TJ();
				}
				Synchronizer.u(this.eeh);
			}
			finally
			{
				if (flag2)
				{
					Monitor.Exit(obj);
				}
			}
		}

		/// <summary>
		/// Clears k and E. When the forwarder is still connected it asks it to close and pumps Vg()
		/// until the send is over. Then it zeroes the positions and F.
		/// </summary>
		protected override void ResetState()
		{
			this.k = (this.E = false);
			if (this.forwarder != null)
			{
				if (this.forwarder.IsConnected())
				{
					try
					{
						this.forwarder.RequestClose();
					}
					catch (Exception ex)
					{
						this.sM(new ProtocolException(ex));
					}
					// The pump ends once a send is no longer in progress or F reaches 0 or 2. It
					// is skipped entirely when called from the same context stored in hvx.
					while (this.hvx != Synchronizer.u() && this.hvw && this.F != 0 && this.F != 2)
					{
						this.forwarder.Vg();
					}
				}
			}
			this.D = (this.hvu = (this.hvv = 0));
			this.F = 0;
		}

		private void RunSendWaiter()
		{
			Thread.CurrentThread.IsBackground = true;
			this.WaitForSendReady();
		}

		/// <summary>
		/// Created in the constructor. SendData and ResetState check it for null before using it.
		/// </summary>
		private TcpRudpForwarder forwarder = null;

		private TransportChannel channel = null;

		/// <summary>
		/// The next write position in hvs. AppendBuffer and ProcessPending keep it equal to hvv
		/// after each step.
		/// </summary>
		private int writeOffset = 0;
	}

	/// <summary>
	/// Forwarder side of TcpRudpClient. It turns state changes into Connect, received data into
	/// WriteChunks, and disconnects into ResetOnError on the client.
	/// </summary>
	internal sealed class TcpRudpForwarder : RudpClientBase
	{
		public TcpRudpForwarder(TcpRudpClient client, object owner, object config) : base(owner, config)
		{
			this.client = client;
		}

		public override void OnStateChanged(int code, string description)
		{
			if (this.client != null)
			{
				this.client.Connect(code);
			}
		}

		public override void OnDataReceived(byte[] data)
		{
			if (this.client != null)
			{
				this.client.WriteChunks(data);
			}
		}

		public override void OnDisconnected(int code, string description)
		{
			if (this.client != null)
			{
				this.client.ResetOnError(code, description);
			}
		}

		private TcpRudpClient client = null;
	}

	/// <summary>
	/// Congestion controller with four states: 0 startup, 1 drain, 2 bandwidth probing and 3 RTT
	/// probing. Senders call OnPacketSent, then OnPacketAcked for each acked packet, then
	/// OnAckReceived. The ack handler turns the rate sample into bottleneck bandwidth, minimum RTT,
	/// pacing rate and cwnd. Times are milliseconds from Now().
	/// </summary>
	internal sealed class BbrCongestionControl
	{
		public BbrCongestionControl()
		{
			// The filter must exist before Initialize, since later updates feed it.
			this.btlBwFilter = new WindowedMaxFilter();
			this.Initialize();
		}

		public void SetMaxPacketSize(int size)
		{
			this.maxPacketSize = size;
			this.packetSizeProbeDone = false;
		}

		public void SetCurrentPacketSize(int size)
		{
			this.currentPacketSize = size;
		}

		public int GetCurrentPacketSize()
		{
			return this.currentPacketSize;
		}

		public void SetDebugLogging(bool enabled)
		{
			this.debugLogging = enabled;
		}

		public static double NowMilliseconds()
		{
			// Converts Stopwatch ticks to milliseconds. Example: 5,000,000 ticks at a frequency of
			// 10,000,000 give 500.0.
			return (double)Stopwatch.GetTimestamp() * 1.0 * 1000.0 / (double)Stopwatch.Frequency;
		}

		private double Now()
		{
			return BbrCongestionControl.NowMilliseconds();
		}

		/// <summary>
		/// Stamps the packet with the current timing and delivery snapshot that OnPacketAcked later
		/// reads. Sizes are added to packetsInFlight under syncRoot. The idle-restart check runs
		/// after the lock is released.
		/// </summary>
		public void OnPacketSent(RateSample packet)
		{
			bool flag = false;
			object obj = null;
			try
			{
				Monitor.Enter(obj = this.syncRoot, ref flag);
				// With nothing in flight the send clock restarts, so idle time is not counted in
				// the next rate sample.
				if (this.packetsInFlight == 0L)
				{
					this.firstSentTime = this.Now();
					this.deliveredTime = this.Now();
				}
				packet.firstSentTime = this.firstSentTime;
				// The packet's priorInFlight field carries deliveredTime. OnPacketAcked treats
				// zero there as "already handled".
				packet.priorInFlight = this.deliveredTime;
				packet.delivered = this.delivered;
				packet.isAppLimited = (this.appLimited != 0L);
				this.packetsInFlight += packet.GetSize();
				// Example: size 1424 at a pacing rate of 5696 gives 0.25, and GetPacingInterval
				// returns that value.
				this.nextSendTimeInterval = packet.GetSize() / this.pacingRate;
				packet.deliveredTime = this.nextSendTimeInterval;
			}
			finally
			{
				if (flag)
				{
					Monitor.Exit(obj);
				}
			}
			this.CheckStartupExit();
			if (this.debugLogging)
			{
				this.LogDebug("onSent, p=>" + packet.ToString() + "  this:" + this.ToString());
			}
		}

		/// <summary>
		/// Call before a new round of samples. It starts a fresh rate sample and keeps the current
		/// in-flight count for IsNextCyclePhase.
		/// </summary>
		public void ResetPriorInflight()
		{
			this.ResetRateSample();
			this.priorInflight = this.packetsInFlight;
		}

		/// <summary>
		/// GenerateRateSample reads the fields that OnPacketAcked filled. UpdateOnAck then updates
		/// the model and the control values under the same lock.
		/// </summary>
		public void OnAckReceived(RateSample packet)
		{
			bool flag = false;
			object obj = null;
			try
			{
				Monitor.Enter(obj = this.syncRoot, ref flag);
				bool flag2 = this.GenerateRateSample(packet);
				if (this.debugLogging)
				{
					this.LogDebug("===afterAck=== P=> " + packet.ToString());
				}
				if (flag2)
				{
					if (this.debugLogging)
					{
						this.LogDebug("GenerateRateSample rs=> " + this.rateSample.ToString());
					}
				}
				else if (this.debugLogging)
				{
					this.LogDebug("nofiled...");
				}
				this.UpdateOnAck(packet);
				if (this.debugLogging)
				{
					this.LogDebug("afterAck " + this.ToString());
				}
			}
			finally
			{
				if (flag)
				{
					Monitor.Exit(obj);
				}
			}
		}

		/// <summary>
		/// Computes the packet's RTT, takes it off packetsInFlight and adds it to delivered. It
		/// updates the rate sample when the packet's delivery snapshot is newer than the one
		/// already held.
		/// </summary>
		public void OnPacketAcked(RateSample packet)
		{
			bool flag = false;
			object obj = null;
			try
			{
				Monitor.Enter(obj = this.syncRoot, ref flag);
				// Example: sent at 1000.0 and acked at 1030.0 gives 28.0. Results at or below zero
				// are replaced by ReliableConnection.MinimumWaitSeconds.
				packet.rtt = this.Now() - packet.sentTime - 2.0;
				if (packet.rtt <= 0.0)
				{
					packet.rtt = ReliableConnection.MinimumWaitSeconds;
				}
				// The method zeroes this field at its end, so a second ack for the same packet
				// changes nothing.
				if (packet.priorInFlight == 0.0)
				{
					return;
				}
				this.packetsInFlight -= packet.GetSize();
				this.delivered += packet.GetSize();
				this.deliveredTime = this.Now();
				// Only the packet with the newest delivery snapshot sets the interval bounds. An
				// older packet keeps the existing sample.
				if (this.rateSample.priorDelivered <= 0L || packet.delivered > this.rateSample.priorDelivered)
				{
					this.rateSample.priorDelivered = packet.delivered;
					this.rateSample.priorTime = packet.priorInFlight;
					this.rateSample.isAppLimited = packet.isAppLimited;
					// sendElapsed spans from the first send of the interval to this packet's send,
					// and ackElapsed from the interval's delivery time to now. Each has 2.0
					// subtracted and is floored like rtt.
					this.rateSample.sendElapsed = packet.sentTime - packet.firstSentTime - 2.0;
					if (this.rateSample.sendElapsed <= 0.0)
					{
						this.rateSample.sendElapsed = ReliableConnection.MinimumWaitSeconds;
					}
					this.rateSample.ackElapsed = this.deliveredTime - packet.priorInFlight - 2.0;
					if (this.rateSample.ackElapsed <= 0.0)
					{
						this.rateSample.ackElapsed = ReliableConnection.MinimumWaitSeconds;
					}
					// The next interval's send span starts at this packet.
					this.firstSentTime = packet.sentTime;
				}
				packet.priorInFlight = 0.0;
			}
			finally
			{
				if (flag)
				{
					Monitor.Exit(obj);
				}
			}
		}

		/// <summary>
		/// Records delivered plus inflight as the app-limited mark, but only when the flag is
		/// false, nothing is pending, there is room under cwnd and lostOut does not exceed
		/// retransOut.
		/// </summary>
		public void MarkAppLimited(bool limited)
		{
			if (!limited && this.pendingBytes == 0L && this.packetsInFlight < this.cwnd && this.lostOut <= this.retransOut)
			{
				this.appLimited = this.delivered + this.packetsInFlight;
			}
		}

		public void CheckStartupExit()
		{
			this.HandleRestartFromIdle();
		}

		private void HandleRestartFromIdle()
		{
			// An idle restart marks idleRestart, which CheckProbeRtt reads to avoid entering RTT
			// probing. During bandwidth probing it also re-paces at gain 1.0.
			if (this.packetsInFlight == 0L && this.appLimited > 0L)
			{
				this.idleRestart = true;
				if (this.state == 2)
				{
					this.SetPacingRateWithGain(1.0);
				}
			}
		}

		public void Initialize()
		{
			this.ResetModel();
		}

		public void LogDebug(string message)
		{
		}

		public void LogTrace(string message)
		{
		}

		public bool HasHeadroom()
		{
			return this.packetsInFlight < this.cwnd;
		}

		public bool CanSendMore()
		{
			return this.HasHeadroom();
		}

		public double GetPacingInterval()
		{
			return this.nextSendTimeInterval;
		}

		private void ResetRateSample()
		{
			this.rateSample = new RateSample2();
		}

		/// <summary>
		/// Returns false when no interval has been recorded yet, or when the interval is shorter
		/// than rtProp. In the second case interval is set to -1. Otherwise deliveryRate becomes
		/// bytes delivered since priorDelivered divided by the longer of the send and ack spans.
		/// </summary>
		private bool GenerateRateSample(RateSample packet)
		{
			// The app-limited mark clears once delivery passes it.
			if (this.appLimited > 0L && this.delivered > this.appLimited)
			{
				this.appLimited = 0L;
			}
			bool result;
			if (this.rateSample.priorTime == 0.0)
			{
				result = false;
			}
			else
			{
				this.rateSample.interval = ((this.rateSample.sendElapsed > this.rateSample.ackElapsed) ? this.rateSample.sendElapsed : this.rateSample.ackElapsed);
				this.rateSample.deliveredInInterval = this.delivered - this.rateSample.priorDelivered;
				if (this.rateSample.interval < this.rtProp)
				{
					this.rateSample.interval = -1.0;
					result = false;
				}
				else
				{
					if (this.rateSample.interval != 0.0)
					{
						// Example: 2848 delivered over max(20, 15) = 20 gives 142.4 per
						// millisecond. A rejected sample leaves the previous deliveryRate in
						// place.
						this.rateSample.deliveryRate = (double)this.rateSample.deliveredInInterval / this.rateSample.interval;
					}
					result = true;
				}
			}
			return result;
		}

		/// <summary>
		/// Resets RTT, round and full-pipe tracking and the pacing rate, then enters startup. cwnd,
		/// btlBw and delivery counts are not touched.
		/// </summary>
		private void ResetModel()
		{
			this.rtProp = 0.0;
			this.rtPropStamp = this.Now();
			this.probeRttDoneStamp = 0.0;
			this.probeRttRoundDone = (this.packetConservation = (this.idleRestart = false));
			this.priorCwnd = 0L;
			this.InitRoundCounting();
			this.ResetFullPipe();
			// This runs before EnterStartup. On the first call pacingGain is still 1.0, so the
			// pacing rate starts at 5696.
			this.InitPacingRate();
			this.EnterStartup();
		}

		private void EnterStartup()
		{
			this.state = 0;
			this.pacingGain = BbrCongestionControl.StartupPacingGain;
			this.cwndGain = BbrCongestionControl.StartupPacingGain;
			this.LogDebug("BBREnterStartup===");
			this.LogTrace("BBREnterStartup=====");
		}

		private void ResetFullPipe()
		{
			this.filledPipe = false;
			this.fullBw = 0.0;
			this.fullBwCount = 0L;
		}

		private void UpdateOnAck(RateSample packet)
		{
			this.UpdateModelAndState(packet);
			this.UpdateControlParameters();
		}

		/// <summary>
		/// The order matters. UpdateBtlBw sets roundStart and btlBw, which the cycle, full-pipe,
		/// drain and RTT-probe checks all read.
		/// </summary>
		private void UpdateModelAndState(RateSample packet)
		{
			this.UpdateBtlBw(packet);
			this.CheckCyclePhase();
			this.CheckFullPipe();
			this.CheckDrain();
			this.UpdateRtProp(packet);
			this.CheckProbeRtt();
		}

		/// <summary>
		/// Runs only once RTT probing is allowed (rtProp under 15 ms), the pipe is full, the
		/// controller is in bandwidth probing and a round has started. While bandwidth keeps
		/// rising, the packet size grows by 1424. After three rounds without gain it reverts to the
		/// last good size.
		/// </summary>
		private void ProbePacketSize()
		{
			if (!this.packetSizeProbing)
			{
				return;
			}
			if (this.packetSizeProbeDone || !this.filledPipe || this.state != 2 || !this.roundStart)
			{
				return;
			}
			if (this.btlBw >= this.bestBtlBw)
			{
				this.bestBtlBw = this.btlBw;
				this.lastGoodPacketSize = this.currentPacketSize;
				// Example: at 1424 with a maximum of 4000 it grows to 2848. The next good round
				// would reach 4272, which is over the maximum, so probing stops at 2848.
				if (this.currentPacketSize + 1424 > this.maxPacketSize)
				{
					this.packetSizeProbeDone = true;
					return;
				}
				this.currentPacketSize += 1424;
				this.packetSizeProbeRound = this.roundCount;
				return;
			}
			else
			{
				// Three or more rounds without a new best since the last growth ends probing and
				// restores the last good size.
				if (this.roundCount - this.packetSizeProbeRound >= 3)
				{
					this.packetSizeProbeDone = true;
					this.currentPacketSize = this.lastGoodPacketSize;
					return;
				}
				return;
			}
		}

		/// <summary>
		/// Enters RTT probing when the rtProp estimate has expired, unless an idle restart just
		/// happened. idleRestart is cleared on every call, so it affects only one ack.
		/// </summary>
		private void CheckProbeRtt()
		{
			if (this.state != 3 && this.rtPropExpired && !this.idleRestart)
			{
				this.EnterProbeRtt();
				// EnterProbeRtt has already set state 3, so SaveCwnd returns the larger of
				// priorCwnd and cwnd.
				this.priorCwnd = this.SaveCwnd();
				this.probeRttDoneStamp = 0.0;
			}
			if (this.state == 3)
			{
				this.HandleProbeRtt();
			}
			this.idleRestart = false;
		}

		/// <summary>
		/// Keeps the connection marked app-limited, with a minimum mark of 1. Once inflight drops
		/// to 5696 or less it sets a deadline 200 ms ahead. It exits after both that deadline and a
		/// new round start, restoring cwnd and refreshing rtPropStamp.
		/// </summary>
		private void HandleProbeRtt()
		{
			this.appLimited = this.delivered + this.packetsInFlight;
			if (this.appLimited <= 0L)
			{
				this.appLimited = 1L;
			}
			if (this.probeRttDoneStamp == 0.0 && this.packetsInFlight <= 5696L)
			{
				this.probeRttDoneStamp = this.Now() + 200.0;
				this.probeRttRoundDone = false;
				this.nextRoundDelivered = this.delivered;
				return;
			}
			if (this.probeRttDoneStamp != 0.0)
			{
				if (this.roundStart)
				{
					this.probeRttRoundDone = true;
				}
				if (this.probeRttRoundDone)
				{
					if (this.Now() > this.probeRttDoneStamp)
					{
						this.rtPropStamp = this.Now();
						this.RestoreCwnd();
						this.ExitProbeRtt();
						return;
					}
				}
			}
		}

		/// <summary>
		/// Returns to bandwidth probing if the pipe was already found full. Otherwise it goes back
		/// to startup.
		/// </summary>
		private void ExitProbeRtt()
		{
			if (this.filledPipe)
			{
				this.EnterProbeBw();
				return;
			}
			this.EnterStartup();
		}

		private void EnterProbeRtt()
		{
			this.state = 3;
			this.pacingGain = 1.0;
			this.cwndGain = 1.0;
			this.LogDebug("BBREnterProbeRTT=====");
			this.LogTrace("BBREnterProbeRTT=====");
		}

		/// <summary>
		/// Checked once per round, and only on samples that aren't app-limited. Bandwidth that
		/// fails to grow by 25% for three rounds marks the pipe full. Example: with fullBw 100, a
		/// btlBw of 120 is below 125, so the count goes up.
		/// </summary>
		private void CheckFullPipe()
		{
			if (this.filledPipe || !this.roundStart || this.rateSample.isAppLimited)
			{
				return;
			}
			if (this.btlBw >= this.fullBw * 1.25)
			{
				this.fullBw = this.btlBw;
				this.fullBwCount = 0L;
				return;
			}
			this.fullBwCount += 1L;
			if (this.fullBwCount >= 3L)
			{
				this.filledPipe = true;
			}
		}

		private void EnterDrain()
		{
			this.state = 1;
			this.pacingGain = BbrCongestionControl.DrainPacingGain;
			this.cwndGain = BbrCongestionControl.StartupPacingGain;
			this.LogDebug("BBREnterDrain====");
			this.LogTrace("BBREnterDrain=====");
		}

		/// <summary>
		/// Startup becomes drain once the pipe is full, in the same call. Drain becomes bandwidth
		/// probing once inflight falls to Inflight(1.0).
		/// </summary>
		private void CheckDrain()
		{
			if (this.state == 0 && this.filledPipe)
			{
				this.EnterDrain();
			}
			if (this.state == 1)
			{
				if (this.packetsInFlight <= this.Inflight(1.0))
				{
					this.EnterProbeBw();
				}
			}
		}

		/// <summary>
		/// The pacing rate and send quantum must be set before SetCwnd, because Inflight reads
		/// sendQuantum.
		/// </summary>
		private void UpdateControlParameters()
		{
			this.SetPacingRate();
			this.SetSendQuantum();
			this.SetCwnd();
			this.ProbePacketSize();
		}

		/// <summary>
		/// The estimate expires after rtPropFilterLength ms without refresh. A new RTT replaces it
		/// when none is set, when it is lower or equal, or after expiry. An RTT below 15 ms
		/// permanently enables packet-size probing.
		/// </summary>
		private void UpdateRtProp(RateSample packet)
		{
			this.rtPropExpired = (this.Now() > this.rtPropStamp + (double)this.rtPropFilterLength);
			if (this.rtProp <= 0.0 || (packet.rtt >= 0.0 && (packet.rtt <= this.rtProp || this.rtPropExpired)))
			{
				this.rtProp = packet.rtt;
				if (this.rtProp < 15.0)
				{
					this.packetSizeProbing = true;
				}
				this.rtPropStamp = this.Now();
			}
		}

		/// <summary>
		/// Takes one random byte modulo the range size. For 0 to 6 that is byte % 7.
		/// </summary>
		private int RandomInt(int min, int max)
		{
			return RandomBytes.sJ(1)[0] % (max - min + 1) + min;
		}

		private void EnterProbeBw()
		{
			this.state = 2;
			this.pacingGain = 1.0;
			this.cwndGain = BbrCongestionControl.ProbeBwCwndGain;
			// cycleIndex is set to a value from 1 to 7, and AdvanceCyclePhase moves it to 2
			// through 7 or 0. The 0.75 phase at index 1 is therefore never the first phase.
			this.cycleIndex = 7 - this.RandomInt(0, 6);
			this.AdvanceCyclePhase();
			this.LogDebug("==BBREnterProbeBW");
			this.LogTrace("BBREnterProbeBW====");
		}

		private void CheckCyclePhase()
		{
			if (this.state == 2 && this.IsNextCyclePhase())
			{
				this.AdvanceCyclePhase();
			}
		}

		private void AdvanceCyclePhase()
		{
			this.cycleStamp = this.Now();
			this.cycleIndex = (this.cycleIndex + 1) % 8;
			this.pacingGain = BbrCongestionControl.PacingGainCycle[this.cycleIndex];
		}

		/// <summary>
		/// A phase lasts at least rtProp. The 1.25 phase also waits for loss or for prior inflight
		/// to reach its target. The 0.75 phase ends early once inflight is down to Inflight(1.0).
		/// </summary>
		private bool IsNextCyclePhase()
		{
			bool flag = this.Now() - this.cycleStamp > this.rtProp;
			bool result;
			if (this.pacingGain == 1.0)
			{
				result = flag;
			}
			else if (this.pacingGain > 1.0)
			{
				result = (flag && (this.packetsLost > 0L || this.priorInflight >= this.Inflight(this.pacingGain)));
			}
			else
			{
				result = (flag || this.priorInflight <= this.Inflight(1.0));
			}
			return result;
		}

		/// <summary>
		/// Updates the round counter first. A sample updates the max filter when it is not
		/// app-limited, or when it beats the current btlBw anyway. Each filter update reopens
		/// packet-size probing.
		/// </summary>
		private void UpdateBtlBw(RateSample packet)
		{
			this.UpdateRound(packet);
			if (this.rateSample.deliveryRate >= this.btlBw || !this.rateSample.isAppLimited)
			{
				// The filter is keyed by round count, so its window of 10 is measured in rounds.
				this.btlBw = this.btlBwFilter.UpdateMaxFilter(this.btlBwFilterLength, (long)this.roundCount, this.rateSample).deliveryRate;
				this.packetSizeProbeDone = false;
			}
		}

		private void InitRoundCounting()
		{
			this.nextRoundDelivered = 0L;
			this.roundStart = false;
			this.roundCount = 0;
		}

		/// <summary>
		/// A round ends when an acked packet was sent after the previous round's delivery mark. The
		/// mark then moves to the current delivered count.
		/// </summary>
		private void UpdateRound(RateSample packet)
		{
			if (packet.delivered >= this.nextRoundDelivered)
			{
				this.nextRoundDelivered = this.delivered;
				this.roundCount++;
				this.roundStart = true;
				this.packetConservation = false;
				return;
			}
			this.roundStart = false;
		}

		private void InitPacingRate()
		{
			double num = 5696.0;
			this.pacingRate = this.pacingGain * num;
		}

		/// <summary>
		/// Before the pipe is full the rate only goes up. Example: early on, with btlBw 0, the
		/// product 0 stays below the starting 5696.
		/// </summary>
		private void SetPacingRateWithGain(double gain)
		{
			double num = gain * this.btlBw;
			if (this.filledPipe || num > this.pacingRate)
			{
				this.pacingRate = num;
			}
		}

		private void SetPacingRate()
		{
			this.SetPacingRateWithGain(this.pacingGain);
		}

		/// <summary>
		/// Three tiers: 1424 and 2848 below the two rate thresholds, and above them the rate itself
		/// capped at 65536.
		/// </summary>
		private void SetSendQuantum()
		{
			if (this.pacingRate < 157286.4)
			{
				this.sendQuantum = 1424L;
				return;
			}
			if (this.pacingRate < 3.145728E+06)
			{
				this.sendQuantum = 2848L;
				return;
			}
			this.sendQuantum = this.Min((long)this.pacingRate, 65536L);
		}

		/// <summary>
		/// With no RTT estimate it returns 5696. Otherwise it returns gain × btlBw × rtProp plus
		/// three send quanta. Example: btlBw 100, rtProp 20, gain 2, quantum 1424 give 4000 + 4272
		/// = 8272.
		/// </summary>
		private long Inflight(double gain)
		{
			long result;
			if (this.rtProp == 0.0)
			{
				result = 5696L;
			}
			else
			{
				long num = 3L * this.sendQuantum;
				double num2 = this.btlBw * this.rtProp;
				result = (long)(gain * num2 + (double)num);
			}
			return result;
		}

		private void UpdateTargetCwnd()
		{
			this.targetCwnd = this.Inflight(this.cwndGain);
		}

		private bool InLossRecovery()
		{
			return false;
		}

		/// <summary>
		/// InLossRecovery always returns false, so this returns cwnd outside RTT probing and
		/// max(priorCwnd, cwnd) inside it.
		/// </summary>
		private long SaveCwnd()
		{
			long result;
			if (!this.InLossRecovery() && this.state != 3)
			{
				result = this.cwnd;
			}
			else
			{
				result = this.Max(this.priorCwnd, this.cwnd);
			}
			return result;
		}

		private void RestoreCwnd()
		{
			this.cwnd = this.Max(this.cwnd, this.priorCwnd);
		}

		private void ModulateCwndForProbeRtt()
		{
			if (this.state == 3)
			{
				this.cwnd = this.Min(this.cwnd, 5696L);
			}
		}

		/// <summary>
		/// Grows cwnd by the bytes delivered in the last interval. Once the pipe is full, growth is
		/// capped at targetCwnd. It never drops below 5696 except in RTT probing, which caps it at
		/// 5696.
		/// </summary>
		public void SetCwnd()
		{
			this.UpdateTargetCwnd();
			this.ModulateCwndForRecovery();
			if (!this.packetConservation)
			{
				if (this.filledPipe)
				{
					// Example: cwnd 8000 with 1000 delivered and a target of 8272 gives min(9000,
					// 8272) = 8272.
					this.cwnd = this.Min(this.cwnd + this.rateSample.deliveredInInterval, this.targetCwnd);
				}
				else if (this.cwnd < this.targetCwnd || this.delivered < 5696L)
				{
					this.cwnd += this.rateSample.deliveredInInterval;
				}
				this.cwnd = this.Max(this.cwnd, 5696L);
			}
			this.ModulateCwndForProbeRtt();
		}

		private void ModulateCwndForRecovery()
		{
			if (this.packetsLost > 0L)
			{
				// Lost bytes come straight off cwnd, with a floor of 1.
				this.cwnd = this.Max(this.cwnd - this.packetsLost, 1L);
			}
			if (this.packetConservation)
			{
				this.cwnd = this.Max(this.cwnd, this.packetsInFlight + this.rateSample.deliveredInInterval);
			}
		}

		private long Max(long first, long second)
		{
			return (first > second) ? first : second;
		}

		private long Min(long first, long second)
		{
			return (first < second) ? first : second;
		}

		public override string ToString()
		{
			StringBuilder stringBuilder = new StringBuilder();
			stringBuilder.Append("bbr: packets_in_flight=" + this.packetsInFlight).Append("\tRTprop=" + this.rtProp).Append("\tBtlBw=" + this.btlBw).Append("\tpacing_rate=" + this.pacingRate).Append("\tdelivered=" + this.delivered).Append("\ttarget_cwnd=" + this.targetCwnd).Append("\tcwnd=" + this.cwnd).Append("\tprior_cwnd=" + this.priorCwnd).Append("\trtprop_stamp=" + this.rtPropStamp).Append("\tfilled_pipe=" + this.filledPipe).Append("\tfull_bw=" + this.fullBw).Append("\tfull_bw_count=" + this.fullBwCount).Append("\tnext_send_time_interval=" + this.nextSendTimeInterval).Append("\tnow=" + this.Now()).Append("\tapp_limited=" + this.appLimited).Append("\tpacing_gain=" + this.pacingGain).Append("\tcwnd_gain=" + this.cwndGain).Append("\tround_count=" + this.roundCount).Append("\tround_start=" + this.roundStart).Append("\tnext_round_delivered=" + this.nextRoundDelivered).Append("\tpackets_lost=" + this.packetsLost).Append("\tprior_inflight=" + this.priorInflight).Append("\tcurrent_packet_size=" + this.currentPacketSize).Append("\tmax_packet_size=" + this.maxPacketSize).Append("\tstate=" + this.state);
			return stringBuilder.ToString();
		}

		private long delivered = 0L;

		private double deliveredTime = 0.0;

		private double firstSentTime = 0.0;

		private long appLimited = 0L;

		private long pendingBytes = 0L;

		private long lostOut = 0L;

		private long retransOut = 0L;

		private long packetsInFlight = 0L;

		private long priorInflight = 0L;

		private long packetsLost = 0L;

		private RateSample2 rateSample = new RateSample2();

		private int state = 0;

		private double pacingRate = 0.0;

		private long sendQuantum = 0L;

		/// <summary>
		/// The starting window, which is also the floor and the RTT-probe cap used above.
		/// </summary>
		private long cwnd = 5696L;

		private double btlBw = 0.0;

		private int btlBwFilterLength = 10;

		private double fullBw = 0.0;

		private long fullBwCount = 0L;

		private double rtProp = 0.0;

		private double rtPropStamp = 0.0;

		private double probeRttDoneStamp = 0.0;

		private bool probeRttRoundDone = false;

		private bool packetConservation = false;

		private bool idleRestart = false;

		private bool rtPropExpired = false;

		/// <summary>
		/// In milliseconds, so the RTT estimate expires after 10 seconds without refresh.
		/// </summary>
		private int rtPropFilterLength = 10000;

		private double pacingGain = 1.0;

		private double cwndGain = 1.0;

		private int cycleIndex = 0;

		private double cycleStamp = 0.0;

		private bool filledPipe = false;

		private int roundCount = 0;

		private bool roundStart = false;

		private long nextRoundDelivered = 0L;

		private double nextSendTimeInterval = 0.0;

		private long targetCwnd = 0L;

		private long priorCwnd = 0L;

		private bool packetSizeProbing = false;

		private int lastGoodPacketSize = 0;

		private double bestBtlBw = 0.0;

		private int maxPacketSize = 0;

		private int currentPacketSize = 0;

		private bool packetSizeProbeDone = false;

		private int packetSizeProbeRound = 0;

		private object syncRoot = new object();

		private bool debugLogging = false;

		private WindowedMaxFilter btlBwFilter;

		public static double StartupPacingGain = 2.886;

		public static double DrainPacingGain = 0.3466204506065858;

		public static double ProbeBwCwndGain = 2.0;

		/// <summary>
		/// One gain per bandwidth-probing phase. AdvanceCyclePhase steps through them with a modulo
		/// of 8.
		/// </summary>
		public static double[] PacingGainCycle = new double[]
		{
			1.25,
			0.75,
			1.0,
			1.0,
			1.0,
			1.0,
			1.0,
			1.0
		};
	}

	/// <summary>
	/// One delivery-rate sample. OnPacketAcked and GenerateRateSample fill it, and
	/// WindowedMaxFilter stores it.
	/// </summary>
	internal sealed class RateSample2
	{
		public override string ToString()
		{
			StringBuilder stringBuilder = new StringBuilder();
			stringBuilder.Append("[").Append("is_app_limited=" + this.isAppLimited).Append("\tinterval=" + this.interval).Append("\tprior_delivered=" + this.priorDelivered).Append("\tdelivered=" + this.deliveredInInterval).Append("\tdelivery_rate=" + this.deliveryRate).Append("\tsend_elapsed=" + this.sendElapsed).Append("\tack_elapsed=" + this.ackElapsed);
			return stringBuilder.ToString();
		}

		public double deliveryRate;

		public bool isAppLimited;

		public double interval;

		public long deliveredInInterval;

		public long priorDelivered;

		public double priorTime;

		public double sendElapsed;

		public double ackElapsed;

		/// <summary>
		/// Set by WindowedMaxFilter to the round count, not a clock time.
		/// </summary>
		public long timestamp;
	}

	/// <summary>
	/// Keeps the best, second and third delivery-rate samples within a window of rounds, with the
	/// best at index 0.
	/// </summary>
	internal sealed class WindowedMaxFilter
	{
		public WindowedMaxFilter()
		{
			// All three slots start as the same zero-rate sample.
			this.samples = new RateSample2[3];
			RateSample2 rateSample = new RateSample2();
			rateSample.deliveryRate = 0.0;
			this.Reset(rateSample);
		}

		private RateSample2 Reset(RateSample2 sample)
		{
			int num = 0;
			while (num < this.samples.Length)
			{
				this.samples[num] = sample;
				num++;
			}
			return this.samples[0];
		}

		/// <summary>
		/// Ages the slots. If the best sample is older than the window, the slots shift down and
		/// the new sample goes last, up to twice. Otherwise, once a quarter or half of the window
		/// has passed, slots still holding duplicate timestamps are refreshed. Example: window 10
		/// gives thresholds of 2.5 and 5.
		/// </summary>
		private RateSample2 Update(int window, RateSample2 sample)
		{
			long num = sample.timestamp - this.samples[0].timestamp;
			if (num > (long)window)
			{
				this.samples[0] = this.samples[1];
				this.samples[1] = this.samples[2];
				this.samples[2] = sample;
				if (sample.timestamp - this.samples[0].timestamp > (long)window)
				{
					this.samples[0] = this.samples[1];
					this.samples[1] = this.samples[2];
					this.samples[2] = sample;
				}
			}
			else if (this.samples[1].timestamp == this.samples[0].timestamp && num > window / 4.0)
			{
				this.samples[2] = (this.samples[1] = sample);
			}
			else if (this.samples[2].timestamp == this.samples[1].timestamp && num > window / 2.0)
			{
				this.samples[2] = sample;
			}
			return this.samples[0];
		}

		/// <summary>
		/// A new best rate, or a newest slot older than the window, resets all three slots to this
		/// sample. Otherwise the sample replaces the second or third slot when it is at least as
		/// large, and Update then ages the slots.
		/// </summary>
		public RateSample2 UpdateMaxFilter(int window, long time, RateSample2 sample)
		{
			sample.timestamp = time;
			if (sample.deliveryRate >= this.samples[0].deliveryRate || sample.timestamp - this.samples[2].timestamp > (long)window)
			{
				return this.Reset(sample);
			}
			if (sample.deliveryRate >= this.samples[1].deliveryRate)
			{
				this.samples[2] = (this.samples[1] = sample);
			}
			else if (sample.deliveryRate >= this.samples[2].deliveryRate)
			{
				this.samples[2] = sample;
			}
			return this.Update(window, sample);
		}

		private RateSample2[] samples;
	}
}
