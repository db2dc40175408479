/*
 * Adapts the token store to Google storage. ConfigureStorageAuth, called from the base class
 * during client setup, selects GOOGLE_STORAGE and supplies an OAuth authorization header and a
 * project id obtained from the compute metadata server. MetadataTokenFetcher makes three GET
 * requests with the Metadata-Flavor header, in order: the project id, the service-account list,
 * and that account's token. It then reads the token type, expiry and access token from the token
 * JSON.
 */
using EvdeFen.Sql;

namespace SqlNormalization {
    internal sealed class GoogleStorageStore : OAuthTokenStore {

        public GoogleStorageStore(EvdeFen.Sql.IDataConnection a, string d) : base(a, d, OAuthTokenStore.StoreLocation.GooglePrefixes) {
        }

        protected internal override void ConfigureStorageAuth() {
            HttpClient.YX("GOOGLE_STORAGE");
            GoogleStorageStore.MetadataTokenFetcher a = new GoogleStorageStore.MetadataTokenFetcher(Connection);
            a.FetchToken();
            HttpClient.CI("OAuthAuthorization=" + a.GetAuthorizationHeader());
            HttpClient.CI("GoogleProjectId=" + a.GetProjectId());
        }

        internal sealed class MetadataTokenFetcher {

            private readonly EvdeFen.Sql.IDataConnection connection;
            private string tokenType;
            private int expiresIn;
            private string accessToken;
            private string projectId;
            private string serviceAccount;

            public MetadataTokenFetcher(EvdeFen.Sql.IDataConnection a) {
                connection = a;
            }

            /// <summary>
            /// Meaningful only after FetchToken; before that both parts are null and the header is
            /// a single space.
            /// </summary>
            public string GetAuthorizationHeader() {
                return this.tokenType + " " + this.accessToken;
            }

            public string GetProjectId() {
                return this.projectId;
            }

            public void FetchToken() {
                SettingsProvider a = ConnectionHelpers.CreateHttpSettings((DataConnection)connection);
                a.S("Metadata-Flavor", "Google");
                HttpRequestHandler d = new HttpRequestHandler(a);
                a.IF("http://metadata.google.internal/computeMetadata/v1/project/project-id");
                this.projectId = new MetadataFetcher().I(d, "GET");
                a.IF("http://metadata.google.internal/computeMetadata/v1/instance/service-accounts/");
                string[] h = StringHelper.uV(new MetadataFetcher().I(d, "GET"), '\n');
                JsonQueryOptions l;
                // The last line of the account listing is used, or "default/" when the split
                // yields no lines. The URL template places "token" directly after the name, so a
                // name without a trailing slash would run into it.
                bool n = h.Length <= 0;
                if (!n) {
                    serviceAccount = h[h.Length - 1];
                } else {
                    serviceAccount = "default/";
                }
                // The same settings object serves every request here, so these JSON headers and
                // the Metadata-Flavor header all apply to the token request.
                a.Me("application/json");
                a.n("application/json");
                SettingsProvider q = a;
                string r = "http://metadata.google.internal/computeMetadata/v1/instance/service-accounts/{0}token";
                string[] o = new string[1];
                o[0] = serviceAccount;
                q.IF(StringHelper.FormatString(r, o));
                l = new JsonQueryOptions();
                l.Pw("StringProcessingOptions=1");
                l.O(new MetadataFetcher().I(d, "GET"));
                l.r();
                l.Pq("/json/token_type");
                this.tokenType = l.t();
                l.Pq("/json/expires_in");
                expiresIn = StringHelper.ParseInt(l.t(), 0);
                l.Pq("/json/access_token");
                this.accessToken = l.t();
            }
        }
    }

}
