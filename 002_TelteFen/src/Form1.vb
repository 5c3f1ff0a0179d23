Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports Org.BouncyCastle.Asn1
Imports Org.BouncyCastle.Asn1.X509
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Crypto.Generators
Imports Org.BouncyCastle.Crypto.Operators
Imports Org.BouncyCastle.Crypto.Parameters
Imports Org.BouncyCastle.Security
Imports Org.BouncyCastle.X509

''' <summary>
''' Create Certificate: a self-signed certificate with its key for the current user, in the MY
''' store that the signer and the crypter read.
''' </summary>
Public Class Form1

    Private Sub CreateButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CreateButton.Click
        If Trim(HolderName.Text) = "" Then
            MsgBox("Please enter the name of the certificate holder.", MsgBoxStyle.Exclamation, Text)
            Exit Sub
        End If
        Try
            Dim Created As X509Certificate2 = CreateCertificate(Trim(HolderName.Text), Trim(Mail.Text))
            MsgBox("Certificate created and installed:" & vbCrLf & vbCrLf & Created.Subject, MsgBoxStyle.Information, Text)
            Close()
        Catch ex As Exception
            MsgBox("The certificate could not be created: " & ex.Message, MsgBoxStyle.Critical, Text)
        End Try
    End Sub

    ''' <summary>
    ''' RSA 2048, SHA-256, for signing and encryption and e-mail protection, valid for five years.
    ''' The key is linked to the certificate where the platform allows it (Windows), and kept in the
    ''' key container named by the SHA-256 hash of the TBSCertificate, where Mono looks for it.
    ''' </summary>
    Friend Shared Function CreateCertificate(ByVal Holder As String, ByVal MailAddress As String) As X509Certificate2
        Dim Random As New SecureRandom()
        Dim KeyMaker As New RsaKeyPairGenerator()
        KeyMaker.Init(New KeyGenerationParameters(Random, 2048))
        Dim Keys As AsymmetricCipherKeyPair = KeyMaker.GenerateKeyPair()
        Dim NameParts As New List(Of DerObjectIdentifier)
        NameParts.Add(X509Name.CN)
        Dim NameValues As New List(Of String)
        NameValues.Add(Holder)
        If MailAddress <> "" Then
            NameParts.Add(X509Name.EmailAddress)
            NameValues.Add(MailAddress)
        End If
        Dim Subject As New X509Name(NameParts, NameValues)
        Dim Maker As New X509V3CertificateGenerator()
        Maker.SetSerialNumber(New Org.BouncyCastle.Math.BigInteger(64, Random).Add(Org.BouncyCastle.Math.BigInteger.One))
        Maker.SetIssuerDN(Subject)
        Maker.SetSubjectDN(Subject)
        Maker.SetNotBefore(Date.UtcNow.AddDays(-1))
        Maker.SetNotAfter(Date.UtcNow.AddYears(5))
        Maker.SetPublicKey(Keys.Public)
        Maker.AddExtension(X509Extensions.BasicConstraints, True, New BasicConstraints(False))
        Maker.AddExtension(X509Extensions.KeyUsage, True, New KeyUsage(KeyUsage.DigitalSignature Or KeyUsage.NonRepudiation Or KeyUsage.KeyEncipherment Or KeyUsage.DataEncipherment))
        Maker.AddExtension(X509Extensions.ExtendedKeyUsage, False, New ExtendedKeyUsage(KeyPurposeID.id_kp_emailProtection))
        If MailAddress <> "" Then
            Maker.AddExtension(X509Extensions.SubjectAlternativeName, False, New GeneralNames(New GeneralName(GeneralName.Rfc822Name, MailAddress)))
        End If
        Dim Issued As Org.BouncyCastle.X509.X509Certificate = Maker.Generate(New Asn1SignatureFactory("SHA256WITHRSA", Keys.Private, Random))

        Dim Container As String = BitConverter.ToString(SHA256.Create().ComputeHash(Issued.GetTbsCertificate())).Replace("-", "")
        Dim KeyPlace As New CspParameters
        KeyPlace.KeyContainerName = Container
        Dim Key As New RSACryptoServiceProvider(KeyPlace)
        Key.ImportParameters(DotNetUtilities.ToRSAParameters(CType(Keys.Private, RsaPrivateCrtKeyParameters)))
        Key.PersistKeyInCsp = True
        Dim Certificate As New X509Certificate2(Issued.GetEncoded())
        Try
            Certificate.PrivateKey = Key
        Catch ex As PlatformNotSupportedException
            ' Mono finds the key by its container name instead.
        End Try
        Dim Store As New X509Store("MY", StoreLocation.CurrentUser)
        Store.Open(OpenFlags.ReadWrite)
        Store.Add(Certificate)
        Store.Close()
        Return Certificate
    End Function

End Class
