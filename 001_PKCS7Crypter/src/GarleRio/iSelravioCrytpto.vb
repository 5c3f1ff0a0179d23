Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Namespace GarleRio
''' <summary>
''' The members of SelravioCrypto that are marked as its implementation of this interface.
''' </summary>
Public Interface iSelravioCrytpto
    Function info() As Integer
    Function GetPrivateKeyNET(ByVal SerialNumber As String, ByVal FingerPrint As String, ByRef X509Cert As X509Certificate, ByRef PrivateKey As RSACryptoServiceProvider) As Boolean
    Function GetPrivateKey(ByVal SerialNumber As String, ByVal FingerPrint As String, ByRef X509Cert As X509Certificate, ByRef PrivateKey As RSACryptoServiceProvider) As Boolean
    Function makeTSA(ByVal Hash As Byte(), Optional ByVal URL As String = "http://SelravioTimestamper") As Byte()
    Sub WriteEventLog(ByVal Value As String, Optional ByVal AModule As String = "Selravio",
                      Optional ByVal EType As Integer = EventLogEntryType.Information,
                      Optional ByVal EventID As Integer = 0)
End Interface
End Namespace
