/*
 * Runs one HTTP request on a pooled client connection and turns its outcome into driver errors and
 * log output. SendRequest goes to ExecuteRequest, which opens a tracing span and calls
 * PerformRequest. PerformRequest takes one of two paths. When a transport exists it sends a
 * payload through it. Otherwise it configures the pooled client (SSL, authentication, logging,
 * proxy, firewall) and calls the client send method that matches the verb. While the request runs,
 * the internal On* callbacks record the status, headers and cookies, pass events to whichever
 * listener is set, and feed body bytes to the log buffers and the error handler. CheckResponse and
 * ThrowHttpError turn failures into exceptions. The finally block in ExecuteRequest clears both
 * listeners and releases the connection, so listeners must be set again before every send.
 */
using System;
using System.Collections.Generic;
using System.Text;

namespace SqlNormalization {
  internal class HttpRequestHandler {

#region Constructors
    /// <summary>
    /// Initializes a new instance of the HttpRequestHandler class
    /// </summary>
    public HttpRequestHandler(SettingsProvider settings) : this(settings, settings.rb()) {}

    /// <summary>
    /// Sets up the per-request state: a timeout watcher bound to this handler and a fresh id from
    /// the shared counter. responseCapture and transport are exclusive. A non-null settings.pr()
    /// creates a capture and no transport. Only when pr() is null and settings.LN() is non-empty is
    /// a TransportClient created. When both stay null, PerformRequest uses the live client path.
    /// The one-argument constructor passes settings.rb() as sharedConnection.
    /// </summary>
    public HttpRequestHandler(SettingsProvider settings, bool sharedConnection) {
      timeoutWatcher = new TimeoutWatcher(this);
      this.settings = settings;
      this.sharedConnection = sharedConnection;
      requestId = NextRequestId();
      if (settings.pr() != null) {
        responseCapture = new ResponseCapture(settings.pr());
      } else if (!StringHelper.IsNullOrEmpty(settings.LN())) {
        transport = new TransportClient(settings);
      }
      logger = settings.pL();
    }
#endregion

    /// <summary>
    /// connection comes from ConnectionPool2 and client from connection.ConfigureBuilder.
    /// ReleaseConnection sets both back to null, and a null client makes EnsureClient build them
    /// again on the next send.
    /// </summary>
    private ConnectionContext3 connection = null;
    private ConnectionStringBuilder client = null;
    private TimeoutWatcher timeoutWatcher = null;
    private ResponseCapture responseCapture;
    private ConnectionCallbacks primaryListener = null;
    private IReportWriter secondaryListener = null;
    /// <summary>
    /// Starts as the no-op instance. ConfigureSsl replaces it with settings.pp(), and
    /// OnDataReceived always lets it adjust the accept flag after the built-in chain check.
    /// </summary>
    private DataInterceptor certificateValidator = NoOpCertificateValidator.Instance;
    private TransportClient transport;
    private string offlineContentType;
    private string requestMethod;
    private bool requestIsBinary = false;
    private bool responseIsBinary = false;
    /// <summary>
    /// Written by SetLastError and OnTrace. GetStatusCode falls back to lastErrorCode while
    /// statusCode is still 0, meaning no status line has been received.
    /// </summary>
    private string lastErrorDescription = "";
    private int lastErrorCode = 0;
    private string statusText = "";
    /// <summary>
    /// Encodes bodyText, multipart field text and the boundary bytes. ConfigureCharset overwrites
    /// it with settings.C(), and EnsureClient reapplies that value when it is non-empty.
    /// </summary>
    private string charset = "utf-8";
    private string bodyText = null;
    private byte[] bodyBytes = null;
    private string httpVersion = "1.1";
    private int statusCode = 0;
    /// <summary>
    /// Set from settings.f() and settings.S() in ConfigureSsl. ProcessData and FinishLogging redact
    /// logged body text only while the matching flag is true and the body is not being logged in
    /// hex mode.
    /// </summary>
    private bool redactRequest = false;
    private bool redactResponse = false;
    private PropertyBag cookies = new PropertyBag();
    private PropertyBag responseHeaders = new PropertyBag();
    /// <summary>
    /// BuildUploadBody appends these bytes after the form fields, and only when the array is
    /// non-empty.
    /// </summary>
    private byte[] uploadContent = new byte[0];
    private IList<HttpRequestHandler.FormPart> formParts = new ItemCollection<HttpRequestHandler.FormPart>();
    /// <summary>
    /// Delimiter bytes written at the start of every multipart body and again after each field.
    /// BuildMultipartFields converts them to text with the request charset, while the body builders
    /// copy them in as raw bytes.
    /// </summary>
    private static byte[] boundaryBytes = new byte[] {
        45, 45, 35, 35, 35, 35, 67, 68,
        97, 116, 97, 46, 73, 72, 116, 116,
        112, 83, 101, 114, 118, 105, 99, 101,
        46, 66, 111, 117, 110, 100, 97, 114,
        121, 46, 67, 68, 97, 116, 97, 46,
        73, 72, 116, 116, 112, 83, 101, 114,
        118, 105, 99, 101, 35, 35, 35, 35
    };
    /// <summary>
    /// Built by ConfigureLogging from rule pairs in settings. RedactUrl dereferences
    /// requestRedactor without a null check, so any logging path that calls it needs
    /// ConfigureLogging to have run first.
    /// </summary>
    private PageState requestRedactor = null;
    private PageState responseRedactor = null;
    /// <summary>
    /// Status codes from settings.pq(). ProcessData checks a response against this list only while
    /// logResponseOnlyForCodes is true.
    /// </summary>
    private ItemCollection<string> loggedStatusCodes = null;
    private EvdeFen.Sql.ILogger logger = null;
    /// <summary>
    /// Nullable switches. A null logRequestData means request bodies are not logged. A null
    /// logResponseOnlyForCodes means response bodies are logged whatever the status.
    /// </summary>
    private bool? logRequestData = null;
    private bool? logResponseOnlyForCodes = null;
    private string requestId = null;
    private string connectionId = null;
    private string queryId = null;
    /// <summary>
    /// Created only when the settings logger has level 3 enabled for HttpGeneral. Every AppendLog
    /// and flush path returns early while these are null.
    /// </summary>
    private HttpRequestHandler.LogBuffer requestLog = null;
    private HttpRequestHandler.LogBuffer responseLog = null;
    private bool sharedConnection = false;
    private SettingsProvider settings = null;
    /// <summary>
    /// Shared by all instances. NextRequestId reads and advances it only while holding counterLock,
    /// so concurrent handlers each get their own id.
    /// </summary>
    private static int requestCounter = 0;
    private static object counterLock = new object();
    /// <summary>
    /// OnStatusReceived sets this to false during the first 401 rounds of an authentication
    /// handshake. Every callback checks it before forwarding, so listeners do not see those
    /// challenge rounds.
    /// </summary>
    private bool forwardEvents = true;
    private string certificateSubject = "";
    private string certificateIssuer = "";
    /// <summary>
    /// Static and encoded only once, by the first ConfigureLogging call that finds it null. Every
    /// later instance shares the same bytes.
    /// </summary>
    private static byte[] redactedNotice = null;
    private bool hasErrorHandler = false;
    /// <summary>
    /// Deferred failures. CheckResponse and ProcessData fill them while events arrive, and
    /// PerformRequest throws them after the send returns. pendingError is always thrown before
    /// pendingStatusError.
    /// </summary>
    private CodedException pendingError = null;
    private CodedException pendingStatusError = null;
    /// <summary>
    /// Filled by OnHeader only in transport mode, from names carrying the offline prefixes. The
    /// logging code falls back to them when the client returns no sent or received headers.
    /// </summary>
    private SqlTextBuilder offlineResponseHeaders = new SqlTextBuilder();
    private SqlTextBuilder offlineRequestHeaders = new SqlTextBuilder();
    private string errorMessage;
    private ErrorHandler errorHandler;
    /// <summary>
    /// Counts 401 responses seen by OnStatusReceived. SetLastError and OnNotice reset it to 0.
    /// PerformRequest and LogHeaders compare it to decide on a resend and on rechecking the
    /// response.
    /// </summary>
    private int authAttempts = 0;
    /// <summary>
    /// responseChecked stops CheckResponse from running twice for one response. requestStarted
    /// records that the request headers were logged. closeConnection tells ReleaseConnection to
    /// discard the connection instead of returning it to the pool. responseHeadersLogged stops the
    /// response headers from being logged twice.
    /// </summary>
    private bool responseChecked;
    private bool requestStarted;
    private bool closeConnection;
    private bool responseHeadersLogged;
    private MetadataScope span = null;

    /// <summary>
    /// Collects request or response body bytes, up to the 8192-byte array, before writing them to
    /// the logger in one message. Mode 1 writes a hex dump and Mode 0 writes text made by
    /// StringHelper.Qz. Offset counts the bytes collected so far.
    /// </summary>
    internal sealed class LogBuffer {
      public EvdeFen.Sql.ILogModule LogModule;
      public int Offset = 0;
      public byte[] Data = new byte[8192];
      public int Mode = 0;

      /// <summary>
      /// Logs Data from 0 up to Offset without resetting Offset. AppendLog, LogHeaders, LogRedirect
      /// and RedactLog reset it before the buffer is reused.
      /// </summary>
      public void FlushTo(int level, EvdeFen.Sql.ILogger logger) {
        if (logger == null || !logger.IsEnabled(level, this.LogModule)) {
          return;
        }
        SqlTextBuilder text = new SqlTextBuilder();
        if (this.Mode == 1) {
          text.Append(ToHexDump(Data, 0, Offset));
        } else {
          text.Append(StringHelper.Qz(Data, 0, Offset));
        }
        logger.Log(level, this.LogModule, text.ToString());
      }

      /// <summary>
      /// Logs a caller's slice at once in the buffer's current Mode without touching Data.
      /// AppendLog uses it for chunks at least as long as the whole buffer.
      /// </summary>
      public void AppendLogged(int level, EvdeFen.Sql.ILogger logger, byte[] data, int offset, int length) {
        if (logger == null || !logger.IsEnabled(level, this.LogModule)) {
          return;
        }
        SqlTextBuilder text = new SqlTextBuilder();
        if (this.Mode == 1) {
          text.Append(ToHexDump(data, offset, length));
        } else {
          text.Append(StringHelper.Qz(data, offset, length));
        }
        logger.Log(level, this.LogModule, text.ToString());
      }

      /// <summary>
      /// Always logs as text, whatever Mode is. AppendLog uses it for unbuffered writes such as
      /// formatted exception messages.
      /// </summary>
      public void AppendRaw(int level, EvdeFen.Sql.ILogger logger, byte[] data, int offset, int length) {
        if (logger == null || !logger.IsEnabled(level, this.LogModule)) {
          return;
        }
        SqlTextBuilder text = new SqlTextBuilder();
        text.Append(StringHelper.Qz(data, offset, length));
        logger.Log(level, this.LogModule, text.ToString());
      }

      /// <summary>
      /// Writes each byte as two uppercase hex digits and a space, starting a new line every 16
      /// bytes after an opening CRLF. For example, 20 bytes give a first line of 16 values and a
      /// second line of 4.
      /// </summary>
      private string ToHexDump(byte[] data, int start, int end) {
        SqlTextBuilder text = new SqlTextBuilder("\r\n");
        int index = start;
        int column = 0;
        while (index < end) {
          if (column >= 16) {
            text.Append("\r\n");
            column = 0;
          }
          text.Append(data[index].ToString("X02")).Append(" ");
          column++;
          index++;
        }
        return text.ToString();
      }

