/*
 * Stores OAuth settings as a single object in an S3 or Google storage bucket, with a process-wide
 * cache keyed by the store URL. GetToken and SetToken set up the HTTP client from connection
 * properties on first use. Reads go through the cache, and provider error code 600 is treated as
 * an empty object. SetToken uploads only when CanWrite finds no conflict between the stored object
 * and the cache, and it records a value in the cache either way. StoreLocation splits the URL into
 * bucket and path, and TokenValue pairs content with its SHA-256 hash.
 */
using System;
using System.Transactions;
using System.Security;
using EvdeFen.Sql;

namespace SqlNormalization {
    internal class OAuthTokenStore : CredentialStore, IHttpCallbacks, IStatementWriter {

        /// <summary>
        /// Static, so all stores in the process share it. Keys are the full store URL, and GetUrl
        /// returns the same URL for every name, so all names in one location share one entry.
        /// </summary>
        private static KeyedMap<string, OAuthTokenStore.TokenValue> tokenCache = new KeyedMap<string, OAuthTokenStore.TokenValue>();
        /// <summary>
        /// When true, ConfigureStorageAuth sends UseEC2RoleCreds=true and
        /// UseFirewallForEC2CredsRetrieval=true and skips the Lambda environment check.
        /// </summary>
        protected internal static bool DisableEc2Roles = false;
        protected internal LegacyOAuthConnector HttpClient;
        protected internal EvdeFen.Sql.IDataConnection Connection;
        private readonly OAuthTokenStore.StoreLocation location;
        private EvdeFen.Sql.ILogger logger;
        private string logFile;
        /// <summary>
        /// Replaced in the constructor by the connection's settings. WriteBlob asks it whether it
        /// supports validation to choose how certificates are handled.
        /// </summary>
        protected internal DataInterceptor StorageStrategy = NoOpCertificateValidator.Instance;
        /// <summary>
        /// Set by GetToken and SetToken right after InitializeClient, so setup runs once per
        /// instance.
        /// </summary>
        protected internal bool IsInitialized = false;

        protected internal OAuthTokenStore(EvdeFen.Sql.IDataConnection a, string d, string[] f) {
            Connection = a;
            // The URL must contain one of the prefixes, because Parse returns null otherwise and
            // every token call dereferences the location.
            this.location = OAuthTokenStore.StoreLocation.Parse(d, f);
            this.StorageStrategy = SslConfigurator2.GetConnectionSettings(a);
        }

