/*
 * Implements a STUN client. Requests and indications are built with the configured authentication
 * attributes and sent through the base class's transport. Replies arrive through ReceiveData and
 * ProcessPacket, which gather bytes in ReceiveBuffer until one whole message is present.
 * HandleResponse then parses it, saves the nonce and realm from 401 replies, and sets
 * responseReceived to end SendMessage's wait loop. SendMessage and SendRequest hold the lock on
 * eeh while they retransmit on a schedule and resend once after a 438, 300 or 401 reply.
 * DetectNatType chains three tests to classify the NAT, and events go to the owner when it is a
 * StunListener.
 */
using System;
using System.Collections;

namespace SqlNormalization {

/// <summary>
/// One transaction is in flight at a time. IsPending, requestState, TransactionId and
/// ResponseMessage describe it, and both the sending and receiving paths use them under the lock on
/// eeh.
/// </summary>
internal class StunClient :StunBaseClient
{
 /// <summary>
 /// Last accepted reply. While a request is pending it is replaced only by a reply that passes
 /// ValidateResponse; with nothing pending, any parsed message replaces it.
 /// </summary>
 protected internal StunMessage ResponseMessage;

 /// <summary>
 /// Result of DetectNatType, from 0 to 7. GetPropertyValue maps each value to a STUN_RET_ name, and
 /// 0 is the state before any detection.
 /// </summary>
 private int natType;

 /// <summary>
 /// Gathers incoming bytes across ProcessPacket calls until the header's length field shows that a
 /// full message is present.
 /// </summary>
 protected internal ByteBuffer ReceiveBuffer;

 private bool classicMode;

 /// <summary>
 /// SendMessage sets this to 1 and back to 0 in its finally block, and indications set it to 0.
 /// HandleResponse records nothing when it equals 2.
 /// </summary>
 private int requestState;

 /// <summary>
 /// Cached local endpoint, filled after the first send. An empty host or a zero port makes
 /// GetLocalHost and GetLocalPort fall back to Ce() and Cv().
 /// </summary>
 private string localHost;

 private int localPort;

 /// <summary>
 /// Polled by SendMessage while it waits. HandleResponse sets it only while IsPending is true.
 /// </summary>
 private bool responseReceived;

 protected internal bool IsPending;

 protected internal bool IsValidResponse;

 /// <summary>
 /// Identifier of the most recently built message. ValidateResponse rejects a reply whose ID
 /// differs from it.
 /// </summary>
 protected internal byte[] TransactionId;

 private string software;

 private long lifetime;

 private string accessToken;

 private string sessionKey;

 /// <summary>
 /// Header size of the message being gathered, chosen from its first packet (4 or 20). It is reset
 /// to 0 once the message is handed to HandleResponse.
 /// </summary>
 private int headerLength;

 /// <summary>
 /// Realm and nonce are taken from the last 401 reply. BuildMessage and HandleResponse use
 /// long-term credentials only when both are non-empty.
 /// </summary>
 private byte[] realm;

 private byte[] nonce;

 private byte[] username;

 private byte[] password;

 /// <summary>
 /// Raw value of the latest type-32814 attribute seen in a reply. It is reset to empty at the start
 /// of each non-classic parse.
 /// </summary>
 private byte[] thirdPartyAttribute;

 private int authType;

 private AttributeList extraAttributes;

 private ItemList traceItems;

 /// <summary>
 /// retryTimes sets how many attempts the non-classic schedule has, and retransmitInterval is its
 /// base delay in milliseconds. After the clock passes retransmitIntervalExpiry, the base falls
 /// back to 500.
 /// </summary>
 private int retryTimes;

 private int retransmitInterval;

 private long retransmitIntervalExpiry;

 /// <summary>
 /// Maps an alternate server to the clock value (now plus 300000 ms) before which SendRequest
 /// refuses to redirect to it again.
 /// </summary>
 private System.Collections.Hashtable alternateServers;

 private StunListener listener;

 /// <summary>
 /// Per-attempt wait times in milliseconds for classic mode. Each entry is the wait for one
 /// attempt, not a cumulative deadline.
 /// </summary>
 public static int[] RetransmitIntervals = new int[]{100, 300, 700, 1500, 3100, 4700, 6300, 7900, 9500};