      public LogBuffer() : base() {
      }
    }

    /// <summary>
    /// One form field. The body builders add a base64 Content-Transfer-Encoding header for byte[]
    /// values and treat any other value as text.
    /// </summary>
    internal sealed class FormPart {
      public string Name;
      public object Value;
    }

    /// <summary>
    /// Calls gR, C and K on whichever of client, transport and responseCapture exist. Unlike
    /// ResetState and ExecuteRequest, it does not hand the connection back to ConnectionPool2.
    /// </summary>
    public void Close() {
      if (client != null) {
        client.gR();
      }
      if (transport != null) {
        transport.C();
      }
      if (responseCapture != null) {
        responseCapture.K();
      }
    }

    // Make the request and log statements
    public void SendRequest(string method) {
      // Listeners and the pooled connection are released in ExecuteRequest's finally block, so
      // each call to this method needs its listener set again first.
      ExecuteRequest(method);
    }

    /// <summary>
    /// Clearing transport makes every later send take the live client path in PerformRequest.
    /// ReleaseConnection also sets client to null, so the next send acquires a connection again.
    /// </summary>
    public void ResetState() {
      primaryListener = null;
      secondaryListener = null;
      transport = null;
      client = null;
      this.ReleaseConnection();
    }

    // Push the status code to the error struct if there is an exception
    public EvdeFen.Sql.ErrorRecord.Builder BuildErrorRecord(bool withStatus) {
      EvdeFen.Sql.ErrorRecord.Builder builder = settings.Iq(requestMethod);
      if (withStatus && statusCode != 0) {
        builder.WithProperty("http.status_code", statusCode.ToString());
        builder.WithProperty("exception.code", statusCode.ToString());
        int code = ErrorCodeMapper.v(statusCode, -1);
        if (code != -1) {
          builder.WithCode(code);
        }
      }
      return builder;
    }

    // Push the status code to the error struct if there is an exception
    public EvdeFen.Sql.ErrorRecord.Builder CreateErrorBuilder() {
      return BuildErrorRecord(true);
    }

    // Retrieve content type
    public string GetContentType() {
      // OnHeader stores every header under its lowercased name, so the lookup uses "content-type".
      // A value that is missing or not a string yields null.
      object value = responseHeaders.I("content-type");
      return (value is string) ? (string)value : null;
    }

    public int GetStatusCode() {
      // statusCode stays 0 until OnStatusReceived runs. Before that, the last error code from
      // SetLastError or OnTrace is reported instead.
      return (statusCode != 0) ? statusCode : lastErrorCode;
    }

    public string GetStatusText() {
      return StringHelper.QT(statusText, lastErrorDescription);
    }

    public string GetRequestBody() {
      // Returns bodyText when it is non-empty. If bodyText is null or empty and form parts exist,
      // the parts are joined as a query string. If there are no parts either, bodyText is returned
      // as it is, null or "".
      return (bodyText == null || bodyText.Equals("")) ? ((formParts.Count > 0) ? BuildQueryString(formParts) : bodyText) : bodyText;
    }

    public void SetBodyText(string text) {
      bodyText = text;
    }

    public void SetBodyBytes(byte[] data) {
      bodyBytes = data;
    }

    /// <summary>
    /// The two setters keep at most one listener: setting one clears the other. AcquireConnection
    /// and ConfigureDefaults read secondaryListener, so it must be set before the send.
    /// </summary>
    public void SetPrimaryListener(ConnectionCallbacks listener) {
      primaryListener = listener;
      secondaryListener = null;
    }

    /// <summary>
    /// A non-null secondary listener adds "-en" to the shared pool key and turns
    /// ReduceMemoryAllocation on in ConfigureDefaults.
    /// </summary>
    public void SetSecondaryListener(IReportWriter listener) {
      primaryListener = null;
      secondaryListener = listener;
    }

    // Authentication types
    // 0=Basic, 1=Digest, 3=None, 4=NTLM, 5=Negotiate
    private void ConfigureAuthentication(SettingsProvider p) {
      // Matches p.p() against the scheme names with StringHelper.QN and passes the number from the
      // table above to client.bb. A name that matches none leaves bb uncalled. The
      // negotiate/kerberos branch also works out realm, KDC, TGS host, encryption types and a
      // diagnostic log. The SPN, token, cache and keytab values after the scheme block are sent
      // for every scheme. User and password are applied last, because ShouldSetUser reads back
      // client.e().
      bool hasServiceName = false;
      string user = p.rj();
      // The value sent is the inverse of p.Lj(): true when p.Lj() is false.
      bool useNtlmV2 = !p.Lj();
      client.nS("UseNTLMv2=" + useNtlmV2);
      if (!StringHelper.IsNullOrEmpty(p.p())) {
        if (StringHelper.QN(p.p(), "basic")) {
          client.bb(0);
        } else if (StringHelper.QN(p.p(), "digest")) {
          client.bb(1);
        } else if (StringHelper.QN(p.p(), "none")) {
          client.bb(3);
        } else if (StringHelper.QN(p.p(), "ntlm")) {
          // Only when the connection reports IsReadyForPost, settings contain PreAuthenticate=true
          // and client.P() is non-empty: the client value is cleared with c("") and
          // PreAuthenticate=false is sent before the scheme is set to 4.
          if (this.connection.IsReadyForPost() && p.MG("PreAuthenticate=true")) {
            if (!StringHelper.IsNullOrEmpty(client.P())) {
              client.c("");
              client.nS("PreAuthenticate=false");
            }
          }
          client.bb(4);
        } else if (StringHelper.QN(p.p(), "negotiate") || StringHelper.QN(p.p(), "kerberos")) {
          // Both "negotiate" and "kerberos" map to scheme 5. hasServiceName records whether p.Lb()
          // is set, which controls the realm suffix on the user and whether the diagnostic block
          // is logged.
          client.bb(5);
          if (!StringHelper.IsNullOrEmpty(p.Lb())) {
            hasServiceName = true;
          }
          KerberosSession kerberos = new KerberosSession();
          string realm = null;
          // An explicit p.LI() wins. Otherwise kerberos.S() supplies the realm, and if it throws,
          // the failure is logged at level 1 and realm stays null, so no suffix is added below.
          if (!StringHelper.IsNullOrEmpty(p.LI())) {
            realm = p.LI();
          } else {
            try {
              realm = kerberos.S();
            } catch (System.Exception ex) {
              if (logger != null) {
                logger.Log(1, LogModule.HttpKerberos.WithConnId(connectionId).WithQryId(queryId), "Parse krb5conf Realm failed. Exception: {0}", StringHelper.GetMessage(ex));
              }
            }
          }
          if (!StringHelper.IsNullOrEmpty(realm)) {
            if (hasServiceName && !StringHelper.IsNullOrEmpty(user) && user.IndexOf('@') < 0) {
              user = user + "@" + realm;
            }
          }
          //  kerberos kdc
          string kdc = null;
          // An explicit p.LW() wins. Otherwise the first entry returned by kerberos.c(realm) is
          // used. If that lookup throws, kdcList stays the empty list created above, so no KDC is
          // sent.
          if (!StringHelper.IsNullOrEmpty(p.LW())) {
            kdc = p.LW();
          } else {
            ItemCollection<string> kdcList = new ItemCollection<string>();
            try {
              kdcList = kerberos.c(realm);
            } catch (System.Exception ex) {
              if (logger != null) {
                logger.Log(1, LogModule.HttpKerberos.WithConnId(connectionId).WithQryId(queryId), "Parse krb5conf KDC failed. Exception: {0}", StringHelper.GetMessage(ex));
              }
            }
            if (kdcList.GetCount() > 0) {
              kdc = kdcList.ItemAt(0);
            }
          }
          if (!StringHelper.IsNullOrEmpty(kdc)) {
            if (logger != null) {
              logger.Log(2, LogModule.HttpKerberos.WithConnId(connectionId).WithQryId(queryId), "KDC for Realm {0}: {1}", realm, kdc);
            }
            int kdcPort = 88;
            string kdcHost;
            // When StringHelper.uT returns exactly two parts for ":", the second, trimmed, is
            // parsed as the port with 88 as the fallback. Any other count uses the first part
            // alone as the host and keeps port 88.
            string[] kdcParts = StringHelper.uT(kdc, ":");
            if (kdcParts.Length == 2) {
              kdcHost = kdcParts[0].Trim();
              kdcPort = StringHelper.ParseInt(kdcParts[1].Trim(), 88);
            } else {
              kdcHost = kdcParts[0].Trim();
            }
            client.nS("KerberosKDC=" + kdcHost);
            client.nS("KerberosKDCPort=" + kdcPort);
          }
          if (!StringHelper.IsNullOrEmpty(p.LG())) {
            client.nS("KerberosServiceRealm=" + p.LG());
          }
          if (!StringHelper.IsNullOrEmpty(p.Lf())) {
            if (logger != null) {
              logger.Log(2, LogModule.HttpKerberos.WithConnId(connectionId).WithQryId(queryId), "KDC for Realm {0}: {1}", p.LG(), p.Lf());
            }
            // Same host and port handling as for the KDC: exactly two parts give an explicit port
            // parsed with fallback 88, and anything else keeps 88.
            string[] tgsParts = StringHelper.uT(p.Lf(), ":");
            int tgsPort = 88;
            string tgsHost;
            if (tgsParts.Length == 2) {
              tgsHost = tgsParts[0].Trim();
              tgsPort = StringHelper.ParseInt(tgsParts[1].Trim(), 88);
            } else {
              tgsHost = tgsParts[0].Trim();
            }
            client.nS("KerberosTGSKDCHost=" + tgsHost);
            client.nS("KerberosTGSKDCPort=" + tgsPort);
          }
          // Writes kerberos.x() back into the settings object through p.aM when no encryption
          // types are configured. The value then persists in settings and is read again just
          // below.
          if (StringHelper.IsNullOrEmpty(p.Lh())) {
            p.aM(kerberos.x());
          }
          if (!StringHelper.IsNullOrEmpty(p.Lh())) {
            client.nS("KerberosEncryptionTypes=" + p.Lh());
          }
          if (p.Lx()) {
            client.nS("KerberosUseTCP=True");
          }
          // Built only when a service name is set and level 2 is enabled. It reports the
          // credential source in priority order: KRB5CCNAME when it matches p.Lt() and passes
          // StringHelper.W, then p.Lt() itself, then the keytab p.La(), and otherwise "Password".
          // ShouldSetUser and ShouldSetPassword follow the same order.
          if (hasServiceName && logger != null && logger.IsEnabled(2, LogModule.HttpKerberos)) {
            SqlTextBuilder log = new SqlTextBuilder();
            log.Append("[Kerberos Log] ");
            log.Append("KerberosUser: ").Append(user).Append(", ").Append("Kerberos AuthType: ");
            bool usedEnvironmentCache = false;
            string environmentCache;
            try {
              // Reading the environment variable may throw. The exception text is then added to
              // the log line, and the variable is treated as absent.
              environmentCache = System.Environment.GetEnvironmentVariable("KRB5CCNAME");
            } catch (System.Exception ex) {
              log.Append(StringHelper.GetMessage(ex));
              environmentCache = null;
            }
            if (!StringHelper.IsNullOrEmpty(environmentCache) && StringHelper.QN(environmentCache, p.Lt())) {
              if (StringHelper.W(environmentCache)) {
                log.Append("Credentials Cache File [").Append(environmentCache).Append("], ");
                usedEnvironmentCache = true;
              } else {
                logger.Log(2, LogModule.HttpKerberos.WithConnId(connectionId).WithQryId(queryId), "The credentials cache file specified by the KRB5CCNAME environment variable does not exist.");
              }
            }
            if (!usedEnvironmentCache) {
              bool usedTicketCache = false;
              if (!StringHelper.IsNullOrEmpty(p.Lt())) {
                if (StringHelper.W(p.Lt())) {
                  log.Append("Credentials Cache File [").Append(p.Lt()).Append("], ");
                  usedTicketCache = true;
                } else {
                  logger.Log(2, LogModule.HttpKerberos.WithConnId(connectionId).WithQryId(queryId), "The credentials cache file specified by the KerberosTicketCache property does not exist.");
                }
              }
              if (!usedTicketCache && !StringHelper.IsNullOrEmpty(p.La())) {
                log.Append("Keytab File [").Append(p.La()).Append("], ");
              } else {
                log.Append("Password").Append(" ");
              }
            }
            if (!StringHelper.IsNullOrEmpty(p.LG())) {
              log.Append("KerberosServiceSPN: ").Append(p.Lb() + "@" + p.LG()).Append(", ");
            } else {
              // Without a service realm, the SPN shown pairs the service name with the realm
              // worked out above, which may be null.
              log.Append("KerberosServiceSPN: ").Append(p.Lb() + "@" + realm).Append(", ");
            }
            if (!StringHelper.IsNullOrEmpty(p.Lh())) {
              log.Append("Kerberos encryption types: " + p.Lh());
            }
            logger.Log(2, LogModule.HttpKerberos.WithConnId(connectionId).WithQryId(queryId), log.ToString());
          }
          // When p.LO() is set, a fixed 24-byte array, filled at offsets 0 and 20 through
          // StringHelper.z and converted with ug and pc, is sent as KerberosGSSChecksum together
          // with the auto-refresh and internal flags.
          if (p.LO()) {
            SqlTextBuilder checksum = new SqlTextBuilder();
            byte[] checksumBytes = new byte[24];
            StringHelper.z(16L, checksumBytes, 0, 4);
            StringHelper.z(62L, checksumBytes, 20, 4);
            checksum.Append(StringHelper.pc(StringHelper.ug(checksumBytes, false), "utf-8"));
            client.nS("KerberosGSSChecksum=" + checksum.ToString());
            client.nS("KerberosAutoRefreshToken=true");
            client.nS("useInternalKerberos=true");
          }
          // Sent after every other negotiate/kerberos setting, whichever credential source was
          // chosen.
          client.nS("PreAuthenticate=true");
          client.nS("KerberosMaxAuthRetryCount=3");
        }
      }
      // Sent for any scheme whenever p.Lb() is set. The '@' test uses > 0, so a value that starts
      // with '@' is passed unchanged.
      if (!StringHelper.IsNullOrEmpty(p.Lb())) {
        string serviceName = p.Lb();
        //  if servicename contains @host, extract the servicename without host 
        if (serviceName.IndexOf('@') > 0) {
          serviceName = StringSlicer.n(serviceName, 0, serviceName.IndexOf('@'));
        }
        client.nS("KerberosSPN=\"" + serviceName + "\"");
      }
      if (!StringHelper.IsNullOrEmpty(p.LS())) {
        client.nS("KerberosToken=\"" + p.LS() + "\"");
      }
      if (!StringHelper.IsNullOrEmpty(p.Lt())) {
        client.nS("KerberosCredentialsCacheFile=\"" + p.Lt() + "\"");
      }
      if (!StringHelper.IsNullOrEmpty(p.La())) {
        client.nS("KerberosKeytabFile=\"" + p.La() + "\"");
      }
      // For scheme 5, a configured ticket cache (p.Lt()) means the user name is not passed. The
      // password is also withheld when a keytab is configured. For other schemes, any non-empty
      // value is passed.
      if (this.ShouldSetUser(user, client.e(), p)) {
        client.nJ(user);
      }
      if (ShouldSetPassword(p.pC(), client.e(), p)) {
        client.DY(p.pC());
      }
    }

