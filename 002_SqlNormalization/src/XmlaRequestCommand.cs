/*
 * Sends an HTTP request built from the listener's attributes and streams the response into an XMLA
 * or JSON parser. SendRequest configures the client, picks the parser and sends, and the response
 * then arrives through callbacks. OnResponseHeader records the content type, OnDataChunk writes
 * body bytes into a UTF-8 ByteBuffer whose listener is this object, and OnTextChunk hands
 * characters to the active parser. Failures from callbacks are kept in pendingError, where the
 * first one wins, and thrown once the send returns.
 */
using System;
using EvdeFen.Sql;
namespace SqlNormalization {
/// <summary>Invokes Service methods.</summary>
internal class XmlaRequestCommand : AuthRequest, ConnectionCallbacks, BufferedListener, IStreamListener {
    public override  void Execute(IDocumentStore listener) {
      this.SendRequest(listener,  listener.GetAttribute("postdata"),  listener.GetAttribute("xpath"), false);
    }

    public override string GetDefaultText() {
      return "";
    }

    public void SendRequest(IDocumentStore listener, string body, string xpath, bool unlimit) {
      this.currentDocument = listener;
      this.schemaOnly = StringHelper.ToBool( listener.GetAttribute("schemaonly"), false);
      jsonScannerDelegate = new ByteBuffer("utf-8",(IStreamListener)this);


      SettingsProvider nwkClient = new SettingsProvider(listener.GetProperties(), ConnectionHelpers.GetLoggerFromContext( listener));
      nwkClient.SetBuffered(true);

      // Without a contenttype attribute, the body is sent as UTF-8 XML.
      nwkClient.SetContentType(StringHelper.IsNullOrEmpty( listener.GetAttribute("contenttype")) ? "text/xml; charset=\"utf-8\"" : listener.GetAttribute("contenttype"));

      // A logger on the connection object replaces the one taken from the context.
      DataConnection tra = (DataConnection) listener.GetObject("connection");
      if (null != tra &&  null != tra.GetLogger()) {
        nwkClient.SetLogger(tra.GetLogger());
      }

      XmlaEndpointHelper.AddXmlaHeaders(listener, nwkClient);

      httpClient = new HttpRequestHandler(nwkClient);
      httpClient.SetPrimaryListener(this);
      httpClient.SetBodyText(body);
      bool usingJson = StringHelper.ToBool( listener.GetAttribute("usejson"), false);
      // Only one parser is created. With usejson, the JSON parser starts from xpath; otherwise the
      // XMLA parser is used, so GetResult returns null in JSON mode.
      if(usingJson)
      {
      jsonParser = new JsonResponseParser( listener);
      jsonParser.SetValidation(false);
      jsonParser.SetStreaming(true);
      jsonParser.Initialize(new PropertyBag(),xpath, true);
      }else{
      soapScannerDelegate = new XmlaResponseParser( listener);

      if( listener.GetObject("unique_name_mapping")!= null)
      {
        soapScannerDelegate.SetCaptionMap((KeyedMap<String,String>) listener.GetObject("unique_name_mapping"));
      }
      if( listener.GetObject("renamemap")!= null)
      {
        soapScannerDelegate.RegisterParameters((PropertyBag) listener.GetObject("renamemap"));
      }
      }
      // Errors with retry behavior and 401 errors are rethrown at once. Any other CodedException
      // is kept unless a callback error was recorded first, and the XMLA parser's own pending
      // error is raised last.
      try {
        httpClient.SendRequest(!StringHelper.IsNullOrEmpty( listener.GetAttribute("method" )) ? listener.GetAttribute("method" ): "POST");
      } catch (CodedException ex) {
        if (DriverErrors.HasRetryBehavior(ex)) {
          throw;
        }
        if (StringHelper.IsKeyMatch(DriverErrors.GetFirstErrorCode(ex), "401")) {
          throw;
        }
        if (pendingError == null) {
          pendingError = ex;
        }
      }
      if (pendingError != null) {
        throw pendingError;
      }
      if(soapScannerDelegate != null)
      {
        soapScannerDelegate.ThrowPendingError();
      }
    }

    public string GetResult() {
      string result;
      if (soapScannerDelegate != null) {
        result = soapScannerDelegate.GetSessionId();
      } else {
        result = null;
      }
      return result;
    }