 public StunClient(object owner, object context)
 : base(owner, context)
 {
  ResponseMessage = new StunMessage();
  natType = 0;
  ReceiveBuffer = new ByteBuffer();
  classicMode = false;
  M = null;
  requestState = 0;
  localHost = "";
  localPort = 0;
  responseReceived = false;
  IsPending = false;
  IsValidResponse = false;
  TransactionId = EmptyBytes.b;
  software = "";
  lifetime = 1800;
  accessToken = "";
  sessionKey = "";
  headerLength = 0;
  realm = EmptyBytes.b;
  nonce = EmptyBytes.b;
  username = EmptyBytes.b;
  password = EmptyBytes.b;
  thirdPartyAttribute = EmptyBytes.b;
  authType = 0;
  extraAttributes = new AttributeList();
  traceItems = new ItemList();
  retryTimes = 7;
  retransmitInterval = 500;
  retransmitIntervalExpiry = 0;
  alternateServers = new System.Collections.Hashtable();
  listener = null;
  // Callbacks reach the owner only if it implements StunListener; otherwise each notification
  // method below does nothing.
  bool notListener = !(owner is StunListener);
  if(!notListener)
  {
   listener = (StunListener)owner;
  }
  // InitializeState resets per-session state only. The credentials, token, session key, realm and
  // nonce set above are left untouched.
  InitializeState();
 }

 public void NotifyMappedAddress(int messageClass, bool isIndication, string transactionId, int errorCode, string errorReason)
 {
  bool noListener = listener == null;
  if(!noListener)
  {
   listener.F(messageClass, isIndication, transactionId, errorCode, errorReason);
  }
 }

 public virtual void OnAttribute(int type, byte[] value, bool mandatory, bool[] handled)
 {
  bool noListener = listener == null;
  if(!noListener)
  {
   listener.g(type, value, mandatory, handled);
  }
 }

 public override void OnError(int code, string description)
 {
  bool noListener = listener == null;
  if(!noListener)
  {
   listener.F(code, description);
  }
 }

 public virtual void NotifyDone()
 {
  bool noListener = listener == null;
  if(!noListener)
  {
   listener.r();
  }
 }

 public void RaiseStatus(string message)
 {
  bool noListener = listener == null;
  if(!noListener)
  {
   listener.b(fty, message, "Status");
  }
 }

 public void ChangeServer(string host)
 {
  ML(host);
 }

 public void ChangePort(int port)
 {
  pc(port);
 }

 public void SetUsername(string value)
 {
  username = CryptoUtil.Sn(value);
 }

 public void SetPassword(string value)
 {
  password = CryptoUtil.Sn(value);
 }

 public byte[] GetNonce()
 {
  return nonce;
 }

 public void SetNonce(byte[] value)
 {
  nonce = value;
 }

 public void SetLifetime(long value)
 {
  lifetime = value;
 }

 public byte[] GetThirdPartyAttribute()
 {
  return thirdPartyAttribute;
 }

 public void SetAccessToken(string value)
 {
  accessToken = value;
 }

 public void SetSessionKey(string value)
 {
  sessionKey = value;
 }

 public AttributeList GetExtraAttributes()
 {
  return extraAttributes;
 }

 /// <summary>
 /// Returns the host cached after a send; until then it asks Ce() on every call.
 /// </summary>
 public string GetLocalHost()
 {
  string host;
  bool notCached = localHost.Length <= 0;
  if(!notCached)
  {
   host = localHost;
  }
  else
  {
   host = Ce();
  }
  return host;
 }

 public int GetLocalPort()
 {
  int port;
  bool notCached = localPort <= 0;
  if(!notCached)
  {
   port = localPort;
  }
  else
  {
   port = Cv();
  }
  return port;
 }

 /// <summary>
 /// The port comes back through the one-element array, and classicMode picks the accessor.
 /// GetMappedPort makes the same call but returns only the port.
 /// </summary>
 public virtual string GetMappedAddress()
 {
  int[] port = new int[1];
  string address;
  bool notClassic = !classicMode;
  if(!notClassic)
  {
   address = ResponseMessage.oJ(port);
  }
  else
  {
   address = ResponseMessage.ox(port);
  }
  return address;
 }

 public virtual int GetMappedPort()
 {
  int[] port = new int[1];
  int result;
  bool notClassic = !classicMode;
  if(!notClassic)
  {
   ResponseMessage.oJ(port);
  }
  else
  {
   ResponseMessage.ox(port);
  }
  result = port[0];
  return result;
 }

 public override void ResetState()
 {
  InitializeState();
 }

 /// <summary>
 /// Clears the parsed reply, the detection result and the transaction flags, and points the client
 /// at 3478, the standard STUN port. ResetState calls it too.
 /// </summary>
 private void InitializeState()
 {
  ResponseMessage.x();
  natType = 0;
  pc(3478);
  TransactionId = EmptyBytes.b;
  classicMode = false;
  responseReceived = false;
  IsValidResponse = false;
  IsPending = false;
  lifetime = 1800;
  headerLength = 0;
  software = "";
  alternateServers.Clear();
  ZU(false);
 }