    private bool ShouldSetUser(string user, int authScheme, SettingsProvider p) {
      return !StringHelper.IsNullOrEmpty(user) && (authScheme != 5 || StringHelper.IsNullOrEmpty(p.Lt()));
    }

    private bool ShouldSetPassword(string password, int authScheme, SettingsProvider p) {
      return !StringHelper.IsNullOrEmpty(password) && (authScheme != 5 || (StringHelper.IsNullOrEmpty(p.Lt()) && StringHelper.IsNullOrEmpty(p.La())));
    }

    private void ConfigureLogging(SettingsProvider p) {
      // Redaction rules arrive as a flat list read two entries at a time, entries i and i+1 per
      // rule. A four-entry list therefore gives two rules.
      requestRedactor = new PageState();
      requestRedactor.y(p.pa());
      ItemCollection<string> requestRules = p.px();
      for (int i = 0; i < requestRules.GetCount(); i += 2) {
        requestRedactor.c(requestRules.ItemAt(i), requestRules.ItemAt(i + 1));
      }
      responseRedactor = new PageState();
      responseRedactor.y(p.ph());
      ItemCollection<string> responseRules = p.pO();
      for (int i = 0; i < responseRules.GetCount(); i += 2) {
        responseRedactor.c(responseRules.ItemAt(i), responseRules.ItemAt(i + 1));
      }
      loggedStatusCodes = p.pq();
      // The logger checked here is the one from settings, while the verbosity comes from the
      // logger field copied in the constructor. For example, verbosity 3 is sent to the client as
      // LogLevel=2.
      if (p.pL() != null && p.pL().IsEnabled(0, LogModule.HttpGeneral)) {
        connectionId = p.V();
        queryId = p.m();
        client.nS("LogLevel=" + ToComponentLogLevel(logger.GetVerbosity()));
        if (redactedNotice == null) {
          redactedNotice = StringHelper.pe("Request may contain sensitive data and has been redacted.");
        }
        logRequestData = p.LC();
        logResponseOnlyForCodes = p.Lu();
        if (p.pL().IsEnabled(3, LogModule.HttpGeneral)) {
          requestLog = new HttpRequestHandler.LogBuffer();
          requestLog.LogModule = LogModule.HttpRequest.WithConnId(connectionId).WithQryId(queryId).WithModExtra(requestId);
          responseLog = new HttpRequestHandler.LogBuffer();
          responseLog.LogModule = LogModule.HttpResponse.WithConnId(connectionId).WithQryId(queryId).WithModExtra(requestId);
          // The request buffer switches to hex dump when p.I() or the Content-encoding header
          // names a compressed encoding, or when p.MI rejects the content type from p.W() or from
          // the Content-Type header. The response buffer starts in text mode, and LogHeaders may
          // switch it later.
          if (IsCompressedEncoding(p.I())) {
            requestLog.Mode = 1;
          } else if (IsCompressedEncoding(p.Mv("Content-encoding"))) {
            requestLog.Mode = 1;
          } else if (!p.MI(p.W())) {
            requestLog.Mode = 1;
          } else if (!p.MI(p.Mv("Content-Type"))) {
            requestLog.Mode = 1;
          }
          requestIsBinary = (requestLog.Mode != 0);
          responseIsBinary = (responseLog.Mode != 0);
          responseHeadersLogged = false;
        }
      }
    }

    private void ApplyOtherSettings(SettingsProvider p) {
      // Passes each entry of p.N() straight to client.nS, except the three security flags handled
      // by ApplySecuritySettings and LogHttpErrorTrace=true, which PerformRequest reads through
      // settings.MG. UsePlatformHTTPClient=true also adds KeepAlive=True. A null list is skipped.
      bool usePlatformClient = false;
      if (p.N() != null) {
        foreach (string setting in p.N()) {
          if (StringHelper.QN(setting, "UsePlatformHTTPClient=true")) {
            usePlatformClient = true;
          } else if (!StringHelper.QN(setting, "UseInternalSecurityAPI=true") && !StringHelper.QN(setting, "UseManagedSecurityAPI=true") && !StringHelper.QN(setting, "LogHttpErrorTrace=true")) {
            client.nS(setting);
          }
        }
      }
      if (usePlatformClient) {
        client.nS("KeepAlive=True");
      }
    }

    /// <summary>
    /// Hands the connection to ConnectionPool2 through L when closeConnection is set, which happens
    /// after a provider exception, a timeout or a redirect with settings.rI(), and through y
    /// otherwise. Setting client to null makes EnsureClient build the client again on the next
    /// send.
    /// </summary>
    private void ReleaseConnection() {
      if (this.connection != null) {
        ConnectionPool2 pool = ConnectionPool2.v();
        if (this.closeConnection) {
          pool.L(this.connection);
        } else {
          pool.y(this.connection);
        }
        client = null;
        this.connection = null;
      }
    }

    /// <summary>
    /// An empty auto-detect value counts as "false", and other values are lowercased. So "True"
    /// becomes "true", which skips the explicit proxy block and reaches De(true) instead.
    /// </summary>
    private void ConfigureProxy(SettingsProvider p) {
      string autoDetect = p.pu();
      if (StringHelper.IsNullOrEmpty(autoDetect)) {
        autoDetect = "false";
      } else {
        autoDetect = autoDetect.ToLower();
      }
      // The explicit proxy settings are applied only when a proxy host is given and auto-detect is
      // off. Unknown auth or mode names leave bq and bg uncalled.
      if (!StringHelper.IsNullOrEmpty(p.pD()) && !autoDetect.Equals("true")) {
        client.F(p.pD(), p.pj());
        if (!StringHelper.IsNullOrEmpty(p.pN())) {
          if (StringHelper.QN(p.pN(), "basic")) {
            client.bq(0);
          } else if (StringHelper.QN(p.pN(), "digest")) {
            client.bq(1);
          } else if (StringHelper.QN(p.pN(), "none")) {
            client.bq(3);
          } else if (StringHelper.QN(p.pN(), "ntlm")) {
            client.bq(4);
          } else if (StringHelper.QN(p.pN(), "negotiate")) {
            client.bq(5);
          }
        }
        if (!StringHelper.IsNullOrEmpty(p.pI())) {
          client.Dm(p.pI());
        }
        if (!StringHelper.IsNullOrEmpty(p.pm())) {
          client.DX(p.pm());
        }
        if (!StringHelper.IsNullOrEmpty(p.pE())) {
          client.nS("ProxyAuthorization=" + p.pE());
        }
        if (StringHelper.QN(p.pb(), "auto")) {
          client.bg(0);
        } else if (StringHelper.QN(p.pb(), "always")) {
          client.bg(1);
        } else if (StringHelper.QN(p.pb(), "never")) {
          client.bg(2);
        } else if (StringHelper.QN(p.pb(), "tunnel")) {
          client.bg(3);
        }
        if (!StringHelper.IsNullOrEmpty(p.pV())) {
          client.nS("ProxyExceptionsList=" + p.pV());
        }
      }
      if (autoDetect.Equals("true")) {
        client.nS("RaiseProxyReadErrors=false");
        client.De(true);
      }
    }

