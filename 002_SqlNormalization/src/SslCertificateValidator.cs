using System;
using System.Collections.Generic;

using EvdeFen.Sql;
using System.Data.Common;

namespace SqlNormalization
{
	using Output = SqlNormalization.ItemCollection<byte[]>;

	/**
		* Validates server SSL certificates and logs the results.
		*/
	internal class SslCertificateValidator
	{
		protected internal DataTypeList TrustedRoots = new DataTypeList();
		protected internal IDocumentStore ServerCertificate = null;
		protected internal byte[] RawCertificate = null;
		protected internal DataTypeList ClientCertificates = new DataTypeList();
		protected internal bool ValidationEnabled = true;
		private string certificateSubject = null;
		private string certificateIssuer = null;
		private string certificateExpiry = null;
		private string certificateFingerprint = null;
		private string certificateKey = null;
		private bool includeCaCertificates = true;
		public DataInterceptor Validator = NoOpCertificateValidator.Instance;
		public object State = null;
		public static void LogServerCertificateResult(string p_sServerCertStatus, EvdeFen.Sql.ILogger p_cLog, string p_sCertSubject, bool p_bSslHandshakeAllow)
		{
			try
			{
				if (p_cLog != null)
				{
					p_cLog.Log(2, LogModule.SslCertificate.WithConnId(p_sServerCertStatus), "Certificate validation complete. Server Certificate: [{0}] Accepted: {1}", p_sCertSubject, StringHelper.BoolToString(p_bSslHandshakeAllow));
				}
			}
			catch (System.Exception ex)
			{
			}
		}
		/**
			* Log the result of this verification and include the cert details.
			*
			* @param log Log to record verification in.
			* @param status 'OK' or reason for non validation.
			* @param cert bytes.
			* @param sslHandShakeAllow The server SSL connection trust configuration.
			*/
		public static void LogCertificateValidation(EvdeFen.Sql.ILogger p_cLog, string p_sCertType, string p_sServerCertStatus, byte[] p_cServerCert, bool p_sslHandshakeAllow)
		{
			LogCertificateDetails(null, p_cLog, p_sCertType, p_sServerCertStatus, p_cServerCert, p_sslHandshakeAllow);
		}
		/**
			* Log the result of this verification and include the cert details.
			*
			* @param log Log to record verification in.
			* @param status 'OK' or reason for non validation.
			* @param cert bytes.
			* @param sslHandShakeAllow The server SSL connection trust configuration.
			*/
		public static void LogCertificateDetails(string p_sDataSourceName, EvdeFen.Sql.ILogger p_cLog, string p_sCertType, string p_sServerCertStatus, byte[] p_cServerCert, bool p_sslHandshakeAllow)
		{
			try
			{
				if (p_cLog != null && p_cLog.IsEnabled(4, LogModule.SslCertificate))
				{
					p_cLog.Log(4, LogModule.SslCertificate.WithConnId(p_sDataSourceName), "Certificate validation complete. User Authorized SSL Cert: [{0}] Server Cert: [{1}] Accepted: {2}, Status: {3}", p_sCertType, StringHelper.ToHexString(p_cServerCert), StringHelper.BoolToString(p_sslHandshakeAllow), p_sServerCertStatus);
				}
			}
			catch (System.Exception ex)
			{
			}
		}
		/**
			* Log the details of the validation chain.
			* @param log
			* @param p_cErrorOutput List of various certs i.e server certs or client certs.
			* @param certVerify 1-True for server certificate verification or 0-False for client certificate verification.
			*/
		public static void LogCertificateChain(EvdeFen.Sql.ILogger p_cLog, Output p_cErrorOutput, bool p_bServerCert)
		{
			try
			{
				if (p_cLog != null && p_cLog.IsEnabled(5, LogModule.SslCertificate))
				{
					if (p_cErrorOutput != null)
					{
						SqlTextBuilder st = new SqlTextBuilder();
						if (p_bServerCert)
						{
							st.Append("Server Certs:\r\n");
						}
						else
						{
							st.Append("Client Certs:\r\n");
						}
						for (int i = 0; i < p_cErrorOutput.GetCount(); i++)
						{
							if (p_bServerCert)
							{
								st.Append("Server Cert");
							}
							else
							{
								st.Append("Client Cert");
							}
							st.Append(StringHelper.FormatString("{0}: [{1}]\r\n", "" + i, StringHelper.ToHexString(p_cErrorOutput.ItemAt(i))));
						}
						p_cLog.Log(5, LogModule.SslCertificate, st.ToString());
					}
				}
			}
			catch (System.Exception ex)
			{
			}
		}
		/**
			* Verify the server's certificate by comparing it to the provided fingerprint or public key.
			*
			* @param p_sDataSourceName Data Source Name for the connection.
			* @param p_sCertFingerprint String representation of the certificate fingerprint
			* @param p_cVerifierLog Log to which we should log the appropriate messages.
			* @param p_cServerCert byte[] representation of the server certificate
			* @param p_bSslHandshakeAllow Flag that indicates mode of operation for the SSL handshake.
			* @return Flag that indicates if the certificate has been verified.
			*/
		public static bool ValidateCertificateChain(string p_sDataSourceName, string p_sCertFingerprint, EvdeFen.Sql.ILogger p_cVerifierLog, string p_sCertType, byte[] p_cServerCert, bool p_bSslHandshakeAllow)
		{
			bool bVerified = false;
			string sCertToVerify = p_sCertFingerprint;
			Output cErrorOutput = null;
			try
			{
				if (sCertToVerify == null || sCertToVerify.Length <= 0 || sCertToVerify.ToLower().Equals("trusted"))
				{
					if (!p_bSslHandshakeAllow)
					{
						SslCertificateValidator.CertificateCollector cOutput = new SslCertificateValidator.CertificateCollector();
						CertificateReader st = new CertificateReader(cOutput);
						st.bUM(9);
						st.v(p_cServerCert);
						st.ka();
						cErrorOutput = cOutput.GetCollectedCerts();
						for (int i = 0; i < cErrorOutput.GetCount(); i++)
						{
							st.bUg(cErrorOutput.ItemAt(i));
							string sCertDetails = FormatCertificateInfo(st);
							LogServerCertificateResult(p_sDataSourceName, p_cVerifierLog, sCertDetails, p_bSslHandshakeAllow);
						}
					}
					LogCertificateDetails(p_sDataSourceName, p_cVerifierLog, sCertToVerify, p_sCertType, p_cServerCert, p_bSslHandshakeAllow);
					return p_bSslHandshakeAllow;
				}
				else if (sCertToVerify.Equals("*"))
				{
					LogCertificateDetails(p_sDataSourceName, p_cVerifierLog, sCertToVerify, "OK", p_cServerCert, true);
					return true;
				}
				else
				{
					SslCertificateValidator.CertificateCollector cOutput = new SslCertificateValidator.CertificateCollector();
					CertificateReader cAsn1Parser = new CertificateReader(cOutput);
					cAsn1Parser.bUM(9);
					cAsn1Parser.v(p_cServerCert);
					cAsn1Parser.ka();
					cErrorOutput = cOutput.GetCollectedCerts();
					string sCleanFingerprint = "";
					sCleanFingerprint = sCertToVerify.Replace(" ", "").Replace(":", "");
					CertificateReader cAsn1Outparser = new CertificateReader();
					string[] saFingerprints = sCleanFingerprint.IndexOf(";") > -1 ? StringSlicer.v(sCleanFingerprint, ";") : new string[] { sCleanFingerprint };
					foreach (string sFingerprint in saFingerprints)
					{
						for (int i = 0; i < cErrorOutput.GetCount(); i++)
						{
							cAsn1Outparser.ko();
							cAsn1Outparser.bUg(cErrorOutput.ItemAt(i));
							string sCertDetails = FormatCertificateInfo(cAsn1Outparser);
							if (!p_bSslHandshakeAllow)
							{
								LogServerCertificateResult(p_sDataSourceName, p_cVerifierLog, sCertDetails, p_bSslHandshakeAllow);
							}
							if (StringSlicer.O(sFingerprint, cAsn1Outparser.gB()))
							{
								LogCertificateDetails(p_sDataSourceName, p_cVerifierLog, sCertToVerify, "OK", p_cServerCert, true);
								return true;
							}
							if (StringSlicer.O(sFingerprint, cAsn1Outparser.gS()))
							{
								LogCertificateDetails(p_sDataSourceName, p_cVerifierLog, sCertToVerify, "OK", p_cServerCert, true);
								return true;
							}
						}
					}
					if (sCertToVerify.StartsWith("-----BEGIN RSA PUBLIC KEY-----"))
					{
						SslCertificateValidator.CertificateCollector cRSAKeyParser = new SslCertificateValidator.CertificateCollector();
						cAsn1Outparser.ko();
						cAsn1Outparser.S(cRSAKeyParser);
						cAsn1Outparser.bUM(9);
						cAsn1Outparser.W(sCertToVerify);
						cAsn1Outparser.ka();
						Output cRSAKeyOut = cRSAKeyParser.GetCollectedCerts();
						for (int i = 0; i < cErrorOutput.GetCount(); i++)
						{
							for (int h = 0; h < cRSAKeyOut.GetCount(); h++)
							{
								if (StringHelper.BytesEqual(cErrorOutput.ItemAt(i), cRSAKeyOut.ItemAt(h)))
								{
									LogCertificateValidation(p_cVerifierLog, sCertToVerify, "OK", p_cServerCert, true);
									return true;
								}
							}
						}
					}
				}
			}
			catch (System.Exception ex)
			{
				bVerified = false;
			}
			if (cErrorOutput != null)
			{
				LogCertificateChain(p_cVerifierLog, cErrorOutput, true);
			}
			return bVerified;
		}
		private sealed class CertificateCollector : CertificateCallbacks
		{
			private Output collectedCerts;
			public Output GetCollectedCerts()
			{
				return collectedCerts;
			}
			public void OnCertificateChunk(byte[] si, string sn, string so, string i_, int sk, int si_)
			{
			}
			public void OnCertificateData(byte[] sx, string sq, string sm, string se, bool so)
			{
				if (collectedCerts == null)
				{
					collectedCerts = new Output();
				}
				collectedCerts.Add(sx);
			}
			public void OnStatusLine(int sh, string sj)
			{
			}
			public void OnHeaderData(string sd, int _i, string sv, int sa)
			{
			}
			public void OnMessage(string sv)
			{
			}
			public void OnHeaderLine(int si, string st, string s_)
			{
			}
		}
		/**
			* Log the SSL Status of this data source .
			*
			* @param p_cLog The logger to log the message
			* @param p_cLogModule The module for this message
			* @param p_sDataSourceName The data source name added to the module when set
			* @param p_sStatus The status that needs to be logged
			*/
		public static void LogSslStatus(EvdeFen.Sql.ILogger p_cLog, EvdeFen.Sql.ILogModule p_cLogModule, string p_sDataSourceName, string p_sStatus)
		{
			if (p_cLog == null)
			{
				return;
			}
			if (!StringHelper.IsNullOrEmpty(p_sDataSourceName))
			{
				p_cLogModule = p_cLogModule.WithConnId(p_sDataSourceName);
			}
			p_cLog.Log(4, p_cLogModule, "SSLStatus: " + p_sStatus);
		}
		/**
			* Extracts the cert info in the correct order
			* @param p_cParser certificate reader
			* @return CertInfo
			*/
		public static string FormatCertificateInfo(CertificateReader p_cParser)
		{
			return StringHelper.FormatString("Subject: {0} SubjectAltNames: {1} Issuer: {2} Expires: {3}", p_cParser.EH(), p_cParser.gQ(), p_cParser.n(), p_cParser.P());
		}
		protected virtual void OnValidated(IDocumentStore p_cStore)
		{
		}
	}
}
