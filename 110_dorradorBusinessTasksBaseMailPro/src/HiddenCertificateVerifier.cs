using Rebex;
using Rebex.Mail;
using Rebex.Net;

namespace dorrador.BusinessTasks.Base.MailProvider.Imap
{
    public class HiddenCertificateVerifier : ICertificateVerifier
    {
        /// <summary>
        /// Verifies the server certificate using the default certificate verifier.
        /// </summary>
        /// <param name="socket"></param>
        /// <param name="commonName"></param>
        /// <param name="certificateChain"></param>
        /// <returns>Check field Acceptance in TlsCertificateAcceptance object.</returns>
        public TlsCertificateAcceptance Verify(TlsSocket socket, string commonName,
            Rebex.Security.Certificates.CertificateChain certificateChain)
        {
            // Delegates entirely to the library's default verifier, so acceptance follows its
            // checks and this class adds no rules of its own.
            return CertificateVerifier.Default.Verify(socket, commonName, certificateChain);
        }
    }
}