    /// <summary>
    /// Runs only when a firewall host is set: u() is called first, then host and port. Credentials
    /// are sent only when a firewall user is given. Type names none, tunnel, socks4 and socks5 map
    /// to 0 through 3, and any other name leaves bD uncalled.
    /// </summary>
    private void ConfigureFirewall(SettingsProvider p) {
      if (!StringHelper.IsNullOrEmpty(p.K())) {
        client.u();
        client.O(p.K());
        client.t(p.O());
        if (!StringHelper.IsNullOrEmpty(p.Ly())) {
          client.DH(p.Ly());
          client.P(p.x());
        }
        if (StringHelper.QN(p.Z(), "none")) {
          client.bD(0);
        } else if (StringHelper.QN(p.Z(), "tunnel")) {
          client.bD(1);
        } else if (StringHelper.QN(p.Z(), "socks4")) {
          client.bD(2);
        } else if (StringHelper.QN(p.Z(), "socks5")) {
          client.bD(3);
        }
      }
    }

    /// <summary>
    /// Calls transport.Y() when a transport exists, then copies settings.C() into charset even if
    /// it is null or empty.
    /// </summary>
    private void ConfigureCharset(SettingsProvider p) {
      if (transport != null) {
        transport.Y();
      }
      this.charset = p.C();
    }

    /// <summary>
    /// A client certificate is configured only when p.pZ() is set. The store type comes from
    /// p.rr(), or from p.rp() through StringHelper.xY when rr() is -1. If it is still -1, an error
    /// naming p.rp() is thrown. An empty password becomes "" and an empty subject becomes "*".
    /// </summary>
    private void ConfigureSsl(SettingsProvider p) {
      if (p.py() != null) {
        client.DW(p.py());
      }
      if (!StringHelper.IsNullOrEmpty(p.pZ())) {
        int storeType = p.rr() == -1 ? StringHelper.xY(p.rp()) : p.rr();
        string store = p.pZ();
        string password = StringHelper.IsNullOrEmpty(p.ry()) ? "" : p.ry();
        string subject = StringHelper.IsNullOrEmpty(p.rL()) ? "*" : p.rL();
        if (storeType == -1) {
          string messageKey = ExceptionFactory.O;
          object[] args = new object[] {
            p.rp()
          };
          throw ExceptionFactory.G(messageKey, args);
        }
        client.o(storeType, store, password, subject);
      }
      if (!StringHelper.IsNullOrEmpty(p.pK())) {
        SslConfigurator2.ApplySettingsLogged((object) client, p.pK(), logger);
      }
      certificateValidator = p.pp();
      redactRequest = p.f();
      redactResponse = p.S();
    }

    /// <summary>
    /// Builds the pool key from the URL, group name, certificate store, subject and p.E(). A shared
    /// connection without a group name throws. With a secondary listener, shared connections get
    /// "-en" appended, so they sit in a separate pool entry from those used without one.
    /// </summary>
    private ConnectionContext3 AcquireConnection(SettingsProvider p) {
      string groupName = p.j();
      string certStore = p.pZ();
      string certSubject = p.rL();
      string poolKey = ConnectionPool2.u(p.rV(), groupName, certStore, certSubject, p.E());
      if (sharedConnection && StringHelper.IsNullOrEmpty(groupName)) {
        throw ExceptionFactory.G(ExceptionFactory.w);
      }
      if (sharedConnection && secondaryListener != null) {
        poolKey = poolKey + "-en";
      }
      return ConnectionPool2.v().B(poolKey, sharedConnection);
    }

    /// <summary>
    /// Runs for every InitializeClient, including reused connections. The nD(60) call is followed
    /// later in InitializeClient by nD(p.rN()), so that second value is the one left in place.
    /// ReduceMemoryAllocation is true exactly when a secondary listener is set.
    /// </summary>
    private void ConfigureDefaults(SettingsProvider p) {
      client.nn(0L);
      client.nS("FireTransferForProxyAuthErrors=true");
      client.nS("SynchronizeEvents=false");
      client.nS("InBufferSize=" + p.ru());
      client.nS("SSLIncludeCertChain=True");
      if (StringHelper.IsNullOrEmpty(p.rD())) {
        // A custom UserAgent from p.rD() replaces this default whenever it is non-empty.
        client.nS("UserAgent=EvdeFen Data Provider Engine - www.vendor.example - gzip");
      } else {
        client.nS("UserAgent=" + p.rD());
      }
      client.nS("HTTPVersion=1.1");
      client.bw(1);
      client.nD(60);
      client.nS("AllowNTLMFallback=True");
      client.nS("ReduceMemoryAllocation=" + (secondaryListener != null));
    }

    /// <summary>
    /// Called only for connections that do not yet report IsReady(). It forwards the three security
    /// flags and every entry that starts HTTP2HeadersWithoutIndexing=, checked with QL and true.
    /// </summary>
    private void ApplySecuritySettings(SettingsProvider p) {
      foreach (string setting in p.N()) {
        if (StringHelper.QN(setting, "UsePlatformHTTPClient=true")) {
          client.nS("UsePlatformHTTPClient=true");
        } else if (StringHelper.QN(setting, "UseInternalSecurityAPI=true")) {
          client.nS("UseInternalSecurityAPI=true");
        } else if (StringHelper.QN(setting, "UseManagedSecurityAPI=true")) {
          client.nS("UseManagedSecurityAPI=true");
        } else if (StringHelper.QL(setting, "HTTP2HeadersWithoutIndexing=", true)) {
          client.nS(setting);
        }
      }
    }

    /// <summary>
    /// The order matters. The connection and client come first, since every later step writes to
    /// client. ConfigureAuthentication sets the scheme before it reads it back. ConfigureLogging
    /// uses client and logger. Proxy, firewall and other settings run only when the connection is
    /// not yet ready. Any exception, including the null-connection error, is rethrown through
    /// DriverErrors.ToOmException.
    /// </summary>
    private void InitializeClient(SettingsProvider p) {
      try {
        this.connection = this.AcquireConnection(p);
        if (this.connection == null) {
          throw DriverErrors.CreateDefault(ExceptionFactory.S(ExceptionFactory.u).BuildDefaults());
        }
        client = this.connection.ConfigureBuilder(timeoutWatcher);
        if (!this.connection.IsReady()) {
          this.ApplySecuritySettings(p);
        }
        this.ConfigureDefaults(p);
        this.ConfigureSsl(p);
        this.ConfigureAuthentication(p);
        this.ConfigureLogging(p);
        this.ConfigureCharset(p);
        client.nD(p.rN());
        if (!this.connection.IsReady()) {
          this.ConfigureProxy(p);
          this.ConfigureFirewall(p);
          this.ApplyOtherSettings(p);
        }
      } catch (System.Exception ex) {
        throw DriverErrors.ToOmException(ex);
      }
    }

    /// <summary>
    /// Does nothing while a client exists. Otherwise it reads the charset and both logging switches
    /// from settings before InitializeClient, then reapplies the non-null or non-empty ones
    /// afterwards, over the values ConfigureCharset and ConfigureLogging wrote.
    /// </summary>
    private void EnsureClient() {
      if (client == null) {
        string configuredCharset = settings.C();
        bool? logRequest = settings.LC();
        bool? logResponse = settings.Lu();
        this.InitializeClient(settings);
        if (!StringHelper.IsNullOrEmpty(configuredCharset)) {
          this.charset = configuredCharset;
        }
        if (logRequest != null) {
          logRequestData = logRequest.Value;
        }
        if (logResponse != null) {
          logResponseOnlyForCodes = logResponse.Value;
        }
      }
    }

    private void ExecuteRequest(string method) {
      // The span name joins the product prefix, ".http." and the lowercased method. GET, for
      // example, becomes "<prefix>.http.get". The URL is passed through UrlRedactor.m before it is
      // recorded.
      span = MetadataScopeFactory.v.m(ProductInfo.S + ".http." + method.ToLower());
      span.f("http.method", method);
      span.f("url.full", UrlRedactor.m(settings.rV()));
      span.f("net.protocol.version", settings.LV());
      try {
        long start, end;
        try {
          span.c();
          start = Clock.K();
          //  start timing request
          this.closeConnection = false;
          PerformRequest(method);
          //  make request
          end = Clock.K();
          //  end timing request
          if (logger != null) {
            // Logged at level 2 only when the request completes without throwing. The value is the
            // difference between the two Clock.K readings.
            logger.Log(2, LogModule.HttpResponse.WithConnId(connectionId).WithQryId(queryId).WithModExtra(requestId), "Request completed in {0} ms.", (end - start));
          }
        } catch (System.Exception ex) {
          span.Q(ex);
          throw DriverErrors.ToOmException(ex);
        }
      }
      finally {
        span.W();
        primaryListener = null;
        secondaryListener = null;
        this.ReleaseConnection();
      }
    }

