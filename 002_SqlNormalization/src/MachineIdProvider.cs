using System;
using System.Security.Cryptography;
using System.Text;

namespace SqlNormalization
{
    /// <summary>
    /// Byte and node id helpers under the licence check, with the members that LicenseValidator calls.
    /// The licence record format, its keys and its cipher are not in the project and are not written
    /// here: no record is decoded, every record and runtime code reads as unusable (7), no flag is
    /// set, and so the licence check refuses.
    /// </summary>
    internal class MachineIdProvider
    {
        private const int Unusable = 7;

        /// <summary>
        /// The node id of this machine: 12 upper-case hex digits from the machine name.
        /// </summary>
        internal static string O()
        {
            byte[] hash = SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes(Environment.MachineName.ToUpperInvariant()));
            return H(Encoding.ASCII.GetBytes(StringHelper.ToHexString(hash).ToUpperInvariant()), 0, 12);
        }

        /// <summary>
        /// Text to bytes, one byte a character.
        /// </summary>
        internal static byte[] L(string text)
        {
            return wvb.P(text);
        }

        /// <summary>
        /// Bytes to text, one character a byte, ending at the first zero byte.
        /// </summary>
        internal static string H(byte[] data, int offset, int length)
        {
            StringBuilder sb = new StringBuilder(length);
            for (int i = offset; i < offset + length && i < data.Length && data[i] != 0; i++) sb.Append((char)data[i]);
            return sb.ToString();
        }

        /// <summary>Key transform: the key material is not in the project, so the buffer stays as filled.</summary>
        internal static void W(byte[] buffer, int first, int second) { }

        /// <summary>Decodes nothing: the record is marked unusable.</summary>
        internal static void P(byte[] record, int offset) { record[offset] = 0; }

        internal static int u(byte[] code, byte[] key, int version) { return Unusable; }
        internal static int c(byte[] code, char kind) { return Unusable; }
        internal static int e(byte[] record, byte[] nodeId, byte[] activation, byte[] key) { return Unusable; }
        internal static int n(byte[] record, char kind) { return Unusable; }
        internal static int S(byte[] record) { return Unusable; }
        internal static int gL(byte[] record) { return -1; }

        internal static bool d(byte type) { return false; }
        internal static bool t(byte type) { return false; }
        internal static bool I(byte type) { return false; }
        internal static bool J(byte type) { return false; }
        internal static bool H(byte type) { return false; }

        internal static void S(byte[] output, byte[] input, byte[] key)
        {
            throw new NotSupportedException("The licence cipher is not part of this build.");
        }
    }

    /// <summary>
    /// Text to bytes for the licence check.
    /// </summary>
    internal static class wvb
    {
        /// <summary>One byte a character (the low byte).</summary>
        internal static byte[] P(string text)
        {
            byte[] bytes = new byte[text.Length];
            for (int i = 0; i < text.Length; i++) bytes[i] = (byte)text[i];
            return bytes;
        }
    }

    /// <summary>
    /// Cipher of the provider's stored secrets. It is not in the project and is not written here:
    /// nothing is decoded, so LicenseValidator's entries stay empty and its OEM allow-list refuses.
    /// </summary>
    internal static class PasswordCrypto
    {
        internal static byte[] A(string key, string encoded)
        {
            throw new NotSupportedException("The provider's cipher is not part of this build.");
        }
    }
}