 protected internal void RegenerateTransactionId()
 {
  TransactionId = GenerateTransactionId(classicMode);
 }

 /// <summary>
 /// Class 0 sends a request and waits for the reply. Class 16 (SendIndication) sends one message
 /// and does not wait.
 /// </summary>
 public void SendBindingRequest(int method)
 {
  SendRequest(method, 0);
 }

 public void SendIndication(int method)
 {
  SendRequest(method, 16);
 }

 public void SendRequest(int method, int messageClass)
 {
  // When Yg() is false, ZU(true) runs before any traffic; DetectNatType starts the same way.
  bool flag = Yg();
  if(!flag)
  {
   ZU(true);
  }
  lock(eeh)
  {
   // Waits for a SendMessage already running on another thread to finish, so only one transaction
   // is pending at a time.
   while(IsPending)
   {
    Vq();
   }
   StunMessage request = new StunMessage();
   flag = !(messageClass == 0);
   if(!flag)
   {
    request.A(method);
    SendMessage(request);
    // After the first reply, at most one more send is made, chosen by the stored response's I().
    // Any other code returns with no retry.
    flag = !(ResponseMessage.I() == 438);
    if(!flag)
    {
     // A 438 retry needs a username, a realm saved from a 401 reply and a fresh nonce from H();
     // without them the call throws instead of resending.
     flag = username.Length != 0 && realm.Length != 0 && ResponseMessage.H().Length != 0;
     if(!flag)
     {
      throw new AuthMechanismException("Stale retry must also include USERNAME, REALM");
     }
     // x() clears the request so the resend rebuilds it; BuildMessage then adds the new nonce and
     // a new transaction ID.
     request.x();
     request.A(method);
     SetNonce(ResponseMessage.H());
     SendMessage(request);
    }
    else
    {
     flag = !(ResponseMessage.I() == 300);
     if(!flag)
     {
      int[] port = new int[1];
      string server = ResponseMessage.on(port);
      // A server can be used again once its stored expiry has passed. For example, after a
      // redirect at clock T, the same server is refused until after T + 300000.
      flag = !alternateServers.ContainsKey(server) || ArrayUtil.L() > (long)CollectionHelper.m(alternateServers, (object)(server));
      if(!flag)
      {
       throw new AuthMechanismException(2001, "Alternate server already tried within the last five minutes");
      }
      CollectionHelper.B(alternateServers, server, (object)(ArrayUtil.L() + 300000L));
      Trace("Changing to Alternate Server: " + server + ", port: " + port[0], "REQUEST");
      ChangeServer(server);
      ChangePort(port[0]);
      request.x();
      request.A(method);
      SendMessage(request);
     }
     else
     {
      flag = !(ResponseMessage.I() == 401);
      if(!flag)
      {
       // No credentials are set here because HandleResponse already saved the nonce and realm from
       // the 401 reply, and the rebuilt request carries them.
       Trace("Received an error reponse 401(UnAuthorized).", "REQUEST");
       request.x();
       request.A(method);
       SendMessage(request);
      }
     }
    }
   }
   else
   {
    flag = !(messageClass == 16);
    if(!flag)
    {
     requestState = 0;
     ReceiveBuffer.v();
     // OR-ing 16 sets the indication class bit that IsIndication tests with mask 272.
     request.A(method | 16);
     ZY(BuildMessage(request));
     flag = localHost.Length != 0 && localPort != 0;
     if(!flag)
     {
      localHost = GetLocalHost();
      localPort = GetLocalPort();
     }
     LogInfo("STUN indication send done.");
    }
    else
    {
     throw new AuthMechanismException(702, "Message Class (" + messageClass + ") not supported yet.");
    }
   }
  }
 }