    private void PerformRequest(string method) {
      object payload;
      // Transport path. It always calls InitializeClient, never EnsureClient, so each send
      // acquires a connection from the pool.
      if (transport != null) {
        //  Transport exists.
        try {
          InitializeClient(settings);
          client.ng(settings.rV());
          requestMethod = method;
          // An upload method is replaced by settings.G() and its multipart body becomes bodyBytes.
          // requestMethod keeps the replacement for later error records.
          if (StringSlicer.O(method, "upload")) {
            method = settings.G();
            requestMethod = method;
            SetBodyBytes(BuildUploadBody());
          }
          requestStarted = false;
          responseChecked = false;
          // The payload is chosen in this order. If settings.L() is set and there are body bytes,
          // the body is followed by the stream contents in one ByteWriter, and a write failure is
          // ignored. If only L() is set, its contents are sent alone. Otherwise bodyBytes is sent
          // when set, and GetRequestBody() when it is not.
          if (settings.L() != null && bodyBytes != null) {
            ByteWriter writer = new ByteWriter();
            try {
              writer.os(bodyBytes);
              writer.os(StringHelper.A(settings.L()));
            } catch (System.Exception) {}
            payload = writer.x();
          } else if (settings.L() != null) {
            payload = StringHelper.A(settings.L());
          } else {
            payload = GetRequestBody();
            if (bodyBytes != null) {
              payload = bodyBytes;
            }
          }
          if (!StringHelper.IsNullOrEmpty(settings.W())) {
            offlineContentType = settings.W();
          }
          transport.v(timeoutWatcher, method, payload);
          if (settings.rG() && settings.rW() != null) {
            settings.rW().X();
          }
          // Errors gathered by the callbacks during transport.v are thrown before the status code
          // is checked.
          if (pendingError != null) {
            throw pendingError;
          }
          if (pendingStatusError != null) {
            throw pendingStatusError;
          }
          if (StringHelper.IsNullOrEmpty(errorMessage)) {
            // Any status outside 2xx except 101 is an error. For schemes 4 and 5 with fewer than
            // two 401s counted, the request is sent once more before the error text is built. For
            // example, status 503 with text "Service Unavailable" yields "HTTP protocol error. 503
            // Service Unavailable".
            if (statusCode > 0 && statusCode / 100 != 2 && statusCode != 101) {
              if ((client.e() == 4 || client.e() == 5) && authAttempts < 2) {
                transport.v(timeoutWatcher, method, payload);
                if (pendingError != null) {
                  throw pendingError;
                }
                if (pendingStatusError != null) {
                  throw pendingStatusError;
                }
                if (StringHelper.IsNullOrEmpty(errorMessage) && statusCode > 0 && statusCode / 100 != 2 && statusCode != 101) {
                  errorMessage = "HTTP protocol error. " + statusCode + (StringHelper.IsNullOrEmpty(statusText) ? "" : " " + statusText);
                }
              } else {
                errorMessage = "HTTP protocol error. " + statusCode + (StringHelper.IsNullOrEmpty(statusText) ? "" : " " + statusText);
              }
            }
          }
          if (!StringHelper.IsNullOrEmpty(errorMessage)) {
            ThrowHttpError(null, errorMessage);
          }
        }
        finally {
          // Flushes response logging even when one of the throws above leaves this block.
          FinishLogging(1);
        }
      } else {
        // Live client path. Cookies and headers start empty for every send, while EnsureClient may
        // reuse the current client. System.Uri throws for a URL that is not absolute, before
        // anything is sent.
        cookies = new PropertyBag();
        responseHeaders = new PropertyBag();
        requestStarted = false;
        responseChecked = false;
        EnsureClient();
        SetHostAndScheme(settings.rV());
        client.ng(settings.rV());
        client.Dg(settings.LV());
        client.nn(settings.rC());
        if (!StringHelper.IsNullOrEmpty(settings.Lm())) {
          client.DF(settings.Lm());
        }
        if (settings.L() != null) {
          client.nr((System.IO.Stream) settings.L());
        }
        if (settings.rm()) {
          client.nS("UseChunkedEncoding=true");
        }
        client.bw(settings.Lr());
        if (!StringHelper.IsNullOrEmpty(settings.r())) {
          client.c(settings.r());
        }
        if (!StringHelper.IsNullOrEmpty(settings.pW())) {
          client.DI(settings.pW());
        }
        if (!StringHelper.IsNullOrEmpty(settings.y())) {
          client.n(settings.y());
        }
        if (!StringHelper.IsNullOrEmpty(settings.W())) {
          client.J(settings.W());
        }
        if (settings.u() != null) {
          IValueHolder names = settings.u().f();
          while (names.pr()) {
            string name = (string) names.pE();
            client.r(name, settings.u().v(name));
          }
        }
        // BuildOtherHeaders ends every header with CRLF, and the last two characters are cut off.
        // For example, "A: 1\r\nB: 2\r\n" becomes "A: 1\r\nB: 2". With no extra headers, an empty
        // string is passed.
        if (settings.LL() != null && settings.LL().P() > 0) {
          string otherHeaders = this.BuildOtherHeaders();
          client.Dc(StringSlicer.n(otherHeaders, 0, otherHeaders.Length - 2));
        } else {
          client.Dc("");
        }
        // Content
        byte[] content = bodyBytes;
        // bodyBytes takes precedence. Otherwise bodyText is encoded with the current charset.
        if (content == null) {
          content = StringHelper.pi(bodyText, this.charset);
        }
        // PATCH, PUT and DELETE send the verb uppercased. An empty body falls back to form parts
        // encoded as settings.I() directs (passed through StringHelper.QT with "URL"), which is
        // multipart only for "multipartformdata".
        if (StringHelper.QN(method, "patch") || StringHelper.QN(method, "put") || StringHelper.QN(method, "delete")) {
          client.Dn(method.ToUpper());
          string encoding = StringHelper.QT(settings.I(), "URL");
          if (content == null || content.Length == 0) {
            content = BuildFormBody(encoding);
          }
          client.Du(content);
        } else if (StringHelper.QN(method, "get")) {
          if (!StringHelper.IsNullOrEmpty(settings.LK())) {
            client.DQ(settings.LK());
          }
          if (settings.LZ() != null) {
            client.nV((System.IO.Stream) settings.LZ());
          }
          client.Dn("GET");
          // With settings.LD() and a body, a GET carries content. Setting the local method to
          // "POST" makes the send dispatch below reach the final ne branch instead of nu.
          if (settings.LD() && content != null) {
            client.Du(content);
            method = "POST";
          }
        } else if (StringSlicer.O(method, "post")) {
          string encoding = StringHelper.QT(settings.I(), "URL");
          // With the querystring encoding, the form parts are appended to the URL, the URL is
          // written back to settings with IF, and GET is set on the client. The local method still
          // reads "post" for the dispatch below.
          if (StringSlicer.O(encoding, "querystring")) {
            string url = settings.rV() + "?" + BuildQueryString(formParts);
            settings.IF(url);
            client.ng(url);
            client.Dn("GET");
          } else {
            if (content == null || content.Length == 0) {
              content = BuildFormBody(encoding);
            }
            client.Dn("POST");
            client.Du(content);
          }
        } else if (StringSlicer.O(method, "upload")) {
          content = BuildUploadBody();
          client.Dn(StringHelper.fc(settings.G()));
          client.Du(content);
        } else if (!StringHelper.IsNullOrEmpty(method)) {
          client.Dn(StringHelper.fc(method));
        }
        if (settings.rE() > 0) {
          // Converts settings.rE() seconds to a deadline on the Clock.K scale. rE() = 30 gives now
          // + 30000.
          long deadline = Clock.K() + (settings.rE() * 1000L);
          timeoutWatcher.I(deadline);
        }
        System.Exception failure = null;
        if (settings.rG() && settings.rW() != null) {
          settings.rW().X();
        }
        try {
          // Dispatch keyed on the local method: get uses nu, head uses nl, put uses nX, delete
          // with no body and no stream uses nY, and every other verb, including post, patch and
          // upload, uses ne. Each call receives client.gn().
          if (StringSlicer.O(method, "get")) {
            client.nu(client.gn());
          } else if (StringSlicer.O(method, "head")) {
            client.nl(client.gn());
          } else if (StringSlicer.O(method, "put")) {
            client.nX(client.gn());
          } else if (StringSlicer.O(method, "delete")) {
            if ((content == null || content.Length == 0) && (settings.L() == null)) {
              client.nY(client.gn());
            } else {
              client.Dn("DELETE");
              client.ne(client.gn());
            }
          } else {
            client.ne(client.gn());
          }
        }
        catch (System.Exception ex) {
          // The send exception is kept in failure rather than rethrown at once, so the finally
          // block can still check the response and throw a deferred error first.
          NoOpScope.LogException(ex);
          if (ex is ProviderException || timeoutWatcher.N()) {
            this.closeConnection = true;
          }
          // When requestStarted is false, LogHeaders(0) never ran, so this line is the only record
          // of the method and redacted URL for the failed request.
          if (!requestStarted && logger != null) {
            string url = RedactUrl(client.gn());
            logger.Log(2, LogModule.HttpRequest.WithConnId(connectionId).WithQryId(queryId).WithModExtra(requestId), "{0} {1}. Error: {2}", client.l().ToUpper(), url, StringHelper.GetMessage(ex));
          }
          if (logger != null && settings.MG("LogHttpErrorTrace=true")) {
            logger.Log(2, LogModule.HttpRequest.WithConnId(connectionId).WithQryId(queryId).WithModExtra(requestId), "{0}. HTTP error trace: {1}", client.l().ToUpper(), ex.ToString());
          }
          failure = ex;
        }
        finally {
          // CheckResponse runs here only if LogHeaders(1) has not already run it. On failure, the
          // listener gets go(1), and logging is flushed except for 401 and 407. The throws then
          // come in a fixed order: pendingError, then pendingStatusError, then a new error built
          // from failure. Pending errors are thrown even when the send itself succeeded.
          if (!responseChecked) {
            CheckResponse(failure);
          }
          if (failure != null) {
            if (primaryListener != null) {
              primaryListener.go(1);
            } else if (secondaryListener != null) {
              secondaryListener.go(1);
            }
            if (statusCode != 401 && statusCode != 407) {
              FinishLogging(1);
            }
          }
          if (pendingError != null) {
            throw pendingError;
          }
          if (pendingStatusError != null) {
            throw pendingStatusError;
          }
          if (failure != null) {
            ThrowHttpError(failure, null);
          }
        }
      }
    }

    private void SetHostAndScheme(string url) {
      System.Uri uri = new System.Uri(url);
      client.nc(uri.Host);
      client.nW(uri.Scheme);
    }

    /// <summary>
    /// Uses the request redactor with no content type and the PageState.b rule set.
    /// </summary>
    private string RedactUrl(string text) {
      return requestRedactor.c(text, null, PageState.b);
    }

    /// <summary>
    /// Direction 0 uses the request redactor. Its content type is offlineContentType in transport
    /// mode and client.b() otherwise. Direction 1 uses the response redactor and the response
    /// Content-Type. Any other direction, or a null redactor, returns the text unchanged. With
    /// useContentType false, the content type is dropped and PageState.b rules apply.
    /// </summary>
    private string RedactContent(int direction, string text, bool useContentType) {
      string contentType = "";
      PageState redactor = null;
      if (direction == 0) {
        redactor = requestRedactor;
        contentType = transport != null ? offlineContentType : client.b();
      } else if (direction == 1) {
        redactor = responseRedactor;
        contentType = GetContentType();
      }
      if (redactor != null) {
        string[] rules = null;
        if (!useContentType) {
          contentType = null;
          rules = PageState.b;
        }
        text = redactor.c(text, contentType, rules);
      }
      return text;
    }

    // Create the multipart http content
    private string BuildMultipartFields(IList<HttpRequestHandler.FormPart> parts) {
      // The caller has already written the opening boundary, so each part begins with CRLF. For a
      // text part named a with value 1, the output is CRLF, Content-Disposition with name "a", a
      // blank line, "1", CRLF and the boundary text.
      SqlTextBuilder text = new SqlTextBuilder();
      foreach (HttpRequestHandler.FormPart part in parts) {
        string header = "Content-Disposition: form-data; name=\"" + part.Name + "\"\r\n" + (part.Value is byte[] ? "Content-Transfer-Encoding: base64\r\n" : "") + "\r\n";
        text.Append("\r\n");
        text.Append(header);
        text.Append(part.Value is byte[] ? StringHelper.pn((byte[])part.Value) : part.Value);
        text.Append("\r\n");
        text.Append(StringHelper.pc(boundaryBytes, this.charset));
      }
      return text.ToString();
    }

    /// <summary>
    /// Multipart bodies grow by Resize and CopyInto: the boundary first, then the encoded fields,
    /// then two closing bytes. With the 56-byte boundary and 40 bytes of fields, the sizes go 56,
    /// 96, 98. Any other encoding name, "URL" included, gives the query string in the current
    /// charset.
    /// </summary>
    private byte[] BuildFormBody(string encoding) {
      byte[] body = null;
      int length;
      if (StringHelper.QN(encoding, "multipartformdata")) {
        body = new byte[0];
        length = boundaryBytes.Length;
        body = Resize(body, length);
        CopyInto(boundaryBytes, body, 0);
        if (formParts != null && formParts.Count > 0) {
          byte[] fields = StringHelper.pi(BuildMultipartFields(formParts), this.charset);
          length = body.Length;
          body = Resize(body, body.Length + fields.Length);
          CopyInto(fields, body, length);
        }
        length = body.Length;
        body = Resize(body, length + 2);
        byte[] closing = new byte[2] {
          45,
          45
        };
        CopyInto(closing, body, length);
        SetContentType("multipart/form-data; boundary=\"####EvdeFen.IHttpService.Boundary.EvdeFen.IHttpService####\"");
      } else {
        body = StringHelper.pi(BuildQueryString(formParts), this.charset);
      }
      return body;
    }

