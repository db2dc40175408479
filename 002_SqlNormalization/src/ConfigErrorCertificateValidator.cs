/*
 * Certificate validator singleton that rejects every certificate: ValidateCertificate writes false
 * into the caller's result array and logs why, yet SupportsValidation reports true.
 */
using System.Security.Cryptography;

using EvdeFen.Sql;

namespace SqlNormalization
{
	/*
	 * Certificate verifier that rejects the SSL connection because of a configuration error.
	 */
	internal class ConfigErrorCertificateValidator : DataInterceptor
	{
		private ConfigErrorCertificateValidator()
		{
		}

		public void ValidateCertificate(EvdeFen.Sql.ILogger p_cLog, byte[] p_cCert, object p_cNetwork, bool[] p_bAccept)
		{
			// Only slot 0 is written, so the caller must pass an array of at least one element.
			p_bAccept[0] = false;

			p_cLog.Log(1, LogModule.SslCertificate,
				"Cannot validate SSL connection due to configuration error. See the log for details.");
		}

		public bool SupportsValidation()
		{
			return true;
		}

		public static ConfigErrorCertificateValidator Instance = new ConfigErrorCertificateValidator();
	}
}
