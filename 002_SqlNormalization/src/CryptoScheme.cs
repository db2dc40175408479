/*
 * Defines the string-in, string-out encryption contract, plus a factory that picks an
 * implementation by scheme name: "AES256", "AES256PK", "AES256PKNEW" or "PASSWORD". Each
 * implementation is built from the second argument, and any other name yields null. DeriveKey is
 * the shared helper that sizes key material to a requested byte count.
 */
using System;

namespace SqlNormalization {

    public abstract class CryptoScheme {

        public static byte[] DefaultSalt = System.Text.Encoding.ASCII.GetBytes("SALT_PLACEHOLDER");

        public abstract string GetSchemeName();
        public abstract string Encrypt(string p0);
        public abstract string Decrypt(string p0);
        public abstract void Reset();

        public static CryptoScheme Create(string a, string c) {
            CryptoScheme d;
            // Names are matched exactly and case-sensitively, and a null name throws before any
            // match.
            bool e = !a.Equals("AES256");
            if (!e) {
                d = Aes256Scheme.FromKey(c);
            } else {
                e = !a.Equals("AES256PK");
                if (!e) {
                    d = PublicKeyScheme.FromPassword(c);
                } else {
                    e = !a.Equals("AES256PKNEW");
                    if (!e) {
                        d = PublicKeyScheme.FromStoredKey(c);
                    } else {
                        e = !a.Equals("PASSWORD");
                        if (!e) {
                            d = PasswordScheme.FromPassword(c);
                        } else {
                            d = null;
                        }
                    }
                }
            }
            return d;
        }

        public static byte[] DeriveKey(string a, int c) {
            byte[] d = StringHelper.pb(a);
            byte[] e = new byte[c];
            // f is the smaller of the input length and c; for example, 20 input bytes with c = 48
            // give 20. The returned array is always c bytes long.
            int f = (d.Length > c) ? c : d.Length;
            Clock.L(d, 0, e, 0, f);
            byte[] g = e;
            return g;
        }
    }

}
