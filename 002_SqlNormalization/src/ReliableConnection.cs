/*
 * Runs a reliable, connection-oriented protocol over UDP datagrams, with optional TLS on top,
 * optional password-based payload encryption and optional relaying through a TURN client. Public
 * calls such as OpenConnection, Send and RequestClose go through RunCommand, which drives a
 * numeric connection state from 0 to 5 and builds segments. SendSegment serializes those segments,
 * records tracked ones in the outstanding queue and hands them to SendRaw. Incoming datagrams
 * enter through ReceiveData and EnqueueInput. FlushSendQueue, run by the worker thread or by
 * Maintain, passes them to ProcessSegment and then services the close-wait, keep-alive and
 * retransmission timers, while AcknowledgeUpTo, ProcessEack and DeliverSegment retire sent data
 * and release received data in order. Shared state is guarded by SyncRoot, and the
 * BbrCongestionControl instance decides when more data may be sent.
 */
using System;
using System.Collections;
using System.Diagnostics;
using System.Globalization;
using System.Text;
using System.Threading;
using System.Windows.Forms;

namespace SqlNormalization
{
	/// <summary>
	/// Inherits datagram I/O, timers and polling from StunBaseClient; it passes itself to the
	/// secure layer through SetConnection and SetValidator, so that layer calls back into the
	/// IConnectionHandler and IFileWriter members below.
	/// </summary>
	internal class ReliableConnection : StunBaseClient, IConnectionHandler, IFileWriter
	{
		/// <summary>
		/// Smallest pacing gap that SendSegments will Pause for; SendBuffer also passes it to Pause
		/// while it waits for the connection to become writable again.
		/// </summary>
		public static double MinimumWaitSeconds = 0.001;

		protected internal int StatusCode;

		protected internal string TurnRealm;

		protected internal string TurnNonce;

		protected internal string TurnUserName;

		protected internal string TurnPassword;

		protected internal string TurnServerAddress;

		protected internal bool TurnEnabled;

		/// <summary>
		/// Connection state: 0 idle, 1 after a passive open, 2 after an active open sent its SYN, 3
		/// after a SYN was answered with a SYN plus acknowledgement, 4 open, 5 after a local close
		/// sent its reset; IsConnected also needs SslPhase 3 when SSL is enabled.
		/// </summary>
		private int state = 0;

		/// <summary>
		/// Next outgoing sequence; BuildDataSegment advances it only for segments carrying data and
		/// BuildNulSegment advances it for every NUL, so pure acknowledgements repeat the current
		/// value.
		/// </summary>
		private long sendSequence = 0L;

		/// <summary>
		/// Sequence carried by this side's SYN; the peer's final acknowledgement must echo it,
		/// which states 2 and 3 check before opening.
		/// </summary>
		private long initialSequence = 0L;

		/// <summary>
		/// Advertised to the peer in the SYN; in state 3 it also sizes the acceptance window, which
		/// admits sequences up to twice this value beyond receiveSequence.
		/// </summary>
		private int maxIncomingOutstandingCount = 800;

		private int maxIncomingSegmentSize = 1424;

		/// <summary>
		/// The outgoing limits start at 800 and 1424 and are overwritten with the peer's advertised
		/// values when its SYN arrives.
		/// </summary>
		private int maxOutgoingOutstandingCount = 800;

		private int maxOutgoingSegmentSize = 1424;

		/// <summary>
		/// Bit 0 requests sequenced delivery and travels in the SYN; the peer's copy lands in
		/// peerFlags, and DeliverSegment checks the peer's bit, not this one.
		/// </summary>
		private int localFlags = 1;

		private int peerFlags = 1;

		/// <summary>
		/// Highest sequence received contiguously from the peer; acknowledgements carry it, and
		/// incoming segments at or below it count as duplicates.
		/// </summary>
		private long receiveSequence = 0L;

		private long peerInitialSequence = 0L;

		private int logOptions = 0;

		/// <summary>
		/// Bytes placed into segments during the current SendSegments call; SendBuffer reads it
		/// after a non-blocking partial send to know how far the send got.
		/// </summary>
		private int readOffset = 0;

		private int maxRetransmitCount = 8;

		private int retransmitTimeout = 1000;

		/// <summary>
		/// Earliest sendTime among outstanding segments, or 0 when none; 0 lets
		/// CheckRetransmissions scan on its next run.
		/// </summary>
		private double nextRetransmitTime = 0d;

		private int keepAliveTime = 7200;

		private int keepAliveInterval = 1;

		private int keepAliveRetryCount = 5;

		/// <summary>
		/// Deadline on the NowSeconds clock for the next keep-alive NUL; 0 turns the check off.
		/// </summary>
		private double nextKeepAliveTime = 0d;

		private bool keepAliveEnabled = false;

		/// <summary>
		/// Added unscaled to NowSeconds by StartCloseWaitTimer to form closeWaitDeadline.
		/// </summary>
		private int closeWaitTimeout = 300;

		private double closeWaitDeadline = 0d;

		/// <summary>
		/// Set by the passive-open command; a reset arriving in state 3 then returns to state 1
		/// instead of resetting the connection.
		/// </summary>
		private bool passiveOpen = false;

		private bool allowSend = true;

		private bool acceptData = true;

		/// <summary>
		/// When set, a graceful close waits up to lingerSeconds for outstanding segments to be
		/// acknowledged; when clear, it reports error 1006 if any remain.
		/// </summary>
		private bool trackOutstanding = true;

		private int lingerSeconds = 1;

		private bool useWorkerThread = true;

		/// <summary>
		/// Latched flag: raised when the connection can take more data and OnWritable has fired,
		/// cleared by a would-block, a full window in a non-blocking send, or ResetConnection.
		/// </summary>
		private bool writable = false;

		private bool eackEnabled = true;

		/// <summary>
		/// Re-entrancy guard: a nested FlushSendQueue call returns at once instead of draining the
		/// queue a second time.
		/// </summary>
		private bool flushing = false;

		private bool mtuProbesSent = false;

		/// <summary>
		/// Largest size confirmed by a padded MTU probe reply; it only grows, and each increase is
		/// passed to the congestion control as its maximum packet size.
		/// </summary>
		private int detectedMtu = 0;

		/// <summary>
		/// Received segments waiting for FlushSendQueue, kept in order by InsertOrdered.
		/// </summary>
		private SegmentQueue inputQueue = new SegmentQueue();

		/// <summary>
		/// Tracked segments sent but not yet acknowledged; retransmission, lingering, blocking
		/// sends and the keep-alive wait all depend on its count.
		/// </summary>
		private SegmentQueue outstandingQueue = new SegmentQueue();

		/// <summary>
		/// Segments received ahead of receiveSequence; BuildDataSegment lists them in EACK entries
		/// and DeliverSegment drains them once the gap fills.
		/// </summary>
		private SegmentQueue outOfOrderQueue = new SegmentQueue();

		private EdiStream dataReceiver = null;

		private BbrCongestionControl congestionControl = new BbrCongestionControl();

		private bool printDebugStats = false;

		private bool statsThreadStarted = false;

		protected internal string LogName = "";

		private ISecureLayer secureLayer = null;

		/// <summary>
		/// SSL progress: MarkSslReady sets 3, which IsConnected needs when SSL is enabled; in
		/// negotiation phase 2, ProcessSslStep moves it from 1 to 2 before negotiating.
		/// </summary>
		protected internal int SslPhase = 0;

		internal int PacketSize = 40;

		/// <summary>
		/// SSL mode; the default 3 means SSL is off for IsSslEnabled, and ResolveSslPhase copies it
		/// into SslNegotiationPhase with 0 mapped to 1.
		/// </summary>
		private int sslMode = 3;

		protected internal int SslNegotiationPhase = 3;

		protected internal int PendingSslRole = 1;

		protected internal int ConnectionTimeout = 0;

		private IFileWriter listener = null;

		internal int ValidationFlags = 0;

		internal int CertChainFlags = 0;

		/// <summary>
		/// EmptyPayload and CloseData are distinct zero-length arrays compared by reference:
		/// passing EmptyPayload to RunCommand makes open and close wait for completion, and
		/// CloseData makes close skip lingering.
		/// </summary>
		public static byte[] EmptyPayload = new byte[0];

		/// <summary>
		/// Shutdown passes this exact instance, so a different empty array does not trigger the
		/// immediate close.
		/// </summary>
		public static byte[] CloseData = new byte[0];

		public string CipherSuites = "*";

		public int SendBufferSize = 4032;

		public int ReceiveBufferSize = 2048;

		private Certificate currentCertificate = null;

		private CertificateStore certificateStore = null;

		private object chainValidator = null;

		private string tls12SignatureAlgorithms = "sha512-ecdsa,sha512-rsa,sha512-dsa,sha384-ecdsa,sha384-rsa,sha384-dsa,sha256-ecdsa,sha256-rsa,sha256-dsa,sha224-ecdsa,sha224-rsa,sha224-dsa,sha1-ecdsa,sha1-rsa,sha1-dsa";

		private string tls12SupportedGroups = "ecdhe_secp256r1,ecdhe_secp384r1,ecdhe_secp521r1";

		private string alpnExtension = "";

		private string negotiatedAlpn = "";

		private bool allowWeakDhKeys = false;

		private string tls13SignatureAlgorithms = "rsa_pss_sha256,rsa_pss_sha384,rsa_pss_sha512,rsa_pkcs1_sha256,rsa_pkcs1_sha384,rsa_pkcs1_sha512,ecdsa_secp256r1_sha256,ecdsa_secp384r1_sha384,ecdsa_secp521r1_sha512,ed25519,ed448";

		private string tls13SupportedGroups = "ecdhe_x25519,ecdhe_x448,ecdhe_secp256r1,ecdhe_secp384r1,ecdhe_secp521r1,ffdhe_2048,ffdhe_3072,ffdhe_4096,ffdhe_6144,ffdhe_8192";

		private string tls13KeyShareGroups = "ecdhe_x25519,ecdhe_secp256r1,ecdhe_secp384r1,ffdhe_2048,ffdhe_3072";

		public string ProviderName = "*";

		private Certificate expectedCertificate = null;

		protected internal Certificate RootCertificate = null;

		protected internal Certificate ServerCertificate = null;

		private bool usePlatformTls = true;

		private bool sslOption = false;

		private bool allowRenegotiation = false;

		private bool useSessionTickets = false;

		private bool sessionResumption = false;

		private bool enableHeartbeat = true;

		private bool sessionCacheEnabled = false;

		private bool allowPlatformAes = true;

		private string encryptionAlgorithm = "AES128GCM";

		private string encryptionPassword = "";

		private string encryptionSalt = "examplevendor,rudp encrypt salt, not secret, just a salt";

		/// <summary>
		/// Created lazily on the first encrypt or decrypt from the algorithm, password, salt and
		/// platform-AES settings current at that moment; later changes to those fields do not reach
		/// an existing instance, and ResetSettings does not clear it.
		/// </summary>
		private CipherContext cipher = null;

		protected internal TurnClientAdapter TurnClient = null;

		/// <summary>
		/// Maps a lower-cased "host:port" key to a TURN channel name for LookupChannel;
		/// ResetSettings empties it.
		/// </summary>
		protected internal Hashtable ResolvedAddressCache = new Hashtable();

		/// <summary>
		/// Sets 262144-byte socket buffers and a 65535-byte maximum datagram before ResetSettings.
		/// When the owner implements IFileWriter, it is kept as the listener, which receives
		/// certificate checks and notifications.
		/// </summary>
		public ReliableConnection(object owner, object context) : base(owner, context)
		{
			base.SetSocketSendBufferSize(262144);
			SetSocketReceiveBufferSize(262144);
			base.SetMaxDatagramSize(65535);
			if (owner is IFileWriter)
			{
				listener = (IFileWriter)owner;
			}
			ResetSettings();
		}

