using System.Net;
using System.Security.Cryptography.X509Certificates;


namespace dorrador.BusinessTasks.Base.ExchangeConnector
{
  /// <summary>
  /// Zertifikat-Callback, um auf selbstsignierte Zertfikate zu prüfen
  /// </summary>
  public sealed class CertificateCallback
  {
    /// <summary>
    /// Konstruktor privat machen, um Instanzen dieser Klasse zu verhindern
    /// </summary>
    private CertificateCallback()
    {
    }

    /// <summary>
    /// Statischer Konstruktor, registriert das Callback bei .Net
    /// </summary>
    static CertificateCallback()
    {
      ServicePointManager.ServerCertificateValidationCallback = CertificateValidationCallBack;
    }

    /// <summary>
    /// Initialisiert den Callback, tatsächliche Funktionalität erledigt der statische Konstruktor
    /// </summary>
    public static void Initialize()
    {
    }
      
    /// <summary>
    /// Prüfung auf die Gültigkeit eines Zertifikats bei serverseitigen Ssl-Verbindungen
    /// Dieser Code akzeptiert selbstitüsiert Zertifikate
    /// </summary>  
    /// <param name="sender">The sender. (Vom Framework vorgegeben).</param>
    /// <param name="certificate">The cert. (Vom Framework vorgegeben).</param>
    /// <param name="chain">The chain. (Vom Framework vorgegeben).</param>
    /// <param name="sslPolicyErrors">The SSL policy errors. (Vom Framework vorgegeben).</param>
    /// <returns><c>true</c> Zertifikat gültig (Vom Framework vorgegeben).</returns>
    private static bool CertificateValidationCallBack(
        object sender,
        X509Certificate certificate,
        X509Chain chain,
        System.Net.Security.SslPolicyErrors sslPolicyErrors)
    {
      // If the certificate is a valid, signed certificate, return true.
      if (sslPolicyErrors == System.Net.Security.SslPolicyErrors.None)
      {
        return true;
      }

      // If there are errors in the certificate chain, look at each error to determine the cause.
      if (sslPolicyErrors == System.Net.Security.SslPolicyErrors.RemoteCertificateChainErrors)
      {
        if (chain != null && chain.ChainStatus != null)
        {
          foreach (X509ChainStatus status in chain.ChainStatus)
          {
            if ((certificate.Subject == certificate.Issuer) &&
               (status.Status == X509ChainStatusFlags.UntrustedRoot))
            {
              // Self-signed certificates with an untrusted root are valid. 
              continue;
            }
            else
            {
              if (status.Status != X509ChainStatusFlags.NoError)
              {
                // If there are any other errors in the certificate chain, the certificate is invalid,
                // so the method returns false.
                return false;
              }
            }
          }
        }

        // When processing reaches this line, the only errors in the certificate chain are 
        // untrusted root errors for self-signed certificates. These certificates are valid
        // for default Exchange server installations, so return true.
        return true;
      }
      else
      {
        // In all other cases, return false.
        return false;
      }
    }
  }

}
