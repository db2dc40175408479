/*
 * Implements the "PASSWORD" CryptoScheme by handing the stored password and the text to
 * PasswordCrypto. FromPassword only wraps the constructor, and Reset does nothing.
 */
namespace SqlNormalization {
    internal sealed class PasswordScheme : CryptoScheme {

        private readonly string password;

        public PasswordScheme(string a) {
            password = a;
        }

        public static PasswordScheme FromPassword(string a) {
            PasswordScheme c = new PasswordScheme(a);
            return c;
        }

        public override string GetSchemeName() {
            string a = "PASSWORD";
            return a;
        }

        public override string Encrypt(string a) {
            // Encrypt and Decrypt put the StringHelper calls pe and pc around PasswordCrypto.P and
            // A.
            string c = PasswordCrypto.P(password, StringHelper.pe(a));
            return c;
        }

        public override string Decrypt(string a) {
            string c = StringHelper.pc(PasswordCrypto.A(password, a));
            return c;
        }

        public override void Reset()
        {
        }
    }

}
