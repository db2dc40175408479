using System;
using EvdeFen.Sql;

namespace SqlNormalization {
    internal sealed class TokenStoreFactory {

        public CredentialStore GetTokenStore(EvdeFen.Sql.IDataConnection a, string c, string d) {
            bool e = EncryptionHelper.W(a) && !StringHelper.Qc(a.GetConnectionProperty("ForceStoreOAuthTokens"), false);
            d = StringHelper.NullToEmpty(d, "");
            string f;
            CredentialStore g;
            bool h = e || !d.Equals("");
            if (!h) {
                g = null;
            } else {
                h = !d.StartsWith("memory://");
                if (!h) {
                    g = unj.B(d);
                } else {
                    h = !e;
                    if (!h) {
                        object[] k = new object[4];
                        k[0] = "memory://";
                        k[1] = c;
                        k[2] = "/";
                        k[3] = a.GetConnectionProperty("OAuthSettingsLocation").GetHashCode();
                        f = string.Concat(k);
                        g = unj.B(f);
                    } else {
                        h = !OAuthTokenStore.IsSupportedLocation(d);
                        if (!h) {
                            g = OAuthTokenStore.CreateStore(a, d);
                        } else {
                            h = !d.StartsWith("externalToken://");
                            if (!h) {
                                throw DriverExceptionFactory.CreateDriverException(EvdeFen.Sql.ErrorSource.OAUTH, "externalToken:// indicates external token store, but none was configured", new object[0]);
                            }
                            g = new ExternalTokenStore(StringHelper.xj(d));
                        }
                    }
                }
            }
            return g;
        }
    }

}