        /// <summary>
        /// Configures the HTTP client in this order: the bucket from the location; firewall, proxy
        /// and timeout settings taken from connection properties when non-empty; storage-specific
        /// authentication; and finally a region. A port, auto-detect or timeout value that throws
        /// CodedException while parsing or applying is logged and skipped, so setup does not fail.
        /// </summary>
        private void InitializeClient() {
            logger = Connection.GetLogger();
            HttpClient = new LegacyOAuthConnector(this);
            HttpClient.L(this.location.Bucket);
            HttpClient.LO(true);
            string a = Connection.GetConnectionProperty("FirewallServer");
            string d, f, h, l;
            CodedException n;
            string o, p, q, r, s, t, v, x, y, ae;
            bool af = a == null || !(a.Length > 0);
            if (!af) {
                HttpClient.x(a);
            }
            d = Connection.GetConnectionProperty("FirewallType");
            // A FirewallType of "NONE" is treated the same as an unset one.
            af = d == null || d.Length <= 0 || d.Equals("NONE");
            if (!af) {
                HttpClient.Yq(d);
            }
            f = Connection.GetConnectionProperty("FirewallUser");
            af = f == null || !(f.Length > 0);
            if (!af) {
                HttpClient.Ly(f);
            }
            h = Connection.GetConnectionProperty("FirewallPassword");
            af = h == null || !(h.Length > 0);
            if (!af) {
                HttpClient.O(h);
            }
            l = Connection.GetConnectionProperty("FirewallPort");
            af = l == null || !(l.Length > 0);
            if (!af) {
                try {
                    HttpClient.K(StringHelper.ParseInt(l, 0));
                } catch (CodedException aq) {
                    n = aq;
                    af = logger == null;
                    if (!af) {
                        logger.Log(0, LogModule.Auth, n);
                    }
                }
            }
            o = Connection.GetConnectionProperty("ProxyAutoDetect");
            af = o == null || !(o.Length > 0);
            if (!af) {
                try {
                    HttpClient.pf(StringHelper.Qc(o, false));
                } catch (CodedException bf) {
                    n = bf;
                    af = logger == null;
                    if (!af) {
                        logger.Log(0, LogModule.Auth, n);
                    }
                }
            }
            p = Connection.GetConnectionProperty("ProxyAuthScheme");
            af = p == null || !(p.Length > 0);
            if (!af) {
                HttpClient.Yo(p);
            }
            q = Connection.GetConnectionProperty("ProxySSLType");
            af = q == null || !(q.Length > 0);
            if (!af) {
                // ProxySSLType "AUTO" is passed on as "AUTOMATIC"; other values are passed
                // unchanged.
                af = !q.Equals("AUTO");
                if (!af) {
                    HttpClient.YT("AUTOMATIC");
                } else {
                    HttpClient.YT(q);
                }
            }
            r = Connection.GetConnectionProperty("ProxyServer");
            af = r == null || !(r.Length > 0);
            if (!af) {
                HttpClient.px(r);
            }
            s = Connection.GetConnectionProperty("ProxyUser");
            af = s == null || !(s.Length > 0);
            if (!af) {
                HttpClient.pO(s);
            }
            t = Connection.GetConnectionProperty("ProxyPassword");
            af = t == null || !(t.Length > 0);
            if (!af) {
                HttpClient.pS(t);
            }
            v = Connection.GetConnectionProperty("ProxyPort");
            af = v == null || !(v.Length > 0);
            if (!af) {
                try {
                    HttpClient.pt(StringHelper.ParseInt(v, 0));
                } catch (CodedException br) {
                    n = br;
                    af = logger == null;
                    if (!af) {
                        logger.Log(0, LogModule.Auth, n);
                    }
                }
            }
            x = Connection.GetConnectionProperty("Timeout");
            af = x == null || !(x.Length > 0);
            if (!af) {
                try {
                    // The parsed value is multiplied by 1000 before it is applied, so 30 becomes
                    // 30000.
                    HttpClient.rO(StringHelper.ParseInt(x, 0) * 1000);
                } catch (CodedException ca) {
                    n = ca;
                    af = logger == null;
                    if (!af) {
                        logger.Log(0, LogModule.Auth, n);
                    }
                }
            }
            logFile = Connection.GetConnectionProperty("Logfile");
            // Needs HttpClient to exist already; subclasses override it to choose the storage
            // service and credentials.
            ConfigureStorageAuth();
            // If HK() throws, IMDSVersion=1 is set and HK() is called once more. A
            // ProviderException from that retry goes to NoOpScope.LogAndRethrow, and y is null if
            // that call returns.
            try {
                y = HttpClient.HK();
            } catch (System.Exception z) {
                NoOpScope.LogException(z);
                HttpClient.CI("IMDSVersion=1");
                try {
                    y = HttpClient.HK();
                } catch (ProviderException ac) {
                    NoOpScope.LogAndRethrow(ac);
                    y = null;
                }
            }
            ae = Connection.GetConnectionProperty("AWSRegion");
            // A non-empty AWSRegion property is used instead of the value from HK().
            af = ae != null && ae.Length != 0;
            if (!af) {
                HttpClient.ru(y);
            } else {
                HttpClient.ru(ae);
            }
            HttpClient.CI("SSLIncludeCertChain=true");
        }

