Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' The recipient rules under the crypter's jobs. tests/run.sh puts alice (issued by the test CA,
''' with her key), an expired certificate and frank (signing only, no key) in My, carol (signing only) and dave (expiring
''' tomorrow) in AddressBook, and bob in a folder.
''' </summary>
Public Class CrypterCertificateTests

    Private Shared Function Names(ByVal Found As X509Certificate2Collection) As String()
        Return Found.Cast(Of X509Certificate2)().Select(Function(Certificate) Certificate.GetNameInfo(X509NameType.SimpleName, False)).OrderBy(Function(Name) Name).ToArray()
    End Function

    <Theory>
    <InlineData("10", False, "alice")>
    <InlineData("01", False, "dave")>
    <InlineData("11", False, "alice dave")>
    <InlineData("00", False, "dave")>
    <InlineData("00", True, "bob")>
    Public Sub StoreMaskChoosesTheStoresAndOnlyCertificatesThatCanEncrypt(ByVal Mask As String, ByVal WithFolder As Boolean, ByVal Expected As String)
        Dim Folder As String = If(WithFolder, Path.Combine(Certificates, "always"), "")
        Assert.Equal(Expected.Split(" "c), Names(PKCS7Crypter.Crypto.AllCerts(Mask, False, True, Folder)))
    End Sub

    <Theory>
    <InlineData("issuer", "alice")>
    <InlineData("certificate", "dave")>
    <InlineData("time", "alice")>
    Public Sub FiltersKeepOnlyTheMatchingCertificates(ByVal Filter As String, ByVal Expected As String)
        Dim Issuer As New X509Certificate2(Path.Combine(Certificates, "ca.pem"))
        Dim KeyId As String = CType(Issuer.Extensions("2.5.29.14"), X509SubjectKeyIdentifierExtension).SubjectKeyIdentifier
        Try
            Select Case Filter
                Case "issuer"
                    PKCS7Crypter.Crypto.IssuerFilter = String.Join(" ", Enumerable.Range(0, KeyId.Length \ 2).Select(Function(Index) KeyId.Substring(Index * 2, 2)))
                Case "certificate"
                    PKCS7Crypter.Crypto.CertFilter = "CN=dave"
                Case "time"
                    PKCS7Crypter.Crypto.ForceTimeExpriration = True
            End Select
            Assert.Equal({Expected}, Names(PKCS7Crypter.Crypto.AllCerts("11", False, True)))
        Finally
            PKCS7Crypter.Crypto.IssuerFilter = ""
            PKCS7Crypter.Crypto.CertFilter = ""
            PKCS7Crypter.Crypto.ForceTimeExpriration = False
        End Try
    End Sub

End Class