		/// <summary>
		/// Restores the TLS, cipher-suite, payload-encryption and TURN settings to their defaults
		/// and empties the channel cache. Sequences, queues and state are left to ResetConnection,
		/// and TurnPassword and TurnServerAddress are not touched.
		/// </summary>
		private void ResetSettings()
		{
			PacketSize = 40;
			ValidationFlags = 0;
			CertChainFlags = 0;
			CipherSuites = "*";
			SendBufferSize = 4032;
			ReceiveBufferSize = 2048;
			currentCertificate = null;
			certificateStore = null;
			chainValidator = null;
			tls12SignatureAlgorithms = "sha512-ecdsa,sha512-rsa,sha512-dsa,sha384-ecdsa,sha384-rsa,sha384-dsa,sha256-ecdsa,sha256-rsa,sha256-dsa,sha224-ecdsa,sha224-rsa,sha224-dsa,sha1-ecdsa,sha1-rsa,sha1-dsa";
			tls12SupportedGroups = "ecdhe_secp256r1,ecdhe_secp384r1,ecdhe_secp521r1";
			alpnExtension = "";
			negotiatedAlpn = "";
			allowWeakDhKeys = false;
			tls13SignatureAlgorithms = "rsa_pss_sha256,rsa_pss_sha384,rsa_pss_sha512,rsa_pkcs1_sha256,rsa_pkcs1_sha384,rsa_pkcs1_sha512,ecdsa_secp256r1_sha256,ecdsa_secp384r1_sha384,ecdsa_secp521r1_sha512,ed25519,ed448";
			tls13SupportedGroups = "ecdhe_x25519,ecdhe_x448,ecdhe_secp256r1,ecdhe_secp384r1,ecdhe_secp521r1,ffdhe_2048,ffdhe_3072,ffdhe_4096,ffdhe_6144,ffdhe_8192";
			tls13KeyShareGroups = "ecdhe_x25519,ecdhe_secp256r1,ecdhe_secp384r1,ffdhe_2048,ffdhe_3072";
			ProviderName = "*";
			expectedCertificate = null;
			RootCertificate = null;
			ServerCertificate = null;
			usePlatformTls = true;
			sslOption = false;
			allowRenegotiation = false;
			useSessionTickets = false;
			sessionResumption = false;
			enableHeartbeat = true;
			sessionCacheEnabled = false;
			allowPlatformAes = true;
			encryptionAlgorithm = "AES128GCM";
			encryptionPassword = "";
			encryptionSalt = "examplevendor,rudp encrypt salt, not secret, just a salt";
			TurnClient = null;
			StatusCode = 0;
			TurnRealm = "";
			TurnNonce = "";
			TurnUserName = "";
			TurnEnabled = false;
			ResolvedAddressCache.Clear();
		}

		/// <summary>
		/// Stats thread body: spins on DoEvents until the connection opens, then once a second
		/// writes the detected MTU, the current payload size and the congestion-control summary to
		/// standard error until the connection drops. Any exception ends the loop silently.
		/// </summary>
		private void PrintStatsLoop()
		{
			while (!IsConnected())
			{
				DoEvents();
			}
			try
			{
				while (IsConnected())
				{
					Thread.Sleep(1000);
					StringBuilder stringBuilder = new StringBuilder("===STATS=====");
					stringBuilder.Append(String.Concat("m_DetectedMTU=", detectedMtu, "\r\n"));
					stringBuilder.Append(String.Concat("GetMaxPayloadSize() = ", this.GetMaxPayloadSize2(), "\r\n"));
					stringBuilder.Append(congestionControl.ToString());
					Console.Error.WriteLine(stringBuilder.ToString());
				}
			}
			catch (Exception)
			{
			}
		}

		/// <summary>
		/// Starts the stats thread at most once per instance; for ServerConnection instances the
		/// flag is still set but no thread starts.
		/// </summary>
		private void StartStatsThread()
		{
			if (!statsThreadStarted)
			{
				statsThreadStarted = true;
				if (!(this is ServerConnection))
				{
					new Thread(PrintStatsLoop).Start();
				}
			}
		}

		/// <summary>
		/// Also toggles debug logging inside the congestion control; the stats thread itself only
		/// starts when a connection opens with this flag set.
		/// </summary>
		public void SetPrintDebugStats(bool enabled)
		{
			printDebugStats = enabled;
			congestionControl.SetDebugLogging(enabled);
		}

		public bool IsPrintDebugStats()
		{
			return printDebugStats;
		}

		public bool IsSequencedDeliveryEnabled()
		{
			return (localFlags & 1) == 1;
		}

		/// <summary>
		/// Only allowed in state 0, since the flag travels in the SYN. ANDing with -2 clears bit 0
		/// and keeps the rest, e.g. 3 becomes 2.
		/// </summary>
		public void SetSequencedDelivery(bool enabled)
		{
			if (state != 0)
			{
				throw new AuthMechanismException(1001, "Cannot change sequenced delivery mode while connected.");
			}
			else
			{
				if (!enabled)
				{
					localFlags &= -2;
				}
				else
				{
					localFlags |= 1;
				}
			}
		}

		/// <summary>
		/// Reads the flags the peer sent in its SYN; DeliverSegment uses this to choose in-order or
		/// immediate delivery of incoming data.
		/// </summary>
		public bool IsPeerSequenced()
		{
			return (peerFlags & 1) == 1;
		}

		public int GetRetransmitTimeout()
		{
			return retransmitTimeout;
		}

		public void SetRetransmitTimeout(int timeout)
		{
			retransmitTimeout = timeout;
		}

		public int GetMaxRetransmitCount()
		{
			return maxRetransmitCount;
		}

		public void SetMaxRetransmitCount(int count)
		{
			maxRetransmitCount = count;
		}

		public int GetMaxIncomingSegmentSize()
		{
			return maxIncomingSegmentSize;
		}

		public void SetMaxIncomingSegmentSize(int size)
		{
			maxIncomingSegmentSize = size;
		}

		public int GetMaxIncomingOutstandingCount()
		{
			return maxIncomingOutstandingCount;
		}

		/// <summary>
		/// Rejected with code 117 outside state 0, because the value has already been advertised in
		/// the SYN and bounds the state-3 window.
		/// </summary>
		public void SetMaxIncomingOutstandingCount(int count)
		{
			if (state != 0)
			{
				throw new AuthMechanismException(117, "Cannot change the property when RUDP is working.");
			}
			else
			{
				maxIncomingOutstandingCount = count;
			}
		}

		/// <summary>
		/// Segment size minus 13 bytes of per-segment overhead. Uses the congestion control's
		/// current packet size once it is positive (OnConnectionComplete sets it), else
		/// maxOutgoingSegmentSize; the default 1424 gives 1411.
		/// </summary>
		public int GetMaxPayloadSize2()
		{
			if (congestionControl.GetCurrentPacketSize() <= 0)
			{
				return GetMaxOutgoingSegmentSize() - 13;
			}
			else
			{
				return congestionControl.GetCurrentPacketSize() - 13;
			}
		}

		public int GetMaxOutgoingSegmentSize()
		{
			return maxOutgoingSegmentSize;
		}

		public int GetLogOptions()
		{
			return logOptions;
		}

		public void SetLogOptions(int options)
		{
			logOptions = options;
		}

		public string GetLogName()
		{
			return LogName;
		}

		public int GetReadOffset()
		{
			return readOffset;
		}

		/// <summary>
		/// Returns the writable latch, not a count of queued sends.
		/// </summary>
		public bool IsWorkerSendPending()
		{
			return writable;
		}

		/// <summary>
		/// State 4 alone is not enough when SSL is enabled; the handshake must also have reached
		/// SslPhase 3.
		/// </summary>
		public bool IsConnected()
		{
			return (state == 4 && (!IsSslEnabled() || SslPhase == 3));
		}

		/// <summary>
		/// False requests a close through RunCommand(3); true reopens toward the remote host and
		/// port already stored.
		/// </summary>
		public void SetConnectionOpen(bool open)
		{
			if (!open)
			{
				this.RequestClose();
			}
			else
			{
				this.OpenConnection(GetRemoteHost(), GetRemotePort());
			}
		}

		/// <summary>
		/// Routes the base class's packet send through the reliable path; SendRaw calls
		/// base.SendPacket for the raw datagram, so it does not come back here.
		/// </summary>
		public override void SendPacket(byte[] data)
		{
			SendDatagram(data);
		}

		public bool IsAllowSend()
		{
			return allowSend;
		}

		public void SetFlowControlled(bool enabled)
		{
			allowSend = enabled;
		}

		public bool IsKeepAliveEnabled()
		{
			return keepAliveEnabled;
		}

		/// <summary>
		/// When connected, rearms the keep-alive deadline keepAliveTime * 1000 ahead on the
		/// NowSeconds clock; with the default 7200 that is 7,200,000 ahead.
		/// </summary>
		public void SetKeepAliveEnabled(bool enabled)
		{
			if (enabled != this.IsKeepAliveEnabled())
			{
				keepAliveEnabled = enabled;
				if (this.IsConnected())
				{
					nextKeepAliveTime = NowSeconds() + keepAliveTime * 1000;
				}
			}
		}

		public bool IsTrackOutstanding()
		{
			return trackOutstanding;
		}

		public void SetTrackOutstanding(bool enabled)
		{
			trackOutstanding = enabled;
		}

		public int GetKeepAliveTime()
		{
			return keepAliveTime;
		}

		/// <summary>
		/// Applies the same rearm rule as SetKeepAliveEnabled when the value changes while
		/// connected.
		/// </summary>
		public void SetKeepAliveTime(int seconds)
		{
			if (seconds != this.GetKeepAliveTime())
			{
				keepAliveTime = seconds;
				if (this.IsConnected())
				{
					nextKeepAliveTime = NowSeconds() + keepAliveTime * 1000;
				}
			}
		}

		public bool IsUseWorkerThread()
		{
			return useWorkerThread;
		}

		/// <summary>
		/// Must change only in state 0: it decides whether an open starts WorkerLoop or whether
		/// Maintain and EnqueueInput flush inline.
		/// </summary>
		public void SetUseWorkerThread(bool enabled)
		{
			if (enabled != this.IsUseWorkerThread())
			{
				if (state != 0)
				{
					throw new AuthMechanismException(1001, "Cannot change UseWorkerThread while connected.");
				}
				else
				{
					useWorkerThread = enabled;
				}
			}
		}

		public bool IsEackEnabled()
		{
			return eackEnabled;
		}

		public void SetEackEnabled(bool enabled)
		{
			eackEnabled = enabled;
		}

		/// <summary>
		/// Pulses SyncRoot under its lock so a waiter, such as WorkerLoop's wait, wakes and sees
		/// the new value.
		/// </summary>
		public override void SetAcceptData(bool accept)
		{
			object obj = this.SyncRoot;
			Monitor.Enter(obj);
			try
			{
				acceptData = accept;
				CollectionHelper.Pulse(this.SyncRoot);
			}
			finally
			{
				Monitor.Exit(obj);
			}
		}

		public override bool IsAcceptData()
		{
			return acceptData;
		}

		/// <summary>
		/// Throws 1001 unless idle; host and port are stored before RunCommand(1) because SYN
		/// building and SendRaw read them back.
		/// </summary>
		public void OpenConnection(string host, int port)
		{
			if (state != 0)
			{
				throw new AuthMechanismException(1001, "Connection is already open.");
			}
			this.SetRemoteHost(host);
			SetRemotePort(port);
			RunCommand(1);
		}

		public override void SendDatagram(byte[] data)
		{
			Send(data);
		}

		/// <summary>
		/// A null array is forwarded as zero length, which SendSegments treats as an immediate
		/// success.
		/// </summary>
		public override void Send(byte[] data)
		{
			if (data == null)
			{
				this.Send(data, 0, 0);
			}
			else
			{
				this.Send(data, 0, data.Length);
			}
		}

		/// <summary>
		/// If not yet connected, opens a connection just for this send and closes it again in
		/// finally, even when the send throws.
		/// </summary>
		public override void Send(byte[] data, int offset, int length)
		{
			bool opened = false;
			if (!this.IsConnected())
			{
				this.SetConnectionOpen(true);
				opened = true;
			}
			try
			{
				this.RunCommand(2, data, offset, length);
			}
			finally
			{
				if (opened)
				{
					this.SetConnectionOpen(false);
				}
			}
		}

		public override void SendText(string text)
		{
			Send(CryptoUtil.GetBytes(text, GetCharset()));
		}