        /// <summary>
        /// Default S3 setup. When AWS_EXECUTION_ENV is set and StringHelper.QU matches it against
        /// "AWS_Lambda", role credentials are turned off and the access key, secret key and session
        /// token are taken from the Lambda environment variables. In all other cases role
        /// credentials are turned on.
        /// </summary>
        protected internal virtual void ConfigureStorageAuth() {
            HttpClient.YX("AMAZON_S3");
            string a, d, f, h;
            bool l = !DisableEc2Roles;
            if (!l) {
                HttpClient.CI("UseEC2RoleCreds=true");
                HttpClient.CI("UseFirewallForEC2CredsRetrieval=true");
            } else {
                a = ConnectionHelpers.GetEnvironmentVariableOrDefault("AWS_EXECUTION_ENV", null, logger);
                l = StringHelper.IsNullOrEmpty(a) || !StringHelper.QU(a, "AWS_Lambda", true);
                if (!l) {
                    HttpClient.CI("UseEC2RoleCreds=false");
                    d = ConnectionHelpers.GetEnvironmentVariableOrDefault("AWS_ACCESS_KEY_ID", null, logger);
                    f = ConnectionHelpers.GetEnvironmentVariableOrDefault("AWS_SECRET_ACCESS_KEY", null, logger);
                    h = ConnectionHelpers.GetEnvironmentVariableOrDefault("AWS_SESSION_TOKEN", null, logger);
                    HttpClient.y(d);
                    HttpClient.rm(f);
                    HttpClient.CI("SessionToken=" + h);
                } else {
                    HttpClient.CI("UseEC2RoleCreds=true");
                }
            }
        }

        public bool IsPersistent(string a) {
            return true;
        }

        /// <summary>
        /// Returns the cached content for the URL when it is non-empty. Otherwise it initializes
        /// the client if needed, reads the object at the location's file path, and caches the
        /// result; code 600 counts as an empty object, and other ProviderExceptions propagate. The
        /// finally block caches Empty even on failure, and only entries with content are served, so
        /// a later call fetches again.
        /// </summary>
        public string GetToken(string a) {
            string d = this.location.GetUrl(a);
            OAuthTokenStore.TokenValue f = tokenCache.v(d);
            string l;
            bool n = f == null || !f.HasContent();
            if (!n) {
                l = f.Content;
            } else {
                n = IsInitialized;
                if (!n) {
                    InitializeClient();
                    IsInitialized = true;
                }
                try {
                    try {
                        HttpClient.Cf(this.location.GetFilePath(a));
                        f = OAuthTokenStore.TokenValue.FromBytes(HttpClient.dx());
                    } catch (ProviderException h) {
                        NoOpScope.LogException(h);
                        n = !(h.A() == 600);
                        if (!n) {
                            f = OAuthTokenStore.TokenValue.Empty;
                        } else {
                            throw;
                        }
                    }
                } finally {
                    tokenCache.v(d, f ?? OAuthTokenStore.TokenValue.Empty);
                }
                l = f.Content;
            }
            return l;
        }

        /// <summary>
        /// Allows a write when the stored value h is empty, or when h matches the cached value for
        /// d by hash. A non-empty stored value blocks the write if the cache has no content for d
        /// or holds content with a different hash. Example: cached hash X and stored hash Y give
        /// false.
        /// </summary>
        private bool CanWrite(KeyedMap<string, OAuthTokenStore.TokenValue> a, string d, OAuthTokenStore.TokenValue f, OAuthTokenStore.TokenValue h) {
            OAuthTokenStore.TokenValue l = OAuthTokenStore.TokenValue.Empty;
            bool n, o;
            bool p = !a.ContainsKey(d);
            if (!p) {
                l = a.v(d);
            }
            n = false;
            p = !h.HasContent() || l.HasContent();
            if (!p) {
                n = true;
            } else {
                p = !h.HasContent() || !l.HasContent() || h.Hash.Equals(l.Hash);
                if (!p) {
                    n = true;
                }
            }
            p = !n;
            if (!p) {
                o = false;
            } else {
                o = true;
            }
            return o;
        }

        /// <summary>
        /// Reads the current stored object first (code 600 as empty) so CanWrite can compare it
        /// with the cache. When allowed, it uploads d to the same path and caches the new value.
        /// Otherwise it caches what was read, so the next GetToken returns the stored content
        /// rather than d.
        /// </summary>
        public void SetToken(string a, string d) {
            string f, h;
            OAuthTokenStore.TokenValue l;
            ProviderException n;
            OAuthTokenStore.TokenValue o;
            bool p = IsInitialized;
            if (!p) {
                InitializeClient();
                IsInitialized = true;
            }
            f = this.location.GetUrl(a);
            h = this.location.GetFilePath(a);
            l = null;
            try {
                HttpClient.Cf(h);
                l = OAuthTokenStore.TokenValue.FromBytes(HttpClient.dx());
            } catch (ProviderException q) {
                n = q;
                NoOpScope.LogException(n);
                p = !(n.A() == 600);
                if (!p) {
                    l = OAuthTokenStore.TokenValue.Empty;
                } else {
                    throw;
                }
            }
            o = OAuthTokenStore.TokenValue.FromBytes(StringHelper.pi(d, "utf-8"));
            p = !CanWrite(tokenCache, f, o, l);
            if (!p) {
                HttpClient.Lu(StringHelper.pi(d, "utf-8"));
                try {
                    HttpClient.CW(h);
                } catch (ProviderException r) {
                    n = r;
                    NoOpScope.LogAndRethrow(n);
                }
                tokenCache.v(f, o);
            } else {
                tokenCache.v(f, l);
            }
        }

