namespace SqlNormalization
{
    /// <summary>
    /// Sealed layout is salt (16 bytes), then the encrypted ephemeral key, then the encrypted
    /// payload; Open reads the salt at offset 0, the wrapped key at 16, and the payload after it.
    /// </summary>
    internal class EnvelopeCipher {

        public byte[] Seal(byte[] key, byte[] data)
        {
            byte[] iv = new byte[16];
            // A fresh 32-byte key per call lets the payload use the fixed all-zero IV while the
            // caller's key is used under a new salt each time.
            byte[] ephemeralKey = GenerateRandomBytes(32);
            byte[] salt = GenerateRandomBytes(16);
            byte[] iv2Cipher = EncryptAESGCM(ephemeralKey, iv, data);
            // The salt doubles as the IV when wrapping the ephemeral key, so it must be stored
            // unencrypted in front.
            byte[] ephemeralCipher = EncryptAESGCM(key, salt, ephemeralKey);
            byte[] finalCipher = CombineCiphers(salt, ephemeralCipher, iv2Cipher);
            return finalCipher;
        }

        public byte[] Open(byte[] key, byte[] data)
        {
            byte[] iv = new byte[16];
            byte[] salt = SubArray(data, 0, 16);
            // The wrapped key is as long as the cipher output for a 32-byte ephemeral key,
            // authentication tag included.
            int encKeyLength = EncryptAESGCM(key, salt, new byte[32]).Length;
            byte[] encKey = SubArray(data, 16, encKeyLength);
            // Length is the total minus the salt and wrapped key, so shorter input fails here.
            byte[] encData = SubArray(data, 16 + encKeyLength, data.Length - 16 - encKeyLength);
            byte[] sharedKey = DecryptAESGCM(key, salt, encKey);
            byte[] decryptedData = DecryptAESGCM(sharedKey, iv, encData);
            return decryptedData;
        }

        private byte[] GenerateRandomBytes(int length) {
            RandomSource rng = new RandomSource();
            rng.c(length);
            rng.K();
            byte[] randomBytes = rng.c();
            return randomBytes;
        }

        private byte[] CombineCiphers(byte[] salt, byte[] ephemeralCipher, byte[] packetCipher) {
            byte[] combined = new byte[salt.Length + ephemeralCipher.Length + packetCipher.Length];

            Clock.L(salt, 0, combined, 0, salt.Length);
            Clock.L(ephemeralCipher, 0, combined, salt.Length, ephemeralCipher.Length);
            Clock.L(packetCipher, 0, combined, salt.Length + ephemeralCipher.Length, packetCipher.Length);

            return combined;
        }

        private byte[] SubArray(byte[] data, int start, int length) {
            byte[] result = new byte[length];
            Clock.L(data, start, result, 0, length);
            return result;
        }

        private byte[] EncryptAESGCM(byte[] key, byte[] iv, byte[] plainText) {
            // Empty input gives empty output without running the cipher; for the payload this
            // yields a sealed result of only the salt and the wrapped key.
            if (plainText == null || plainText.Length == 0)
                return new byte[0];

            AuthenticatedCipher aes = GetAesGcmNoPadding();
            aes.y(key);
            aes.O(iv);
            aes.u(plainText);

            aes.P();
            byte[] cipherBytes = aes.K();

            return cipherBytes;
        }

        private byte[] DecryptAESGCM(byte[] key, byte[] iv, byte[] cipherText) {
            if (cipherText == null || cipherText.Length == 0)
                return new byte[0];

            AuthenticatedCipher aes = GetAesGcmNoPadding();
            aes.y(key);
            aes.O(iv);
            aes.u(cipherText);

            aes.O();
            byte[] plainBytes = aes.K();

            return plainBytes;
        }

        private AuthenticatedCipher GetAesGcmNoPadding() {
            AuthenticatedCipher aesGcm = new AuthenticatedCipher();
            aesGcm.big(2);
            aesGcm.biq(3);
            return aesGcm;
        }
    }
}
