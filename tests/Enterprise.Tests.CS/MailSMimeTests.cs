/*
 * Sends mails through MailTools.gbSaveMail with a certificate picked in the dialog parameters,
 * then checks with MimeKit what reaches a one-shot SMTP listener. Certificates are made on the fly
 * with BouncyCastle and uploaded through mlUpload. goSendParams builds the dialog XML, and goSend
 * points folder 7101 at a new listener, sends, and parses the received data as a MimeMessage. Each
 * test rebuilds the folder and sends once where the send must succeed and once where it must be
 * refused. It deletes the folder and the uploaded rows in finally.
 */
using static TestSession;
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading.Tasks;
using dorrador.BusinessTasks.Base.MailTools;
using dorrador.Sys.Data;
using dorrador.Sys.Email;
using MimeKit;
using MimeKit.Cryptography;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Generators;
using Org.BouncyCastle.Crypto.Operators;
using Org.BouncyCastle.Pkcs;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.X509;
using Xunit;

// 091's send with the mail dialog's certificate (cboMailCertificates, an ID of 077's
// upload MailCertificates.glAddCert), its password (txtPWD) and chkEncryptMessage goes through
// 158's EmailClientRebex as S/MIME; the sent mail's stored copy names its attachment by its file and keeps its type
// (a document without one goes as application/octet-stream).
// Outgoing folder 7101 of ADM, SMTP to a listener on 127.0.0.1.
[Collection("Mail")]
public class MailSMimeTests
{
    // A self-signed certificate of sMail: as PKCS#12 locked with sPassword (abyPfx) and alone (abyCert).
    static void mMakeCertificate(string sMail, string sPassword, out byte[] abyPfx, out byte[] abyCert)
    {
        var oGenerator = new RsaKeyPairGenerator();
        // Makes a 2048-bit RSA key from a fresh SecureRandom, so each call yields a new key pair.
        oGenerator.Init(new KeyGenerationParameters(new SecureRandom(), 2048));
        AsymmetricCipherKeyPair oKeys = oGenerator.GenerateKeyPair();
        var oCertGen = new X509V3CertificateGenerator();
        var oName = new X509Name("CN=" + sMail + ",E=" + sMail);
        oCertGen.SetSerialNumber(Org.BouncyCastle.Math.BigInteger.One);
        // Issuer and subject are the same name, which makes the certificate self-signed.
        oCertGen.SetIssuerDN(oName);
        oCertGen.SetSubjectDN(oName);
        // Valid from one day back to 30 days ahead, so it is already valid when the test uses it.
        oCertGen.SetNotBefore(DateTime.UtcNow.AddDays(-1));
        oCertGen.SetNotAfter(DateTime.UtcNow.AddDays(30));
        oCertGen.SetPublicKey(oKeys.Public);
        X509Certificate oCert = oCertGen.Generate(new Asn1SignatureFactory("SHA256WITHRSA", oKeys.Private));
        Pkcs12Store oStore = new Pkcs12StoreBuilder().SetUseDerEncoding(true).Build(); // as OpenSSL writes it
        // One key entry under the alias key, carrying the private key and a chain of just this
        // certificate; Save writes it into abyPfx, protected by sPassword.
        oStore.SetKeyEntry("key", new AsymmetricKeyEntry(oKeys.Private), new[] { new X509CertificateEntry(oCert) });
        var oOut = new MemoryStream();
        oStore.Save(oOut, sPassword.ToCharArray(), new SecureRandom());
        abyPfx = oOut.ToArray();
        abyCert = oCert.GetEncoded();
    }

    // The mail dialog's send: its values as 091 reads them (//Call/Params/DlgParams/...).
    static SaveMailParams goSendParams(string sTo, string sSubject, int lCertificate, string sPassword, bool bEncrypt, string sDocIDs = "")
    {
        var oDlg = new dorrador.Sys.Xml.XmlDocument();
        // The values go in as raw XML text. A true bEncrypt becomes -1 in chkEncryptMessage, and
        // false becomes 0.
        oDlg.loadXML("<Call><Params><DlgParams><cboMailCertificates>" + lCertificate + "</cboMailCertificates><txtPWD>" + sPassword + "</txtPWD><chkEncryptMessage>" +
            (bEncrypt ? -1 : 0) + "</chkEncryptMessage></DlgParams></Params></Call>");
        var oDyn = new dorrador.Sys.Tools.DynamicObject();
        // gbSaveMail gets the dialog XML through the DlgParamsXML property of oDynParams.
        oDyn.set_Prop("DlgParamsXML", oDlg);
        // Every mail is a send from folder 7101 with a fixed sender; sDocIDs is a comma-separated
        // list of document IDs, empty for none.
        return new SaveMailParams { lFolderID = 7101, bSend = true, sFrom = "alice71@example.org", sTo = sTo, sSubject = sSubject, sContent = "<p>Hallo 71</p>", sDocIDs = sDocIDs, oDynParams = oDyn };
    }