        public void SetLifetime(string a, int d) {
        }

        public void Remove(string a) {
        }

        public static bool IsSupportedLocation(string a) {
            return OAuthTokenStore.StoreLocation.IsAmazonUrl(a) || OAuthTokenStore.StoreLocation.IsGoogleUrl(a);
        }

        public void SetCredentials(string a, string d, string f, string h) {
        }

        public void SetRetryLimit(int a) {
        }

        /// <summary>
        /// The level a is ignored; every message is logged at level 0.
        /// </summary>
        public void LogMessage(int a, string d) {
            bool f = logger == null;
            if (!f) {
                logger.Log(0, LogModule.Auth, d, new object[0]);
            }
        }

        public void SetRange(int a, int d, bool[] f) {
        }

        public void SetMetadata(string a, string d) {
        }

        /// <summary>
        /// Logs d at level 5 and ignores the level a and the text f.
        /// </summary>
        public void LogWarningDetail(int a, string d, string f) {
            bool h = logger == null;
            if (!h) {
                logger.Log(5, LogModule.Auth, d, new object[0]);
            }
        }

        public void SetOwner(string a, string d) {
        }

        public void RecordTransfer(string a, string d, string f, long h, string l, string n, string o, string p, string q, bool r, bool s) {
        }

        public void RecordOperation(int a, string d, string f, long h, string l, string n, string o) {
        }

        public void SetContentType(string a, string d) {
        }

        public void SetChunkInfo(int a, long d, long f, int h) {
        }

        /// <summary>
        /// Without validation support, "*", h, a and l[0] are passed to LogCertificateValidation,
        /// so l must have at least one element. With support, validation is delegated to
        /// StorageStrategy together with the HTTP client.
        /// </summary>
        public void WriteBlob(byte[] a, string d, string f, string h, bool[] l) {
            bool n = this.StorageStrategy.SupportsValidation();
            if (!n) {
                SslCertificateValidator.LogCertificateValidation(logger, "*", h, a, l[0]);
            } else {
                this.StorageStrategy.ValidateCertificate(logger, a, HttpClient, l);
            }
        }

        public void LogWarning(string a) {
            bool d = logger == null;
            if (!d) {
                logger.Log(5, LogModule.Auth, a, new object[0]);
            }
        }

        public void SetFlags(int a) {
        }

        public void AppendChunk(int a, long d, int f, byte[] h) {
        }

        public static CredentialStore CreateStore(EvdeFen.Sql.IDataConnection a, string d) {
            CredentialStore f;
            bool h = !OAuthTokenStore.StoreLocation.IsGoogleUrl(d);
            if (!h) {
                f = new GoogleStorageStore(a, d);
            } else {
                f = new OAuthTokenStore(a, d, OAuthTokenStore.StoreLocation.AmazonPrefixes);
            }
            return f;
        }

        /// <summary>
        /// Parsed form of a bucket URL: the original URL, the bucket name, and the object path
        /// inside the bucket, which may be empty.
        /// </summary>
        internal sealed class StoreLocation {

            public static readonly string[] AmazonPrefixes;
            public static readonly string[] GooglePrefixes;
            public readonly string Bucket;
            private readonly string path;
            private readonly string url;

            private StoreLocation(string a, string d, string h) {
                url = a;
                Bucket = d;
                path = h;
            }