		/// <summary>
		/// Graceful close: without CloseData, an open connection lingers for acknowledgements
		/// before sending its reset.
		/// </summary>
		public void RequestClose()
		{
			RunCommand(3);
		}

		/// <summary>
		/// Runs command 4, the passive-open branch of RunCommand.
		/// </summary>
		public void RequestAbort()
		{
			RunCommand(4);
		}

		/// <summary>
		/// Under SyncRoot, closes with CloseData so no lingering happens, ignores an
		/// AuthMechanismException from the close (such as state 5's 1001), then releases resources.
		/// </summary>
		public override void Shutdown()
		{
			object obj = this.SyncRoot;
			bool flag = false;
			try
			{
				Monitor.Enter(obj, ref flag);
				try
				{
					this.RunCommand(3, CloseData);
				}
				catch (AuthMechanismException)
				{
				}
				ReleaseResources();
			}
			finally
			{
				if (flag)
				{
					Monitor.Exit(obj);
				}
			}
		}

		public override void Tick(int value)
		{
		}

		/// <summary>
		/// Dispatches on the property name: a read returns the value as a string, a write applies
		/// the parsed value and falls through to return "". Read-only names (UDPActive,
		/// MaxOutgoingSegmentSize, MaxOutgoingOutstandingCount, MaxPayloadSize) test IsRead in the
		/// same condition, so a write to them continues down the chain and ends in the base class's
		/// handler.
		/// </summary>
		protected internal override string GetPropertyValue(ParameterReader item)
		{
			if (item.IsProperty("LogOptions"))
			{
				if (item.IsRead())
				{
					return String.Concat(GetLogOptions());
				}
				this.SetLogOptions(item.GetInt());
			}
			else if (item.IsProperty("RetransmitTimeout"))
			{
				if (item.IsRead())
				{
					return String.Concat(GetRetransmitTimeout());
				}
				this.SetRetransmitTimeout(item.GetInt());
			}
			else if (item.IsProperty("MaxRetransmitCount"))
			{
				if (item.IsRead())
				{
					return String.Concat(GetMaxRetransmitCount());
				}
				this.SetMaxRetransmitCount(item.GetInt());
			}
			else if (item.IsProperty("KeepAliveTime"))
			{
				if (item.IsRead())
				{
					return String.Concat(GetKeepAliveTime());
				}
				this.SetKeepAliveTime(item.GetInt());
			}
			else if (item.IsProperty("KeepAliveInterval"))
			{
				if (item.IsRead())
				{
					return String.Concat(keepAliveInterval);
				}
				keepAliveInterval = item.GetInt();
			}
			else if (item.IsProperty("KeepAliveRetryCount"))
			{
				if (item.IsRead())
				{
					return String.Concat(keepAliveRetryCount);
				}
				keepAliveRetryCount = item.GetInt();
			}
			else if (item.IsProperty("CloseWaitTimeout"))
			{
				if (item.IsRead())
				{
					return String.Concat(closeWaitTimeout);
				}
				closeWaitTimeout = item.GetInt();
			}
			else if (item.IsProperty("UDPActive") && item.IsRead())
			{
				return String.Concat(IsActive());
			}
			else if (item.IsProperty("UDPAcceptData"))
			{
				if (item.IsRead())
				{
					// UDPAcceptData uses the base accessors, so this class's SetAcceptData
					// override with its lock and pulse is not involved.
					return String.Concat(base.IsAcceptData());
				}
				base.SetAcceptData(item.GetBool());
			}
			else if (item.IsProperty("SequencedDelivery"))
			{
				if (item.IsRead())
				{
					return String.Concat(IsSequencedDeliveryEnabled());
				}
				this.SetSequencedDelivery(item.GetBool());
			}
			else if (item.IsProperty("MaxIncomingSegmentSize"))
			{
				if (item.IsRead())
				{
					return String.Concat(GetMaxIncomingSegmentSize());
				}
				this.SetMaxIncomingSegmentSize(item.GetInt());
			}
			else if (item.IsProperty("MaxIncomingOutstandingCount"))
			{
				if (item.IsRead())
				{
					return String.Concat(this.GetMaxIncomingOutstandingCount());
				}
				this.SetMaxIncomingOutstandingCount(item.GetInt());
			}
			else if (item.IsProperty("MaxOutgoingSegmentSize") && item.IsRead())
			{
				return String.Concat(maxOutgoingSegmentSize);
			}
			else if (item.IsProperty("MaxOutgoingOutstandingCount") && item.IsRead())
			{
				return String.Concat(maxOutgoingOutstandingCount);
			}
			else if (item.IsProperty("MaxPayloadSize") && item.IsRead())
			{
				return String.Concat(this.GetMaxPayloadSize2());
			}
			else if (item.IsProperty("UseWorkerThread"))
			{
				if (item.IsRead())
				{
					return String.Concat(this.IsUseWorkerThread());
				}
				this.SetUseWorkerThread(item.GetBool());
			}
			else if (item.IsProperty("EACKEnabled"))
			{
				if (item.IsRead())
				{
					return String.Concat(this.IsEackEnabled());
				}
				this.SetEackEnabled(item.GetBool());
			}
			else if (item.IsProperty("PrintDebugStats"))
			{
				if (item.IsRead())
				{
					return String.Concat(this.IsPrintDebugStats());
				}
				this.SetPrintDebugStats(item.GetBool());
			}
			else if (item.IsProperty("ConnectionTimeout"))
			{
				if (item.IsRead())
				{
					return String.Concat(ConnectionTimeout);
				}
				ConnectionTimeout = item.GetInt();
			}
			else if (item.IsProperty("CertChainFlags"))
			{
				if (item.IsRead())
				{
					return String.Concat(CertChainFlags);
				}
				CertChainFlags = item.GetInt();
			}
			else if (item.IsProperty("TLS12SignatureAlgorithms"))
			{
				if (item.IsRead())
				{
					return tls12SignatureAlgorithms;
				}
				// Lists are normalized on write; NormalizeGroups gets true for the TLS 1.3 group
				// lists and false for the TLS 1.2 list.
				tls12SignatureAlgorithms = TlsStream.NormalizeSignatureAlgorithms(item.GetString());
			}
			else if (item.IsProperty("ALPNExtension"))
			{
				if (item.IsRead())
				{
					return alpnExtension;
				}
				alpnExtension = item.GetString();
			}
			else if (item.IsProperty("AllowWeakDHKeys"))
			{
				if (item.IsRead())
				{
					return String.Concat(allowWeakDhKeys);
				}
				allowWeakDhKeys = item.GetBool();
			}
			else if (item.IsProperty("TLS13SignatureAlgorithms"))
			{
				if (item.IsRead())
				{
					return tls13SignatureAlgorithms;
				}
				tls13SignatureAlgorithms = TlsStream.NormalizeTls13SignatureAlgorithms(item.GetString());
			}
			else if (item.IsProperty("TLS13KeyShareGroups"))
			{
				if (item.IsRead())
				{
					return tls13KeyShareGroups;
				}
				tls13KeyShareGroups = TlsStream.NormalizeGroups(item.GetString(), true);
			}
			else if (item.IsProperty("TLS13SupportedGroups"))
			{
				if (item.IsRead())
				{
					return tls13SupportedGroups;
				}
				tls13SupportedGroups = TlsStream.NormalizeGroups(item.GetString(), true);
			}
			else if (item.IsProperty("TLS12SupportedGroups"))
			{
				if (item.IsRead())
				{
					return tls12SupportedGroups;
				}
				tls12SupportedGroups = TlsStream.NormalizeGroups(item.GetString(), false);
			}
			else if (item.IsProperty("SSLEnabledCipherSuites"))
			{
				if (item.IsRead())
				{
					return GetCipherSuites();
				}
				// Cipher suites are stored from the raw string without normalization.
				this.SetCipherSuites(item.GetRawString());
			}
			else if (item.IsProperty("AllowPlatformAES"))
			{
				if (item.IsRead())
				{
					return String.Concat(allowPlatformAes);
				}
				allowPlatformAes = item.GetBool();
			}
			else
			{
				return base.GetPropertyValue(item);
			}
			return "";
		}

		/// <summary>
		/// Runs the base maintenance, then in finally flushes inline when there is no worker thread
		/// and re-evaluates writability, so both still happen if the base call throws.
		/// </summary>
		internal override void Maintain(int timeout)
		{
			try
			{
				base.Maintain(timeout);
			}
			finally
			{
				if (!useWorkerThread)
				{
					this.FlushSendQueue();
				}
				this.UpdateWritableState();
			}
		}

		/// <summary>
		/// Sends one serialized segment through the TURN relay when enabled, otherwise as a plain
		/// datagram via the base. Error 135, the would-block code FailWouldBlock also throws, is
		/// retried after DoEvents for as long as it recurs; any other code is rethrown.
		/// </summary>
		protected internal virtual void SendRaw(byte[] packet)
		{
			while (true)
			{
				try
				{
					if (TurnEnabled)
					{
						SendTurnData(GetRemoteHost(), GetRemotePort(), packet);
					}
					else
					{
						base.SendPacket(packet);
					}
					return;
				}
				catch (AuthMechanismException ex)
				{
					if (ex.GetCode() != 135)
					{
						throw ex;
					}
				}
				DoEvents();
			}
		}

		/// <summary>
		/// Queues a received packet in order under SyncRoot, flushes inline when no worker thread
		/// runs, and pulses so WorkerLoop's wait can end early.
		/// </summary>
		protected internal virtual void EnqueueInput(byte[] packet)
		{
			Segment segment;
			object obj = this.SyncRoot;
			Monitor.Enter(obj);
			try
			{
				segment = new Segment(packet);
				inputQueue.InsertOrdered(segment);
				if (!useWorkerThread)
				{
					this.FlushSendQueue();
				}
				CollectionHelper.Pulse(this.SyncRoot);
			}
			finally
			{
				Monitor.Exit(obj);
			}
		}

		/// <summary>
		/// Clears the writable latch before throwing 135, so UpdateWritableState can fire
		/// OnWritable again once the window opens.
		/// </summary>
		protected internal virtual void FailWouldBlock(string message)
		{
			writable = false;
			throw new AuthMechanismException(135, message);
		}

		/// <summary>
		/// Builds a reply reset for a raw packet: its sequence is the packet's echoed value plus
		/// one, and it acknowledges the packet's own sequence.
		/// </summary>
		protected internal Segment BuildSegment(byte[] packet)
		{
			Segment received = new Segment(packet);
			return this.BuildResetSegment(received.GetTimestampEcho() + 1L, received.GetTimestamp());
		}

		/// <summary>
		/// Drains inputQueue into ProcessSegment under SyncRoot and sends at most one pure
		/// acknowledgement. It then runs the close-wait, keep-alive and retransmission checks
		/// outside the lock, and polls the base only on the event thread.
		/// </summary>
		protected internal void FlushSendQueue()
		{
			if (flushing)
			{
				return;
			}
			try
			{
				flushing = true;
				object obj = this.SyncRoot;
				bool flag = false;
				try
				{
					Monitor.Enter(obj, ref flag);
					bool needsAck = false;
					long previousSequence = receiveSequence;
					while (true)
					{
						Segment segment = inputQueue.Dequeue();
						if (segment == null)
						{
							break;
						}
						// A data segment below receiveSequence was already delivered; it is
						// skipped, but needsAck stays set so the peer gets a fresh acknowledgement
						// for its retransmission.
						if (segment.GetDataLength() > 0)
						{
							needsAck = true;
							if (segment.GetTimestamp() < receiveSequence)
							{
								continue;
							}
						}
						this.ProcessSegment(segment);
					}
					// One acknowledgement covers the whole batch when data arrived or
					// receiveSequence moved; after three in-order data segments only one pure ACK
					// goes out.
					if (needsAck || previousSequence != receiveSequence)
					{
						SendSegment(BuildDataSegment(null), false);
					}
				}
				finally
				{
					if (flag)
					{
						Monitor.Exit(obj);
					}
				}
				this.CheckCloseWaitTimer();
				this.CheckKeepAliveTimer();
				this.CheckRetransmissions();
				// Poll runs only on the base's event thread; other callers leave it to that
				// thread.
				if (CollectionHelper.GetCurrentThread() == base.EventThread)
				{
					base.Poll();
				}
			}
			finally
			{
				flushing = false;
			}
		}

