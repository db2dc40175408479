/*
 * Wraps raw key bytes as a License: LicenseKey is MachineIdProvider.EncodeBytes over the whole
 * array, or an empty string once Dispose has cleared the bytes.
 */
using System.ComponentModel;

namespace SqlNormalization {
  internal sealed class KeyedLicense : License {
    public byte[] KeyBytes;

    public KeyedLicense(byte[] keyBytes) {
      this.KeyBytes = keyBytes;
    }

    public override string LicenseKey {
      get {
        if (this.KeyBytes == null)
          return "";
        return MachineIdProvider.EncodeBytes(this.KeyBytes, 0, this.KeyBytes.Length);
      }
    }

    public override void Dispose() {
      this.KeyBytes = null;
    }
  }
}
