/*
 * Holds one error as a source category, a numeric code, a message, one stack-frame line and a bag
 * of string properties, and renders it as text. Records come either from the public constructors,
 * which capture the calling frame, or from the nested Builder. The Builder writes straight into a
 * record it creates and can fill in a missing code and source in BuildDefaults. FromException
 * turns an exception into a Builder preloaded with its message, its code property and the first
 * line of its stack trace. Format writes a summary line and, on request, the frame and one line
 * per property.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using SqlNormalization;

namespace EvdeFen.Sql {
  public class ErrorRecord {
    /// <summary>
    /// Keys for the property bag; in this file only exception.vendor_code, exception.code and
    /// exception.message are read or written, and the others are for callers.
    /// </summary>
    public const string PRP_HTTP_URL = "http.url";
    public const string PRP_HTTP_METHOD = "http.method";
    public const string PRP_HTTP_CODE = "http.status_code";
    public const string PRP_TCP_SERVER = "tcp.address";
    public const string PRP_TCP_PORT = "tcp.port";
    public const string PRP_SSL_SERVERCERT = "tls.server_certificate";
    public const string PRP_SQL_TEXT = "sql.text";
    public const string PRP_EXCEPTION_MESSAGE = "exception.message";
    public const string PRP_EXCEPTION_CODE = "exception.code";
    public const string PRP_OAUTH_ERR = "oauth.error";
    public const string PRP_OAUTH_ERR_DESC = "oauth.error.description";
    public const string PRP_OAUTH_ERR_URI = "oauth.error.uri";
    public const string PRP_EXCEPTION_SQLSTATE = "exception.sqlstate";
    public const string PRP_EXCEPTION_SERVER_SQLSTATE = "exception.server_sqlstate";
    public const string PRP_EXCEPTION_VENDOR_CODE = "exception.vendor_code";
    public const string PRP_EXCEPTION_REQUIRED_COLUMNS = "exception.required_columns";

    /// <summary>
    /// The placeholders take the declaring type's full name, the method name, the file name and the
    /// line number, giving text like "  at A.B (X.cs:12)".
    /// </summary>
    public const string STACK_FRAME_FORMAT = "  at {0}.{1} ({2}:{3})";

    private ErrorSource _source;
    private Int32 _code;

		///
		/// mutable members
		///
    private KeyedMap<string,string> _properties = new KeyedMap<string,string>();
    private string _message;
    private string _stackFrame;


    /// <summary>
    /// A null stackFrame makes Format skip the frame line.
    /// </summary>
    public ErrorRecord(ErrorSource src, Int32 code, string msg, string stackFrame) {
      this._source = src;
      this._code = code;
      this._message = msg;
      this._stackFrame = stackFrame;
    }

    /// <summary>
    /// Passing 1 skips GetCurrentStackFrame and the chained constructor, so the frame kept is the
    /// code that wrote new ErrorRecord(...).
    /// </summary>
    public ErrorRecord(ErrorSource src, Int32 code, string msg)
    : this(src, code, msg, ErrorRecord.GetCurrentStackFrame(1) ) {
    }

    /// <summary>
    /// Derives the source from the code, so it also runs ErrorSourceFromCode when the code is 0.
    /// </summary>
    public ErrorRecord(Int32 code, string msg)
    : this(ErrorRecord.ErrorSourceFromCode(code), code, msg, ErrorRecord.GetCurrentStackFrame(1) ) {
    }

    public ErrorRecord(ErrorSource source, string msg)
    : this(source, 0, msg, ErrorRecord.GetCurrentStackFrame(1) ) {
    }

    /// <summary>
    /// Code 0 means Format shows no bracketed code.
    /// </summary>
    public ErrorRecord(string msg)
    : this(ErrorSource.DATA_SOURCE, 0, msg, ErrorRecord.GetCurrentStackFrame(1) ) {
    }

    /// <summary>
    /// Maps the group that ErrorCodes.Group takes from a code onto a source. Groups 1, 2, 3, 4, 6
    /// and 8 have their own sources, and every other group, including 5 and 7, falls to RSB.
    /// </summary>
    public static ErrorSource ErrorSourceFromCode(Int32 code) {
      switch ( ErrorCodes.Group(code) ) {
      case 1:
        return ErrorSource.TCP;
      
      case 2:
        return ErrorSource.TLS;
      
      case 3:
        return ErrorSource.OAUTH;
      
      case 4:
        return ErrorSource.HTTP;
      
      case 6:
        return ErrorSource.SQL;
      
      case 8:
        return ErrorSource.STORAGE;
      
      default:
        return ErrorSource.RSB;
      }
    }

    /// <summary>
    /// Frame 0 is this method, so index 1 + ignoreFrames skips it plus ignoreFrames callers; with
    /// 1, frame 2 is the caller of whoever called here. Returns null when the stack has too few
    /// frames for that index.
    /// </summary>
    public static string GetCurrentStackFrame(Int32 ignoreFrames) {
      Int32 frames = (1 + ignoreFrames);
      StackTrace trace = new StackTrace(true);
      if ( trace.FrameCount > frames ) {
        StackFrame frame = trace.GetFrame(frames);
        return StringHelper.Format(ErrorRecord.STACK_FRAME_FORMAT, false, frame.GetMethod().DeclaringType.FullName, frame.GetMethod().Name, frame.GetFileName(), frame.GetFileLineNumber());
      }
      else {
        return null;
      }
    }

    /// <summary>
    /// Keeps only the first line of the exception's trace, trimmed. A trace with no newline is
    /// returned whole and untrimmed, and a null or empty trace gives null.
    /// </summary>
    public static string GetExceptionStackFrame(Exception ex) {
      string stackFrame = null;
      string stackTrace = ex.StackTrace;
      if ( !string.IsNullOrEmpty(stackTrace) ) {
        stackFrame = stackTrace;
        Int32 idx = stackFrame.IndexOf('\n');
        if ( idx != -1 ) {
          stackFrame = stackFrame.Substring(0, idx).Trim();
        }
      }
      return stackFrame;
    }

#region ErrorRecord

    /// <summary>
    /// The code stays 0, the message and frame stay null and the source stays at the enum's default
    /// until the Builder sets them.
    /// </summary>
    protected ErrorRecord() {
      /* constructed by ErrorRecord.Builder */
    }

    public ErrorSource Source() {
      return this._source;
    }

    public Int32 Code() {
      return this._code;
    }

    /// <summary>
    /// A missing or empty property, or a parse that throws CodedException, gives 0, so 0 also
    /// stands for an unknown vendor code.
    /// </summary>
    public Int32 VendorCode() {
      string vendorCodeString = this.FindProperty(ErrorRecord.PRP_EXCEPTION_VENDOR_CODE);
      if ( StringHelper.IsNullOrEmpty(vendorCodeString) ) {
        return 0;
      }
      else {
        Int32 vendorCode;
        try {
          vendorCode = StringHelper.ParseInt(vendorCodeString, 0);
        }
        catch ( CodedException ) {
          vendorCode = 0;
        }
        return vendorCode;
      }
    }

    public string Message() {
      return this._message;
    }

    public string StackFrame() {
      return this._stackFrame;
    }

    /// <summary>
    /// Null means absent, because the Builder never stores null values.
    /// </summary>
    public string FindProperty(string name) {
      return ( this._properties.ContainsKey(name) ? this._properties.v(name) : null );
    }

    public ICollection<string> ListProperties() {
      return this._properties.P();
    }

    /// <summary>
    /// Copies into a new Dictionary, so callers can change the result without touching this record.
    /// </summary>
    public IDictionary<string,string> CloneProperties() {
      IDictionary<string,string> props = new Dictionary<string,string>();
      foreach(object key in this._properties.x() ) {
        string name = (string) key;
        props[name] = (string) this._properties[name];
      }
      return props;
    }

    /// <summary>
    /// Writes "&lt;source&gt; [&lt;hex code&gt;] &lt;message&gt;", leaving out the bracket when the
    /// code is 0. With includeDetails it adds the stack frame and one "  name: value" line per
    /// property, each after CRLF.
    /// </summary>
    public void Format(SqlTextBuilder sb, bool includeDetails) {
      sb.Append(Source().ToString());
      if ( this._code != 0 ) {
        sb.Append(" [").Append(StringHelper.FormatHexCode(Code(), false)).Append("]");
      }
      sb.Append(" ").Append(Message());
      if ( includeDetails ) {
        if ( this._stackFrame != null ) {
          sb.Append("\r\n").Append(StackFrame());
        }
        IEnumerator<string> e = ListProperties().GetEnumerator();
        while ( e.MoveNext() ) {
          string name = e.Current;
          string value = this._properties.v(name);
          // A value with CR or LF would break the one-line-per-property layout, so it is written
          // as base64 behind an "(encoded) " marker. If encoding throws ConnectionTestException,
          // the raw value is kept.
          if ( value.Contains("\r") || value.Contains("\n") ) {
            try {
              value = "(encoded) " + StringHelper.ToBase64(value);
            }
            catch ( ConnectionTestException ) {
            }
          }
          sb.Append("\r\n").Append("  ");
          sb.Append(name).Append(": ").Append(value);
        }
      }
    }

    public string Format(bool includeDetails) {
      SqlTextBuilder sb = new SqlTextBuilder();
      Format(sb, includeDetails);
      return sb.ToString();
    }

    /// <summary>
    /// Returns a Builder rather than a record, so callers can add properties before building.
    /// Setting the source and code explicitly marks both as set, so BuildDefaults leaves them
    /// alone.
    /// </summary>
    public static ErrorRecord.Builder FromException(Exception ex) {
      string stackFrame = ErrorRecord.GetExceptionStackFrame(ex);
      ErrorRecord.Builder builder = new ErrorRecord.Builder().WithSource(ErrorSource.DATA_SOURCE).WithCode(0).WithMessage(StringHelper.GetMessage(ex));
      if ( ex is CodedException ) {
        builder.WithProperty(ErrorRecord.PRP_EXCEPTION_CODE, ((CodedException) ex).GetCode());
      }
      // Without a usable exception trace, the frame captured by the Builder constructor stays.
      if ( !StringHelper.IsNullOrEmpty(stackFrame) ) {
        builder.WithStackFrame(stackFrame);
      }
      return builder;
    }
