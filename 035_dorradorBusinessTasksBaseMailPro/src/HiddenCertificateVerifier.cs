using Rebex.Net;
using Rebex.Security.Certificates;

namespace dorrador.BusinessTasks.Base.MailProvider.Ews
{
	/// <summary>
	/// Verifies certificates using the default Rebex certificate verification.
	/// </summary>
	public class HiddenCertificateVerifier : ICertificateVerifier
	{
		/// <summary>
		/// Verifies certificate.
		/// </summary>
		public TlsCertificateAcceptance Verify(TlsSocket socket, string commonName, CertificateChain certificateChain)
		{
			// The default Rebex verification decides on its own. Its result is passed on
			// unchanged.
			return CertificateVerifier.Default.Verify(socket, commonName, certificateChain);
		}
	}
}