 public void DetectNatType()
 {
  bool flag = Yg();
  if(!flag)
  {
   ZU(true);
  }
  flag = !(GetLocalHost().Length == 0);
  if(!flag)
  {
   throw new AuthMechanismException(2002, "Local host must be initialized first.");
  }
  flag = RunTestI();
  if(!flag)
  {
   natType = 1;
  }
  else
  {
   int[] port = new int[1];
   string changedAddress = ResponseMessage.oR(port);
   int changedPort = port[0];
   string mappedAddress = ResponseMessage.oJ(port);
   int mappedPort = port[0];
   flag = !CryptoUtil.pz(localHost, mappedAddress) || !(localPort == mappedPort);
   if(!flag)
   {
    flag = !RunTestII();
    if(!flag)
    {
     natType = 2;
    }
    else
    {
     natType = 3;
    }
   }
   else
   {
    flag = !RunTestII();
    if(!flag)
    {
     natType = 4;
    }
    else
    {
     string originalServer = CJ();
     int originalPort = CA();
     ML(changedAddress);
     pc(changedPort);
     flag = RunTestI();
     if(!flag)
     {
      ML(originalServer);
      pc(originalPort);
      throw new AuthMechanismException(2002, "Failed to get response for testII.");
     }
     // If both servers report the same mapping, the original server is restored and Test III gives
     // 5 on success or 6 on failure. A different mapping gives 7.
     flag = !CryptoUtil.pz(mappedAddress, ResponseMessage.oJ(port)) || !(mappedPort == port[0]);
     if(!flag)
     {
      ML(originalServer);
      pc(originalPort);
      flag = !RunTestIII();
      if(!flag)
      {
       natType = 5;
      }
      else
      {
       natType = 6;
      }
     }
     else
     {
      natType = 7;
     }
    }
   }
  }
 }

 public virtual void OnUnknownAttribute(int type, byte[] value, bool mandatory, bool[] handled)
 {
  bool noListener = listener == null;
  if(!noListener)
  {
   listener.g(type, value, mandatory, handled);
  }
 }

 public virtual void OnPermissionsLoaded(string[] accessTokens, string[] usernames, string[] sessionKeys, long[] lifetimes, byte[] attribute)
 {
  bool noListener = listener == null;
  if(!noListener)
  {
   listener.l(accessTokens, usernames, sessionKeys, lifetimes, attribute);
  }
 }

 /// <summary>
 /// Filters a datagram, appends it to ReceiveBuffer, and parses one message once enough bytes have
 /// arrived.
 /// </summary>
 public virtual void ProcessPacket(byte[] packet, int source)
 {
  // While Vk() is positive, packets tagged with source 2 are ignored; ReceiveData passes 1.
  bool flag = Vk() <= 0;
  if(!flag)
  {
   flag = !(source == 2);
   if(!flag)
   {
    return;
   }
  }
  flag = !(headerLength == 0);
  if(!flag)
  {
   headerLength = IsStunMessage(packet) ? 4 : 20;
  }
  // Packets whose top bits are 01 skip these checks. Others must be at least 20 bytes and, outside
  // classic mode, pass the three header checks.
  flag = IsStunMessage(packet);
  if(!flag)
  {
   flag = packet.Length >= 20;
   if(!flag)
   {
    Trace("Ignore invalid STUN packet: The header length must large than 20 bytes ", "RECEIVED");
    return;
   }
   flag = classicMode;
   if(!flag)
   {
    flag = (packet[0] & 192) <= 0;
    if(!flag)
    {
     Trace("Ignore invalid STUN packet: The first two bits must be zero", "RECEIVED");
     return;
    }
    // If either low bit of byte 3 is set, the length field is not a multiple of 4.
    flag = (packet[3] & 3) <= 0;
    if(!flag)
    {
     Trace("Ignore invalid STUN packet: The length must be multiple of 4 bytes", "RECEIVED");
     return;
    }
    flag = packet[4] == 33 && packet[5] == 18 && packet[6] == 164 && packet[7] == 66;
    if(!flag)
    {
     Trace("Ignore invalid STUN packet: The magic cookie is wrong", "RECEIVED");
     return;
    }
   }
  }
  lock(eeh)
  {
   ReceiveBuffer.t(packet);
   flag = ReceiveBuffer.O() < headerLength;
   if(!flag)
   {
    // The body length is read big-endian from bytes 2 and 3, and the header size is added. For
    // example, 0x00 0x08 with a 20-byte header needs 28 bytes.
    int length = (ReceiveBuffer.ug(2) & 255) << 8 | ReceiveBuffer.ug(3);
    length += headerLength;
    flag = ReceiveBuffer.O() < length;
    if(!flag)
    {
     try
     {
      byte[] message = null;
      // When the buffer holds more than length bytes, only the first length bytes become the
      // message.
      flag = !(length == ReceiveBuffer.O());
      if(!flag)
      {
       message = ReceiveBuffer.n();
      }
      else
      {
       message = ReceiveBuffer.L(0, length);
      }
      // Reset before parsing so that the next packet chooses its own header size, even if
      // HandleResponse throws.
      headerLength = 0;
      HandleResponse(message);
     }
     catch(Exception ex)
     {
      sT(ex);
     }
     CollectionHelper.u(eeh);
    }
   }
  }
 }

