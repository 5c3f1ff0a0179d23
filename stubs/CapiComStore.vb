' Stand-in for the CAPICOM store (ProgId "CapiCom.Store"), which is a Windows COM component. It
' reads the real .NET certificate store and offers only the members SelravioCrypto.GetPrivateKey
' calls. Each certificate's private key is also kept in a key container named after the
' certificate's thumbprint, for the key spec reported, so that a CspParameters built from these
' values opens the same key, as CAPICOM's values do on Windows.
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates

Namespace CapiCom

<ProgId("CapiCom.Store")>
Public Class Store

    Public ReadOnly Property Certificates As New List(Of Certificate)

    ''' <summary>
    ''' Location 1 is the machine's store, 2 the current user's.
    ''' </summary>
    Public Sub Open(ByVal StoreLocationValue As Integer, ByVal StoreName As String, ByVal OpenMode As Integer)
        Dim Location As StoreLocation = If(StoreLocationValue = 1, StoreLocation.LocalMachine, StoreLocation.CurrentUser)
        Dim Source As New X509Store(StoreName, Location)
        Source.Open(OpenFlags.ReadOnly Or OpenFlags.OpenExistingOnly)
        For Each Found As X509Certificate2 In Source.Certificates
            Certificates.Add(New Certificate(Found, Location = StoreLocation.LocalMachine))
        Next
        Source.Close()
    End Sub

    Public Sub Close()
        Certificates.Clear()
    End Sub

End Class

Public Class Certificate

    Private ReadOnly Source As X509Certificate2
    Private ReadOnly MachineKey As Boolean

    Friend Sub New(ByVal Found As X509Certificate2, ByVal InMachineStore As Boolean)
        Source = Found
        MachineKey = InMachineStore
    End Sub

    Public ReadOnly Property HasPrivateKey As Boolean
        Get
            Return Source.HasPrivateKey
        End Get
    End Property

    Public ReadOnly Property SerialNumber As String
        Get
            Return Source.SerialNumber
        End Get
    End Property

    Public ReadOnly Property Thumbprint As String
        Get
            Return Source.Thumbprint
        End Get
    End Property

    ''' <summary>
    ''' The certificate in Base64.
    ''' </summary>
    Public Function Export(ByVal EncodingType As Integer) As String
        Return Convert.ToBase64String(Source.RawData) & vbCrLf
    End Function

    Private Key As PrivateKey

    Public ReadOnly Property PrivateKey As PrivateKey
        Get
            If Key Is Nothing Then Key = New PrivateKey(Source, MachineKey)
            Return Key
        End Get
    End Property

End Class

Public Class PrivateKey

    ''' <summary>
    ''' AT_KEYEXCHANGE, as CAPICOM reports for RSA keys made for signing and encryption.
    ''' </summary>
    Public ReadOnly Property KeySpec As Integer = 1
    Public ReadOnly Property ProviderType As Integer = 1
    Public ReadOnly Property ProviderName As String = ""
    Public ReadOnly Property IsMachineKeyset As Boolean
    Public ReadOnly Property ContainerName As String

    Friend Sub New(ByVal Owner As X509Certificate2, ByVal MachineKey As Boolean)
        IsMachineKeyset = MachineKey
        ContainerName = Owner.Thumbprint
        Dim Where As New CspParameters(ProviderType, Nothing, ContainerName)
        Where.KeyNumber = KeySpec
        If MachineKey Then Where.Flags = CspProviderFlags.UseMachineKeyStore
        Dim Container As New RSACryptoServiceProvider(Where)
        Container.ImportParameters(CType(Owner.PrivateKey, RSA).ExportParameters(True))
        Container.PersistKeyInCsp = True
    End Sub

End Class

End Namespace