		/// <summary>
		/// Raises the latch only from false, and only when connected and the congestion window has
		/// room, firing OnWritable once per transition; when disconnected the latch stays false.
		/// Returns the latch.
		/// </summary>
		protected internal bool UpdateWritableState()
		{
			if (!writable)
			{
				if (this.IsConnected())
				{
					if (this.CanSend())
					{
						writable = true;
						this.OnWritable();
					}
				}
				else
				{
					writable = false;
				}
			}
			return writable;
		}

		private bool CanSend()
		{
			return congestionControl.CanSendMore();
		}

		/// <summary>
		/// Returns BbrCongestionControl.NowMilliseconds unchanged; retransmit, keep-alive and
		/// pacing values in this class are added to it as milliseconds.
		/// </summary>
		public static double NowSeconds()
		{
			return BbrCongestionControl.NowMilliseconds();
		}

		/// <summary>
		/// Busy-waits, polling the base, for the given milliseconds converted to Stopwatch ticks;
		/// e.g. 0.01 ms at a frequency of 10,000,000 is 100 ticks. It does not sleep, so the thread
		/// stays busy.
		/// </summary>
		private void Pause(double milliseconds)
		{
			double ticks = Math.Round(milliseconds / 1000d * Stopwatch.Frequency);
			Stopwatch stopwatch = Stopwatch.StartNew();
			while (stopwatch.ElapsedTicks < ticks)
			{
				base.Poll();
			}
			stopwatch.Stop();
		}

		private bool SendData(byte[] data, int offset, int length, bool blocking)
		{
			bool result;
			// Tells the congestion control whether this write is large: true when it is at least
			// one outgoing segment, or with SSL at least 16384 bytes. With a secure layer the
			// bytes go through it, and the writable latch is reported as the result.
			this.congestionControl.MarkAppLimited((length >= this.GetMaxOutgoingSegmentSize() ? true : (!this.IsSslEnabled() ? false : length >= 16384)));
			if (this.secureLayer == null)
			{
				result = this.SendSegments(data, offset, length, blocking);
			}
			else
			{
				this.secureLayer.Send(data, offset, length, 0);
				result = this.writable;
			}
			return result;
		}

		private void CreateCipher()
		{
			this.cipher = new CipherContext();
			this.cipher.Configure(encryptionAlgorithm, encryptionPassword, encryptionSalt, allowPlatformAes);
		}

		/// <summary>
		/// Each chunk is encrypted on its own, so one segment carries one ciphertext that
		/// DecryptPayload reverses in DeliverToApplication.
		/// </summary>
		private byte[] EncryptPayload(byte[] data, int offset, int length)
		{
			if (this.cipher == null)
			{
				this.CreateCipher();
			}
			this.cipher.SetAuthentication(true, data, offset, length);
			return this.cipher.Encrypt(data, offset, length);
		}

		private byte[] DecryptPayload(byte[] data)
		{
			if (this.cipher == null)
			{
				this.CreateCipher();
			}
			this.cipher.SetAuthentication(false, data, 0, data.Length);
			return this.cipher.Decrypt(data, 0, data.Length);
		}

		/// <summary>
		/// Splits the range into segments of at most GetMaxPayloadSize2 bytes; 3000 bytes at 1411
		/// go out as 1411, 1411 and 178. After each one it polls, paces by the congestion control's
		/// interval minus the time since that segment was sent, and checks the window.
		/// </summary>
		private bool SendSegments(byte[] data, int offset, int length, bool blocking)
		{
			if (data == null || data.Length == 0)
			{
				return true;
			}
			// readOffset restarts at 0 and counts only this call's bytes; a non-blocking return of
			// false leaves it at the amount already sent.
			this.readOffset = 0;
			int maxPayload = this.GetMaxPayloadSize2();
			int chunk = (maxPayload > length ? length : maxPayload);
			while (chunk > 0)
			{
				Segment segment = null;
				if (!this.HasEncryptionPassword())
				{
					segment = this.BuildDataSegment(data, this.readOffset + offset, chunk);
				}
				else
				{
					// With a payload password each chunk is encrypted before framing, so the
					// segment carries the ciphertext rather than the chunk.
					segment = this.BuildDataSegment(this.EncryptPayload(data, this.readOffset + offset, chunk));
				}
				this.SendSegment(segment, true);
				this.readOffset = this.readOffset + chunk;
				length = length - chunk;
				chunk = (maxPayload > length ? length : maxPayload);
				base.Poll();
				double delay = this.congestionControl.GetPacingInterval() - (NowSeconds() - segment.sentTime);
				if (delay > MinimumWaitSeconds)
				{
					this.Pause(delay);
				}
				// With a full window, a non-blocking call clears writable and returns false; a
				// blocking call spins in 0.01 ms pauses until there is room.
				if (!this.CanSend())
				{
					this.congestionControl.LogDebug("no window");
					if (!blocking)
					{
						this.writable = false;
						return false;
					}
					while (!this.CanSend())
					{
						this.Pause(0.01);
					}
				}
			}
			// A blocking send returns only once the outstanding queue is empty, that is, after
			// every tracked segment has been acknowledged or cleared.
			if (blocking)
			{
				while (this.outstandingQueue.GetCount() > 0)
				{
					this.DoEvents();
				}
			}
			return true;
		}

		/// <summary>
		/// Returns to state 0: empties all three queues, zeroes the send sequences and timers,
		/// clears writable and marks the base inactive. receiveSequence, peerInitialSequence and
		/// the peer's limits stay as they are until the next SYN overwrites them.
		/// </summary>
		protected internal void ResetConnection()
		{
			this.passiveOpen = false;
			this.sendSequence = 0L;
			this.initialSequence = 0L;
			this.outOfOrderQueue.Clear();
			this.outstandingQueue.Clear();
			this.inputQueue.Clear();
			this.closeWaitDeadline = 0d;
			this.state = 0;
			this.nextKeepAliveTime = 0d;
			this.writable = false;
			this.SetActive(false);
		}

		/// <summary>
		/// Sends an untracked segment with the NUL flag value that does not advance sendSequence.
		/// Unpadded, it carries the probed size as two big-endian bytes (2848 becomes 11 and 32);
		/// padded, it carries size - 13 zero bytes so the whole segment is size bytes long.
		/// </summary>
		private void SendMtuProbe(int size, bool padded)
		{
			Segment segment = new Segment(18, this.GetSourcePort(), this.GetRemotePort(), this.sendSequence, this.receiveSequence);
			segment.SetHeaderLength();
			byte[] payload = null;
			if (padded)
			{
				payload = new byte[size - 13];
				segment.WriteBytes(payload);
			}
			else
			{
				payload = new byte[2];
				payload[1] = (byte)(size & 255);
				payload[0] = (byte)(size >> 8 & 255);
				segment.WriteBytes(payload);
			}
			this.SendSegment(segment, false);
		}

		private void UpdateDetectedMtu(int size)
		{
			if (size > this.detectedMtu)
			{
				this.detectedMtu = size;
				this.congestionControl.SetMaxPacketSize(this.detectedMtu);
			}
		}

		private void RunCommand(int command)
		{
			this.RunCommand(command, null, 0, 0);
		}

		private void RunCommand(int command, byte[] data)
		{
			if (data != null)
			{
				this.RunCommand(command, data, 0, data.Length);
			}
			else
			{
				this.RunCommand(command, null, 0, 0);
			}
		}

		/// <summary>
		/// Runs one command under an optional overall timer: it starts only if TimeoutSeconds is
		/// positive and none is running, so nested commands share the outer deadline, and the
		/// finally clears it and raises the timeout if it expired. Commands are 1 active open, 2
		/// send, 3 close, 4 passive open and 5 keep-alive.
		/// </summary>
		private void RunCommand(int command, byte[] data, int offset, int length)
		{
			bool timerStarted = base.TimeoutSeconds > 0 && this.TimerDeadline == 0L;
			if (timerStarted)
			{
				this.StartTimer();
			}
			try
			{
				switch (command)
				{
					case 1:
					{
						// Active open: under the lock, picks a new initial sequence, sets
						// sendSequence one above it, sends the tracked SYN, enters state 2 and
						// starts the worker.
						this.SetActive(true);
						object obj = this.SyncRoot;
						bool flag = false;
						try
						{
							Monitor.Enter(obj, ref flag);
							this.initialSequence = this.NewInitialSequence();
							this.sendSequence = this.initialSequence + 1L;
							this.SendSegment(this.BuildSynSegment(false), true);
							this.state = 2;
							this.StartWorkerThread();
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
							// Waits for the handshake, SSL included, only when a timeout is set or
							// EmptyPayload was passed; otherwise open returns at once and
							// completion arrives through OnConnectionComplete.
							if (this.GetTimeout() > 0 || data == EmptyPayload)
							{
								while (this.state != 4 || (this.IsSslEnabled() && this.SslPhase != 3))
								{
									this.DoEvents();
								}
							}
						}
						catch (AuthMechanismException ex)
						{
							// Codes 201, 1006 and 1009 reset the connection before rethrowing;
							// other codes propagate without a reset.
							if (ex.GetCode() == 201 || ex.GetCode() == 1006 || ex.GetCode() == 1009)
							{
								this.ResetConnection();
							}
							throw;
						}
						break;
					}
					case 2:
					{
						// Fails with would-block only when SendData returned false and the timeout
						// is 0; with a positive timeout SendData runs blocking and a false result
						// is not treated as an error.
						if (!(this.SendData(data, offset, length, this.GetTimeout() > 0) || this.GetTimeout() != 0))
						{
							this.FailWouldBlock("Error: WOULDBLOCK, Please send data later.");
						}
						break;
					}
					case 3:
					{
						object obj1 = this.SyncRoot;
						bool flag1 = false;
						try
						{
							Monitor.Enter(obj1, ref flag1);
							// Close depends on state: idle does nothing, listening just resets, a
							// half-open handshake sends a reset and reports code 1 before
							// resetting, open closes as below, and a close already under way
							// throws 1001.
							switch (this.state)
							{
								case 0:
								{
									return;
								}
								case 1:
								{
									this.ResetConnection();
									return;
								}
								case 2:
								case 3:
								{
									this.SendSegment(this.BuildResetSegment(this.sendSequence, -1L), false);
									this.OnConnectionComplete(1, "Error - Disconnect is invoked.");
									this.ResetConnection();
									return;
								}
								case 4:
								{
									// CloseData means an immediate close: unacknowledged segments
									// are discarded instead of waited for.
									if (data == CloseData)
									{
										this.outstandingQueue.Clear();
										this.SendSegment(this.BuildResetSegment(this.sendSequence, -1L), false);
										this.LogEvent("Close the connection immediately.", 0, "OK");
										this.OnDisconnected(0, "OK");
										this.ResetConnection();
									}
									else
									{
										if (this.IsTrackOutstanding())
										{
											try
											{
												// Lingers up to lingerSeconds (1 by default) for the
												// outstanding queue to empty; on expiry the 201 is
												// logged, Interrupt is called and the close goes on.
												long deadline = ArrayUtil.GetTickCount() + this.lingerSeconds * 1000;
												while (this.outstandingQueue.GetCount() > 0)
												{
													this.DoEvents();
													if (ArrayUtil.GetTickCount() >= deadline)
													{
														throw new AuthMechanismException(201, "Linger timeout.");
													}
												}
											}
											catch (AuthMechanismException ex1)
											{
												this.LogDebug(String.Concat("Failed to send buffered data: ", AuthMechanismException.GetMessage(ex1)));
												if (ex1.GetCode() == 201)
												{
													this.Interrupt();
												}
											}
										}
										else if (this.outstandingQueue.GetCount() > 0)
										{
											this.OnError(1006, "There are unacknowledged packets.");
										}
										// After the reset the state is 5, and the close-wait timer
										// runs until the peer's reset arrives or
										// CheckCloseWaitTimer expires it.
										this.SendSegment(this.BuildResetSegment(this.sendSequence, -1L), false);
										this.state = 5;
										this.StartCloseWaitTimer();
									}
									break;
								}
								case 5:
								{
									throw new AuthMechanismException(1001, "Connection closing.");
								}
							}
						}
						finally
						{
							if (flag1)
							{
								Monitor.Exit(obj1);
							}
						}
						// Same wait rule as open: only with a timeout or EmptyPayload does the
						// caller block until state 0.
						if (this.GetTimeout() > 0 || data == EmptyPayload)
						{
							while (this.state != 0)
							{
								this.DoEvents();
							}
						}
						break;
					}
					case 4:
					{
						// Passive open sends nothing; the worker waits in state 1 for the peer's
						// SYN.
						this.passiveOpen = true;
						this.initialSequence = this.NewInitialSequence();
						this.sendSequence = this.initialSequence + 1L;
						this.state = 1;
						this.StartWorkerThread();
						break;
					}
					case 5:
					{
						// Keep-alive: refuses with would-block when the window is full, otherwise
						// sends a tracked NUL with a keepAliveInterval * 1000 retransmit deadline
						// and, with a timeout, waits for it to be acknowledged.
						if (!this.CanSend())
						{
							this.FailWouldBlock("Error: WOULDBLOCK, Please send keep alive later.");
						}
						object obj2 = this.SyncRoot;
						bool flag2 = false;
						try
						{
							Monitor.Enter(obj2, ref flag2);
							this.SendSegment(this.BuildNulSegment(), true, this.keepAliveInterval * 1000);
							this.ResetKeepAliveTimer();
							if (this.HasLogOption(2))
							{
								this.LogDebug("SendKeepAlive invoked, sent NUL to remote host.");
							}
							if (this.GetTimeout() > 0)
							{
								while (this.outstandingQueue.GetCount() > 0)
								{
									this.DoEvents();
								}
							}
						}
						finally
						{
							if (flag2)
							{
								Monitor.Exit(obj2);
							}
						}
						break;
					}
				}
			}
			finally
			{
				if (timerStarted)
				{
					this.TimerDeadline = 0L;
					if (base.TimedOut)
					{
						this.RaiseTimeout();
					}
				}
			}
		}