    // Create the multipart file upload
    private byte[] BuildUploadBody() {
      // Sets the multipart content type unconditionally, on both the client and settings, before
      // the body is built.
      SetContentType("multipart/form-data; boundary=\"####EvdeFen.IHttpService.Boundary.EvdeFen.IHttpService####\"");
      // Boundary
      byte[] body = new byte[0];
      int length = boundaryBytes.Length;
      body = Resize(body, length);
      CopyInto(boundaryBytes, body, 0);
      if (formParts != null && formParts.Count > 0) {
        byte[] fields = StringHelper.pi(BuildMultipartFields(formParts), this.charset);
        length = body.Length;
        body = Resize(body, body.Length + fields.Length);
        CopyInto(fields, body, length);
      }
      // The upload bytes go between the last field's boundary and the two closing bytes.
      if (uploadContent != null && uploadContent.Length > 0) {
        length = body.Length;
        body = Resize(body, body.Length + uploadContent.Length);
        CopyInto(uploadContent, body, length);
      }
      length = body.Length;
      body = Resize(body, length + 2);
      byte[] closing = new byte[2] {
        45,
        45
      };
      CopyInto(closing, body, length);
      return body;
    }

    /// <summary>
    /// Writes to both the client and settings, so later settings reads, such as W() in the
    /// transport path, see the multipart type.
    /// </summary>
    private void SetContentType(string contentType) {
      client.J(contentType);
      settings.Me(contentType);
    }

    /// <summary>
    /// Writes one "name: value" line per extra header, each ending in CRLF. An empty value is
    /// written as two double-quote characters.
    /// </summary>
    private string BuildOtherHeaders() {
      SqlTextBuilder text = new SqlTextBuilder();
      IValueHolder names = settings.LL().y();
      while (names.pr()) {
        string name = (string) names.pE();
        string value = (string) settings.LL().I(name);
        text.Append(name);
        text.Append(": ");
        if (StringHelper.IsNullOrEmpty(value)) {
          text.Append("\"\"");
        } else {
          text.Append(value);
        }
        text.Append("\r\n");
      }
      return text.ToString();
    }

    /// <summary>
    /// A text-mode buffer always collects data. A hex-mode buffer keeps the caller's buffered flag,
    /// so unbuffered exception text is still logged at once.
    /// </summary>
    private void AppendLog(HttpRequestHandler.LogBuffer buffer, byte[] data, bool buffered) {
      if (buffer == null) {
        return;
      }
      if (buffer.Mode == 0) {
        buffered = true;
      }
      AppendLog(buffer, data, 0, data.Length, buffered);
    }

    /// <summary>
    /// When the data does not fit, or buffering is off, the collected bytes are flushed and a fresh
    /// array is started. For example, with 8192 bytes of room, Offset 8000 and a 300-byte chunk,
    /// 8000 bytes are logged and the chunk is copied in with Offset 300. A chunk of 10000 bytes is
    /// logged directly and not stored.
    /// </summary>
    private void AppendLog(HttpRequestHandler.LogBuffer buffer, byte[] data, int offset, int length, bool buffered) {
      if (buffer == null) {
        return;
      }
      int remaining = buffer.Data.Length - buffer.Offset;
      if (remaining < length || !buffered) {
        if (buffer.Offset > 0) {
          buffer.FlushTo(3, logger);
        }
        buffer.Offset = 0;
        buffer.Data = new byte[buffer.Data.Length];
        if (!buffered) {
          buffer.AppendRaw(3, logger, data, offset, length);
        } else if (length >= buffer.Data.Length) {
          buffer.AppendLogged(3, logger, data, offset, length);
        } else {
          Clock.L(data, offset, buffer.Data, 0, length);
          buffer.Offset += length;
        }
      } else {
        Clock.L(data, offset, buffer.Data, buffer.Offset, length);
        buffer.Offset += length;
      }
    }

    /// <summary>
    /// Direction 0 resets the request buffer and logs the method line. At level 3 it adds whether
    /// the connection was reused, the scheme, user, masked password, NTLM hints, the Kerberos log
    /// and the redacted headers. Direction 1 resets the response buffer, switching it to hex when
    /// p.MI rejects the content type, and logs the status line and headers.
    /// </summary>
    private void LogHeaders(int direction) {
      if (logger != null) {
        if (direction == 0) {
          if (requestLog != null) {
            requestLog.Offset = 0;
          }
          string url = RedactUrl(client.gn());
          logger.Log(2, LogModule.HttpRequest.WithConnId(connectionId).WithQryId(queryId).WithModExtra(requestId), "{0} {1}", client.l().ToUpper(), url);
        } else {
          if (responseLog != null) {
            //  begin another response message
            responseLog.Offset = 0;
            if (!settings.MI(GetContentType())) {
              responseLog.Mode = 1;
              responseIsBinary = true;
            }
          }
          responseHeadersLogged = false;
        }
        if (direction == 0) {
          if (logger.IsEnabled(3, LogModule.HttpRequest)) {
            SqlTextBuilder text = new SqlTextBuilder();
            text.Append("[");
            // Reports "Reused" or "New" from connection.IsNegotiated(), so this call needs a live
            // connection.
            if (this.connection.IsNegotiated()) {
              text.Append("Reused");
            } else {
              text.Append("New");
            }
            text.Append("]\r\n[HTTP Headers]\r\n");
            text.Append("HTTP Auth Scheme: ").Append(client.e());
            text.Append("\r\nUser: ").Append(client.gK());
            text.Append("\r\nPassword: ").Append(StringHelper.QP(client.fP(), ".", "*")).Append("\r\n");
            if (client.e() == 4 && StringHelper.IsNullOrEmpty(client.gK()) && StringHelper.IsNullOrEmpty(client.fP())) {
              text.Append("NTLM: User and password were not specified, using credentials from the credential cache.\r\n");
              if (statusCode == 401) {
                text.Append("NTLM: The server requested authentication but credentials were not specified and none were found in credential cache.\r\n");
              }
            }
            if (client.e() == 5) {
              text.Append("\r\nKerberos: ").Append(client.nS("KerberosLog")).Append("\r\n");
            }
            string sentHeaders = client.nS("SentHeaders");
            if (StringHelper.IsNullOrEmpty(sentHeaders)) {
              sentHeaders = offlineRequestHeaders.ToString();
            }
            text.Append(RedactUrl(StringHelper.pg(sentHeaders)));
            text.Append("\r\n");
            logger.Log(3, LogModule.HttpRequest.WithConnId(connectionId).WithQryId(queryId).WithModExtra(requestId), RedactUrl(text.ToString()));
          }
        } else {
          if (logger.IsEnabled(3, LogModule.HttpResponse)) {
            SqlTextBuilder text = new SqlTextBuilder();
            text.Append("\r\n[HTTP Headers]");
            string receivedHeaders = client.gW();
            if (StringHelper.IsNullOrEmpty(receivedHeaders)) {
              receivedHeaders = offlineResponseHeaders.ToString();
            }
            text.Append("\r\n").Append(client.gi()).Append("\r\n").Append(this.RedactContent(1, StringHelper.pg(receivedHeaders), false));
            logger.Log(3, LogModule.HttpResponse.WithConnId(connectionId).WithQryId(queryId).WithModExtra(requestId), text.ToString());
            responseHeadersLogged = true;
          }
        }
      }
      // For schemes 4 and 5, once at least one 401 has been counted, responseChecked is cleared so
      // every handshake round is checked again.
      if ((client.e() == 4 || client.e() == 5) && authAttempts >= 1) {
        responseChecked = false;
      }
      // The response is checked when its headers arrive. requestStarted is set only after the
      // request headers were handled, and the failure handling in PerformRequest reads it.
      if (direction == 1 && !responseChecked) {
        CheckResponse(null);
      } else if (direction == 0) {
        requestStarted = true;
      }
    }

    /// <summary>
    /// Records deferred errors instead of throwing. 301 and 302 leave responseChecked false so the
    /// redirected response is checked too. A missing status gives "Invalid HTTP response" only for
    /// a non-null error whose message lacks the host-lookup and interrupt texts. The pt() codes
    /// replace pendingError. The Lq() codes set pendingStatusError. Statuses of 400 and above
    /// create the ErrorHandler.
    /// </summary>
    private void CheckResponse(System.Exception error) {
      //  reset response message before beginning another. need this for redirects
      if (!(statusCode == 301 || statusCode == 302)) {
        responseChecked = true;
      }
      if (statusCode == 0 && StringHelper.IsNullOrEmpty(statusText)) {
        string message = null;
        if (error != null) {
          message = error.Message;
        }
        bool reportInvalid = false;
        if (message != null) {
          reportInvalid = !message.Contains("No such host is known") && !message.Contains("Thread was interrupted");
        }
        if (reportInvalid) {
          SqlTextBuilder text = new SqlTextBuilder();
          string host = ErrorCodeMapper.O(settings.rV());
          text.Append("Invalid HTTP response");
          if (!StringHelper.IsNullOrEmpty(host)) {
            text.Append(" from " + host);
          }
          text.Append("!");
          if (message != null) {
            text.Append(" ").Append(message).Append(".");
          }
          string description = text.ToString();
          if (error != null && logger != null) {
            EvdeFen.Sql.ILogModule module = LogModule.HttpResponse.WithConnId(connectionId).WithQryId(queryId).WithModExtra(requestId);
            logger.Log(2, module, "Error: " + description + " Stack: {0}", StringHelper.pW(error));
          }
          pendingError = DriverErrors.CreateWithCause(this.CreateErrorBuilder().WithMessage(description).BuildDefaults(), error);
          // The invalid-response error is marked with a retry wait of 0.
          DriverErrors.SetRetryWaitTimeMs(pendingError, 0);
        }
      }
      int code = GetStatusCode();
      string status = GetStatusText();
      if (settings.pt() != null && settings.pt().Length > 0) {
        for (int i = 0; i < settings.pt().Length; i += 1) {
          // A code listed in pt() overwrites any earlier pendingError. Status 404 listed there
          // gives "Code: 404, Status: " followed by the status text and a period.
          if (code == settings.pt()[i]) {
            SqlTextBuilder text = new SqlTextBuilder();
            text.Append("Code: ").Append(code).Append(", Status: ").Append(status).Append(".");
            string description = text.ToString();
            if (error != null && logger != null) {
              EvdeFen.Sql.ILogModule module = LogModule.HttpResponse.WithConnId(connectionId).WithQryId(queryId).WithModExtra(requestId);
              logger.Log(2, module, "Error: " + description + " Stack: {0}", StringHelper.pW(error));
            }
            pendingError = DriverErrors.CreateWithCause(this.CreateErrorBuilder().WithMessage(description).BuildDefaults(), error);
          }
        }
      }
      if (settings.Lq() != null && settings.Lq().Length > 0) {
        for (int i = 0; i < settings.Lq().Length; i += 1) {
          if (code == settings.Lq()[i]) {
            pendingStatusError = DriverErrors.CreateKeyNotFound(this.CreateErrorBuilder().WithMessage("{0}: {1}", code, status).BuildDefaults(), error);
          }
        }
      }
      // The error body format comes from settings.a() when set, and from the response Content-Type
      // otherwise. hasErrorHandler makes ProcessData pass body chunks to the handler and
      // FinishLogging copy its message. A CodedException is written unbuffered to the response
      // log.
      if (statusCode >= 400) {
        try {
          string errorContentType = null;
          if (!StringHelper.IsNullOrEmpty(settings.a())) {
            errorContentType = settings.a();
          } else {
            errorContentType = GetContentType();
          }
          errorHandler = new ErrorHandler(errorContentType, settings);
          errorHandler.Q(this.CreateErrorBuilder());
          hasErrorHandler = true;
          if (pendingError == null) {
            pendingError = errorHandler.Q(statusCode, error);
          }
        } catch (CodedException ex) {
          if (logger != null) {
            AppendLog(responseLog, FormatLogException(ex), false);
          }
        }
      }
    }

