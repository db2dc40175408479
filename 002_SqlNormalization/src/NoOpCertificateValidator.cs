/*
 * Certificate validator singleton that does nothing: ValidateCertificate leaves the result array
 * untouched and SupportsValidation reports false.
 */
using System.Security.Cryptography;

using EvdeFen.Sql;

namespace SqlNormalization
{
	/*
	 * Default noop certificate verifier
	 */
	internal class NoOpCertificateValidator : DataInterceptor
	{
		private NoOpCertificateValidator()
		{
		}

		/// <summary>
		/// p_bAccept keeps whatever value the caller put in it.
		/// </summary>
		public void ValidateCertificate(EvdeFen.Sql.ILogger l, byte[] p_cCert, object p_cNetwork, bool[] p_bAccept)
		{
		}

		public bool SupportsValidation()
		{
			return false;
		}

		public static NoOpCertificateValidator Instance = new NoOpCertificateValidator();
	}
}