 public virtual void LogInfo(string message)
 {
  RaiseStatus(message);
 }

 public virtual void OnPeerAddressReceived(string address, int port, byte[] data)
 {
 }

 public override void ReceiveData(byte[] data, string host, int port)
 {
  this.ProcessPacket(data, 1);
 }

 public static byte[] GenerateTransactionId(bool classic)
 {
  PaddingBuffer buffer = new PaddingBuffer(16);
  buffer.R(System.Guid.NewGuid().ToByteArray());
  return buffer.I(0, classic ? 16 : 12);
 }

 /// <summary>
 /// Class bits are tested with mask 272. For example, 0x0111 gives 272 (error), 0x0101 gives 256
 /// (success) and 0x0011 gives 16 (indication).
 /// </summary>
 public static bool IsIndication(int messageType)
 {
  return (messageType & 272) == 16;
 }

 /// <summary>
 /// Tests only bit 256, so it is true for both success and error responses.
 /// </summary>
 public static bool IsResponse(int messageType)
 {
  return (messageType & 256) == 256;
 }

 public static bool IsRequest(int messageType)
 {
  return (messageType & 272) == 0;
 }

 public static bool IsError(int messageType)
 {
  return (messageType & 272) == 272;
 }

 public static bool IsSuccess(int messageType)
 {
  return (messageType & 272) == 256;
 }

 /// <summary>
 /// True when the first byte's top two bits are 01, for example a first byte of 0x40; ProcessPacket
 /// then uses a 4-byte header.
 /// </summary>
 public static bool IsStunMessage(byte[] packet)
 {
  return packet != null && packet.Length > 0 && packet[0] >> 6 == 1;
 }

 protected internal override string GetPropertyValue(ParameterReader parameter)
 {
  bool flag = !parameter.H("AcceptData");
  if(!flag)
  {
   flag = !parameter.L();
   if(!flag)
   {
    // When L() is true, the YM() state is returned as text; otherwise f() is passed to Zs and an
    // empty string is returned.
    return YM() ? "True" : "False";
   }
   Zs(parameter.f());
   return "";
  }
  flag = !parameter.H("Nonce") || !parameter.L();
  if(!flag)
  {
   return CryptoUtil.Sx(GetNonce());
  }
  flag = !parameter.H("ClassicDetect");
  if(!flag)
  {
   // Reading ClassicDetect runs the whole detection synchronously and returns the name of the
   // resulting natType.
   DetectNatType();
   switch(natType)
   {
   case 0:
    return "STUN_RET_NONE";
   case 1:
    return "STUN_RET_UDP_BLOCKED";
   case 2:
    return "STUN_RET_OPEN_INTERNET";
   case 3:
    return "STUN_RET_SYMMETRIC_UDP_FIREWALL";
   case 4:
    return "STUN_RET_FULL_CONE";
   case 5:
    return "STUN_RET_RESTRICTED_CONE";
   case 6:
    return "STUN_RET_PORT_RESTRICTED_CONE";
   case 7:
    return "STUN_RET_SYMMETRIC";
   default:
    return "";
   }
  }
  flag = !parameter.H("AuthType");
  if(!flag)
  {
   flag = !parameter.L();
   if(!flag)
   {
    return authType + "";
   }
   // AuthType cannot change while Yg() is true, and values above 3 are rejected with error 202.
   flag = !Yg();
   if(!flag)
   {
    throw new AuthMechanismException(117, "You cannot change the AuthType when control is Active.");
   }
   authType = parameter.n();
   flag = authType <= 3;
   if(!flag)
   {
    throw new AuthMechanismException(202, "The AuthType " + authType + "is invalid.");
   }
   return "";
  }
  flag = !parameter.H("RemoteSoftware") || !parameter.L();
  if(!flag)
  {
   return ResponseMessage.ff();
  }
  return base.GetPropertyValue(parameter);
 }

