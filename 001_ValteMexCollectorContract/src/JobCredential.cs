/*
 * Holds job credential data: a type tag (certificate, none or user name) alongside a certificate
 * reference given by subject, store name and store location, and a user name and password tagged
 * as plain text or RSA-encrypted.
 */
using System.Security.Cryptography.X509Certificates;

namespace ValteMex.Collector.Contract
{
	internal enum JobCredentialType
	{
		Certificate,
		None,
		Username
	}

	internal enum SecurityType
	{
		PlainText,
		RSAEncrypted,
	}

	internal class JobCredential
	{
		public CertificateCredential Certificate { get; set; }
		public UserNameCredential UserName { get; set; }
		public JobCredentialType CredentialType { get; set; }
	}

	internal class UserNameCredential
	{
		public string Password { get; set; }
		public string UserName { get; set; }

		public SecurityType SecurityType { get; set; }
	}

	internal class CertificateCredential
	{
		public string Subject { get; set; }
		public StoreName StoreName { get; set; }
		public StoreLocation StoreLocation { get; set; }
	}
}