		/// <summary>
		/// True only when every bit of option is set; the code uses 1 for segment dumps and 2 for
		/// timer and lifecycle messages.
		/// </summary>
		private bool HasLogOption(int option)
		{
			return (this.logOptions & option) == option;
		}

		private void SendSegment(Segment segment, bool track)
		{
			this.SendSegment(segment, track, 0);
		}

		/// <summary>
		/// Serializes first, then if tracked inserts the segment into outstandingQueue with a
		/// deadline of now plus timeout, or plus retransmitTimeout when timeout is 0, stamps
		/// sentTime for pacing and reports it to congestion control. Untracked sends (pure ACKs,
		/// resets, probes, retransmissions) add nothing to the queue.
		/// </summary>
		private void SendSegment(Segment segment, bool track, int timeout)
		{
			byte[] packet = segment.ToBytes();
			if (this.HasLogOption(1))
			{
				this.LogDebug(segment.Describe(true));
			}
			if (track)
			{
				this.outstandingQueue.InsertOrdered(segment);
				double now = NowSeconds();
				segment.sendTime = (timeout > 0 ? now + timeout : now + this.GetRetransmitTimeout());
				segment.sentTime = now;
				this.congestionControl.OnPacketSent(segment);
			}
			this.SendRaw(packet);
		}

		/// <summary>
		/// Applies one received segment to the state machine. It first records activity, which may
		/// interrupt a waiting call and rearms keep-alive; while acceptData is off, segments
		/// carrying data are dropped unless they are SYN, RST or NUL.
		/// </summary>
		private void ProcessSegment(Segment segment)
		{
			this.OnSegmentArrived();
			if (!this.acceptData && !(segment.IsSyn() || segment.IsRst() || segment.IsNul() || segment.GetDataLength() <= 0))
			{
				return;
			}
			if (this.HasLogOption(1))
			{
				this.LogDebug(segment.Describe(false));
			}
			switch (this.state)
			{
				// Idle: anything but a reset is answered with a reset; an ACK or NUL gets one with
				// the peer's echo plus one as sequence, anything else gets one acknowledging
				// receiveSequence.
				case 0:
				{
					if (segment.IsRst())
					{
						break;
					}
					if (segment.IsAck() || segment.IsNul())
					{
						this.SendSegment(this.BuildResetSegment(segment.GetTimestampEcho() + 1L, -1L), false);
					}
					else
					{
						this.SendSegment(this.BuildResetSegment(0L, this.receiveSequence), false);
					}
					break;
				}
				// Listening: a SYN records the peer's initial sequence and its three advertised
				// values, then a tracked SYN with acknowledgement goes back and the state becomes
				// 3.
				case 1:
				{
					if (segment.IsRst())
					{
						break;
					}
					if (segment.IsAck() || segment.IsNul())
					{
						this.SendSegment(this.BuildResetSegment(segment.GetTimestampEcho() + 1L, -1L), false);
					}
					else if (segment.IsSyn())
					{
						this.receiveSequence = segment.GetTimestamp();
						this.peerInitialSequence = segment.GetTimestamp();
						// Offsets 13, 15 and 17 read back the three values BuildSynSegment writes
						// with SetFlags, in the same order.
						this.maxOutgoingOutstandingCount = segment.ReadField(13);
						this.maxOutgoingSegmentSize = segment.ReadField(15);
						this.peerFlags = segment.ReadField(17);
						this.LogDebug(String.Concat(new object[] { "SYN received. (MaxOutstandingCount=", this.maxOutgoingOutstandingCount, ",MaxSegmentSize=", this.maxOutgoingSegmentSize, ",SequencedDelivery=", this.IsPeerSequenced(), ")" }));
						this.SendSegment(this.BuildSynSegment(true), true);
						this.state = 3;
					}
					break;
				}
				case 2:
				{
					// Active open waiting for a reply: an acknowledgement that does not echo
					// initialSequence gets a reset, and a reset carrying an acknowledgement is a
					// refusal that raises 1009.
					if (segment.IsAck() && !(segment.IsRst() || segment.GetTimestampEcho() == this.initialSequence))
					{
						this.SendSegment(this.BuildResetSegment(segment.GetTimestampEcho() + 1L, -1L), false);
						break;
					}
					if (segment.IsRst())
					{
						if (segment.IsAck())
						{
							this.LogEvent("SSYN_RRST", 0, "connection refused");
							this.ResetConnection();
							this.ReportError(new AuthMechanismException(1009, "Remote host refused the connecting request."));
						}
					}
					else if (segment.IsSyn())
					{
						this.receiveSequence = segment.GetTimestamp();
						this.peerInitialSequence = segment.GetTimestamp();
						this.maxOutgoingOutstandingCount = segment.ReadField(13);
						this.maxOutgoingSegmentSize = segment.ReadField(15);
						this.peerFlags = segment.ReadField(17);
						this.LogDebug(String.Concat(new object[] { "SYN received. (MaxOutstandingCount=", this.maxOutgoingOutstandingCount, ",MaxSegmentSize=", this.maxOutgoingSegmentSize, ",SequencedDelivery=", this.IsPeerSequenced(), ")" }));
						// A SYN with acknowledgement completes the active open: state 4, a pure
						// ACK back, and the SSL step plus OnConnectionComplete run on a
						// thread-pool thread rather than inside this call.
						if (segment.IsAck())
						{
							this.AcknowledgeUpTo(segment.GetTimestampEcho());
							this.state = 4;
							this.SendSegment(this.BuildDataSegment(null), false);
							this.ResetKeepAliveTimer();
							if (this.printDebugStats)
							{
								this.StartStatsThread();
							}
							ThreadPool.QueueUserWorkItem(new WaitCallback(this.CompleteSslHandshake));
						}
						else
						{
							// A SYN without acknowledgement means both sides opened at once: the
							// pending SYN is dropped from outstanding and answered with a SYN plus
							// acknowledgement from state 3.
							this.state = 3;
							this.outstandingQueue.Clear();
							this.SendSegment(this.BuildSynSegment(true), true);
						}
					}
					break;
				}
				case 3:
				{
					// Window check: only sequences above receiveSequence and at most 2 *
					// maxIncomingOutstandingCount beyond it pass; receiveSequence 100 with the
					// default 800 admits 101 to 1700. Anything else gets a pure ACK and is
					// dropped.
					if (segment.GetTimestamp() <= this.receiveSequence || segment.GetTimestamp() > this.receiveSequence + this.maxIncomingOutstandingCount * 2)
					{
						this.SendSegment(this.BuildDataSegment(null), false);
						break;
					}
					if (segment.IsRst())
					{
						if (this.passiveOpen)
						{
							this.state = 1;
						}
						else
						{
							this.LogEvent("RSYN_SACK_RRST", 0, "Connection Refused");
							this.ResetConnection();
						}
					}
					else if (segment.IsSyn())
					{
						if (segment.GetTimestamp() == this.peerInitialSequence)
						{
							break;
						}
						this.SendSegment(this.BuildResetSegment(segment.GetTimestampEcho() + 1L, -1L), false);
						this.LogEvent("RSYN_SACK_RSYN", 0, "Connection Refused");
						this.ResetConnection();
					}
					else if (segment.IsEack())
					{
						this.SendSegment(this.BuildResetSegment(segment.GetTimestampEcho() + 1L, -1L), false);
					}
					else if (segment.IsAck())
					{
						// The final acknowledgement must echo initialSequence; then the connection
						// opens, the SSL phase is resolved, OnConnectionComplete fires, six MTU
						// probes go out, and data carried with the ACK is delivered and
						// acknowledged.
						if (segment.GetTimestampEcho() != this.initialSequence)
						{
							this.SendSegment(this.BuildResetSegment(segment.GetTimestampEcho() + 1L, -1L), false);
							break;
						}
						this.AcknowledgeUpTo(segment.GetTimestampEcho());
						this.state = 4;
						this.ResolveSslPhase();
						this.OnConnectionComplete(0, "OK");
						this.ResetKeepAliveTimer();
						// Probe sizes are 1424 * 2 * probe: 2848, 5696, 8544, 11392, 14240 and
						// 17088 bytes.
						for (int probe = 1; probe <= 6; probe++)
						{
							this.SendMtuProbe(1424 * probe * 2, false);
						}
						this.mtuProbesSent = true;
						if (this.printDebugStats)
						{
							this.StartStatsThread();
						}
						if (segment.GetDataLength() > 0 || segment.IsNul())
						{
							this.DeliverSegment(segment);
							this.SendSegment(this.BuildDataSegment(null), false);
						}
					}
					break;
				}
				case 4:
				{
					// A NUL with data is an MTU probe; a non-zero size field asks for a padded
					// reply of that size.
					if (segment.IsNul() && segment.GetDataLength() > 0)
					{
						int totalLength = segment.GetTotalLength();
						int probedSize = segment.ReadField(totalLength);
						if (probedSize > 0)
						{
							this.SendMtuProbe(probedSize, true);
						}
						else
						{
							// A zero size field means a padded reply arrived; its total length
							// (payload plus 13 header bytes) equals the received data length plus 13.
							this.UpdateDetectedMtu(segment.GetDataLength() + 13);
						}
						// A side that has not probed yet starts its own six probes when it first
						// sees one.
						if (!this.mtuProbesSent)
						{
							this.mtuProbesSent = true;
							for (int probe = 1; probe <= 6; probe++)
							{
								this.SendMtuProbe(1424 * probe * 2, false);
							}
						}
						break;
					}
					// Anything else at or below receiveSequence is a duplicate and is ignored
					// here; FlushSendQueue still acknowledges duplicates that carry data.
					if (segment.GetTimestamp() <= this.receiveSequence)
					{
						break;
					}
					if (segment.IsRst())
					{
						this.LogEvent("Remote host disconnected.", 0, "OK");
						this.OnDisconnected(0, "OK");
						this.ResetConnection();
					}
					else if (segment.IsNul())
					{
						// A bare NUL uses up a sequence number, so it goes through DeliverSegment
						// to advance receiveSequence even though it has no payload.
						this.DeliverSegment(segment);
					}
					else if (segment.IsSyn())
					{
						// A repeat of the peer's initial SYN is acknowledged again; any other SYN
						// sends a reset and disconnects.
						if (segment.GetTimestamp() == this.peerInitialSequence)
						{
							this.SendSegment(this.BuildDataSegment(null), false);
						}
						else
						{
							this.SendSegment(this.BuildResetSegment(segment.GetTimestampEcho() + 1L, -1L), false);
							this.LogEvent("Remote host disconnected.", 0, "OK");
							this.OnDisconnected(0, "OK");
							this.ResetConnection();
						}
					}
					else
					{
						// Plain segments: cumulative acknowledgement first, then EACK entries,
						// then data delivery.
						if (segment.IsAck())
						{
							this.AcknowledgeUpTo(segment.GetTimestampEcho());
						}
						if (segment.IsEack())
						{
							this.ProcessEack(segment.GetTimestampEcho(), segment.GetEackSequences());
						}
						if (segment.GetDataLength() > 0 && segment.GetTimestamp() > this.receiveSequence)
						{
							this.DeliverSegment(segment);
						}
					}
					break;
				}
				case 5:
				{
					// Closing: only the peer's reset is acted on; it stops the close-wait timer
					// and completes the disconnect.
					if (segment.IsRst())
					{
						this.StopCloseWaitTimer();
						this.LogEvent("Remote host disconnected.", 0, "OK");
						this.OnDisconnected(0, "OK");
						this.ResetConnection();
					}
					break;
				}
			}
		}

