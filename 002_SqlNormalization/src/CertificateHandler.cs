using EvdeFen.Sql;
using SqlNormalization;
using System;
using System.Data.Common;

namespace SqlNormalization {
  public partial class DataConnection : ConnectionBase, IDataConnection, ILogSink {
    internal sealed class CertificateHandler : IHttpCallbacks, IStatementWriter {
      /// <summary>
      /// Source of connection properties and the logger. When it is null, the connector gets
      /// credentials but keeps its defaults for everything else.
      /// </summary>
      private IDataConnection connection;

      /// <summary>
      /// Created on the first ReadBytes and reused afterwards; null means setup has not run yet.
      /// </summary>
      private LegacyOAuthConnector connector = null;

      /// <summary>
      /// Stays null until InitializeConnector reads it from a non-null connection, so every log
      /// call checks it first.
      /// </summary>
      private ILogger logger = null;
      public CertificateHandler(IDataConnection conn) {
        this.connection = conn;
      }
      /// <summary>
      /// Calls reach the connector in a fixed order: the bucket goes to L, HK's result is handed to
      /// ru, the key goes to Cf, and dx supplies the returned bytes.
      /// </summary>
      public byte[] ReadBytes(string url) {
        S3Location s3Url = null;
        try {
          if (connector == null) {
            InitializeConnector();
          }

          // Throws CodedException for a URL without a known prefix; the outer catch converts that
          // into a driver error as well.
          s3Url = S3Location.ParseUrl(url);

          connector.L(s3Url.GetBucket());
          String metadata;
          try {
            metadata = connector.HK();
          }
          catch (Exception) {
            // If the first HK call fails, the option IMDSVersion=1 is set and HK is tried once
            // more; a second failure falls to the outer catch.
            connector.CI("IMDSVersion=1");
            metadata = connector.HK();
          }
          connector.ru(metadata);

          connector.Cf(s3Url.GetKey());
          return connector.dx();
        }
        catch (Exception e) {
          NoOpScope.LogException(e);
          if (logger != null)
            logger.Log(LoggingLevel.INFO, LogModule.Auth, e);
          // The exception is logged through NoOpScope and, when present, the logger before being
          // wrapped, so callers see only the converted exception.
          throw DriverErrors.ToOmExceptionFromSource(e, EvdeFen.Sql.ErrorSource.CORE);
        }
      }

      public bool IsS3Url(string url) {
        return !StringHelper.IsNullOrEmpty(url) && S3Location.StartsWithPrefix(url, S3Location.Prefixes);
      }