 protected internal void SendMessage(StunMessage request)
 {
  lock(eeh)
  {
   byte[] data;
   try
   {
    ReceiveBuffer.v();
    ResponseMessage.x();
    responseReceived = false;
    IsValidResponse = false;
    requestState = 1;
    // Built once before the loop, so every retransmission carries the same transaction ID that
    // ValidateResponse checks.
    data = BuildMessage(request);
    bool flag = Vk() == 0;
    if(!flag)
    {
     int[] schedule = GetRetransmitSchedule();
     for(int attempt = 0; attempt < schedule.Length; attempt++)
     {
      responseReceived = false;
      // Each attempt waits its own schedule entry from the moment it starts; with the classic
      // table that is 100 ms, then 300 ms, and so on.
      long deadline = ArrayUtil.L() + schedule[attempt];
      c();
      ZY(data);
      IsPending = true;
      flag = localHost.Length != 0 && localPort != 0;
      if(!flag)
      {
       localHost = GetLocalHost();
       localPort = GetLocalPort();
      }
      // Vg() is called until HandleResponse flags a reply or the deadline passes. An invalid reply
      // also ends the wait, but it counts as a failed attempt.
      while(!responseReceived)
      {
       Vg();
       flag = ArrayUtil.L() <= deadline;
       if(!flag)
       {
        break;
       }
      }
      flag = !IsValidResponse;
      if(!flag)
      {
       // The entry that succeeded becomes the base interval for non-classic schedules for the next
       // ten minutes.
       SaveRetransmitInterval(schedule[attempt]);
       return;
      }
      LogInfo("Retransmit STUN request, times=" + (attempt + 1));
     }
     throw new AuthMechanismException(2002, "Failed receive STUN response.");
    }
    // When Vk() is zero, the message is sent once and nothing is awaited.
    ZY(data);
   }
   finally
   {
    // Runs after success, timeout or exception, so a SendRequest waiting on IsPending can proceed.
    IsPending = false;
    requestState = 0;
    ReceiveBuffer.v();
   }
  }
 }

 /// <summary>
 /// A non-zero authType wins. With 0, the mode is 3 when CryptoUtil.SW(accessToken) is false, 2
 /// when a non-empty password is set, and 0 otherwise.
 /// </summary>
 private int ResolveAuthType()
 {
  int mode;
  bool flag = authType == 0;
  if(!flag)
  {
   mode = authType;
  }
  else
  {
   flag = CryptoUtil.SW(accessToken);
   if(!flag)
   {
    mode = 3;
   }
   else
   {
    flag = password == null || !(password.Length > 0);
    if(!flag)
    {
     mode = 2;
    }
    else
    {
     mode = 0;
    }
   }
  }
  return mode;
 }

 private byte[] BuildMessage(StunMessage message)
 {
  // Each build creates a new transaction ID, so a rebuilt request never matches a reply to the
  // earlier one.
  RegenerateTransactionId();
  message.R(TransactionId);
  int mode = ResolveAuthType();
  bool flag = !(mode == 1);
  if(!flag)
  {
   message.L(username);
   message.t(password);
  }
  else
  {
   flag = !(mode == 2);
   if(!flag)
   {
    // Modes 2 and 3 add credentials only once realm and nonce are both known. The first request
    // goes out without them, and a 401 reply supplies them.
    flag = realm == null || realm.Length == 0 || nonce == null || nonce.Length == 0;
    if(!flag)
    {
     message.L(username);
     message.t(password);
     message.G(realm);
     message.z(nonce);
    }
   }
   else
   {
    flag = !(mode == 3);
    if(!flag)
    {
     flag = realm == null || realm.Length == 0 || nonce == null || nonce.Length == 0;
     if(!flag)
     {
      message.L(username);
      message.G(realm);
      message.z(nonce);
      AddThirdPartyAuthorization(message);
     }
    }
   }
  }
  // The saved third-party attribute and any extra attributes are added in every mode before Q()
  // and serialization.
  message.oP(GetThirdPartyAttribute());
  message.n().AddRange((System.Collections.ICollection)GetExtraAttributes());
  message.Q();
  return message.n(classicMode);
 }

 /// <summary>
 /// Example with retryTimes 7 and base 500: 500, 1000, 2000, 4000, 8000, 16000 and 32000 ms. Each
 /// entry is the previous one plus base × 2^(i-1).
 /// </summary>
 private int[] GetRetransmitSchedule()
 {
  int[] schedule;
  bool notClassic = !classicMode;
  if(!notClassic)
  {
   schedule = RetransmitIntervals;
  }
  else
  {
   schedule = new int[retryTimes];
   // A base past its expiry resets to 500 ms. An expiry of 0 keeps the current base.
   bool keepInterval = retransmitIntervalExpiry <= 0 || !(ArrayUtil.L() > retransmitIntervalExpiry);
   if(!keepInterval)
   {
    retransmitInterval = 500;
    retransmitIntervalExpiry = 0;
   }
   schedule[0] = retransmitInterval;
   for(int i = 1; i < retryTimes; i++)
   {
    schedule[i] = schedule[i - 1] + retransmitInterval * (int)System.Math.Pow(2.0, i - 1);
   }
  }
  return schedule;
 }