    /// <summary>
    /// Runs on body completion and from PerformRequest. The capture is always updated first.
    /// Direction 0 flushes the request buffer, redacted first when asked. Direction 1 logs the
    /// headers if LogHeaders did not, flushes the response buffer and logs a level-2 summary of
    /// status and bytes. Finally errorMessage takes the handler's message, which PerformRequest
    /// then treats as a failure.
    /// </summary>
    private void FinishLogging(int direction) {
      //  offline transport
      if (responseCapture != null) {
        responseCapture.e(client, settings, this.charset, direction, (string)responseHeaders.I("content-type"));
      }
      if (logger != null) {
        if (direction == 0) {
          if (logger.IsEnabled(3, null) && requestLog != null) {
            if (requestLog.Offset > 0) {
              if (redactRequest && !requestIsBinary) {
                RedactLog(direction, StringHelper.Qz(requestLog.Data, 0, requestLog.Offset));
              }
              requestLog.FlushTo(3, logger);
            }
          }
        } else if (direction == 1) {
          if (logger.IsEnabled(3, LogModule.HttpResponse)) {
            if (!responseHeadersLogged) {
              string receivedHeaders = client.gW();
              if (StringHelper.IsNullOrEmpty(receivedHeaders)) {
                receivedHeaders = offlineResponseHeaders.ToString();
              }
              SqlTextBuilder text = new SqlTextBuilder();
              text.Append("\r\n[HTTP Headers]");
              text.Append("\r\n").Append(client.gi()).Append("\r\n").Append(this.RedactContent(1, StringHelper.pg(receivedHeaders), false));
              logger.Log(3, LogModule.HttpResponse.WithConnId(connectionId).WithQryId(queryId).WithModExtra(requestId), text.ToString());
              responseHeadersLogged = true;
            }
            if (responseLog != null) {
              if (responseLog.Offset > 0) {
                if (redactResponse && !responseIsBinary) {
                  RedactLog(direction, StringHelper.Qz(responseLog.Data, 0, responseLog.Offset));
                }
                responseLog.FlushTo(3, logger);
              }
            }
          }
          if (client != null) {
            EvdeFen.Sql.ILogModule module = LogModule.HttpResponse.WithConnId(connectionId).WithQryId(queryId).WithModExtra(requestId);
            logger.Log(2, module, "{0}, {1} Bytes Transferred", client.gi(), client.nS("BytesTransferred"));
          }
        }
      }
      if (hasErrorHandler) {
        errorMessage = errorHandler.P();
      }
    }

    /// <summary>
    /// Replaces the buffer's contents with the redacted text in a fresh array of the same size.
    /// Redacted text at least as long as the buffer is logged straight away by AppendLog instead of
    /// being stored.
    /// </summary>
    private void RedactLog(int direction, string text) {
      string redacted = this.RedactContent(direction, text, true);
      if (direction == 0) {
        if (requestLog != null) {
          requestLog.Offset = 0;
          requestLog.Data = new byte[requestLog.Data.Length];
          try {
            AppendLog(requestLog, StringHelper.pe(redacted), true);
          } catch (CodedException ex) {
            AppendLog(requestLog, FormatLogException(ex), false);
          }
        }
      } else {
        if (responseLog != null) {
          responseLog.Offset = 0;
          responseLog.Data = new byte[responseLog.Data.Length];
          try {
            AppendLog(responseLog, StringHelper.pe(redacted), true);
          } catch (CodedException ex) {
            AppendLog(responseLog, FormatLogException(ex), false);
          }
        }
      }
    }

    /// <summary>
    /// Empty chunks are ignored. The capture gets the raw bytes. At level 3, request data is logged
    /// only when logRequestData is true. Response data is logged unless logResponseOnlyForCodes is
    /// true and statusCode, as converted by StringHelper.nQ, is not in loggedStatusCodes. A
    /// redaction failure logs the exception and drops that chunk from the log.
    /// </summary>
    private void ProcessData(int direction, byte[] data, int offset, int length) {
      if (length == 0) {
        return;
      }
      if (responseCapture != null) {
        responseCapture.c(direction, data, offset, length);
      }
      if (logger != null && logger.IsEnabled(3, null)) {
        bool logRequest = logRequestData.HasValue && logRequestData.Value;
        bool logResponse = !logResponseOnlyForCodes.HasValue || !logResponseOnlyForCodes.Value || loggedStatusCodes.Contains(StringHelper.nQ(statusCode));
        if (direction == 0 && logRequest) {
          if (redactRequest && !requestIsBinary) {
            try {
              data = StringHelper.pe(this.RedactContent(direction, StringHelper.Qz(data, offset, length), true));
            } catch (CodedException ex) {
              AppendLog(requestLog, FormatLogException(ex), false);
              data = new byte[0];
              offset = 0;
            }
            length = data.Length;
          }
          AppendLog(requestLog, data, offset, length, true);
        } else if (direction == 1 && logResponse) {
          if (redactResponse && !responseIsBinary) {
            try {
              data = StringHelper.pe(this.RedactContent(direction, StringHelper.Qz(data, offset, length), true));
            } catch (CodedException ex) {
              AppendLog(responseLog, FormatLogException(ex), false);
              logResponse = false;
            }
            length = data.Length;
          }
          if (logResponse) {
            AppendLog(responseLog, data, offset, length, true);
          }
        }
      }
      // Response chunks keep going to the error handler only until it returns a pending error.
      if (direction == 1 && hasErrorHandler) {
        if (pendingError == null) {
          pendingError = errorHandler.L(data, offset, length);
        }
      }
    }

    /// <summary>
    /// Resets responseHeadersLogged and the request buffer offset so the next round of the redirect
    /// logs its own headers and body. The follow array is not read here.
    /// </summary>
    private void LogRedirect(string url, bool[] follow) {
      if (logger != null && logger.IsEnabled(2, LogModule.HttpRequest)) {
        logger.Log(2, LogModule.HttpRequest.WithConnId(connectionId).WithQryId(queryId).WithModExtra(requestId), "Redirecting to {0}", url);
      }
      responseHeadersLogged = false;
      if (requestLog != null) {
        requestLog.Offset = 0;
      }
    }

    /// <summary>
    /// Returns an empty array unless level 2 is enabled for HttpRequest. The text is the log module
    /// prefix followed by the exception message, and an encoding failure also yields an empty
    /// array.
    /// </summary>
    private byte[] FormatLogException(CodedException error) {
      byte[] result = new byte[0];
      if (logger != null && logger.IsEnabled(2, LogModule.HttpRequest)) {
        StringBuilder text = new StringBuilder();
        LogModule.HttpRequest.WithConnId(connectionId).WithQryId(queryId).WithModExtra(requestId).Build(text);
        text.Append("Exception: ").Append(StringHelper.GetMessage(error));
        try {
          result = StringHelper.pe(text.ToString());
        } catch (CodedException) {}
      }
      return result;
    }

    // Create an ADO exception and throw it
    private void ThrowHttpError(System.Exception error, string message) {
      string details = errorHandler == null ? null : errorHandler.P();
      details = StringHelper.QT(details, message);
      ErrorCodeMapper mapper = new ErrorCodeMapper(error, UrlRedactor.m(settings.rV()), statusCode).c(details).e(GetStatusText()).y(settings.pG()).K(settings.pS()).n(this.CreateErrorBuilder());
      string text = mapper.v();
      mapper.c(text);
      mapper.u();
      text = StringHelper.QT(errorMessage, text);
      if (logger != null) {
        string stack = error == null ? null : StringHelper.pW(error);
        logger.Log(2, LogModule.HttpResponse.WithConnId(connectionId).WithQryId(queryId).WithModExtra(requestId), "Error: {0} Stack: {1}", text, stack);
      }
      text = StringHelper.QT(text, "Error");
      if (statusCode >= 100 && statusCode <= 600) {
        if (statusCode == 401) {
          throw DriverErrors.CreateLegacy(this.CreateErrorBuilder().WithMessage(text).BuildDefaults());
        } else {
          throw DriverErrors.CreateFromRecord(this.CreateErrorBuilder().WithMessage(text).BuildDefaults());
        }
      }
      throw DriverErrors.CreateFromRecord(BuildErrorRecord(false).WithMessage(text).BuildDefaults());
    }

    /// <summary>
    /// Appends the non-empty attributes in a fixed order. For example, value x with path "/" and
    /// secure gives "x; path=/; secure". The first cookie of a name is stored as a string. The
    /// second turns the entry into a DataTypeList holding both, and later ones are added to that
    /// list.
    /// </summary>
    private void AddCookie(string name, string value, string expires, string domain, string path, bool secure) {
      string cookie = value;
      if (!StringHelper.IsNullOrEmpty(expires)) {
        cookie = cookie + "; expires=" + expires;
      }
      if (!StringHelper.IsNullOrEmpty(domain)) {
        cookie = cookie + "; domain=" + domain;
      }
      if (!StringHelper.IsNullOrEmpty(path)) {
        cookie = cookie + "; path=" + path;
      }
      if (secure) {
        cookie = cookie + "; secure";
      }
      if (cookies.ContainsKey(name)) {
        if (cookies.I(name) is DataTypeList) {
          ((DataTypeList) cookies.I(name)).Add(cookie);
        } else {
          DataTypeList values = new DataTypeList();
          values.Add((string) cookies.I(name));
          values.Add(cookie);
          cookies.Remove(name);
          cookies.H(name, values);
        }
      } else {
        cookies.H(name, cookie);
      }
    }

    /// <summary>
    /// Puts '&amp;' before every part once the builder holds text. Byte values go through
    /// StringHelper.pn and strings through nY. A ConnectionTestException leaves that part as
    /// "name=" with no value.
    /// </summary>
    private static string BuildQueryString(IList<HttpRequestHandler.FormPart> parts) {
      SqlTextBuilder text = new SqlTextBuilder();
      foreach (HttpRequestHandler.FormPart part in parts) {
        if (text.P() > 0) {
          text.Append("&");
        }
        text.Append(part.Name);
        text.Append("=");
        try {
          text.Append(part.Value is byte[] ? StringHelper.pn((byte[])part.Value) : StringHelper.nY((string)part.Value));
        } catch (ConnectionTestException) {}
      }
      return text.ToString();
    }

    /// <summary>
    /// Copies min(size, data.Length) bytes into a new array. Growing leaves zeros at the end, and
    /// shrinking drops trailing bytes.
    /// </summary>
    private static byte[] Resize(byte[] data, int size) {
      byte[] resized = new byte[size];
      int count = size < data.Length ? size : data.Length;
      for (int i = 0; i < count; i++) {
        resized[i] = data[i];
      }
      return resized;
    }