            public static OAuthTokenStore.StoreLocation Parse(string a, string[] d) {
                string h = StringHelper.fc(a);
                int l = -1;
                string r;
                OAuthTokenStore.StoreLocation s;
                bool t;
                for (int n = 0; n < d.Length; n++) {
                    int q = h.IndexOf(StringHelper.fc(d[n]));
                    t = q == -1;
                    if (!t) {
                        l = q + d[n].Length;
                        break;
                    }
                }
                t = !(l == -1);
                if (!t) {
                    s = null;
                } else {
                    r = StringSlicer.n(a, l);
                    l = r.IndexOf('/');
                    t = !(l == -1);
                    if (!t) {
                        s = new OAuthTokenStore.StoreLocation(a, r, "");
                    } else {
                        s = new OAuthTokenStore.StoreLocation(a, StringSlicer.n(r, 0, l), StringSlicer.n(r, l + 1));
                    }
                }
                return s;
            }

            public static bool IsAmazonUrl(string a) {
                bool d;
                bool h = !(a == null);
                if (!h) {
                    d = false;
                } else {
                    d = StartsWithAny(a, AmazonPrefixes);
                }
                return d;
            }

            public static bool IsGoogleUrl(string a) {
                bool d;
                bool h = !(a == null);
                if (!h) {
                    d = false;
                } else {
                    d = StartsWithAny(a, GooglePrefixes);
                }
                return d;
            }

            private static bool StartsWithAny(string a, string[] d) {
                for (int h = 0; h < d.Length; h++) {
                    string l = StringHelper.fc(a);
                    string n = StringHelper.fc(d[h]);
                    bool r = !l.StartsWith(n) || !(l.Length > n.Length);
                    if (!r) {
                        return true;
                    }
                }
                return false;
            }

            /// <summary>
            /// An empty path yields "OAuthSettings.txt". Otherwise the path is split at its last
            /// '/' and rejoined, which returns the path unchanged except when its only '/' is the
            /// first character: "/f.txt" gives "f.txt".
            /// </summary>
            public string GetFilePath(string a) {
                string d;
                string h = "";
                int l;
                string n;
                bool q = path != null && path.Length != 0;
                if (!q) {
                    d = "OAuthSettings.txt";
                } else {
                    l = path.LastIndexOf('/');
                    q = !(l == -1);
                    if (!q) {
                        d = path;
                    } else {
                        h = StringSlicer.n(path, 0, l);
                        d = StringSlicer.n(path, l + 1);
                    }
                }
                q = h.Length <= 0;
                if (!q) {
                    n = h + "/" + d;
                } else {
                    n = d;
                }
                return n;
            }

            public string GetUrl(string a) {
                return url;
            }

            static StoreLocation() {
                string[] a = new string[1];
                a[0] = "s3://";
                AmazonPrefixes = a;
                a = new string[1];
                a[0] = "gs://";
                GooglePrefixes = a;
            }
        }

        internal sealed class TokenValue {

            /// <summary>
            /// Shared empty value, with Content "" and a null Hash.
            /// </summary>
            public static OAuthTokenStore.TokenValue Empty = new OAuthTokenStore.TokenValue(new byte[0]);
            public readonly string Hash;
            public readonly string Content;

            /// <summary>
            /// Non-empty bytes get Content from StringHelper.pc with "utf-8" and Hash as the hex of
            /// their SHA-256, so identical bytes always give identical hashes.
            /// </summary>
            private TokenValue(byte[] a) {
                bool f = !(a.Length == 0);
                if (!f) {
                    Content = "";
                    Hash = null;
                } else {
                    try {
                        Content = StringHelper.pc(a, "utf-8");
                        Hash = StringHelper.ToHexString(ConnectionHelpers.ComputeHash("SHA256", a));
                    } catch (ConnectionTestException) {
                        throw;
                    }
                }
            }

            /// <summary>
            /// Null and zero-length input both return the shared Empty instance.
            /// </summary>
            public static OAuthTokenStore.TokenValue FromBytes(byte[] a) {
                OAuthTokenStore.TokenValue d;
                bool f = a != null && a.Length != 0;
                if (!f) {
                    d = Empty;
                } else {
                    d = new OAuthTokenStore.TokenValue(a);
                }
                return d;
            }

            public bool HasContent() {
                bool a;
                bool d = Content == null || !(Content.Length > 0);
                if (!d) {
                    a = true;
                } else {
                    a = false;
                }
                return a;
            }
        }
    }

}
