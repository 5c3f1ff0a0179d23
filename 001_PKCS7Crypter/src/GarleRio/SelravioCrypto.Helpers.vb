Imports System.Security.Cryptography.X509Certificates

Namespace GarleRio
Partial Public Class SelravioCrypto

    Private Shared ReadOnly PinCache As New Dictionary(Of String, String)

    ''' <summary>
    ''' Upper-case hex; with Reverse the bytes are taken last first, so GetSerialNumber reads as
    ''' SerialNumber.
    ''' </summary>
    Private Shared Function Bytes2hex(ByVal Input As Byte(), ByVal Reverse As Boolean) As String
        Dim Ordered As Byte() = CType(Input.Clone(), Byte())
        If Reverse Then Array.Reverse(Ordered)
        Return BitConverter.ToString(Ordered).Replace("-", "")
    End Function

    ''' <summary>
    ''' PINs kept in memory by certificate thumbprint for this process; "" when none is kept.
    ''' </summary>
    Private Shared Property PermCache(ByVal Thumbprint As String) As String
        Get
            SyncLock PinCache
                If PinCache.ContainsKey(Thumbprint) Then Return PinCache(Thumbprint)
                Return ""
            End SyncLock
        End Get
        Set(ByVal value As String)
            SyncLock PinCache
                PinCache(Thumbprint) = value
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' The value under HKCU, else under HKLM; "" when neither has it.
    ''' </summary>
    Private Shared Function RegistryValueHKLM_and_HKCU(ByVal Key As String, ByVal ValueName As String, ByVal Force32Bit As Boolean) As String
        Dim Reader As New Licensing.LoadCOM
        Dim Value As String = Reader.RegValue(Microsoft.Win32.RegistryHive.CurrentUser, Key, ValueName)
        If Value = "" Then Value = Reader.RegValue(Microsoft.Win32.RegistryHive.LocalMachine, Key, ValueName)
        Return Value
    End Function

    ''' <summary>
    ''' The certificates whose extended key usage names the usage; with ValidOnly, only those that
    ''' verify.
    ''' </summary>
    Private Shared Function CertificatesForUsage(ByVal Certificates As X509Certificate2Collection, ByVal Usage As String, ByVal ValidOnly As Boolean) As X509Certificate2Collection
        Dim Found As New X509Certificate2Collection
        For Each Candidate As X509Certificate2 In Certificates
            For Each Extension As X509Extension In Candidate.Extensions
                If TypeOf Extension Is X509EnhancedKeyUsageExtension Then
                    If CType(Extension, X509EnhancedKeyUsageExtension).EnhancedKeyUsages(Usage) IsNot Nothing Then
                        If Not ValidOnly OrElse Candidate.Verify() Then Found.Add(Candidate)
                        Exit For
                    End If
                End If
            Next
        Next
        Return Found
    End Function

End Class
End Namespace
