/*
 * Implements the "AES256PK" and "AES256PKNEW" CryptoSchemes over an EnvelopeCipher with a 32-byte
 * key. Encrypt uses Seal and returns hex through ToHexString, and Decrypt uses Open. FromPassword
 * derives the key from the string, while FromStoredKey first tries to read the string as stored
 * key bytes and marks the scheme as new.
 */
using System;

namespace SqlNormalization {

    internal sealed class PublicKeyScheme : CryptoScheme {

        private readonly byte[] key;
        private readonly EnvelopeCipher cipher;
        private readonly bool isNew;

        private PublicKeyScheme(byte[] a, bool c) {
            cipher = new EnvelopeCipher();
            key = a;
            isNew = c;
        }

        public static PublicKeyScheme FromPassword(string a) {
            byte[] c = CryptoScheme.DeriveKey(a, 48);
            byte[] d = new byte[32];
            Clock.L(c, 0, d, 0, 32);
            PublicKeyScheme e = new PublicKeyScheme(d, false);
            return e;
        }

        public static PublicKeyScheme FromStoredKey(string a) {
            byte[] c, d;
            try {
                c = StringHelper.pA(a);
                // A null result, fewer than 32 bytes, or any exception while converting falls back
                // to FromPassword. The scheme then reports "AES256PK" rather than "AES256PKNEW".
                bool h = c == null || c.Length < 32;
                if (!h) {
                    d = new byte[32];
                    Clock.L(c, 0, d, 0, 32);
                    return new PublicKeyScheme(d, true);
                }
            } catch (System.Exception) {
            }
            return FromPassword(a);
        }

        public override string GetSchemeName() {
            string a = isNew ? "AES256PKNEW" : "AES256PK";
            return a;
        }

        public override string Encrypt(string a) {
            byte[] c = StringHelper.pi(a, "utf-8");
            byte[] d = cipher.Seal(key, c);
            string e = StringHelper.ToHexString(d);
            return e;
        }

        public override string Decrypt(string a) {
            byte[] c = StringHelper.pA(a);
            byte[] d = cipher.Open(key, c);
            string e = StringHelper.pc(d, "utf-8");
            return e;
        }

        public override void Reset()
        {
        }
    }

}