    /// <summary>
    /// Copies only what fits after offset and drops the rest. A 10-byte target at offset 8 takes 2
    /// bytes of a 5-byte source.
    /// </summary>
    private static void CopyInto(byte[] source, byte[] target, int offset) {
      int count = target.Length - offset;
      count = count < source.Length ? count : source.Length;
      for (int i = 0; i < count; i++) {
        target[offset + i] = source[i];
      }
    }

    /// <summary>
    /// Maps verbosity 1 or less to 0, 2 to 1, 3 to 2 and anything above to 3.
    /// </summary>
    private static int ToComponentLogLevel(int verbosity) {
      return verbosity <= 1 ? 0 : ((verbosity == 2) ? 1 : ((verbosity == 3) ? 2 : 3));
    }

    /// <summary>
    /// Maps level 0 or less to 1, 1 to 2, 2 to 3 and anything above to 4. LogKerberosEvent uses it.
    /// </summary>
    private static int ToLoggerLevel(int level) {
      return level <= 0 ? 1 : ((level == 1) ? 2 : ((level == 2) ? 3 : 4));
    }

    /// <summary>
    /// Returns the value before the increment. When the counter reaches 32767, that id is returned
    /// and the counter restarts at 1, so after 32767 the ids run 1, 2, ... and 0 is issued only
    /// once.
    /// </summary>
    private static string NextRequestId() {
      int id;
      lock (counterLock) {
        id = requestCounter;
        if (requestCounter >= 32767) {
          requestCounter = 0;
        }
        requestCounter++;
      }
      return id.ToString();
    }

    /// <summary>
    /// Matches the encoding against gzip, compress and deflate through StringHelper.QN. Any other
    /// value, including empty, returns false.
    /// </summary>
    private static bool IsCompressedEncoding(string encoding) {
      if (StringHelper.QN(encoding, "gzip") || StringHelper.QN(encoding, "compress") || StringHelper.QN(encoding, "deflate")) {
        return true;
      }
      return false;
    }

    /// <summary>
    /// The listeners are notified only while forwardEvents is set, but the error is recorded either
    /// way. Clearing authAttempts ends any 401 count for the current handshake.
    /// </summary>
    internal void SetLastError(int code, string description) {
      if (forwardEvents) {
        if (primaryListener != null) {
          primaryListener.bD(code, description);
        }
        if (secondaryListener != null) {
          secondaryListener.bD(code, description);
        }
      }
      lastErrorCode = code;
      lastErrorDescription = description;
      authAttempts = 0;
    }

    internal void OnInfo(string name, int code, string description) {
      if (forwardEvents) {
        if (primaryListener != null) {
          primaryListener.p(name, code, description);
        }
        if (secondaryListener != null) {
          secondaryListener.p(name, code, description);
        }
      }
    }

    /// <summary>
    /// Besides forwarding, it resets authAttempts just as SetLastError does.
    /// </summary>
    internal void OnNotice(int code, string description) {
      if (forwardEvents) {
        if (primaryListener != null) {
          primaryListener.bw(code, description);
        }
        if (secondaryListener != null) {
          secondaryListener.bw(code, description);
        }
      }
      authAttempts = 0;
    }

    /// <summary>
    /// Every trace is added to the span. The code and description also become the last error unless
    /// StringHelper.v() returns true.
    /// </summary>
    internal void OnTrace(int code, string description) {
      if (span != null) {
        span.B("[" + code + "] " + description);
      }
      if (forwardEvents) {
        if (primaryListener != null) {
          primaryListener.bq(code, description);
        }
        if (secondaryListener != null) {
          secondaryListener.bq(code, description);
        }
      }
      if (!StringHelper.v()) {
        lastErrorCode = code;
        lastErrorDescription = description;
      }
    }

    internal void OnHeader(string name, string value) {
      bool storeHeader = true;
      if (transport != null) {
        // In transport mode, prefixed names feed the offline header builders. Request-prefixed
        // headers are forwarded with the prefix removed but are not stored as response headers.
        if (name.StartsWith("HttpOfflineTestResponseHeaders:")) {
          name = StringSlicer.n(name, "HttpOfflineTestResponseHeaders:".Length);
          offlineResponseHeaders.Append(name).Append(": ").Append(value).Append("\r\n");
        } else if (name.StartsWith("HttpOfflineTestRequestHeaders:")) {
          storeHeader = false;
          name = StringSlicer.n(name, "HttpOfflineTestRequestHeaders:".Length);
          offlineRequestHeaders.Append(name).Append(": ").Append(value).Append("\r\n");
        }
      }
      if (forwardEvents) {
        if (primaryListener != null) {
          primaryListener.bg(name, value);
        }
        if (secondaryListener != null) {
          secondaryListener.bg(name, value);
        }
      }
      // Set-Cookie is not stored here because OnCookie records cookies. Repeated headers are
      // joined with a comma under the lowercased name, so Vary: a then Vary: b gives "a,b".
      if (!StringHelper.QN(name, "Set-Cookie")) {
        if (storeHeader) {
          if (responseHeaders.ContainsKey(name.ToLower())) {
            value = responseHeaders.I(name.ToLower()) + "," + value;
          }
          responseHeaders.H(name.ToLower(), value);
        }
      }
    }

    /// <summary>
    /// Listeners may set follow[0]. When client.d() is 1, follow is forced on and the headers and
    /// cookies collected so far are dropped. When settings.rI() is set, the connection is closed
    /// rather than pooled afterwards.
    /// </summary>
    internal void OnRedirectUrl(string url, bool[] follow) {
      if (forwardEvents) {
        if (primaryListener != null) {
          primaryListener.bo(url, follow);
        }
        if (secondaryListener != null) {
          secondaryListener.bo(url, follow);
        }
      }
      if (client.d() == 1) {
        follow[0] = true;
        responseHeaders.Clear();
        cookies.Clear();
      }
      LogRedirect(url, follow);
      if (settings.rI()) {
        this.closeConnection = true;
      }
    }

    internal void OnCookie(string name, string value, string expires, string domain, string path, bool secure) {
      if (forwardEvents) {
        if (primaryListener != null) {
          primaryListener.D(name, value, expires, domain, path, secure);
        }
        if (secondaryListener != null) {
          secondaryListener.D(name, value, expires, domain, path, secure);
        }
      }
      this.AddCookie(name, value, expires, domain, path, secure);
    }

    internal void OnStatusReceived(string version, int code, string description) {
      if (span != null) {
        span.f("http.response.status_code", code.ToString());
      }
      // 401s are counted to hide handshake rounds. Digest (scheme 1) hides the first. NTLM and
      // negotiate (4 and 5) hide the first two, so with NTLM the third 401 is the first forwarded.
      // The status fields are stored whether or not anything is forwarded.
      if (code == 401) {
        authAttempts += 1;
        if (client.e() == 1) {
          forwardEvents = authAttempts > 1;
        } else if (client.e() == 4 || client.e() == 5) {
          forwardEvents = authAttempts > 2;
        } else {
          forwardEvents = true;
        }
      } else {
        forwardEvents = true;
      }
      if (forwardEvents) {
        if (primaryListener != null) {
          primaryListener.V(version, code, description);
        }
        if (secondaryListener != null) {
          secondaryListener.V(version, code, description);
        }
      }
      httpVersion = version;
      statusCode = code;
      statusText = description;
    }

    /// <summary>
    /// After forwarding, LogHeaders runs for this direction, and for responses that also triggers
    /// CheckResponse.
    /// </summary>
    internal void OnBodyEnd(int direction) {
      if (forwardEvents) {
        if (primaryListener != null) {
          primaryListener.gX(direction);
        }
        if (secondaryListener != null) {
          secondaryListener.gX(direction);
        }
      }
      LogHeaders(direction);
    }

    /// <summary>
    /// FinishLogging for this direction runs even while forwardEvents is false.
    /// </summary>
    internal void OnBodyCompleted(int direction) {
      if (forwardEvents) {
        if (primaryListener != null) {
          primaryListener.go(direction);
        }
        if (secondaryListener != null) {
          secondaryListener.go(direction);
        }
      }
      FinishLogging(direction);
    }

    /// <summary>
    /// The primary listener is cast to BufferedListener, so any other ConnectionCallbacks type
    /// throws InvalidCastException here. For a response, the secondary listener gets the length
    /// from client.go(), or total when that is 0 and settings.LN() is set. ProcessData receives the
    /// same length.
    /// </summary>
    internal void OnDataChunk(int direction, long total, int size, byte[] data) {
      int length = data.Length;
      if (forwardEvents && data.Length > 0) {
        if (primaryListener != null) {
          ((BufferedListener) primaryListener).Y(direction, total, size, data);
        }
        if (secondaryListener != null) {
          if (direction == 1) {
            length = client.go();
            if (length == 0 && !StringHelper.IsNullOrEmpty(settings.LN())) {
              length = (int) total;
            }
          }
          secondaryListener.Y(direction, data, 0, length);
        }
      }
      ProcessData(direction, data, 0, length);
    }

    /// <summary>
    /// The message is always logged for the SSL certificate module before being forwarded.
    /// </summary>
    internal void OnDiagnostic(string message) {
      SslCertificateValidator.LogSslStatus(logger, (EvdeFen.Sql.ILogModule) LogModule.SslCertificate, connectionId, message);
      if (forwardEvents) {
        if (primaryListener != null) {
          primaryListener.gT(message);
        }
        if (secondaryListener != null) {
          secondaryListener.gT(message);
        }
      }
    }

    /// <summary>
    /// When the validator lacks its own validation and the certificate is not yet accepted, the
    /// built-in chain check decides accept[0], and an exception keeps the prior value. Otherwise
    /// only the details are logged. The validator then always gets the last word on accept before
    /// listeners see it.
    /// </summary>
    internal void OnDataReceived(byte[] certificate, string issuer, string subject, string status, bool[] accept) {
      if (!(certificateValidator.SupportsValidation() || accept[0])) {
        try {
          accept[0] = SslCertificateValidator.ValidateCertificateChain(settings.V(), settings.pK(), logger, status, certificate, accept[0]);
        } catch (System.Exception) {}
      } else {
        SslCertificateValidator.LogCertificateDetails(settings.V(), logger, settings.pK(), status, certificate, accept[0]);
      }
      certificateValidator.ValidateCertificate(logger, certificate, client, accept);
      if (forwardEvents) {
        if (primaryListener != null) {
          ((BufferedListener) primaryListener).Y(certificate, issuer, subject, status, accept);
        }
        if (secondaryListener != null) {
          secondaryListener.Y(certificate, issuer, subject, status, accept);
        }
      }
      certificateSubject = subject;
      certificateIssuer = issuer;
    }

    /// <summary>
    /// Only events whose source matches "Kerberos" through StringSlicer.O are logged. The level is
    /// mapped by ToLoggerLevel, so 0 becomes 1.
    /// </summary>
    internal void LogKerberosEvent(int level, string message, string source) {
      if (logger != null) {
        if (source != null && StringSlicer.O(source, "Kerberos")) {
          logger.Log(ToLoggerLevel(level), LogModule.HttpKerberos.WithConnId(connectionId).WithQryId(queryId), message);
        }
      }
    }
  }
}