      /// <summary>
      /// Credentials are configured before the null-connection check, so a handler without a
      /// connection still gets credentials but no firewall, proxy or timeout settings.
      /// </summary>
      private void InitializeConnector() {
        connector = new LegacyOAuthConnector(this);
        connector.LO(true);

        ConfigureCredentials();

        if (connection == null)
          return;

        logger = connection.GetLogger();

        // Each property below is applied only when present and non-empty; absent ones leave the
        // connector's own default.
        string firewallServer = connection.GetConnectionProperty("FirewallServer");
        if (firewallServer != null && firewallServer.Length > 0)
          connector.x(firewallServer);

        string firewallType = connection.GetConnectionProperty("FirewallType");
        // A FirewallType of NONE is treated as unset.
        if (firewallType != null && firewallType.Length > 0 && !firewallType.Equals("NONE"))
          connector.Yq(firewallType);

        string firewallUser = connection.GetConnectionProperty("FirewallUser");
        if (firewallUser != null && firewallUser.Length > 0)
          connector.Ly(firewallUser);

        string firewallPassword = connection.GetConnectionProperty("FirewallPassword");
        if (firewallPassword != null && firewallPassword.Length > 0)
          connector.O(firewallPassword);

        string firewallPort = connection.GetConnectionProperty("FirewallPort");
        if (firewallPort != null && firewallPort.Length > 0) {
          // A port that fails to parse raises CodedException, which is logged at INFO and skipped
          // so the rest of the setup still runs. The auto-detect flag, proxy port and timeout
          // below follow the same pattern.
          try {
            connector.K(StringHelper.ParseInt(firewallPort, 0));
          }
          catch (CodedException e) {
            if (logger != null)
              logger.Log(LoggingLevel.INFO, LogModule.Auth, e);
          }
        }

        string proxyAutoDetect = connection.GetConnectionProperty("ProxyAutoDetect");
        if (proxyAutoDetect != null && proxyAutoDetect.Length > 0) {
          try {
            connector.pf(StringHelper.Qc(proxyAutoDetect, false));
          }
          catch (CodedException e) {
            if (logger != null)
              logger.Log(LoggingLevel.INFO, LogModule.Auth, e);
          }
        }

        string proxyAuthScheme = connection.GetConnectionProperty("ProxyAuthScheme");
        if (proxyAuthScheme != null && proxyAuthScheme.Length > 0)
          connector.Yo(proxyAuthScheme);

        string proxySSLType = connection.GetConnectionProperty("ProxySSLType");
        if (proxySSLType != null && proxySSLType.Length > 0) {
          // AUTO is rewritten to AUTOMATIC; any other value passes through unchanged.
          if (proxySSLType.Equals("AUTO"))
            connector.YT("AUTOMATIC");
          else
            connector.YT(proxySSLType);
        }

        string proxyServer = connection.GetConnectionProperty("ProxyServer");
        if (proxyServer != null && proxyServer.Length > 0)
          connector.px(proxyServer);

        string proxyUser = connection.GetConnectionProperty("ProxyUser");
        if (proxyUser != null && proxyUser.Length > 0)
          connector.pO(proxyUser);

        string proxyPassword = connection.GetConnectionProperty("ProxyPassword");
        if (proxyPassword != null && proxyPassword.Length > 0)
          connector.pS(proxyPassword);

        string proxyPort = connection.GetConnectionProperty("ProxyPort");
        if (proxyPort != null && proxyPort.Length > 0) {
          try {
            connector.pt(StringHelper.ParseInt(proxyPort, 0));
          }
          catch (CodedException e) {
            if (logger != null)
              logger.Log(LoggingLevel.INFO, LogModule.Auth, e);
          }
        }

        string timeout = connection.GetConnectionProperty("Timeout");
        if (timeout != null && timeout.Length > 0) {
          try {
            // The parsed value is multiplied by 1000 before being passed on, so "30" becomes
            // 30000.
            connector.rO(StringHelper.ParseInt(timeout, 0) * 1000);
          }
          catch (CodedException e) {
            if (logger != null)
              logger.Log(LoggingLevel.INFO, LogModule.Auth, e);
          }
        }
      }

      /// <summary>
      /// Passes AMAZON_S3 to YX, then picks a credential source. While useInstanceRoleCredentials
      /// is false, the decision comes from the environment check in the else branch.
      /// </summary>
      private void ConfigureCredentials() {
        connector.YX("AMAZON_S3");
        if (useInstanceRoleCredentials) {
          connector.CI("UseEC2RoleCreds=true");
          connector.CI("UseFirewallForEC2CredsRetrieval=true");
        }
        else {
          string ec2FunctionEnvProperty = ConnectionHelpers.GetEnvironmentVariableOrDefault("AWS_EXECUTION_ENV", null, logger);
          // When AWS_EXECUTION_ENV is non-empty and QU matches it against AWS_Lambda, role
          // credentials are switched off. The values of AWS_ACCESS_KEY_ID, AWS_SECRET_ACCESS_KEY
          // and AWS_SESSION_TOKEN are handed over instead.
          if (!StringHelper.IsNullOrEmpty(ec2FunctionEnvProperty) && StringHelper.QU(ec2FunctionEnvProperty, "AWS_Lambda", true)) {
            connector.CI("UseEC2RoleCreds=false");
            String accessKeyProperty = ConnectionHelpers.GetEnvironmentVariableOrDefault("AWS_ACCESS_KEY_ID", null, logger);
            String secretAccessKeyProperty = ConnectionHelpers.GetEnvironmentVariableOrDefault("AWS_SECRET_ACCESS_KEY", null, logger);
            String sessionTokenProperty = ConnectionHelpers.GetEnvironmentVariableOrDefault("AWS_SESSION_TOKEN", null, logger);
            connector.y(accessKeyProperty);
            connector.rm(secretAccessKeyProperty);
            // An unset token variable yields null, and string concatenation turns that into the
            // bare option "SessionToken=".
            connector.CI("SessionToken=" + sessionTokenProperty);
          }
          else
            connector.CI("UseEC2RoleCreds=true");
        }
      }