 /// <summary>
 /// Applies only outside classic mode. For example, success on the third attempt of the default
 /// schedule stores 2000 as the next base.
 /// </summary>
 private void SaveRetransmitInterval(int interval)
 {
  bool notClassic = !classicMode;
  if(!notClassic)
  {
   return;
  }
  retransmitInterval = interval;
  retransmitIntervalExpiry = ArrayUtil.L() + 600000L;
 }

 private void AddThirdPartyAuthorization(StunMessage message)
 {
  byte[] token = null;
  // If SW is true for both the token and the key, nothing is added; if it is true for just one,
  // error 2009 names it. Otherwise Sa converts both, oA receives the key, the token is added under
  // type 27, and oz receives 32814.
  bool flag = CryptoUtil.SW(accessToken) && CryptoUtil.SW(sessionKey);
  if(flag)
  {
   return;
  }
  flag = !CryptoUtil.SW(accessToken);
  if(!flag)
  {
   throw new AuthMechanismException(2009, "OAuthAccessToken is required for OAuth.");
  }
  flag = !CryptoUtil.SW(sessionKey);
  if(!flag)
  {
   throw new AuthMechanismException(2009, "OAuthSessionKey is required for OAuth.");
  }
  token = CryptoUtil.Sa(accessToken);
  byte[] key = CryptoUtil.Sa(sessionKey);
  message.oA(key);
  message.f(27, token);
  message.oP(EmptyBytes.b);
  message.oz(32814);
 }

 protected internal virtual void HandleResponse(byte[] packet)
 {
  bool flag = CF() < 3;
  if(!flag)
  {
   traceItems.O();
   traceItems.KJ(packet);
   NotifyLog(3, traceItems.u(), "RECEIVED");
  }
  StunMessage response = new StunMessage();
  byte[] key = null;
  // A key for B() is derived from realm, username, password and an optional session key, but only
  // when realm and nonce are both non-empty.
  flag = realm == null || realm.Length <= 0 || nonce == null || !(nonce.Length > 0);
  if(!flag)
  {
   byte[] session = CryptoUtil.SW(sessionKey) ? null : CryptoUtil.Sa(sessionKey);
   key = StunMessage.m(realm, username, password, session, classicMode);
  }
  response.B(packet, classicMode, key);
  if(!classicMode)
  {
   int count = response.n().Count;
   thirdPartyAttribute = EmptyBytes.b;
   for(int i = 0; i < count; i++)
   {
    StunAttribute attribute = (StunAttribute)(response.n()[i]);
    // Attributes named Unassigned go to OnUnknownAttribute. If K() marks one mandatory and no
    // handler set handled[0], error 2001 stops the parse before any transaction state changes.
    flag = !attribute.n().Equals("Unassigned");
    if(!flag)
    {
     bool[] handled = new bool[1];
     OnUnknownAttribute(attribute.f(), attribute.u(), attribute.K(), handled);
     flag = !attribute.K() || handled[0];
     if(!flag)
     {
      OnError(2001, "Received an Unknown Attribute(" + attribute.f() + ") and unhandled.");
      NotifyLog(1, "Received an Unknown Attribute(" + attribute.f() + ") and unhandled.", "RECEIVED");
      ReceiveBuffer.v();
      return;
     }
    }
    else
    {
     // For type 32814 the listener fills the one-element arrays. The token, username, session key
     // and lifetime are stored only if all three strings pass the SW checks.
     flag = !(attribute.f() == 32814);
     if(!flag)
     {
      thirdPartyAttribute = response.W();
      NotifyLog(1, "Received an Third-Party Authorization attribute, you need to fill in the parameters", "RECEIVED");
      string[] accessTokens = new string[1];
      string[] usernames = new string[1];
      string[] sessionKeys = new string[1];
      long[] lifetimes = new long[] {lifetime};
      OnPermissionsLoaded(accessTokens, usernames, sessionKeys, lifetimes, thirdPartyAttribute);
      flag = !CryptoUtil.SW(accessTokens[0]) && !CryptoUtil.SW(usernames[0]) && !CryptoUtil.SW(sessionKeys[0]);
      if(!flag)
      {
       OnError(2001, "Received an Third-Party Authorization attribute, but customer not provoide the necessary attributes.");
      }
      else
      {
       SetAccessToken(accessTokens[0]);
       SetUsername(usernames[0]);
       SetSessionKey(sessionKeys[0]);
       SetLifetime(lifetimes[0]);
      }
     }
    }
   }
  }
  ReceiveBuffer.v();
  flag = !(requestState == 2);
  if(!flag)
  {
   return;
  }
  // With a request pending, the reply ends SendMessage's wait and is kept only if valid; with none
  // pending, it is stored as is.
  flag = !IsPending;
  if(!flag)
  {
   responseReceived = true;
   IsValidResponse = ValidateResponse(response, packet);
   if(IsValidResponse)
   {
    ResponseMessage = response;
   }
  }
  else
  {
   ResponseMessage = response;
  }
  // The nonce and realm from a 401 reply are saved for SendRequest's retry and later BuildMessage
  // calls.
  flag = !(response.I() == 401);
  if(!flag)
  {
   nonce = response.H();
   realm = response.c();
  }
  // When Q() has all bits of 23 set, the address from attribute 18 and the fp() data go to
  // OnPeerAddressReceived. Otherwise the listener gets Q() & 15, the indication bit 16, the
  // transaction ID, and the error code and reason.
  flag = !((response.Q() & 23) == 23);
  if(!flag)
  {
   int[] port = new int[1];
   string address = response.m(18, "XOR Peer address", port);
   byte[] data = response.fp();
   OnPeerAddressReceived(address, port[0], data);
  }
  else
  {
   NotifyMappedAddress(response.Q() & 15, (response.Q() & 16) > 0, CryptoUtil.Sx(response.f()), response.I(), response.t());
  }
 }