		/// <summary>
		/// Thread-pool callback queued when an active open completes: resolves the SSL phase, runs
		/// the SSL step (which may block in NegotiateSsl) and then reports completion.
		/// </summary>
		private void CompleteSslHandshake(object stateInfo)
		{
			this.ResolveSslPhase();
			this.ProcessSslStep();
			this.OnConnectionComplete(0, "OK");
		}

		private void StartCloseWaitTimer()
		{
			if (this.HasLogOption(2))
			{
				this.LogDebug("Starting CLOSE-WAIT timer.");
			}
			this.closeWaitDeadline = NowSeconds() + this.closeWaitTimeout;
		}

		private void StopCloseWaitTimer()
		{
			this.closeWaitDeadline = 0d;
		}

		/// <summary>
		/// Interrupts a pending call only when the base is non-blocking and a command timer is
		/// running, then rearms keep-alive because any incoming segment counts as activity.
		/// </summary>
		private void OnSegmentArrived()
		{
			if (!(this.Blocking || this.TimerDeadline == 0L))
			{
				this.Interrupt();
			}
			this.ResetKeepAliveTimer();
		}

		/// <summary>
		/// Sets the deadline keepAliveTime * 1000 ahead only when connected with keep-alive
		/// enabled; otherwise 0, which CheckKeepAliveTimer treats as off.
		/// </summary>
		private void ResetKeepAliveTimer()
		{
			if (this.IsConnected())
			{
				if (!this.keepAliveEnabled)
				{
					this.nextKeepAliveTime = 0d;
				}
				else
				{
					this.nextKeepAliveTime = NowSeconds() + this.keepAliveTime * 1000;
				}
			}
			else
			{
				this.nextKeepAliveTime = 0d;
			}
		}

		/// <summary>
		/// Scans the whole queue for the smallest sendTime, since retransmissions reschedule
		/// segments one by one and the earliest deadline need not belong to the first segment.
		/// </summary>
		private void UpdateRetransmitTimer()
		{
			if (this.outstandingQueue.GetCount() != 0)
			{
				Segment segment = this.outstandingQueue.PeekFirst();
				this.nextRetransmitTime = segment.sendTime;
				while (segment != null)
				{
					if (segment.sendTime < this.nextRetransmitTime)
					{
						this.nextRetransmitTime = segment.sendTime;
					}
					segment = segment.next;
				}
			}
			else
			{
				this.nextRetransmitTime = 0d;
			}
		}

		/// <summary>
		/// Clock reading modulo 65535, so the result lies in 0 to 65534; a reading of 200000 gives
		/// 3395.
		/// </summary>
		private int NewInitialSequence()
		{
			return (int)(NowSeconds() % 65535d);
		}

		/// <summary>
		/// Flag value 3 with acknowledgement and 1 without; only the former carries receiveSequence
		/// as acknowledgement. The three SetFlags calls write the incoming outstanding count,
		/// incoming segment size and local flags, in the order the peer reads them back.
		/// </summary>
		private Segment BuildSynSegment(bool acknowledge)
		{
			Segment segment = new Segment((acknowledge ? 3 : 1), this.GetSourcePort(), this.GetRemotePort(), this.initialSequence, (acknowledge ? this.receiveSequence : 0L));
			segment.SetFlags(this.maxIncomingOutstandingCount);
			segment.SetFlags(this.maxIncomingSegmentSize);
			segment.SetFlags(this.localFlags);
			segment.SetHeaderLength();
			return segment;
		}

		/// <summary>
		/// An acknowledgement of -1 means none: the field is written as 0 and only flag value 8 is
		/// used; any other value adds bit 2 and is written as given.
		/// </summary>
		private Segment BuildResetSegment(long sequence, long acknowledgement)
		{
			int flags = 8;
			if (acknowledgement != -1L)
			{
				flags = flags | 2;
			}
			else
			{
				acknowledgement = 0L;
			}
			Segment segment = new Segment(flags, this.GetSourcePort(), this.GetRemotePort(), sequence, acknowledgement);
			segment.SetHeaderLength();
			return segment;
		}

		/// <summary>
		/// Uses the current sendSequence and then advances it, so each keep-alive NUL takes a
		/// sequence number the peer must acknowledge.
		/// </summary>
		private Segment BuildNulSegment()
		{
			Segment segment = new Segment(18, this.GetSourcePort(), this.GetRemotePort(), this.sendSequence, this.receiveSequence);
			segment.SetHeaderLength();
			this.sendSequence = this.NextSequence(this.sendSequence);
			return segment;
		}

		private Segment BuildDataSegment(byte[] data)
		{
			return this.BuildDataSegment(data, 0, (data == null ? 0 : data.Length));
		}

		/// <summary>
		/// Builds an acknowledging segment, optionally with data. With EACK on and out-of-order
		/// segments held, it adds bit 4 and lists their sequences, 4 bytes each, in the room left
		/// after the data; 1411 minus 1400 bytes of data leaves 11, enough for two entries.
		/// </summary>
		private Segment BuildDataSegment(byte[] data, int offset, int length)
		{
			int flags = 2;
			int room = this.GetMaxPayloadSize2() - length;
			if (room >= 4 && this.eackEnabled && this.outOfOrderQueue.GetCount() > 0)
			{
				flags = flags | 6;
			}
			Segment segment = new Segment(flags, this.GetSourcePort(), this.GetRemotePort(), this.sendSequence, this.receiveSequence);
			for (Segment queued = this.outOfOrderQueue.PeekFirst(); room >= 4 && queued != null; queued = queued.next)
			{
				segment.SetTimestamp(queued.GetTimestamp());
				room = room - 4;
			}
			segment.SetHeaderLength();
			// Only segments with data advance sendSequence; callers send pure ACKs untracked.
			if (data != null && length > 0)
			{
				segment.WriteRange(data, offset, length);
				this.sendSequence = this.NextSequence(this.sendSequence);
			}
			return segment;
		}

		private long NextSequence(long sequence)
		{
			return sequence + 1L;
		}

		/// <summary>
		/// Advances receiveSequence and passes payloads on. In sequenced mode the expected segment
		/// is delivered, then queued successors while they continue the run: with receiveSequence
		/// 10 and 12 and 14 queued, an arriving 11 delivers 11 and 12 and stops at 14 with
		/// receiveSequence 12. Later segments wait in outOfOrderQueue.
		/// </summary>
		private void DeliverSegment(Segment segment)
		{
			long expected = this.NextSequence(this.receiveSequence);
			if (this.IsPeerSequenced())
			{
				if (segment.GetTimestamp() == expected)
				{
					this.receiveSequence = expected;
					if (segment.GetDataLength() > 0)
					{
						this.DeliverPayload(segment.GetPayload());
					}
					for (Segment queued = this.outOfOrderQueue.PeekFirst(); queued != null; queued = queued.next)
					{
						expected = this.NextSequence(this.receiveSequence);
						if (queued.GetTimestamp() == expected)
						{
							this.receiveSequence = expected;
							if (queued.GetDataLength() > 0)
							{
								this.DeliverPayload(queued.GetPayload());
							}
							this.outOfOrderQueue.RemoveSegment(queued);
						}
						else if (queued.GetTimestamp() <= this.receiveSequence)
						{
							this.outOfOrderQueue.RemoveSegment(queued);
						}
						else
						{
							break;
						}
					}
				}
				else if (segment.GetTimestamp() <= this.receiveSequence)
				{
					return;
				}
				else
				{
					this.outOfOrderQueue.InsertOrdered(segment);
				}
			}
			else
			{
				// Unsequenced mode: the payload of any new segment is delivered at once;
				// outOfOrderQueue only records early sequences, so receiveSequence can jump past
				// them once the gap fills and duplicates are not delivered twice.
				if (segment.GetTimestamp() == expected)
				{
					this.receiveSequence = expected;
					for (Segment queued = this.outOfOrderQueue.PeekFirst(); queued != null; queued = queued.next)
					{
						expected = this.NextSequence(this.receiveSequence);
						if (queued.GetTimestamp() == expected)
						{
							this.receiveSequence = expected;
							this.outOfOrderQueue.RemoveSegment(queued);
						}
						else if (queued.GetTimestamp() <= this.receiveSequence)
						{
							this.outOfOrderQueue.RemoveSegment(queued);
						}
						else
						{
							break;
						}
					}
				}
				else if (segment.GetTimestamp() <= this.receiveSequence)
				{
					return;
				}
				else
				{
					for (Segment queued = this.outOfOrderQueue.PeekFirst(); queued != null; queued = queued.next)
					{
						if (queued.GetTimestamp() == segment.GetTimestamp())
						{
							return;
						}
					}
					this.outOfOrderQueue.InsertOrdered(segment);
				}
				if (segment.GetDataLength() > 0)
				{
					this.DeliverPayload(segment.GetPayload());
				}
			}
		}

		/// <summary>
		/// With a secure layer present the bytes go to it; otherwise straight to
		/// DeliverToApplication.
		/// </summary>
		private void DeliverPayload(byte[] payload)
		{
			if (this.secureLayer == null)
			{
				this.DeliverToApplication(payload);
			}
			else
			{
				this.secureLayer.Receive(payload, 0, payload.Length);
			}
		}

		/// <summary>
		/// Decrypts when a payload password is set, writes to dataReceiver with any exception
		/// routed to ReportError instead of propagating, then raises OnDataReceived.
		/// </summary>
		private void DeliverToApplication(byte[] payload)
		{
			if (this.HasEncryptionPassword())
			{
				payload = this.DecryptPayload(payload);
			}
			if (this.dataReceiver != null)
			{
				try
				{
					if (this.dataReceiver != null)
					{
						this.dataReceiver.Write(payload);
					}
				}
				catch (Exception exception)
				{
					this.ReportError(exception);
				}
			}
			this.OnDataReceived(payload);
		}

		/// <summary>
		/// A deadline of 0 means no timer; once it has passed, the connection is reported as
		/// disconnected and reset.
		/// </summary>
		private void CheckCloseWaitTimer()
		{
			if (this.closeWaitDeadline > 0d && NowSeconds() > this.closeWaitDeadline)
			{
				this.LogEvent("CLOSE-WAIT timer expired, closing the connection.", 0, "OK");
				this.OnDisconnected(0, "OK");
				this.ResetConnection();
				if (this.HasLogOption(2))
				{
					this.LogDebug("CLOSE-WAIT timer expired, connection closed.");
				}
			}
		}

		/// <summary>
		/// On expiry sends a tracked NUL with a keepAliveInterval * 1000 retransmit deadline;
		/// unanswered NULs count against keepAliveRetryCount in CheckRetransmissions.
		/// </summary>
		private void CheckKeepAliveTimer()
		{
			if (this.nextKeepAliveTime > 0d && NowSeconds() > this.nextKeepAliveTime)
			{
				this.SendSegment(this.BuildNulSegment(), true, this.keepAliveInterval * 1000);
				this.ResetKeepAliveTimer();
				if (this.HasLogOption(2))
				{
					this.LogDebug("KEEP-ALIVE timer expired, sent NUL to remote machine.");
				}
			}
		}

