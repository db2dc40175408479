/*
 * Implements the "AES256" CryptoScheme. FromKey turns a key string into a 32-byte key array and a
 * 16-byte IV array. Encrypt and Decrypt each load that key and IV into one shared
 * AuthenticatedCipher before running the input through it, so every call on an instance uses the
 * same cipher object.
 */
namespace SqlNormalization {
    internal sealed class Aes256Scheme : CryptoScheme {

        private readonly byte[] key;
        private readonly byte[] iv;
        private readonly AuthenticatedCipher cipher;

        private Aes256Scheme(byte[] a, byte[] d) {
            this.cipher = new AuthenticatedCipher();
            this.cipher.big(1);
            this.cipher.biq(3);
            key = a;
            iv = d;
        }

        public static Aes256Scheme FromKey(string a) {
            // The derived block is 48 bytes long. It is passed with offsets 0 and 32 and lengths
            // 32 and 16 to fill the key array and the IV array.
            byte[] d = CryptoScheme.DeriveKey(a, 48);
            byte[] e = new byte[32];
            byte[] f = new byte[16];
            Clock.L(d, 0, e, 0, 32);
            Clock.L(d, 32, f, 0, 16);
            Aes256Scheme g = new Aes256Scheme(e, f);
            return g;
        }

        public override string GetSchemeName() {
            string a = "AES256";
            return a;
        }

        public override string Encrypt(string a) {
            byte[] d = StringHelper.pi(a, "utf-8");
            this.cipher.y(key);
            this.cipher.O(iv);
            this.cipher.u(d);
            byte[] e = this.cipher.K();
            string f = StringHelper.ToHexString(e);
            return f;
        }

        public override string Decrypt(string a) {
            byte[] d = StringHelper.pA(a);
            this.cipher.y(key);
            this.cipher.O(iv);
            this.cipher.u(d);
            // Unlike Encrypt, Decrypt makes an extra parameterless O call on the cipher before
            // reading the output with K.
            this.cipher.O();
            byte[] e = this.cipher.K();
            string f = StringHelper.pc(e, "utf-8");
            return f;
        }

        public override void Reset()
        {
        }
    }

}