 protected internal void Trace(string message, string direction)
 {
  this.NotifyLog(3, message, direction);
 }

 protected internal virtual void NotifyLog(int level, string message, string direction)
 {
  // A message is forwarded only when CF() is at least its level; Trace uses level 3.
  bool skip = CF() < level || listener == null;
  if(!skip)
  {
   listener.b(level, message, direction);
  }
 }

 /// <summary>
 /// A reply must carry the current TransactionId. It is then accepted when SW(fQ()) is true;
 /// otherwise t() is reported as error 2001.
 /// </summary>
 private bool ValidateResponse(StunMessage response, byte[] packet)
 {
  bool valid;
  bool flag = ByteBuffer.z(TransactionId, response.f());
  if(!flag)
  {
   OnError(2001, "Ignore the invalid STUN response packet (TransactionID=" + CryptoUtil.Sx(response.f()) + ").");
   valid = false;
  }
  else
  {
   flag = CryptoUtil.SW(response.fQ());
   if(!flag)
   {
    OnError(2001, response.t());
    valid = false;
   }
   else
   {
    valid = true;
   }
  }
  return valid;
 }

 /// <summary>
 /// Sends a default request through SendMessage. Any exception, including the final timeout, is
 /// reported and turned into false.
 /// </summary>
 private bool RunTestI()
 {
  int[] port = new int[1];
  LogInfo("Start do testI...");
  StunMessage request = new StunMessage();
  bool succeeded;
  try
  {
   SendMessage(request);
   LogInfo("Succeed on doing testI. MappedAddress(" + request.oJ(port) + ":" + port[0] + ")");
   succeeded = true;
  }
  catch(System.Exception ex)
  {
   OnError(2002, "TestI failed: " + AuthMechanismException.v(ex));
   LogInfo("Failed to do testI, Error:" + AuthMechanismException.v(ex));
   succeeded = false;
  }
  return succeeded;
 }

 private bool RunTestII()
 {
  int[] port = new int[1];
  LogInfo("Start do testII...");
  StunMessage request = new StunMessage();
  request.Q(true, true);
  bool succeeded;
  try
  {
   SendMessage(request);
   LogInfo("Succeed on doing testII. MappedAddress(" + request.oJ(port) + ":" + port[0] + ")");
   succeeded = true;
  }
  catch(System.Exception ex)
  {
   OnError(2002, "TestII failed: " + AuthMechanismException.v(ex));
   LogInfo("Failed to do testII, Error:" + AuthMechanismException.v(ex));
   succeeded = false;
  }
  return succeeded;
 }

 private bool RunTestIII()
 {
  int[] port = new int[1];
  LogInfo("Start do testIII...");
  StunMessage request = new StunMessage();
  request.Q(false, true);
  bool succeeded;
  try
  {
   SendMessage(request);
   LogInfo("Succeed on doing testIII. MappedAddress(" + request.oJ(port) + ":" + port[0] + ")");
   succeeded = true;
  }
  catch(System.Exception ex)
  {
   OnError(2002, "TestIII failed: " + AuthMechanismException.v(ex));
   LogInfo("Failed to do testIII, Error:" + AuthMechanismException.v(ex));
   succeeded = false;
  }
  return succeeded;
 }


}

}