		/// <summary>
		/// Does nothing until nextRetransmitTime has passed (0 always has). Each due segment has
		/// its count raised and is resent untracked; a NUL past keepAliveRetryCount reports 1009,
		/// any other segment past maxRetransmitCount reports 1006, and the scan stops there.
		/// </summary>
		private void CheckRetransmissions()
		{
			double now = NowSeconds();
			if (!(now > this.nextRetransmitTime))
			{
				return;
			}
			for (Segment segment = this.outstandingQueue.PeekFirst(); segment != null; segment = segment.next)
			{
				if (segment.sendTime > now)
				{
					continue;
				}
				segment.retransmitCount++;
				if (segment.IsNul())
				{
					if (segment.retransmitCount > this.keepAliveRetryCount)
					{
						this.ReportError(new AuthMechanismException(1009, "Remote host is unresponsive - assumed disconnected."));
						return;
					}
				}
				else if (segment.retransmitCount > this.GetMaxRetransmitCount())
				{
					this.ReportError(new AuthMechanismException(1006, "Remote host is unresponsive."));
					return;
				}
				if (this.HasLogOption(2))
				{
					object[] parts = new object[] { "[", this.GetLogName(), "] Retransmit: seq=", segment.GetTimestamp(), "  times=", segment.retransmitCount };
					this.LogDebug(String.Concat(parts));
				}
				// Send errors are swallowed; the segment stays queued and is tried again at its
				// next deadline.
				try
				{
					this.SendSegment(segment, false);
				}
				catch (Exception)
				{
				}
				// Next deadline: a NUL waits keepAliveInterval * 1000, a SYN backs off linearly,
				// data doubles; with retransmitTimeout 1000 and count 3, a SYN waits 3000 and a
				// data segment 8000.
				long delay = 0L;
				if (segment.IsNul())
				{
					delay = this.keepAliveInterval * 1000;
				}
				else if (segment.IsSyn())
				{
					delay = this.GetRetransmitTimeout() * segment.retransmitCount;
				}
				else
				{
					delay = this.GetRetransmitTimeout() * (long)Math.Pow(2d, segment.retransmitCount);
				}
				segment.sendTime = now + delay;
			}
			this.UpdateRetransmitTimer();
		}

		/// <summary>
		/// Starts a new thread for each open when enabled; the thread ends by itself once state
		/// returns to 0.
		/// </summary>
		private void StartWorkerThread()
		{
			if (this.useWorkerThread)
			{
				(new Thread(new ThreadStart(this.WorkerLoop))).Start();
			}
		}

		/// <summary>
		/// Holds SyncRoot while flushing, then waits on it with argument 1, so a pulse from
		/// EnqueueInput or SetAcceptData can end the wait early.
		/// </summary>
		private void WorkerLoop()
		{
			while (this.state != 0)
			{
				object obj = this.SyncRoot;
				bool flag = false;
				try
				{
					Monitor.Enter(obj, ref flag);
					this.FlushSendQueue();
					CollectionHelper.Wait(this.SyncRoot, 1);
				}
				finally
				{
					if (flag)
					{
						Monitor.Exit(obj);
					}
				}
			}
			if (this.HasLogOption(2))
			{
				this.LogDebug("Sender thread exited.");
			}
		}

		/// <summary>
		/// Reports the state change; on success (code 0) it also sets the congestion control's
		/// packet size to maxOutgoingSegmentSize, which GetMaxPayloadSize2 then uses, and raises
		/// the writable latch with OnWritable.
		/// </summary>
		protected internal virtual void OnConnectionComplete(int code, string description)
		{
			if (code == 0)
			{
				this.LogEvent("Remote host connection complete.", code, "OK");
			}
			this.OnStateChanged(code, description);
			if (code == 0)
			{
				this.congestionControl.SetCurrentPacketSize(this.GetMaxOutgoingSegmentSize());
				this.writable = true;
				this.OnWritable();
			}
		}

		/// <summary>
		/// Cumulative acknowledgement: removes outstanding segments from the front up to and
		/// including the acknowledged sequence, reporting each to congestion control; only the
		/// exact match goes to OnAckReceived. With 5, 6 and 7 outstanding, acknowledgement 6
		/// removes 5 and 6, then the retransmit deadline is recomputed.
		/// </summary>
		private void AcknowledgeUpTo(long acknowledgement)
		{
			bool removed = false;
			Segment segment = this.outstandingQueue.PeekFirst();
			Segment acked = null;
			this.congestionControl.ResetPriorInflight();
			while (segment != null)
			{
				if (segment.GetTimestamp() == acknowledgement)
				{
					acked = segment;
				}
				else if (segment.GetTimestamp() > acknowledgement)
				{
					break;
				}
				this.congestionControl.OnPacketAcked(segment);
				this.outstandingQueue.RemoveSegment(segment);
				segment = segment.next;
				removed = true;
			}
			if (removed)
			{
				if (acked != null)
				{
					this.congestionControl.OnAckReceived(acked);
				}
				this.UpdateRetransmitTimer();
			}
		}

		/// <summary>
		/// Selective acknowledgement: removes each listed sequence from the outstanding queue,
		/// reporting each to congestion control and passing the one equal to the cumulative
		/// acknowledgement to OnAckReceived. An empty list does nothing.
		/// </summary>
		private void ProcessEack(long acknowledgement, long[] sequences)
		{
			if (sequences.Length == 0)
			{
				return;
			}
			long firstSequence = sequences[0];
			double now = NowSeconds();
			Segment segment = this.outstandingQueue.PeekFirst();
			Segment acked = null;
			if (segment != null)
			{
				this.congestionControl.ResetPriorInflight();
				for (int index = 0; index < sequences.Length; index++)
				{
					segment.sendTime = now;
					Segment removed = this.outstandingQueue.RemoveUpTo(segment, sequences[index]);
					if (removed != null)
					{
						this.congestionControl.OnPacketAcked(removed);
						if (acknowledgement == removed.GetTimestamp())
						{
							acked = removed;
						}
						if (removed.next != null)
						{
							segment = removed.next;
						}
					}
				}
				if (acked != null)
				{
					this.congestionControl.OnAckReceived(acked);
				}
			}
			// Segments from the cumulative acknowledgement up to the first listed sequence lie in
			// the gap and are made due now; retransmitCount is lowered first, so the increment
			// CheckRetransmissions applies on this forced resend leaves it unchanged.
			for (segment = this.outstandingQueue.PeekFirst(); segment != null; segment = segment.next)
			{
				if (segment.GetTimestamp() >= firstSequence)
				{
					return;
				}
				if (segment.GetTimestamp() < acknowledgement)
				{
					continue;
				}
				segment.sendTime = 0d;
				segment.retransmitCount--;
				this.nextRetransmitTime = 0d;
			}
		}

		public override void ReceiveData(byte[] packet, string address, int port)
		{
			// Accepts datagrams only from the stored remote port and address; anything else is
			// dropped without a reply.
			if (this.GetRemotePort() == port && address.Equals(this.GetRemoteAddress()))
			{
				this.EnqueueInput(packet);
			}
		}

		/// <summary>
		/// Empty virtual hooks for subclasses; the connection calls them for logging, state
		/// changes, received data, disconnects and writability.
		/// </summary>
		public virtual void OnConnectionInfo(int code, string name, string value)
		{
		}

		public virtual void OnReset()
		{
		}

		public virtual void LogDebug(string message)
		{
		}

		public virtual void OnStateChanged(int code, string description)
		{
		}

		public virtual void LogEvent(string message, int code, string description)
		{
		}

		public virtual void OnDataReceived(byte[] data)
		{
		}

		public virtual void OnDisconnected(int code, string description)
		{
		}

		public virtual void OnWritable()
		{
		}

		/// <summary>
		/// Copies the range and passes it to DeliverToApplication, which decrypts when a payload
		/// password is set; zero length delivers nothing. Returns length as the consumed count.
		/// </summary>
		public int ReceiveData(byte[] data, int offset, int length)
		{
			byte[] payload = EmptyBytes.Empty;
			if (length > 0)
			{
				payload = CryptoUtil.CopyRange(data, offset, length);
				this.DeliverToApplication(payload);
			}
			return length;
		}

		/// <summary>
		/// Pushes a whole range through non-blocking SendSegments calls, resuming after partial
		/// sends: 5000 bytes where the first call stops after 2822 go on with the last 2178 once
		/// UpdateWritableState reports room. Afterwards readOffset is set to nextOffset.
		/// </summary>
		public void SendBuffer(byte[] data, int offset, int length, int flags, int nextOffset)
		{
			int sent = 0;
			while (sent < length)
			{
				if (this.SendSegments(data, offset + sent, length - sent, false))
				{
					sent = length;
				}
				else
				{
					sent = sent + this.readOffset;
					while (!this.UpdateWritableState())
					{
						this.Pause(MinimumWaitSeconds);
					}
				}
			}
			this.readOffset = nextOffset;
		}

		public void OnRawData(byte[] data)
		{
		}

		public void OnSslError(AuthMechanismException error)
		{
		}

		/// <summary>
		/// Phase 3 is what IsConnected and the open wait loop check.
		/// </summary>
		public void MarkSslReady()
		{
			this.SslPhase = 3;
		}

		public void OnSslFlag(bool value)
		{
		}

		public void TryFlush()
		{
			this.DoEvents();
		}

		/// <summary>
		/// Builds and configures the secure layer under SyncRoot: an SslClientStream when
		/// IsInternalSsl is false, otherwise a TlsStream with the TLS 1.2 and 1.3 lists. With a
		/// positive timeout it drives Maintain until SslPhase reaches 3 or the state changes, then
		/// rethrows the stream's last error, or 32000, if the connection is not open; on success it
		/// records the negotiated ALPN.
		/// </summary>
		private bool NegotiateSsl(int timeout)
		{
			object obj = this.SyncRoot;
			bool flag = false;
			try
			{
				Monitor.Enter(obj, ref flag);
				bool internalSsl = this.IsInternalSsl();
				if (!internalSsl)
				{
					SslClientStream sslStream = new SslClientStream(this.usePlatformTls, this.sslOption, this.GetPacketSize(), this.GetProviderName(), this.GetValidationFlags(), this.allowRenegotiation, this.CertChainFlags, this.useSessionTickets);
					this.secureLayer = sslStream;
					sslStream.SetAlpn(this.alpnExtension);
					// A chain validator that is not an IChainValidator is discarded for the
					// external stream.
					if (this.chainValidator != null && !(this.chainValidator is IChainValidator))
					{
						this.chainValidator = null;
					}
				}
				else
				{
					TlsStream tlsStream = new TlsStream(this.IsUsePlatformTls(), this.GetValidationFlags());
					this.secureLayer = tlsStream;
					tlsStream.SetAllowPlatformAes(this.allowPlatformAes);
					tlsStream.SetTls12SignatureAlgorithms(this.tls12SignatureAlgorithms);
					tlsStream.SetTls12SupportedGroups(this.tls12SupportedGroups);
					tlsStream.SetTls13SignatureAlgorithms(this.tls13SignatureAlgorithms);
					tlsStream.SetTls13SupportedGroups(this.tls13SupportedGroups);
					tlsStream.SetTls13KeyShareGroups(this.tls13KeyShareGroups);
					tlsStream.SetAlpn(this.alpnExtension);
					tlsStream.SetAllowWeakDhKeys(this.allowWeakDhKeys);
					tlsStream.SetReceiveBufferSize(this.ReceiveBufferSize);
				}
				this.secureLayer.SetConnection(this);
				this.secureLayer.SetServerCertificate(this.ServerCertificate);
				this.secureLayer.SetSessionCacheEnabled(this.IsSessionCacheEnabled());
				this.secureLayer.SetChainValidator(this.chainValidator);
				this.secureLayer.SetCertificateStore(this.certificateStore);
				this.secureLayer.SetSendBufferSize(this.SendBufferSize);
				// Platform TLS gets the remote host as stored; otherwise GetRemoteHostName is
				// used.
				this.secureLayer.SetRemoteHost((this.usePlatformTls ? this.GetRemoteHost() : this.GetRemoteHostName()));
				this.secureLayer.SetAllowRenegotiation(this.allowRenegotiation);
				this.secureLayer.SetUseSessionTickets(this.useSessionTickets);
				this.secureLayer.SetCipherSuites(this.CipherSuites);
				this.secureLayer.SetEnableHeartbeat(this.enableHeartbeat);
				this.secureLayer.SetValidator(this);
				if (timeout > 0)
				{
					// The deadline is in tick milliseconds; each Maintain call receives the
					// remaining time, while the loop itself ends on SslPhase or state.
					long deadline = ArrayUtil.GetTickCount() + timeout * 1000;
					int startState = this.state;
					while (this.SslPhase != 3 && this.state == startState)
					{
						this.Maintain((int)(deadline - ArrayUtil.GetTickCount()));
					}
					if (this.state != 4)
					{
						if (!internalSsl)
						{
							SslClientStream failedStream = (SslClientStream)this.secureLayer;
							if (failedStream.GetLastError() != null)
							{
								throw failedStream.GetLastError();
							}
						}
						else
						{
							TlsStream failedTls = (TlsStream)this.secureLayer;
							if (failedTls.LastError != null)
							{
								throw failedTls.LastError;
							}
						}
						throw new AuthMechanismException(32000, "Remote host disconnected during SSL negotiation.");
					}
					if (!internalSsl)
					{
						this.negotiatedAlpn = ((SslClientStream)this.secureLayer).GetSelectedAlpn();
					}
					else
					{
						this.negotiatedAlpn = ((TlsStream)this.secureLayer).GetSelectedAlpn();
					}
				}
			}
			finally
			{
				if (flag)
				{
					Monitor.Exit(obj);
				}
			}
			return true;
		}