    public void OnInfoMessage(int code, string message) {
    }
    public void OnProgress(string name, int value, string text) {
    }
    /// <summary>
    /// Code 0 is ignored, and only the first error is kept, so later callbacks cannot replace it.
    /// </summary>
    public void OnError(int code, string message) {
      if (pendingError != null || code == 0) {
        return;
      }
      pendingError = DriverErrors.CreateFromRecord(new EvdeFen.Sql.ErrorRecord.Builder().WithSource(EvdeFen.Sql.ErrorSource.HTTP).WithCode(ErrorCodeMapper.ToErrorCode(code, 0)).WithMessage(message).WithProperty("exception.code", "" + unchecked((int) (code))).Build());
    }
    public void OnComplete( int status) {
      // The JSON parser is finished only on status 1 with no earlier error. A failure there
      // becomes the pending error that SendRequest throws.
      if (status == 1 && pendingError == null) {
        try {
          if (null != jsonParser) {
            jsonParser.Finish();
          }
        } catch (CodedException ex) {
          pendingError = ex;
        }
      }

    }
    public void OnStatus(  int code, string text) {
    }
    /// <summary>
    /// Values containing "xml" are checked first, so any type that mentions xml counts as xml.
    /// Unmatched values are kept whole and named in OnDataChunk's error message.
    /// </summary>
    public void OnResponseHeader(  string name,  string value) {
      if (StringHelper.IsKeyMatch(name, "Content-Type")) {
        if (value.IndexOf("xml") > -1) {
          this.contentType = "xml";
        }
        else if (value.IndexOf("json") > -1) {
          this.contentType = "json";
        }
        else {
          this.contentType = value;
        }
      }
    }
    public void OnRedirect(  int code,  string name,  string value) {
    }

    public void OnNameFlags( string name,  bool[] flags) {
    }
    public void OnBinaryData(  byte[] data,  string name,  string value,  string text,  bool[] flags) {
    }
    public void OnText(  string text) {
    }
    public void OnAuthChallenge(  string scheme,  string realm,  string name,  string value,  string text,  bool flag) {
    }
    public void OnResponseStart(  int code) {
    }
    public void OnParam(  string name,  int index,  string value) {
    }
    /// <summary>
    /// Only kind 1 chunks are handled as body data. Before any Content-Type header arrives,
    /// contentType is "xml", so bytes are accepted.
    /// </summary>
    public void OnDataChunk(  int kind,  long position,  int count,  byte[] payload) {
      if (kind == 1 && pendingError == null) {
        if (contentType.Equals("xml") || contentType.Equals("json")) {
          try {
            // This reduces to one rule: skip the bytes only when schemaonly is set and the XMLA
            // parser has already read the schema. In JSON mode, or without schemaonly, every chunk
            // is written.
            if (!(schemaOnly && soapScannerDelegate != null && (!schemaOnly || soapScannerDelegate.IsSchemaRead()))) {
              jsonScannerDelegate.Write(payload, 0, payload.Length);
            }
          } catch (Exception ex) {
            pendingError = DriverErrors.ToOmException(ex);
          }
        } else if (null != jsonParser) {
          pendingError =  ErrorBuilder.Create(ErrorSource.HIVE, ErrorCodes.CORE_DESERIALIZE, "Invalid JSON markup. Expected json, but instead found [{0}].", new object[] { contentType });
        } else {
          pendingError =  ErrorBuilder.Create(ErrorSource.HIVE, ErrorCodes.CORE_DESERIALIZE, "Invalid XML markup. Expected xml, but instead found [{0}].", new object[] { contentType });
        }
      }
    }
    /// <summary>
    /// The XMLA parser takes the characters when it exists, otherwise the JSON parser does. Any
    /// exception becomes the pending error.
    /// </summary>
    public void OnTextChunk(  char[] buffer,  int offset,  int count) {
      if (pendingError == null) {
        try {
          if (null != soapScannerDelegate) {
            soapScannerDelegate.AppendCharacters(buffer, offset, count);
          }
          else if (null != jsonParser) {
            jsonParser.Parse(buffer, offset, count);
          }
        } catch (Exception ex) {
          pendingError = DriverErrors.ToOmException(ex);
        }
      }
    }

    private JsonResponseParser jsonParser = null;
    private XmlaResponseParser soapScannerDelegate = null;
    private ByteBuffer jsonScannerDelegate = null;
    /// <summary>
    /// Holds the first failure seen by SendRequest or any callback.
    /// </summary>
    private CodedException pendingError = null;
    private IDocumentStore currentDocument = null;
    private string contentType = "xml";
    private bool schemaOnly = false;
    private HttpRequestHandler httpClient = null;
}
}
