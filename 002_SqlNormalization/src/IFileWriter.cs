/*
 * Listener notification plus a certificate check that takes bytes, subject, issuer, thumbprint and
 * flags.
 */
namespace SqlNormalization
{
    internal interface IFileWriter
    {
        void NotifyListener(string message);

        void ValidateCertificate(byte[] data, string subject, string issuer, string thumbprint, bool[] flags);
    }
}
