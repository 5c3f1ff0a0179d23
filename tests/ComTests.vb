Imports System.Net
Imports System.Text
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' GarleRio.SelravioCrypto and GarleRio.PlainHelperThreadSafe as a COM client uses them: created
''' by ProgId and called late bound. alice (issued by the trusted test CA) and an expired
''' timestamping certificate are in My with their keys, frank (issued by the same CA) without his.
''' </summary>
Public Class ComTests

    Private Shared ReadOnly Alice As New X509Certificate2(Path.Combine(Certificates, "alice.cer"))

    Private Shared Function NewCrypto() As Object
        Return CreateObject("GarleRio.SelravioCrypto")
    End Function

    Private Shared Function Verified(ByVal Signature As Byte(), ByVal Content As Byte(), ByVal Detached As Boolean) As SignedCms
        Dim Cms As New SignedCms(New ContentInfo(Content), Detached)
        Cms.Decode(Signature)
        Cms.CheckSignature(True)
        Assert.Equal(Content, Cms.ContentInfo.Content)
        Return Cms
    End Function

    <Theory>
    <InlineData("CMS_Signature", "text", 1, True, "1.3.14.3.2.26")>
    <InlineData("CMS_Signature", "bytes", 2, False, "2.16.840.1.101.3.4.2.1")>
    <InlineData("CMS_SignaturePlain", "text", 3, True, "2.16.840.1.101.3.4.2.2")>
    <InlineData("VB6Signature", "bytes", 5, False, "2.16.840.1.101.3.4.2.3")>
    <InlineData("CMS_SignaturePlain", "text", 99, True, "1.3.14.3.2.26")>
    Public Sub SignaturesByCertificateSerialVerifyWithTheChosenHash(ByVal Member As String, ByVal Given As String, ByVal Hash As Integer, ByVal Detached As Boolean, ByVal Digest As String)
        Dim Text As String = "pay 100 to bob"
        Dim Data As Object = If(Given = "text", CObj(Text), CObj(Encoding.UTF8.GetBytes(Text)))
        Dim Signed As Byte() = CallByName(NewCrypto(), Member, CallType.Get, Alice.SerialNumber, Data, Hash, Detached)
        Dim Content As Byte() = If(Given = "bytes", Encoding.UTF8.GetBytes(Text),
                                   If(Member = "CMS_Signature", Encoding.Unicode.GetBytes(Text), Encoding.ASCII.GetBytes(Text)))
        Dim Cms As SignedCms = Verified(Signed, Content, Detached)
        Assert.Equal(Digest, Cms.SignerInfos(0).DigestAlgorithm.Value)
        Assert.Equal(Alice.Thumbprint, Cms.SignerInfos(0).Certificate.Thumbprint)
    End Sub

    <Fact>
    Public Sub CounterSignatureIsAddedToTheSignature()
        Dim Crypto As Object = NewCrypto()
        Dim Content As Byte() = Encoding.UTF8.GetBytes("contract")
        Dim Signed As Byte() = Crypto.CMS_Signature(Alice.SerialNumber, Content, 2, False)
        Dim Cms As SignedCms = Verified(Crypto.CounterSign_CMSSignature(Alice.SerialNumber, Signed, 2), Content, False)
        Assert.Equal(Alice.Thumbprint, Cms.SignerInfos(0).CounterSignerInfos(0).Certificate.Thumbprint)
    End Sub

    ''' <summary>
    ''' With no serial given, the first timestamping certificate signs, an expired one when no valid
    ''' one is there.
    ''' </summary>
    <Fact>
    Public Sub AuthenticodeTimeStampSignsTheRequestedSignatureWithTheTimestampingCertificate()
        Dim Stamped As Byte() = Enumerable.Range(0, 128).Select(Function(Index) CByte(Index)).ToArray()
        Dim Request As Byte() = {&H30, &H81, &HA0, &H6, &HA, &H2B, &H6, &H1, &H4, &H1, &H82, &H37, &H3, &H2, &H1,
                                 &H30, &H81, &H91, &H6, &H9, &H2A, &H86, &H48, &H86, &HF7, &HD, &H1, &H7, &H1,
                                 &HA0, &H81, &H83, &H4, &H81, &H80}
        Dim Crypto As Object = NewCrypto()
        Dim TimestampSerial As String = Crypto.SerialNumberFirstTimeStampingCert(False)
        Dim Cms As SignedCms = Verified(Crypto.AuthenticodeTimeStamp("", Request.Concat(Stamped).ToArray(), 2), Stamped, False)
        Assert.Equal(TimestampSerial, Cms.SignerInfos(0).Certificate.SerialNumber)
        Assert.Equal("tsa", Cms.SignerInfos(0).Certificate.GetNameInfo(X509NameType.SimpleName, False))
    End Sub

    <Theory>
    <InlineData("SHA1")>
    <InlineData("SHA256")>
    <InlineData("SHA512")>
    Public Sub SignHashChoosesTheAlgorithmByTheHashLength(ByVal Algorithm As String)
        Dim Hash As Byte() = HashAlgorithm.Create(Algorithm).ComputeHash(Encoding.UTF8.GetBytes("a document"))
        Dim Signature As Byte() = NewCrypto().SignHashBA(Alice.SerialNumber, "", Hash)
        Assert.True(CType(Alice.PublicKey.Key, RSACryptoServiceProvider).VerifyHash(Hash, CryptoConfig.MapNameToOID(Algorithm), Signature))
    End Sub

    <Fact>
    Public Sub SignHashWithACertificateWhoseKeyIsNotHereGivesNothing()
        Dim Frank As New X509Certificate2(Path.Combine(Certificates, "frank.cer"))
        Assert.Empty(NewCrypto().SignHashBA(Frank.SerialNumber, "", SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes("a document"))))
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub EncryptWithThePublicKeyThenDecryptWithThePrivateKeyGivesTheInputBack(ByVal Oaep As Boolean)
        Dim Crypto As Object = NewCrypto()
        Dim Secret As Byte() = Encoding.UTF8.GetBytes("session key 0123456789")
        Dim Encrypted As Byte() = Crypto.EncryptPublicKeyBA(Alice.SerialNumber, "", Secret, Oaep)
        Assert.NotEqual(Secret, Encrypted)
        Assert.Equal(Secret, Crypto.DecryptPrivateKeyBA(" " & LCase(Alice.SerialNumber) & " ", "", Encrypted, Oaep))
    End Sub

    ''' <summary>
    ''' With a PIN set the key is opened through the CAPICOM store, by thumbprint.
    ''' </summary>
    <Fact>
    Public Sub WithAPinTheKeyOpensThroughTheCapiComStore()
        Dim Crypto As Object = NewCrypto()
        Crypto.PIN = "1234"
        Dim Hash As Byte() = SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes("with a pin"))
        Dim Signature As Byte() = Crypto.SignHashBA("", Alice.Thumbprint, Hash)
        Assert.True(CType(Alice.PublicKey.Key, RSACryptoServiceProvider).VerifyHash(Hash, CryptoConfig.MapNameToOID("SHA256"), Signature))
        Assert.Equal(BitConverter.ToString(Alice.RawData).Replace("-", ""), Crypto.LastCertHEX)
        Assert.Equal(BitConverter.ToString(Alice.GetPublicKey()).Replace("-", ""), Crypto.LastPublicKeyHEX)
        Assert.Equal(Alice.Thumbprint, CType(Crypto.LastCert, X509Certificate).GetCertHashString())
    End Sub

    <Fact>
    Public Sub CertificateLookUpsFindAliceBySerialNameAndFile()
        Dim Crypto As Object = NewCrypto()
        Dim Spaced As String = String.Join(" ", Enumerable.Range(0, Alice.SerialNumber.Length \ 2).Select(Function(Index) LCase(Alice.SerialNumber.Substring(Index * 2, 2))))
        Assert.Equal(Alice.SerialNumber, Crypto.SerialNumberFirstCert("", "", "alice"))
        Assert.Equal(Alice.SerialNumber, Crypto.PFXSerial(Path.Combine(Certificates, "alice.pfx"), "test"))
        Assert.Equal(Alice.RawData, Crypto.CertBA(Spaced, ""))
        Assert.Equal(Alice.Thumbprint, CType(Crypto.CertObj("", LCase(Alice.Thumbprint)), X509Certificate2).Thumbprint)
        Assert.Equal(SHA256.Create().ComputeHash(Encoding.ASCII.GetBytes("abc")), Crypto.Hash("abc", 2))
    End Sub

    <Fact>
    Public Sub MakeTsaPostsTheHashToTheTimestampServer()
        Dim Port As Integer = New Random().Next(20000, 40000)
        Using Server As New HttpListener()
            Server.Prefixes.Add("http://127.0.0.1:" & Port & "/")
            Server.Start()
            Dim Posted As String = Nothing
            Dim AllBytes As Byte() = Enumerable.Range(0, 256).Select(Function(Value) CByte(Value)).ToArray()
            Dim Answer = Threading.Tasks.Task.Run(Sub()
                                                      Dim Exchange As HttpListenerContext = Server.GetContext()
                                                      Posted = New StreamReader(Exchange.Request.InputStream).ReadToEnd()
                                                      Exchange.Response.OutputStream.Write(AllBytes, 0, AllBytes.Length)
                                                      Exchange.Response.Close()
                                                  End Sub)
            Dim Token As Byte() = NewCrypto().makeTSA(New Byte() {&HAB, &H1, &HFF}, "http://127.0.0.1:" & Port & "/")
            Answer.Wait()
            Assert.Equal("AB01FF", Posted)
            Assert.Equal(AllBytes, Token)
        End Using
    End Sub

    ''' <summary>
    ''' The three copies of RegCOMServer, where oleaut32 is not to be had.
    ''' </summary>
    <Fact>
    Public Sub PerUserTypeLibraryRegistrationIsNotReportedWhenItCannotBeCalled()
        Assert.False(New Licensing.RegCOMServer().OaEnablePerUserRegistration())
        Assert.False(New PKCS7Crypter.RegCOMServer().OaEnablePerUserRegistration())
        Assert.False(New GarleRio.RegCOMServer().OaEnablePerUserRegistration())
    End Sub

    <Fact>
    Public Sub PlainHelpersGiveTheirResults()
        Dim Helper As Object = CreateObject("GarleRio.PlainHelperThreadSafe")
        Dim Trouble As Boolean = True
        Assert.Equal(BitConverter.ToString(MD5.Create().ComputeHash(Encoding.Unicode.GetBytes("abc"))).Replace("-", ""), Helper.GenerateMD5_HEX("abc"))
        Assert.True(Helper.IsNumberChar("7"c))
        Assert.False(Helper.IsNumberChar("x"c))
        Assert.Equal(-0.03, Helper.Str2Double(Helper.Double2Str(-0.03, 2), Trouble))
        Assert.False(Trouble)
        Assert.Matches("^\{[0-9A-F]{8}(-[0-9A-F]{4}){3}-[0-9A-F]{12}\}$", Helper.GUIDstr)
        Helper.RegistryRW_STR("HKEY_CURRENT_USER\Software\Selravio\Test\Answer") = "42"
        Assert.Equal("42", Helper.RegistryRW_STR("HKEY_CURRENT_USER\Software\Selravio\Test\Answer"))
        Assert.Equal("010001", Helper.Base64ToHEX("AQAB"))
        Assert.Equal({CByte(1), CByte(0), CByte(1)}, Helper.Base64ToBA("AQAB"))
        Assert.Equal(65537L, Helper.Base64ToInteger("AQAB"))
        Dim Line As String = "checked " & Guid.NewGuid().ToString()
        Assert.True(Helper.Logge(Line))
        Dim LogFile As String = Path.Combine(Path.GetTempPath(), "log", Process.GetCurrentProcess().Id & "_" & Threading.Thread.CurrentThread.ManagedThreadId & ".txt")
        Assert.Contains(": " & Line & vbCrLf, File.ReadAllText(LogFile))
        Helper.WriteEventLog(Line)
        Assert.Contains(New EventLog("Application").Entries.Cast(Of EventLogEntry)(), Function(Entry) Entry.Source = "Selravio" AndAlso Entry.Message.EndsWith(": " & Line))
    End Sub

End Class