    // Sends the mail to a listener standing for the folder's SMTP server; the message as it came (null when none came).
    static MimeMessage goSend(ClientInfo oClientInfo, SaveMailParams oParams, out bool bSent)
    {
        var oListener = new TcpListener(IPAddress.Loopback, 0);
        oListener.Start();
        try
        {
            // The folder's SMTP settings are written again on each call, because each call listens
            // on a new port.
            FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, 7101, "SMTPServer", "127.0.0.1");
            FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, 7101, "SMTPPort", ((IPEndPoint)oListener.LocalEndpoint).Port.ToString());
            // The receiver starts before the send, so it accepts the connection that gbSaveMail
            // opens.
            Task<string> tData = Task.Run(() => msReceiveOne(oListener));
            bSent = MailTools.gbSaveMail(oClientInfo, oParams);
            // A send reported as done gets up to 20 s for its data, and a refused one gets 1 s;
            // after that, null means nothing came.
            if (!tData.Wait(bSent ? 20000 : 1000)) return null;
            string s = tData.Result;
            // Everything after the line that holds the last RCPT TO: is loaded as the MIME
            // message, leaving out the SMTP commands up to that line.
            return MimeMessage.Load(new MemoryStream(System.Text.Encoding.ASCII.GetBytes(s.Substring(s.IndexOf('\n', s.LastIndexOf("RCPT TO:")) + 1))));
        }
        finally { oListener.Stop(); }
    }

    /// <summary>
    /// Returns the ID of the uploaded file. The dialog's cboMailCertificates carries this ID, and
    /// the tests later delete it from tdDocumentBinary.
    /// </summary>
    static int mlUpload(ClientInfo oClientInfo, byte[] abyFile) => MailCertificates.glAddCert(oClientInfo, abyFile);

    /// <summary>
    /// Removes folder 7101 with its rows and inserts it again as an outgoing folder of ADM.
    /// </summary>
    static void mFolder(ClientInfo oClientInfo)
    {
        gRemoveMailFolders(oClientInfo, "MailFolderID=7101");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdMailFolders(MailFolderID,MailFolderName,MailFolderType,Owner) VALUES (7101,'F7101','mfOutgoing','ADM')");
    }

    [Fact]
    public void MailWithACertificateGoesOutSignedAndItsCopyNamesTheAttachmentByItsFile()
    {
        var oClientInfo = goSession();
        mFolder(oClientInfo);
        mMakeCertificate("alice71@example.org", "Kennwort71", out byte[] abyPfx, out byte[] abyCert);
        // The PKCS#12 with the private key is uploaded because signing needs it, and its ID
        // becomes the dialog's certificate.
        int lCert = mlUpload(oClientInfo, abyPfx);
        // One document has the type application/pdf and one has an empty type, which should later
        // appear as application/octet-stream.
        int lDoc = dorrador.Sys.Document.DocumentTools.glBin2PrivateDocument(oClientInfo, "Angebot 7101.pdf", new byte[] { 37, 80, 68, 70 }, "Angebot 7101", "application/pdf");
        int lUntyped = dorrador.Sys.Document.DocumentTools.glBin2PrivateDocument(oClientInfo, "Notiz 7101.dat", new byte[] { 1, 2 }, "Notiz 7101", ""); // a document without a type
        try
        {
            // Signed only, because bEncrypt is false, with both documents attached by ID.
            SaveMailParams oParams = goSendParams("kunde71@example.org", "Signiert 71", lCert, "Kennwort71", false, lDoc + "," + lUntyped);
            MimeMessage oSent = goSend(oClientInfo, oParams, out bool bSent);
            // On failure, the error text of the send shows up in the assertion message.
            Assert.True(bSent, oClientInfo.oErrors.sErrText());
            var oSigned = Assert.IsType<MultipartSigned>(oSent.Body);
            using (var oContext = new TemporarySecureMimeContext())
                Assert.True(Assert.Single(oSigned.Verify(oContext)).Verify(true));
            Assert.Contains("filename=\"Angebot 7101.pdf\"", oSent.ToString());
            // The signed content is a multipart whose first part is the text; Skip(1) leaves the
            // two attachments in their order.
            Assert.Equal(new[] { "application/pdf", "application/octet-stream" }, Assert.IsType<Multipart>(oSigned[0]).Skip(1).Select(o => o.ContentType.MimeType));

            var oMail = new EMail();
            // gbSaveMail left the stored copy's ID in oParams.lMailID.
            Assert.True(oMail.gbLoadInfo(oClientInfo, oParams.lMailID));
            Assert.Equal("Angebot 7101.pdf; Notiz 7101.dat", oMail.sDocuments);
            // The sent folder's copy keeps each attachment's type.
            Assert.Equal(new[] { "application/pdf", "application/octet-stream" }, oMail.colAttachments.Cast<EMailContent>().Select(o => o.sContentType));

            // The wrong password refuses the mail, which is not kept.
            oClientInfo.oErrors.bClear();
            // A new params object with the wrong password and no documents; an lMailID of 0
            // afterwards shows that no copy was stored.
            Assert.Null(goSend(oClientInfo, oParams = goSendParams("kunde71@example.org", "Falsch 71", lCert, "Falsch", false), out bSent));
            Assert.False(bSent);
            Assert.Equal(0, oParams.lMailID);
        }
        finally
        {
            gRemoveMailFolders(oClientInfo, "MailFolderID=7101");
            // tdDocumentBinary is cleared by the certificate's ID and by each document's
            // PrivateDocID, so those IDs are read before the tdDocuments rows are deleted.
            int lPriv = DataMethods.glGetDBValue(oClientInfo, "PrivateDocID", "tdDocuments", "DocumentID=" + lDoc), lPriv2 = DataMethods.glGetDBValue(oClientInfo, "PrivateDocID", "tdDocuments", "DocumentID=" + lUntyped);
            DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdDocumentBinary WHERE DocumentID IN (" + lCert + "," + lPriv + "," + lPriv2 + ")");
            DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tsSecItemApprovals WHERE EntityID=6000 AND ItemID IN (" + lDoc + "," + lUntyped + ")");
            DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdDocuments WHERE DocumentID IN (" + lDoc + "," + lUntyped + ")");
        }
    }

    [Fact]
    public void EncryptedMailGoesOnlyToRecipientsWhoseCertificateWasUploaded()
    {
        var oClientInfo = goSession();
        mFolder(oClientInfo);
        // alice71's PKCS#12 signs the mail; her bare certificate is not used.
        mMakeCertificate("alice71@example.org", "Kennwort71", out byte[] abyAlice, out byte[] abyNone);
        // For bob71 only the bare certificate is uploaded, which is enough to encrypt to him. His
        // PKCS#12 stays in the test so it can decrypt.
        mMakeCertificate("bob71@example.org", "Bob71", out byte[] abyBobKey, out byte[] abyBob);
        // The uploaded IDs are needed in finally to delete the rows again.
        int lAlice = mlUpload(oClientInfo, abyAlice), lBob = mlUpload(oClientInfo, abyBob);
        try
        {
            // The recipient has a display name and different capitals from the certificate's
            // address, and the mail must still be encrypted to bob71's certificate.
            SaveMailParams oParams = goSendParams("Bob <BOB71@example.org>", "Verschluesselt 71", lAlice, "Kennwort71", true);
            MimeMessage oSent = goSend(oClientInfo, oParams, out bool bSent);
            Assert.True(bSent, oClientInfo.oErrors.sErrText());
            using (var oContext = new TemporarySecureMimeContext())
            {
                // Imports bob71's key with its password, so Decrypt can open the mail.
                oContext.Import(new MemoryStream(abyBobKey), "Bob71");
                // The whole body must be encrypted, and the decrypted content must be a signed
                // part, so signing comes before encryption.
                var oSigned = Assert.IsType<MultipartSigned>(Assert.IsType<ApplicationPkcs7Mime>(oSent.Body).Decrypt(oContext));
                Assert.Contains("Hallo 71", ((TextPart)oSigned[0]).Text);
            }

            // Carol has no certificate in the store: the mail is refused and not kept.
            oClientInfo.oErrors.bClear();
            // Two recipients separated by ';', of which only carol71 has no uploaded certificate.
            Assert.Null(goSend(oClientInfo, oParams = goSendParams("bob71@example.org;carol71@example.org", "Verschluesselt 71b", lAlice, "Kennwort71", true), out bSent));
            Assert.False(bSent);
            Assert.Contains("carol71@example.org", oClientInfo.oErrors.sErrText());
            Assert.Equal(0, oParams.lMailID);
        }
        finally
        {
            gRemoveMailFolders(oClientInfo, "MailFolderID=7101");
            // The uploaded certificates are removed by the IDs that mlUpload returned.
            DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdDocumentBinary WHERE DocumentID IN (" + lAlice + "," + lBob + ")");
        }
    }
}