      /// <summary>
      /// These callback members have empty bodies: calls are accepted and their arguments
      /// discarded.
      /// </summary>
      public void SetCredentials(String user, string password, string domain, string host) { }

      public void SetRetryLimit(int limit) { }

      /// <summary>
      /// Logs every message at INFO, whatever the level argument says.
      /// </summary>
      public void LogMessage(int level, string message) {
        if (logger != null)
          logger.Log(LoggingLevel.INFO, LogModule.Auth, message);
      }

      public void SetRange(int start, int count, bool[] flags) { }

      public void SetMetadata(string name, string value) { }

      /// <summary>
      /// Warnings, with or without detail, are logged at FINEST; the code and detail are dropped.
      /// </summary>
      public void LogWarningDetail(int code, string message, string detail) {
        if (logger != null)
          logger.Log(LoggingLevel.FINEST, LogModule.Auth, message);
      }

      public void SetOwner(string id, string name) { }

      public void RecordTransfer(string name, string path, string type, long size, string modified, string owner, string group, string permissions, string target, bool isDirectory, bool isLink) { }

      public void RecordOperation(int code, string name, string path, long size, string modified, string owner, string detail) { }

      public void SetContentType(string name, string value) { }

      public void SetChunkInfo(int index, long offset, long length, int count) { }

      public void WriteBlob(byte[] data, string name, string path, string type, bool[] flags) { }

      public void LogWarning(string message) {
        if (logger != null)
          logger.Log(LoggingLevel.FINEST, LogModule.Auth, message);
      }

      public void SetFlags(int flags) { }

      public void AppendChunk(int index, long offset, int length, byte[] data) { }

      /// <summary>
      /// Read only by ConfigureCredentials; while false, credentials come from the environment
      /// check there.
      /// </summary>
      private static bool useInstanceRoleCredentials = false;
    }

    internal sealed class S3Location {
      private readonly string bucket;
      private readonly string key;
      private S3Location(String bucket, String key) {
        this.bucket = bucket;
        this.key = key;
      }
      public static S3Location ParseUrl(String s) {
        String u = StringHelper.fc(s);
        int idx = -1;
        for (int i = 0; i < Prefixes.Length; i++) {
          int tmp = u.IndexOf(StringHelper.fc(Prefixes[i]));
          if (tmp != -1) {
            idx = tmp + Prefixes[i].Length;
            break;
          }
        }
        if (idx == -1) {
          throw new CodedException("S3Url", "Invalid S3 Url: " + s);
        }
        String path = StringSlicer.n(s, idx);
        idx = path.IndexOf('/');
        if (idx == -1)
          return new S3Location(path, "");
        return new S3Location(StringSlicer.n(path, 0, idx), StringSlicer.n(path, idx + 1));
      }

      public string GetBucket() {
        return this.bucket;
      }

      public string GetKey() {
        return key;
      }
      /// <summary>
      /// Both the string and each prefix go through fc before comparing; the strict length check
      /// rejects a string equal to the prefix.
      /// </summary>
      public static bool StartsWithPrefix(String s, String[] prefixes) {
        for (int i = 0; i < prefixes.Length; i++) {
          String tmp = StringHelper.fc(s);
          String tmp0 = StringHelper.fc(prefixes[i]);
          if (tmp.StartsWith(tmp0) && tmp.Length > tmp0.Length) {
            return true;
          }
        }
        return false;
      }

      /// <summary>
      /// The only scheme accepted by both IsS3Url and ParseUrl.
      /// </summary>
      public static readonly string[] Prefixes = new string[] { "s3://" };
    }
  }
}