#endregion /* ErrorRecord */

    /// <summary>
    /// Writes into a single ErrorRecord instance. Build and BuildDefaults return that same
    /// instance, so With calls made afterwards still change the returned record.
    /// </summary>
    public class Builder {
      private static object[] NO_FORMAT = new object[0];

      private ErrorRecord rec;

      /// <summary>
      /// Record whether WithCode and WithSource were called, so BuildDefaults fills only the fields
      /// the caller left alone.
      /// </summary>
      private bool hasCode;
      private bool hasSource;

      public Builder() {
        this.rec = new ErrorRecord();
        // Index 1 skips the constructor itself, so the frame is the code that created the builder.
        // WithStackFrame can replace it.
        this.rec._stackFrame = ErrorRecord.GetCurrentStackFrame(1);
      }

      public ErrorRecord.Builder WithStackFrame(string stackFrame) {
        this.rec._stackFrame = stackFrame;
        return this;
      }

      public ErrorRecord.Builder WithSource(ErrorSource source) {
        this.hasSource = true;
        this.rec._source = source;
        return this;
      }

      public ErrorRecord.Builder WithCode(Int32 code) {
        this.hasCode = true;
        this.rec._code = code;
        return this;
      }

      public ErrorRecord.Builder WithMessage(string msg) {
        this.rec._message = msg;
        return this;
      }

      public ErrorRecord.Builder WithMessage(string format, params object[] args) {
        this.rec._message = StringHelper.Format(format, true, args);
        return this;
      }

      public ErrorRecord.Builder WithMessage(IStringResolver lang, string msg) {
        // NO_FORMAT passes an empty argument array, so msg is localized with nothing substituted.
        this.rec._message = ErrorKeys.Localize(lang, msg, NO_FORMAT);
        return this;
      }

      public ErrorRecord.Builder WithMessage(IStringResolver lang, string format, params object[] args) {
        this.rec._message = ErrorKeys.Localize(lang, format, args);
        return this;
      }

		/// <summary>
		/// Localizes the text, then stores it through the plain overload, with no argument
		/// substitution.
		/// </summary>
		public ErrorRecord.Builder WithMessage(ILangDictionaryProxy lang, string msg) {
			return this.WithMessage(lang.LocalizedFormat(msg));
		}

		/// <summary>
		/// Localizes the format first, then substitutes args through the StringHelper.Format
		/// overload.
		/// </summary>
		public ErrorRecord.Builder WithMessage(ILangDictionaryProxy lang, string format, params object[] args) {
			return this.WithMessage(lang.LocalizedFormat(format), args);
		}

      /// <summary>
      /// A null value is dropped, leaving any earlier value for that name in place.
      /// </summary>
      public ErrorRecord.Builder WithProperty(string name, string value) {
        if ( value != null ) {
          this.rec._properties.v(name, value);
        }
        return this;
      }

      /// <summary>
      /// Drops empty strings as well as null.
      /// </summary>
      public ErrorRecord.Builder WithPropertyIfNonEmpty(string name, string value) {
        if ( !StringHelper.IsNullOrEmpty(value) ) {
          this.rec._properties.v(name, value);
        }
        return this;
      }

      /// <summary>
      /// Copies the message set so far, so call it after WithMessage. With no message yet, nothing
      /// is stored.
      /// </summary>
      public ErrorRecord.Builder WithSavedMessage() {
        return this.WithProperty(ErrorRecord.PRP_EXCEPTION_MESSAGE, this.rec._message);
      }

			/// <summary>
			/// The code falls back to 0 when WithCode was never called. The source then becomes
			/// DATA_SOURCE for code 0 and is otherwise derived from the code; for example,
			/// WithCode(c) with a nonzero c and no WithSource gives ErrorSourceFromCode(c). A
			/// source set through WithSource is kept.
			/// </summary>
			public ErrorRecord BuildDefaults() {
				if ( !this.hasCode ) {
					/* error code and source */
					this.rec._code = 0;
				}
				if ( !this.hasSource ) {
					if ( this.rec._code == 0 ) {
						this.rec._source = ErrorSource.DATA_SOURCE;
					}
					else {
						this.rec._source = ErrorRecord.ErrorSourceFromCode(this.rec._code);
					}
				}
				return this.rec;
			}

			/// <summary>
			/// Applies no defaults, so a source never set stays at the enum's default value.
			/// </summary>
			public ErrorRecord Build() {
        return this.rec;
			}
    }

  }
}
