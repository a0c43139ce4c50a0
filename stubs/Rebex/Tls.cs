// Stand-in for Rebex's TLS certificate check (Rebex.Net, Rebex.Security.Certificates): the
// default verifier accepts a chain that the machine's own X.509 check accepts.
using System.Security.Cryptography.X509Certificates;

namespace Rebex.Security.Certificates
{
	public class CertificateChain
	{
		public X509Certificate2 LeafCertificate { get; set; }
	}
}

namespace Rebex.Net
{
	public class TlsSocket
	{
	}

	public enum TlsCertificateAcceptance { Accept, Bypass, Other, UnknownAuthority, Expired, CommonNameMismatch, Revoked }

	public interface ICertificateVerifier
	{
		TlsCertificateAcceptance Verify(TlsSocket socket, string commonName, Rebex.Security.Certificates.CertificateChain certificateChain);
	}

	public class CertificateVerifier : ICertificateVerifier
	{
		public static ICertificateVerifier Default { get; } = new CertificateVerifier();

		public TlsCertificateAcceptance Verify(TlsSocket socket, string commonName, Rebex.Security.Certificates.CertificateChain certificateChain)
		{
			X509Certificate2 oCert = certificateChain == null ? null : certificateChain.LeafCertificate;
			if (oCert == null || !oCert.Verify())
				return TlsCertificateAcceptance.UnknownAuthority;
			return oCert.GetNameInfo(X509NameType.DnsName, false) == commonName ? TlsCertificateAcceptance.Accept : TlsCertificateAcceptance.CommonNameMismatch;
		}
	}
}

namespace Rebex.Mail
{
	/// <summary>A mail message as the Exchange provider hands it on (subject only here).</summary>
	public class MailMessage
	{
		public string Subject { get; set; } = "";
	}
}