		internal virtual void ResolveSslPhase()
		{
			this.SslNegotiationPhase = (this.sslMode != 0 ? this.sslMode : 1);
		}

		/// <summary>
		/// Timeout is the command's TimeoutSeconds while a timer runs, else 20, and a positive
		/// ConnectionTimeout overrides both. Phase 1 negotiates at once; phase 2 needs two calls,
		/// the first only moving SslPhase from 1 to 2; phase 3 does nothing. Failures go to
		/// ReportError instead of the caller.
		/// </summary>
		public void ProcessSslStep()
		{
			try
			{
				int timeout = (this.TimerDeadline != 0L ? base.TimeoutSeconds : 20);
				if (this.GetConnectionTimeout() > 0)
				{
					timeout = this.GetConnectionTimeout();
				}
				switch (this.SslNegotiationPhase)
				{
					case 1:
					{
						this.NegotiateSsl(timeout);
						break;
					}
					case 2:
					{
						switch (this.SslPhase)
						{
							case 1:
							{
								this.SslPhase = 2;
								return;
							}
							case 2:
							{
								this.NegotiateSsl(timeout);
								break;
							}
						}
						break;
					}
					case 3:
					{
						break;
					}
				}
			}
			catch (Exception exception)
			{
				this.ReportError(exception);
			}
		}

		public void SetReceiveBufferSize(int size)
		{
			this.ReceiveBufferSize = size;
		}

		public bool IsSessionCacheEnabled()
		{
			return this.sessionCacheEnabled;
		}

		public void SetSessionCacheEnabled(bool enabled)
		{
			this.sessionCacheEnabled = enabled;
		}

		public Certificate GetServerCertificate()
		{
			return this.ServerCertificate;
		}

		public void SetServerCertificate(Certificate certificate)
		{
			this.ServerCertificate = certificate;
		}

		public void SetValidationFlags(int flags)
		{
			this.ValidationFlags = flags;
		}

		public int GetValidationFlags()
		{
			return this.ValidationFlags;
		}

		public int GetSendBufferSize()
		{
			return this.SendBufferSize;
		}

		public void SetSendBufferSize(int size)
		{
			this.SendBufferSize = size;
		}

		public void SetCurrentCertificate(Certificate certificate)
		{
			this.currentCertificate = certificate;
		}

		public Certificate GetRootCertificate()
		{
			return this.RootCertificate;
		}

		public Certificate GetExpectedCertificate()
		{
			return this.expectedCertificate;
		}

		public bool IsSessionResumption()
		{
			return this.sessionResumption;
		}

		public string GetCipherSuites()
		{
			return this.CipherSuites;
		}

		public void SetCipherSuites(string suites)
		{
			this.CipherSuites = suites;
		}

		public void SetPacketSize(int size)
		{
			this.PacketSize = size;
		}

		public int GetPacketSize()
		{
			return this.PacketSize;
		}

		public string GetTls12SupportedGroups()
		{
			return this.tls12SupportedGroups;
		}

		public void SetTls12SupportedGroups(string groups)
		{
			this.tls12SupportedGroups = groups;
		}

		public string GetTls13SignatureAlgorithms()
		{
			return this.tls13SignatureAlgorithms;
		}

		public void SetTls13SignatureAlgorithms(string algorithms)
		{
			this.tls13SignatureAlgorithms = algorithms;
		}

		public string GetTls13KeyShareGroups()
		{
			return this.tls13KeyShareGroups;
		}

		public void SetTls13KeyShareGroups(string groups)
		{
			this.tls13KeyShareGroups = groups;
		}

		public string GetTls13SupportedGroups()
		{
			return this.tls13SupportedGroups;
		}

		public void SetTls13SupportedGroups(string groups)
		{
			this.tls13SupportedGroups = groups;
		}

		public bool IsUseSessionTickets()
		{
			return this.useSessionTickets;
		}

		public void SetUseSessionTickets(bool enabled)
		{
			this.useSessionTickets = enabled;
		}

		public bool IsAllowRenegotiation()
		{
			return this.allowRenegotiation;
		}

		public void SetAllowRenegotiation(bool enabled)
		{
			this.allowRenegotiation = enabled;
		}

		public bool IsUsePlatformTls()
		{
			return this.usePlatformTls;
		}

		public void SetUsePlatformTls(bool enabled)
		{
			this.usePlatformTls = enabled;
		}

		public bool IsEnableHeartbeat()
		{
			return this.enableHeartbeat;
		}

		public void SetEnableHeartbeat(bool enabled)
		{
			this.enableHeartbeat = enabled;
		}

		public void SetSslMode(int mode)
		{
			this.sslMode = mode;
		}

		public int GetSslMode()
		{
			return this.sslMode;
		}

		public bool IsSslEnabled()
		{
			return this.sslMode != 3;
		}

		/// <summary>
		/// "Internal" in any case turns the process-wide EmptyBytes.UseSystemProvider flag off and
		/// keeps the stored name; any other name turns it on and stores the normalized name. The
		/// flag is static, so every instance sees it.
		/// </summary>
		public void SetProviderName(string name)
		{
			object obj = this.SyncRoot;
			bool flag = false;
			try
			{
				Monitor.Enter(obj, ref flag);
				if (!CryptoUtil.EqualsIgnoreCase(name, "Internal"))
				{
					EmptyBytes.UseSystemProvider = true;
					this.ProviderName = CryptoUtil.Normalize(name);
				}
				else
				{
					EmptyBytes.UseSystemProvider = false;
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
		/// Internal SSL reports "Internal" whatever is stored; "*" maps to a fixed default provider
		/// name.
		/// </summary>
		public string GetProviderName()
		{
			string name;
			if (this.IsInternalSsl())
			{
				name = "Internal";
			}
			else if (!this.ProviderName.Equals("*"))
			{
				name = this.ProviderName;
			}
			else
			{
				name = "Microsoft Unified Security Protocol Provider";
			}
			return name;
		}

		/// <summary>
		/// Copies only the session-ticket setting from the other connection.
		/// </summary>
		public void CopyUdpAcceptData(ReliableConnection other)
		{
			this.SetUseSessionTickets(other.IsUseSessionTickets());
		}

		public virtual int GetConnectionTimeout()
		{
			return this.ConnectionTimeout;
		}

		public virtual void SetConnectionTimeout(int timeout)
		{
			this.ConnectionTimeout = timeout;
		}

		/// <summary>
		/// Forwarded only when the owner implemented IFileWriter.
		/// </summary>
		public virtual void NotifyListener(string message)
		{
			if (this.listener != null)
			{
				this.listener.NotifyListener(message);
			}
		}

		/// <summary>
		/// accept[0] is an in/out verdict. When resuming with an expected certificate, or when a
		/// root certificate is set, a still-false verdict becomes true if that certificate equals
		/// KnownValues.AnyCertificate or matches the received bytes; these checks never turn true
		/// into false. The received certificate is recorded, then the listener, if any, has the
		/// last word.
		/// </summary>
		public virtual void ValidateCertificate(byte[] certEncoded, string subject, string issuer, string status, bool[] accept)
		{
			byte[] encoded;
			Certificate expected = this.GetExpectedCertificate();
			Certificate received = new Certificate(certEncoded);
			if (this.IsSessionResumption() && expected != null)
			{
				encoded = expected.GetEncoded();
				if (!accept[0] && encoded.Length > 0)
				{
					if (CryptoUtil.SequenceEquals(encoded, KnownValues.AnyCertificate))
					{
						accept[0] = true;
					}
					else
					{
						accept[0] = CryptoUtil.CompareBytes(encoded, received.GetEncoded());
					}
				}
			}
			if (!accept[0] && this.GetRootCertificate() != null)
			{
				encoded = this.GetRootCertificate().GetEncoded();
				if (encoded.Length > 0)
				{
					if (CryptoUtil.SequenceEquals(encoded, KnownValues.AnyCertificate))
					{
						accept[0] = true;
					}
					else
					{
						accept[0] = CryptoUtil.CompareBytes(encoded, received.GetEncoded());
					}
				}
			}
			this.SetCurrentCertificate(received);
			if (this.listener != null)
			{
				this.listener.ValidateCertificate(certEncoded, subject, issuer, status, accept);
			}
		}

		public void SetEncryptionAlgorithm(string algorithm)
		{
			this.encryptionAlgorithm = algorithm;
		}

		public string GetEncryptionAlgorithm()
		{
			return this.encryptionAlgorithm;
		}

		public void SetEncryptionPassword(string password)
		{
			this.encryptionPassword = password;
		}

		public string GetEncryptionPassword()
		{
			return this.encryptionPassword;
		}

		/// <summary>
		/// Null or empty means payload encryption is off, the state ResetSettings leaves.
		/// </summary>
		public bool HasEncryptionPassword()
		{
			return this.encryptionPassword != null && this.encryptionPassword.Length > 0;
		}

		public int GetStatusCode()
		{
			return this.StatusCode;
		}

		public string GetTurnRealm()
		{
			return this.TurnRealm;
		}

		public string GetTurnNonce()
		{
			return this.TurnNonce;
		}

		public string GetTurnUserName()
		{
			return this.TurnUserName;
		}

		public string GetTurnPassword()
		{
			return this.TurnPassword;
		}

		public string GetTurnServerAddress()
		{
			return this.TurnServerAddress;
		}

		/// <summary>
		/// Throws unless TURN is enabled. A cached channel for the host and port sends channel
		/// data; without one the data goes as an indication addressed by host and port.
		/// </summary>
		public void SendTurnData(string host, int port, byte[] data)
		{
			string channel;
			if (!this.TurnEnabled)
			{
				throw new AuthMechanismException("TURN is not enabled");
			}
			channel = this.LookupChannel(host, port);
			if (!CryptoUtil.IsNullOrEmpty(channel))
			{
				this.TurnClient.SendChannelData(channel, data);
			}
			else
			{
				this.TurnClient.SendIndication(host, port, data);
			}
		}

		/// <summary>
		/// The key is the lower-cased host, a colon and the port, so "Peer" and 5000 give
		/// "peer:5000"; a missing entry yields an empty string.
		/// </summary>
		private string LookupChannel(string host, int port)
		{
			StringBuilder stringBuilder = new StringBuilder();
			stringBuilder.Append(host.ToLower(CultureInfo.InvariantCulture));
			stringBuilder.Append(":");
			stringBuilder.Append(port);
			string key = stringBuilder.ToString();
			object value = CollectionHelper.GetValue(this.ResolvedAddressCache, key);
			string channel;
			if (value == null)
			{
				channel = "";
			}
			else
			{
				channel = value.ToString();
			}
			return channel;
		}
	}
}
