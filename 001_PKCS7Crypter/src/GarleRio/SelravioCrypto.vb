' Finds certificates in the Windows My stores and uses their RSA keys to sign raw hashes, encrypt
' and decrypt, and build CMS/PKCS#7 signatures, countersignatures and signed time-stamp content
' for COM clients. Lookups go through .NET X509Store, the CAPICOM COM objects or the Crypto
' helpers, and every key-based method calls GetPrivateKey first. Instance state links the calls:
' the PIN feeds key-container passwords, the Last* fields record the certificate and public key of
' the latest lookup, and the signed-attributes flag carries over between signing calls. Most
' members trap errors with On Error Resume Next and signal failure with an empty array, an empty
' string or Nothing.
Imports System.Text
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Pkcs
Imports System.IO
Imports System.Security
Namespace GarleRio
''' <summary>
''' Exposed to COM through ComClass, so the class, interface and events identifiers below become the
''' registered identities that late-bound clients create this object by.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)> _
<ComClass(SelravioCrypto.ClassId, SelravioCrypto.InterfaceId, SelravioCrypto.EventsId)> _
Public Class SelravioCrypto
    Implements iSelravioCrytpto
    ''' <summary>
    ''' The three GUID strings are referenced by the ComClass attribute above; changing any of them
    ''' changes the COM identity that existing clients were registered against.
    ''' </summary>
    Public Const ClassId As String = "f5759185-7a19-47b5-b4b7-37443c59baac"
    Public Const InterfaceId As String = "d5a87e3b-40a6-45dc-9640-a6f00afa4a15"
    Public Const EventsId As String = "b82ac673-49d6-45ae-a07c-ae70fc62f522"
    ''' <summary>
    ''' Numeric arguments for the late-bound CAPICOM Store.Open call and for comparing a CAPICOM
    ''' private key's KeySpec; GetPrivateKey uses the store, read-only and key-spec values, and the
    ''' key-spec values also go into CspParameters.KeyNumber.
    ''' </summary>
    Private Const CAPICOM_LOCAL_MACHINE_STORE = 1
    Private Const CAPICOM_CURRENT_USER_STORE = 2
    Private Const CAPICOM_STORE_OPEN_READ_ONLY = 0
    Private Const CAPICOM_STORE_OPEN_READ_WRITE = 1
    Private Const CAPICOM_KEY_SPEC_KEYEXCHANGE = 1
    Private Const CAPICOM_KEY_SPEC_SIGNATURE = 2
    ''' <summary>
    ''' Passed to the CAPICOM certificate Export call in GetPrivateKey, which then treats the result
    ''' as base64 text.
    ''' </summary>
    Private CAPICOM_ENCODE_BASE64 = 0
    Private rsaPubParams As RSAParameters
    Private rsaPrivateParams As RSAParameters
    ''' <summary>
    ''' Hex of the public key from the last successful SerialNumberFirstCert match or CAPICOM-path
    ''' GetPrivateKey; both reset it to an empty string on entry, so a failed lookup leaves it empty
    ''' rather than stale.
    ''' </summary>
    Private LastPublicKey As String
    ''' <summary>
    ''' Certificate behind the last successful SignHashBA, DecryptPrivateKeyBA or
    ''' EncryptPublicKeyBA, and the certificate GetPrivateKey stores on its CAPICOM path;
    ''' GetPrivateKey sets it to Nothing on entry.
    ''' </summary>
    Private LastX509Cert As X509Certificate = Nothing
    ''' <summary>
    ''' Hex of the DER-encoded certificate, set only by GetPrivateKey when its CAPICOM branch
    ''' returns True.
    ''' </summary>
    Private LastCertString As String
    ''' <summary>
    ''' Hex of the DER certificate chosen by the last SerialNumberFirstCert call, empty when that
    ''' call matched nothing.
    ''' </summary>
    Private LastSearchCert As String
    ''' <summary>
    ''' Holds "true" or "false" once RSAAESexists has read the registry; any other value, including
    ''' the initial Nothing, makes the next read query the registry again.
    ''' </summary>
    Private RSAAESexistsCache As String

    ''' <summary>
    ''' Plain-text PIN; an empty value means no password is known, which decides whether
    ''' GetPrivateKey tries the .NET path and whether a container password is set.
    ''' </summary>
    Private _PIN As String = ""
    ''' <summary>
    ''' The same PIN as a SecureString, handed to CspParameters.KeyPassword; it is rebuilt whenever
    ''' the PIN property is assigned.
    ''' </summary>
    Private _sPIN As New SecureString
    ''' <summary>
    ''' Thumbprint of the last certificate GetPrivateKey matched through CAPICOM, reused by
    ''' SignHashBA when a later call gives no thumbprint and no key could be opened.
    ''' </summary>
    Private lastPrivateKeyFinger As String = ""
    ''' <summary>
    ''' When True, CMS_Signature, CounterSign_CMSSignature and AuthenticodeTimeStamp leave out the
    ''' Pkcs9SigningTime attribute; the value persists on the instance until set again.
    ''' </summary>
    Private _DoNotIncludeSignedAttributes As Boolean = False 'for older CAdES Debug 

    ''' <summary>
    ''' Values 1 to 5 select a digest; Hash maps anything else to SHA-1, while CMS_Signature
    ''' resolves any value outside 1 to 5 from the registered HashName.
    ''' </summary>
    Public Enum HashTypes
        SHA1 = 1
        SHA256 = 2
        SHA384 = 3
        RIPEMD160 = 4
        SHA512 = 5
        ''' <summary>
        ''' Not a digest itself: in CMS_Signature it lands in the outside-1-to-5 branch and is
        ''' replaced from the registry before signing.
        ''' </summary>
        Registry = 99
    End Enum
    ''' <summary>
    ''' PlainHelper.LogFileName is set through the type name rather than an instance, so the setting
    ''' is not per object; most methods reassign it before logging for that reason.
    ''' </summary>
    Public Sub New()
        PlainHelper.LogFileName = "SelravioDotNetCrypto.log"
    End Sub
    'this function just returns 1 if DLL is found
    Function info() As Integer Implements iSelravioCrytpto.info
        ' Besides answering 1 so a client can confirm the library loaded, this resets the shared
        ' log file name.
        On Error Resume Next
        Dim LocalInfoInteger As Integer = 1
        PlainHelper.LogFileName = "SelravioDotNetCrypto.log"
        Err.Clear()
        Return LocalInfoInteger
    End Function
    WriteOnly Property DoNotIncludeSignedAttributes() As Boolean
        Set(ByVal value As Boolean)
            On Error Resume Next
            ' VB6Signature also sets this to True and never resets it, so a client that mixes
            ' calls must set it back explicitly.
            _DoNotIncludeSignedAttributes = value
            Err.Clear()
        End Set
    End Property

    WriteOnly Property PIN() As String
        Set(ByVal value As String)
            On Error Resume Next
            ' Old state is cleared first: the plain text is blanked and the old SecureString
            ' disposed, with any dispose error cleared before a fresh SecureString is built.
            _PIN = ""
            _sPIN.Dispose()
            Err.Clear()
            _sPIN = New SecureString
            _PIN = value
            ' Copies the PIN character by character into the SecureString; an empty value leaves
            ' it empty, which with _PIN = "" means no password is used.
            Dim s As Char() = value.ToCharArray
            If s.Length > 0 Then
                For i As Byte = 0 To s.Length - 1
                    _sPIN.AppendChar(s(i))
                Next
            End If
            Err.Clear()
        End Set

    End Property


    ReadOnly Property SerialNumberFirstTimeStampingCert(Optional ByVal ValidOnly As Boolean = False) As String
        Get
            On Error Resume Next
            Dim ts As String = ""
            ' The OID argument restricts the search to certificates whose application policy or
            ' extended key usage carries it; the first pass accepts only currently time-valid
            ' ones.
            ts = SerialNumberFirstCert("1.3.6.1.5.5.7.3.8", "", "", True)
            ' Falls back to a certificate outside its validity period only when ValidOnly is
            ' False; with ValidOnly True an empty first result is returned as is.
            If Replace(Trim(ts), " ", "") = "" And ValidOnly = False Then
                logge("No time valid Time Stamping Certificate found. Falling back to invalid one.")
                ts = SerialNumberFirstCert("1.3.6.1.5.5.7.3.8", "", "", False)
                If Replace(Trim(ts), " ", "") <> "" Then logge("Found invalid Time Stamping Certificate: " & ts)
            Else
                logge("Found Time Stamping Certificate: " & ts)
            End If
            ' The result is normalised to upper case with spaces removed, the same shape
            ' SerialNumberFirstCert returns, so it can be passed straight on as a serial number.
            Dim tsout As String = UCase(Trim(Replace(ts, " ", "")))
            Err.Clear()
            Return tsout
        End Get
    End Property

    ReadOnly Property SerialNumberFirstCert(Optional ByVal OIDstr As String = "",
                                    Optional ByVal IssuerString As String = "",
                                    Optional ByVal CertNameString As String = "",
                                    Optional ByVal ValidOnly As Boolean = False) As String

        Get
            On Error Resume Next
            Dim Storeloc As System.Security.Cryptography.X509Certificates.StoreLocation
            ' A registry value of exactly "1" selects the LocalMachine My store; anything else,
            ' including a missing value, uses CurrentUser.
            Dim MachineStoreFromRegistry As String = RegistryValueHKLM_and_HKCU("Software\Selravio\TSA", "UseMachineStore", False)
            If MachineStoreFromRegistry = "1" Then
                Storeloc = Security.Cryptography.X509Certificates.StoreLocation.LocalMachine
            Else
                Storeloc = Security.Cryptography.X509Certificates.StoreLocation.CurrentUser
            End If

            Dim myStore As New Security.Cryptography.X509Certificates.X509Store(Security.Cryptography.X509Certificates.StoreName.My, Storeloc)
            Dim myCertCollection As Security.Cryptography.X509Certificates.X509Certificate2Collection = Nothing
            Dim myCert As Security.Cryptography.X509Certificates.X509Certificate2 = Nothing
            Dim IssName As String = ""
            Dim simpleName As String = ""
            Dim bresult As Boolean = False
            Dim AgreeCert As String = ""

            ' Cleared before searching so that a search finding nothing leaves both Last* values
            ' empty instead of describing an earlier certificate.
            LastSearchCert = ""
            LastPublicKey = ""

            myStore.Open(Security.Cryptography.X509Certificates.OpenFlags.ReadOnly)
            Dim myOid As Security.Cryptography.Oid

            ' With an OID the collection is filtered by application policy, with a fallback
            ' through CertificatesForUsage when that finds nothing; without one it holds either
            ' time-valid certificates or every certificate in the store.
            If OIDstr <> "" Then
                myOid = New Security.Cryptography.Oid(OIDstr)
                myCertCollection = myStore.Certificates.Find(Security.Cryptography.X509Certificates.X509FindType.FindByApplicationPolicy, myOid.Value, ValidOnly)
                ' Mono's FindByApplicationPolicy finds nothing, so the extended key usage is read instead.
                If myCertCollection.Count = 0 Then myCertCollection = CertificatesForUsage(myStore.Certificates, myOid.Value, ValidOnly)
            Else
                If ValidOnly = True Then
                    myCertCollection = myStore.Certificates.Find(Security.Cryptography.X509Certificates.X509FindType.FindByTimeValid, DateTime.Now, True)
                Else
                    myCertCollection = myStore.Certificates
                End If
            End If

            ' Stays Nothing when no certificate with a private key passes the filters, so callers
            ' see Nothing, not an empty string, on a miss.
            Dim returnSerial As String = Nothing
            For Each myCert In myCertCollection
                If myCert.HasPrivateKey = True Then
                    IssName = ""
                    simpleName = ""
                    bresult = False
                    ' The second GetNameInfo argument selects the issuer when True, so simpleName
                    ' holds the issuer's simple name and IssName the subject's; the comparisons
                    ' below rely on that pairing.
                    simpleName = myCert.GetNameInfo(Security.Cryptography.X509Certificates.X509NameType.SimpleName, True)
                    IssName = myCert.GetNameInfo(Security.Cryptography.X509Certificates.X509NameType.SimpleName, False)
                    ' With both filters blank the first certificate holding a private key wins;
                    ' otherwise a case-insensitive match on either the issuer name or the subject
                    ' name is enough.
                    If Trim(IssuerString) = "" And Trim(CertNameString) = "" Then
                        bresult = True
                    Else
                        If Trim(IssuerString) <> "" And Trim(simpleName <> "") Then
                            If LCase(Trim(IssuerString)) = LCase(Trim(simpleName)) Then bresult = True
                        End If
                        If Trim(IssName) <> "" And Trim(CertNameString <> "") Then
                            If LCase(Trim(IssName)) = LCase(Trim(CertNameString)) Then bresult = True
                        End If
                    End If
                    If bresult = True Then
                        ' A certificate with a blank serial is passed over, so the loop continues
                        ' to the next candidate; the first match fills both Last* hex values and
                        ' ends the search.
                        If Trim(Replace(myCert.SerialNumber, " ", "")) <> "" Then
                            LastPublicKey = Bytes2hex(myCert.GetPublicKey, False)
                            LastSearchCert = Bytes2hex(myCert.Export(X509ContentType.Cert), False)
                            returnSerial = UCase(Trim(Replace(myCert.SerialNumber, " ", "")))
                            Exit For
                        End If
                    End If
                End If
            Next

            ' The store is closed whether or not a certificate matched.
            myStore.Close()
            myStore = Nothing
            myCertCollection = Nothing
            myCert = Nothing
            myOid = Nothing
            Err.Clear()
            Return returnSerial
        End Get
    End Property
    Sub test()
        On Error Resume Next
        Dim fing As String = SerialNumberFirstTimeStampingCert(False)
        Dim certpath As String = ""

        Dim hashbytes As Byte() = Hash("Selravio", HashTypes.SHA256)

        fing = "0154"
        Dim testbytes(1) As Byte
        testbytes(0) = &H1
        testbytes(1) = &H2
        Dim hexstring As String = Bytes2hex(testbytes, False)
        Dim SignHash As Byte() = SignHashBA(SerialNumberFirstTimeStampingCert(False), "", hashbytes)

        Dim Data(100) As Byte
        Data(0) = 2

        Dim theBA As Byte() = EncryptPublicKeyBA(fing, certpath, Data, False)
        Dim theOutPutBA As Byte() = DecryptPrivateKeyBA(fing, certpath, Data, False)

    End Sub
    ''' <summary>
    ''' Hashes the text as converted by Crypto.Str2ByteArray. HashType follows HashTypes; any other
    ''' value, including 99, gives SHA-1.
    ''' </summary>
    ReadOnly Property Hash(ByVal String2Hash As String, Optional ByVal HashType As Integer = HashTypes.SHA1) As Byte()
        Get
            On Error Resume Next
            ' The text goes through Crypto.Str2ByteArray before hashing, so the digest covers
            ' whatever bytes that helper produces, not a fixed UTF-16 or ASCII encoding.
            Dim HashThis As Byte() = Crypto.Str2ByteArray(String2Hash)
            Dim myalg = Nothing
            'the user entry is actually a string from enumerations, so it is converted to an integer
            Select Case HashType
                Case HashTypes.SHA1
                    myalg = New Security.Cryptography.SHA1Managed
                Case HashTypes.SHA256
                    myalg = New Security.Cryptography.SHA256Managed
                Case HashTypes.SHA384
                    myalg = New Security.Cryptography.SHA384Managed
                Case HashTypes.RIPEMD160
                    myalg = New Security.Cryptography.RIPEMD160Managed
                Case HashTypes.SHA512
                    myalg = New Security.Cryptography.SHA512Managed
                Case Else
                    myalg = New Security.Cryptography.SHA1Managed
            End Select

            ' myalg is late-bound, so ComputeHash resolves at run time; for example,
            ' HashTypes.SHA256 yields 32 bytes and SHA512 yields 64.
            Dim returnhash As Byte() = myalg.ComputeHash(HashThis)
            myalg = Nothing
            Err.Clear()
            Return returnhash
        End Get

    End Property

    ReadOnly Property LastCert() As X509Certificate
        Get
            ' Returns Nothing until a key-based operation has succeeded, and GetPrivateKey clears
            ' it again at the start of each call.
            On Error Resume Next
            Return LastX509Cert
            Err.Clear()
        End Get
    End Property
    ReadOnly Property LastPublicKeyHEX() As String
        Get
            ' Filled by SerialNumberFirstCert and by the CAPICOM path of GetPrivateKey, whichever
            ' ran last.
            On Error Resume Next
            Return LastPublicKey
            Err.Clear()
        End Get

    End Property
    ReadOnly Property LastSerialNumberSearchCertHEX() As String
        Get
            ' Only SerialNumberFirstCert writes this value.
            On Error Resume Next
            Return LastSearchCert
            Err.Clear()
        End Get
    End Property
    ReadOnly Property LastCertHEX() As String
        Get
            ' Only written when GetPrivateKey returns True on its CAPICOM branch, so after a
            ' .NET-path success it stays empty.
            On Error Resume Next
            Return LastCertString
            Err.Clear()
        End Get
    End Property
    ReadOnly Property SignHashBA(ByVal SerialNumber As String, ByVal FingerPrint As String,
                                            ByVal Hash As Byte()) As Byte()
        Get
            Dim theCert As X509Certificate = Nothing
            Dim Key As RSACryptoServiceProvider = Nothing
            Dim algOID As String = ""
            Dim hashlen As Integer = 0
            Dim outKey As Byte() = {}
            ' When neither a serial nor a thumbprint is given, the first time-valid certificate
            ' with a private key is used, then any certificate with a private key.
            If Replace(Trim(SerialNumber), " ", "") = "" And _
                Replace(Trim(FingerPrint), " ", "") = "" Then
                SerialNumber = SerialNumberFirstCert("", "", "", True)
            End If
            If Replace(Trim(SerialNumber), " ", "") = "" And _
                Replace(Trim(FingerPrint), " ", "") = "" Then
                SerialNumber = SerialNumberFirstCert("", "", "", False)
            End If

            Dim returnarray As Byte() = outKey
            hashlen = Hash.Length
            ' Hashes of 10 bytes or fewer return the empty array without touching any key; above
            ' that, the length picks the OID passed to SignHash, for example 32 bytes maps to
            ' SHA256 and 48 to SHA384, while an unlisted length such as 28 passes an empty OID.
            If hashlen > 10 Then
                Select Case hashlen
                    Case 16 'MD5
                        algOID = CryptoConfig.MapNameToOID("MD5")
                    Case 20 'SHA1
                        algOID = CryptoConfig.MapNameToOID("SHA1")
                    Case 32 'sha256
                        algOID = CryptoConfig.MapNameToOID("SHA256")
                    Case 48 'SHA384
                        algOID = CryptoConfig.MapNameToOID("SHA384")
                    Case 64 'sha512
                        algOID = CryptoConfig.MapNameToOID("SHA512")
                    Case Else
                        algOID = ""
                End Select

                ' Key.Clear releases the provider handle on both the success and exception paths;
                ' LastX509Cert changes only when SignHash succeeds.
                If GetPrivateKey(SerialNumber, FingerPrint, theCert, Key) Then
                    Try
                        returnarray = Key.SignHash(Hash, algOID)
                        LastX509Cert = theCert
                        Key.Clear()
                    Catch ex As Exception
                        Key.Clear()
                        logge("SignHashBA Error: " & ex.Message)
                    End Try
                Else
                    logge("Could not get reference to private key")
                    ' This fallback covers cases such as a certificate that matched in the store
                    ' but whose key no provider pass could open; it reuses the thumbprint recorded
                    ' by that match, stores the current PIN under it in PermCache, and signs
                    ' through Crypto.AloahasignHASH_BA.
                    If FingerPrint = "" And lastPrivateKeyFinger <> "" Then
                        FingerPrint = lastPrivateKeyFinger
                    End If
                    If FingerPrint <> "" Then
                        If _PIN <> "" Then PermCache(Replace(FingerPrint, " ", "")) = _PIN
                        returnarray = Crypto.AloahasignHASH_BA(FingerPrint, Hash)
                    End If
                End If
            End If
            ' Whatever path ran, the return is the signature or the initial empty array; errors
            ' from the key lookup never propagate.
            Key = Nothing
            theCert = Nothing
            Err.Clear()
            Return returnarray
        End Get
    End Property

    ReadOnly Property DecryptPrivateKeyBA(ByVal SerialNumber As String,
                                            ByVal FingerPrint As String,
                                            ByVal InputData As Byte(),
                                            Optional ByVal DoNotUsePKCS1 As Boolean = False) As Byte()
        Get
            Dim theCert As X509Certificate = Nothing
            Dim Key As RSACryptoServiceProvider = Nothing
            Dim myarray As Byte() = {}
            ' The same two-step default serial as SignHashBA applies when both identifiers are
            ' blank.
            If Replace(Trim(SerialNumber), " ", "") = "" And _
                Replace(Trim(FingerPrint), " ", "") = "" Then
                SerialNumber = SerialNumberFirstCert("", "", "", True)
            End If
            If Replace(Trim(SerialNumber), " ", "") = "" And _
                Replace(Trim(FingerPrint), " ", "") = "" Then
                SerialNumber = SerialNumberFirstCert("", "", "", False)
            End If

            If GetPrivateKey(SerialNumber, FingerPrint, theCert, Key) Then
                Try
                    ' DoNotUsePKCS1 is passed as Decrypt's fOAEP argument, so True selects OAEP
                    ' padding and False PKCS#1 v1.5; the result is the empty array when the key
                    ' cannot be opened or Decrypt throws.
                    myarray = Key.Decrypt(InputData, DoNotUsePKCS1)
                    LastX509Cert = theCert
                Catch ex As Exception
                    logge("DecryptPrivateKeyBA Error: " & ex.Message)
                End Try
            Else
                logge("could not reference key!")
            End If
            ' Key may still be Nothing here when GetPrivateKey failed, hence the check before
            ' Clear.
            If Key IsNot Nothing Then Key.Clear()
            Key = Nothing
            theCert = Nothing
            Err.Clear()
            Return myarray
        End Get

    End Property

    ReadOnly Property EncryptPublicKeyBA(ByVal SerialNumber As String,
                                            ByVal FingerPrint As String,
                                            ByVal InputData As Byte(),
                                            Optional ByVal DoNotUsePKCS1 As Boolean = False) As Byte()
        Get
            Dim theCert As X509Certificate = Nothing
            Dim Key As RSACryptoServiceProvider = Nothing
            Dim myarray As Byte() = {}
            If Replace(Trim(SerialNumber), " ", "") = "" And _
                Replace(Trim(FingerPrint), " ", "") = "" Then
                SerialNumber = SerialNumberFirstCert("", "", "", True)
            End If
            If Replace(Trim(SerialNumber), " ", "") = "" And _
                Replace(Trim(FingerPrint), " ", "") = "" Then
                SerialNumber = SerialNumberFirstCert("", "", "", False)
            End If
            ' The key comes from the private-key lookup, yet Encrypt only needs its public part;
            ' DoNotUsePKCS1 again maps to the fOAEP argument.
            If GetPrivateKey(SerialNumber, FingerPrint, theCert, Key) Then
                Try
                    myarray = Key.Encrypt(InputData, DoNotUsePKCS1)
                    LastX509Cert = theCert
                Catch ex As Exception
                    logge("EncryptPublicKeyBA Error: " & ex.Message)
                End Try
            Else
                logge("could not reference key!")
            End If
            If Key IsNot Nothing Then Key.Clear()
            Key = Nothing
            theCert = Nothing
            Err.Clear()
            Return myarray
        End Get
    End Property
    ''' <summary>
    ''' Lookup through CertObj only. It succeeds when a certificate with a non-empty subject is
    ''' returned without error and its private key opens as an RSA provider. Without a serial or
    ''' thumbprint it returns False.
    ''' </summary>
    Function GetPrivateKeyNET(ByVal SerialNumber As String, ByVal FingerPrint As String, ByRef X509Cert As X509Certificate, ByRef PrivateKey As RSACryptoServiceProvider) As Boolean Implements iSelravioCrytpto.GetPrivateKeyNET
        On Error Resume Next
        Dim CertObj As X509Certificate2 = Nothing
        Dim cParams As CspParameters = Nothing
        Dim myreturn As Boolean = False
        ' Both identifiers empty means no lookup at all and a False result.
        If SerialNumber <> "" Or FingerPrint <> "" Then
            Err.Clear()
            ' Crypto.CertObj does the actual search; an empty Subject or any raised error is
            ' treated as not found.
            CertObj = Me.CertObj(SerialNumber, FingerPrint)
            If CertObj.Subject <> "" Then
                If Err.Number = 0 Then
                    X509Cert = CertObj
                    ' Success means only that the certificate's PrivateKey property gave back a
                    ' non-Nothing RSA provider.
                    PrivateKey = CertObj.PrivateKey
                    myreturn = PrivateKey IsNot Nothing
                    ' When a thumbprint is known and no PIN is set, a PIN cached for that
                    ' thumbprint (spaces removed) is loaded; assigning it through PIN also
                    ' rebuilds the SecureString.
                    If FingerPrint <> "" Then
                        If _PIN = "" Then
                            _PIN = PermCache(Replace(FingerPrint, " ", ""))
                            If _PIN <> "" Then
                                PIN = _PIN
                            End If
                        End If
                    End If
                End If
            End If
        End If
        Err.Clear()
        Return myreturn
    End Function
    Function GetPrivateKey(ByVal SerialNumber As String, ByVal FingerPrint As String, ByRef X509Cert As X509Certificate, ByRef PrivateKey As RSACryptoServiceProvider) As Boolean Implements iSelravioCrytpto.GetPrivateKey
        On Error Resume Next
        Dim myStore = Nothing
        Dim myStoreName As String = "My"
        Dim myCertCollection = Nothing
        Dim myCert = Nothing
        Dim CapiCert = Nothing
        Dim CertFound As Boolean = False
        Dim CertString As String = ""
        Dim removeChars As Char() = New Char(2) {ControlChars.Lf, ControlChars.Cr, ControlChars.NullChar}
        Dim CertB64ByteArray As Byte() = {}
        Dim cParams As CspParameters = Nothing
        Dim key_Number As Integer = Nothing
        Dim i As Integer = 0
        Dim myProv As String = ""
        Dim myMaxLoop As Integer = 0
        Dim GotKeyByNET As Boolean = False
        Dim returnvalue As Boolean
        ' Defaulting happens here too, so callers that already defaulted are unaffected while
        ' direct callers get the same first-certificate fallback.
        If Replace(Trim(SerialNumber), " ", "") = "" And _
            Replace(Trim(FingerPrint), " ", "") = "" Then
            SerialNumber = SerialNumberFirstCert("", "", "", True)
        End If
        If Replace(Trim(SerialNumber), " ", "") = "" And _
            Replace(Trim(FingerPrint), " ", "") = "" Then
            SerialNumber = SerialNumberFirstCert("", "", "", False)
        End If


        ' The Last* fields are cleared before any lookup, so a failed call leaves them empty
        ' rather than describing an earlier key.
        LastX509Cert = Nothing
        LastPublicKey = ""
        LastCertString = ""
        PlainHelper.LogFileName = "SelravioDotNetCrypto.log"
        logge("Entering GetPrivate Key: " & SerialNumber & " / " & FingerPrint)

        ' A cached PIN is only pulled in when none was set by the client, so an explicitly
        ' assigned PIN always takes precedence.
        If FingerPrint <> "" Then
            If _PIN = "" Then
                _PIN = PermCache(Replace(FingerPrint, " ", ""))
                If _PIN <> "" Then
                    PIN = _PIN
                End If
            End If
        End If
        ' With a PIN present the .NET path is skipped, because only the CAPICOM path below passes
        ' _sPIN as the container password.
        If Trim(_PIN) = "" Then
            GotKeyByNET = GetPrivateKeyNET(SerialNumber, FingerPrint, X509Cert, PrivateKey)
        Else
            GotKeyByNET = False
        End If
        If GotKeyByNET = True Then
            returnvalue = True

        Else
            ' The CAPICOM store is opened late-bound in the current-user My store, read-only; if
            ' CAPICOM is not registered the errors are resumed past and the search finds nothing.
            myStore = CreateObject("CapiCom.Store")

            myStore.Open(CAPICOM_CURRENT_USER_STORE, myStoreName, CAPICOM_STORE_OPEN_READ_ONLY)
            myCertCollection = myStore.Certificates

            Err.Clear()
            ' Searching needs a non-empty collection and at least one identifier; Err is checked
            ' inside the loop so an enumeration error ends the search early.
            If myCertCollection.count > 0 And (Trim(FingerPrint) <> "" Or Trim(SerialNumber) <> "") Then
                If Err.Number = 0 Then
                    For Each myCert In myCertCollection
                        If Err.Number = 0 Then
                            If myCert.HasPrivateKey = True Then
                                If Trim(myCert.serialnumber) <> "" Then
                                    If Err.Number = 0 Then
                                        ' Spaces are removed and case ignored on both sides; the
                                        ' serial test runs first for each certificate, and an
                                        ' empty serial never matches, so a thumbprint-only request
                                        ' falls through to the second comparison.
                                        If LCase(Replace(SerialNumber, " ", "")) = LCase(Replace(myCert.serialnumber, " ", "")) Then
                                            CertFound = True
                                            FingerPrint = myCert.Thumbprint
                                            ' Whichever identifier matched, the certificate's own
                                            ' thumbprint replaces FingerPrint, so the later
                                            ' PermCache lookup and the SignHashBA fallback use the
                                            ' store's spelling.
                                            lastPrivateKeyFinger = FingerPrint
                                            logge("Found Cert")
                                            CapiCert = myCert
                                            Exit For
                                        ElseIf LCase(Replace(FingerPrint, " ", "")) = LCase(Replace(myCert.Thumbprint, " ", "")) Then
                                            CertFound = True
                                            logge("Found Cert")
                                            CapiCert = myCert

                                            FingerPrint = myCert.Thumbprint
                                            lastPrivateKeyFinger = FingerPrint
                                            Exit For
                                        End If
                                    End If
                                End If
                            End If
                        Else
                            Exit For

                        End If
                    Next
                End If
            End If

            ' The local-machine My store gets the same serial-or-thumbprint search when the
            ' current-user store had no match.
            If Not CertFound Then
                myStore.close()
                myStore = Nothing
                myCertCollection = Nothing
                Err.Clear()
                myStore = CreateObject("CapiCom.Store")
                myStore.Open(CAPICOM_LOCAL_MACHINE_STORE, myStoreName, CAPICOM_STORE_OPEN_READ_ONLY)
                myCertCollection = myStore.Certificates
                Err.Clear()
                If myCertCollection.count > 0 And (Trim(FingerPrint) <> "" Or Trim(SerialNumber) <> "") Then
                    If Err.Number = 0 Then
                        For Each myCert In myCertCollection
                            If Err.Number = 0 Then
                                If myCert.HasPrivateKey = True Then
                                    If Trim(myCert.serialnumber) <> "" Then
                                        If Err.Number = 0 Then
                                            If LCase(Replace(SerialNumber, " ", "")) = LCase(Replace(myCert.serialnumber, " ", "")) Then
                                                CertFound = True
                                                FingerPrint = myCert.Thumbprint
                                                lastPrivateKeyFinger = FingerPrint
                                                logge("Found Cert")
                                                CapiCert = myCert

                                                Exit For
                                            ElseIf LCase(Replace(FingerPrint, " ", "")) = LCase(Replace(myCert.Thumbprint, " ", "")) Then
                                                CertFound = True
                                                logge("Found Cert")
                                                CapiCert = myCert
                                                FingerPrint = myCert.Thumbprint
                                                lastPrivateKeyFinger = FingerPrint
                                                Exit For
                                            End If
                                        End If
                                    End If
                                End If
                            Else
                                Exit For

                            End If
                        Next
                    End If
                End If
            End If

            ' Neither store matched, so the outcome falls to the .NET lookup, whose result becomes
            ' the return value.
            If Not CertFound Then 'something went wrong, use older method
                returnvalue = GetPrivateKeyNET(SerialNumber, FingerPrint, X509Cert, PrivateKey)
            End If

            ' The PIN cache is checked again because FingerPrint may only now be known, after a
            ' serial-number match supplied it.
            If CertFound Then
                If FingerPrint <> "" Then
                    If _PIN = "" Then
                        _PIN = PermCache(Replace(FingerPrint, " ", ""))
                        If _PIN <> "" Then
                            PIN = _PIN
                        End If
                    End If
                End If
                Err.Clear()

                ' Exporting with the base64 encoding gives text that is converted to DER bytes
                ' below, to build a .NET certificate from the CAPICOM one.
                CertString = CapiCert.Export(CAPICOM_ENCODE_BASE64)

                If CertString <> "" And Err.Number = 0 Then
                    ' Trailing CR, LF and NUL characters are trimmed before decoding so
                    ' FromBase64String is not given a trailing line break.
                    CertString = CertString.TrimEnd(removeChars)
                    removeChars(0) = ControlChars.Cr
                    removeChars(1) = ControlChars.Lf
                    CertString = CertString.TrimEnd(removeChars)
                    CertB64ByteArray = System.Convert.FromBase64String(CertString)
                    Err.Clear()


                    ' An empty Subject or an error here means the bytes did not parse as a
                    ' certificate, and the key is not opened.
                    X509Cert = New X509Certificate(CertB64ByteArray)
                    If Trim(X509Cert.Subject) <> "" And Err.Number = 0 Then 'Is a Certificate
                        ' Two provider passes are made only when the RSA and AES provider is
                        ' registered; otherwise one pass with the key's own provider.
                        If RSAAESexists = True Then
                            myMaxLoop = 2
                        Else
                            myMaxLoop = 1
                        End If
                        logge("Maxloop: " & myMaxLoop)
                        For i = 1 To myMaxLoop
                            cParams = Nothing
                            cParams = New CspParameters()
                            cParams.KeyContainerName = CapiCert.PrivateKey.ContainerName
                            logge("KeyContainerName: " & cParams.KeyContainerName)
                            myProv = CapiCert.PrivateKey.ProviderName()
                            ' Pass 1 swaps the Enhanced v1.0 provider for the RSA and AES provider
                            ' with type 24, keeping other providers as they are; pass 2 retries
                            ' with the key's own provider name and type.
                            If i = 1 Or RSAAESexists = False Then
                                If LCase(Trim(myProv)) = LCase(Trim("Microsoft Enhanced Cryptographic Provider v1.0")) And RSAAESexists = True Then
                                    cParams.ProviderName = "Microsoft Enhanced RSA and AES Cryptographic Provider"
                                    cParams.ProviderType = 24
                                Else
                                    cParams.ProviderName = myProv
                                    cParams.ProviderType = Convert.ToInt32(CapiCert.PrivateKey.ProviderType)
                                End If
                            Else
                                cParams.ProviderName = myProv
                                cParams.ProviderType = Convert.ToInt32(CapiCert.PrivateKey.ProviderType)
                            End If

                            logge("ProviderName: " & cParams.ProviderName)
                            logge("ProviderType: " & cParams.ProviderType)

                            ' The CAPICOM KeySpec picks the container's key number; an unknown
                            ' value defaults to the key-exchange number.
                            Select Case CapiCert.PrivateKey.KeySpec
                                Case CAPICOM_KEY_SPEC_KEYEXCHANGE
                                    cParams.KeyNumber = CAPICOM_KEY_SPEC_KEYEXCHANGE
                                    key_Number = CAPICOM_KEY_SPEC_KEYEXCHANGE
                                Case CAPICOM_KEY_SPEC_SIGNATURE
                                    cParams.KeyNumber = CAPICOM_KEY_SPEC_SIGNATURE
                                    key_Number = CAPICOM_KEY_SPEC_SIGNATURE
                                Case Else
                                    cParams.KeyNumber = CAPICOM_KEY_SPEC_KEYEXCHANGE
                                    key_Number = CAPICOM_KEY_SPEC_KEYEXCHANGE
                            End Select
                            logge("KeyNumber: " & key_Number)
                            ' Flags is assigned rather than combined here, so a machine keyset
                            ' starts from UseMachineKeyStore alone.
                            If CapiCert.PrivateKey.IsMachineKeyset = True Then
                                cParams.Flags = CspProviderFlags.UseMachineKeyStore
                            End If
                            ' With a PIN, the SecureString is the container password and NoPrompt
                            ' stops Windows from asking for one interactively.
                            If _PIN <> "" Then
                                cParams.KeyPassword = _sPIN
                                cParams.Flags = cParams.Flags Or CspProviderFlags.NoPrompt

                            End If
                            logge("Flags: " & cParams.Flags)
                            Err.Clear()

                            ' Opening can fail for the wrong key number, so failures swap between
                            ' the two numbers: for a signature key it tries 2, then 1, then 2
                            ' again, and a key under 100 bits after the second try also counts as
                            ' failure.
                            PrivateKey = New RSACryptoServiceProvider(cParams)
                            If Err.Number <> 0 Then
                                logge("Problems with Keynumber " & key_Number & " Error: " & Err.Number & " : " & Err.Description)
                                Err.Clear()
                                If key_Number = CAPICOM_KEY_SPEC_KEYEXCHANGE Then
                                    key_Number = CAPICOM_KEY_SPEC_SIGNATURE
                                Else
                                    key_Number = CAPICOM_KEY_SPEC_KEYEXCHANGE
                                End If
                                cParams.KeyNumber = key_Number
                                Err.Clear()
                                PrivateKey = New RSACryptoServiceProvider(cParams)
                                If Err.Number <> 0 Or PrivateKey.KeySize < 100 Then
                                    logge("Problems with Keynumber " & key_Number)
                                    If key_Number = CAPICOM_KEY_SPEC_KEYEXCHANGE Then
                                        key_Number = CAPICOM_KEY_SPEC_SIGNATURE
                                    Else
                                        key_Number = CAPICOM_KEY_SPEC_KEYEXCHANGE
                                    End If
                                    cParams.KeyNumber = key_Number
                                    Err.Clear()
                                    PrivateKey = New RSACryptoServiceProvider(cParams)
                                    If Err.Number <> 0 Then
                                        logge("Problems with Keynumber " & key_Number)
                                        returnvalue = False
                                        ' After three failed opens this pass gives up and the loop
                                        ' moves to the next provider pass, if any.
                                        Continue For
                                    Else
                                        logge("Got Private Key")
                                        returnvalue = True
                                        Exit For
                                    End If
                                Else
                                    returnvalue = True
                                    logge("Got Private Key")
                                    Exit For
                                End If
                            Else
                                returnvalue = True
                                logge("Got Private Key")
                                Exit For
                            End If

                        Next


                    End If
                End If


            Else
                logge("No Cert Found")
            End If
            ' The Last* values are set only when a key was obtained through the CAPICOM path or the
            ' older method it falls back to.
            If returnvalue = True Then
                LastX509Cert = X509Cert
                LastPublicKey = Bytes2hex(X509Cert.GetPublicKey, False)
                LastCertString = Bytes2hex(X509Cert.Export(X509ContentType.Cert), False)
            End If
            ' The CAPICOM store is closed on every branch of this path, found or not.
            myStore.close()
            myStore = Nothing
            CapiCert = Nothing
            myCert = Nothing
            myCertCollection = Nothing
        End If
        Err.Clear()
        Return returnvalue
    End Function
    Private ReadOnly Property RSAAESexists() As Boolean
        Get
            On Error Resume Next
            ' A cached answer skips the registry read entirely.
            If RSAAESexistsCache = "true" Or RSAAESexistsCache = "false" Then
                If RSAAESexistsCache = "true" Then
                    RSAAESexists = True
                Else
                    RSAAESexists = False
                End If
            Else
                Dim RSAImagePath As String = ""
                ' If the provider key is absent, OpenSubKey gives Nothing, the GetValue call
                ' raises an error that is resumed past, the path stays empty and the cache records
                ' false.
                RSAImagePath = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Cryptography\Defaults\Provider\Microsoft Enhanced RSA and AES Cryptographic Provider", False).GetValue("Image Path")
                'Check for RSA AES provider
                RSAAESexists = False

                RSAAESexistsCache = "false"
                If RSAImagePath <> "" Then
                    RSAAESexistsCache = "true"
                    RSAAESexists = True
                End If
            End If
            Err.Clear()
        End Get

    End Property
    ReadOnly Property PFXSerial(ByVal PFXPath As String, ByVal pass As String) As String
        Get
            On Error Resume Next
            Dim cert As X509Certificate = Nothing
            Dim returnSerial As String
            ' A missing file returns Nothing; a blank password loads the file without one.
            If File.Exists(PFXPath) Then
                If Trim(pass) = "" Then
                    cert = New X509Certificate(PFXPath)
                Else
                    cert = New X509Certificate(PFXPath, pass)
                End If
                ' The serial bytes pass through Bytes2hex with its second argument True, then are
                ' upper-cased and stripped of spaces, giving the same shape the other serial
                ' lookups use.
                returnSerial = UCase(Replace(Bytes2hex(cert.GetSerialNumber, True), " ", ""))
            End If
            Err.Clear()
            Return returnSerial
        End Get
    End Property
    ''' <summary>
    ''' Posts the hash as a hex string to URL through the COM object and returns the response
    ''' converted by Crypto.Str2ByteArray. Returns an empty array when the object cannot be created or
    ''' reports info 0.
    ''' </summary>
    Function makeTSA(ByVal Hash As Byte(), Optional ByVal URL As String = "http://SelravioTimestamper") As Byte() Implements iSelravioCrytpto.makeTSA
        On Error Resume Next
        Dim hexstring As String = ""
        Dim myObj = Nothing
        Dim resultstring As String = ""

        ' Declared with upper bound -1, so it starts as a zero-length array and is returned as
        ' such when the COM object is missing or fails.
        Dim returnByteArry(-1) As Byte
        hexstring = Bytes2hex(Hash, False)
        Err.Clear()
        myObj = CreateObject("aloahacsp.selravio_csp")
        ' Failure to create the object leaves myObj Nothing; the info call then errors and is
        ' resumed past, so nothing is posted.
        If myObj.info > 0 Then
            myObj.forcetimestamp = True
            If Err.Number = 0 Then
                ' The hash travels as hex text and the response string is converted back to bytes;
                ' an error while setting forcetimestamp prevents the post.
                resultstring = myObj.POSTURL(URL, hexstring, "")
                returnByteArry = Crypto.Str2ByteArray(resultstring)

            End If

        End If
        myObj = Nothing
        Err.Clear()
        Return returnByteArry
    End Function

    ReadOnly Property CMS_Signature(ByVal CertificateSerialNumber As String,
                                                    ByVal Data As String,
                                                    Optional ByVal HashType As Integer = SelravioCrypto.HashTypes.SHA1,
                                                    Optional ByVal Detached As Boolean = True) As Byte()
        Get
            On Error Resume Next
            ' UnicodeEncoding gives UTF-16 little-endian bytes, so "AB" is signed as the four
            ' bytes 41 00 42 00.
            Dim TextEncoding As New UnicodeEncoding
            Dim DataBytes As Byte() = TextEncoding.GetBytes(Data)
            Dim SignatureBytes As Byte() = CMS_Signature(CertificateSerialNumber, DataBytes, HashType, Detached)
            Err.Clear()
            Return SignatureBytes
        End Get
    End Property

    ReadOnly Property CMS_SignaturePlain(ByVal CertificateSerialNumber As String,
                                            ByVal Data As String,
                                            Optional ByVal HashType As Integer = SelravioCrypto.HashTypes.SHA1,
                                            Optional ByVal Detached As Boolean = True) As Byte()
        Get
            On Error Resume Next
            ' ASCIIEncoding makes one byte per character, so "AB" becomes 41 42, and characters
            ' outside ASCII are replaced with "?" before signing.
            Dim TextEncoding As New ASCIIEncoding
            Dim DataBytes As Byte() = TextEncoding.GetBytes(Data)
            Dim SignatureBytes As Byte() = CMS_Signature(CertificateSerialNumber, DataBytes, HashType, Detached)
            Err.Clear()
            Return SignatureBytes
        End Get
    End Property
    ReadOnly Property VB6Signature(ByVal CertificateSerialNumber As String,
                                            ByVal UniCodeData As Byte(),
                                            Optional ByVal HashType As Integer = SelravioCrypto.HashTypes.SHA1,
                                            Optional ByVal Detached As Boolean = True) As Byte()
        Get
            On Error Resume Next
            'the VB6 equivalent has no mscorlib, so no S&P accepts the cert
            'This is a workaround for this.
            _DoNotIncludeSignedAttributes = True
            ' The flag set above stays True on this instance after the call returns, so later
            ' CMS_Signature, CounterSign_CMSSignature and AuthenticodeTimeStamp calls also omit
            ' the signing time until the property is set to False.
            Dim SignatureBytes As Byte() = CMS_Signature(CertificateSerialNumber, UniCodeData, HashType, Detached)
            Err.Clear()
            Return SignatureBytes
        End Get
    End Property
    ReadOnly Property CMS_Signature(ByVal CertificateSerialNumber As String,
                                ByVal UniCodeData As Byte(),
                                Optional ByVal HashType As Integer = SelravioCrypto.HashTypes.SHA1,
                                Optional ByVal Detached As Boolean = True) As Byte()
        Get
            On Error Resume Next

            Dim theCert As Security.Cryptography.X509Certificates.X509Certificate2 = Nothing
            Dim returnByteArry As Byte() = Nothing
            ' Empty data returns Nothing; non-empty data returns the empty array unless signing
            ' succeeds.
            If UniCodeData.Length > 0 Then
                Dim myContentInfo As New ContentInfo(UniCodeData)
                Dim signedCms As SignedCms = Nothing
                Dim certCollection As X509Certificate2Collection = Nothing
                Dim Signer As CmsSigner = Nothing
                Dim returnsig As Byte() = {}
                Dim theOID As New Oid("1.2.840.113549.1.7.1")
                Dim SHAName As String = ""
                Dim MYSHAINUSE As Boolean = False
                Dim tempShaName As String = ""
                returnByteArry = returnsig

                ' A blank serial is never defaulted here; the call simply returns the empty array.
                If Replace(CertificateSerialNumber, " ", "").Length > 0 Then
                    Err.Clear()
                    ' FindCert searches the current-user store and then the local-machine store.
                    theCert = FindCert(CertificateSerialNumber)
                    ' Any HashType outside 1 to 5, including Registry, is resolved from HashName
                    ' in HKCU, then HKLM, then the Wow6432Node key; the first of "256", "384",
                    ' "512", "160" found picks the digest, for example "SHA-384" gives SHA384, and
                    ' an empty or unmatched name gives SHA1.
                    If HashType > 5 Or HashType < 1 Then
                        tempShaName = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Selravio\CSP", False).GetValue("HashName")
                        If tempShaName = "" Then
                            tempShaName = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Selravio\CSP", False).GetValue("HashName")
                        End If
                        If tempShaName = "" Then
                            tempShaName = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Wow6432Node\Selravio\CSP", False).GetValue("HashName")
                        End If
                        If InStr(tempShaName, "256") > 0 Then
                            HashType = HashTypes.SHA256
                        ElseIf InStr(tempShaName, "384") > 0 Then
                            HashType = HashTypes.SHA384
                        ElseIf InStr(tempShaName, "512") > 0 Then
                            HashType = HashTypes.SHA512
                        ElseIf InStr(tempShaName, "160") > 0 Then
                            HashType = HashTypes.RIPEMD160
                        Else
                            HashType = HashTypes.SHA1
                        End If
                    End If
                    ' A missing CSP key must not stop the signing below.
                    Err.Clear()
                    ' For any HashType above 1, a key container whose name contains "selravio_" is
                    ' signed through Crypto.CMS_SelravioSignature instead of SignedCms.
                    If HashType > 1 Then
                        SHAName = LCase(Trim(Crypto.GetUniqueContainerName(theCert.Thumbprint)))
                        If SHAName <> "" Then
                            If InStr(SHAName, "selravio_") > 0 Then
                                MYSHAINUSE = True
                            End If
                        End If
                    End If


                    ' The found certificate must carry the exact requested serial, ignoring case
                    ' and spaces, before a signer is built; otherwise the empty array is returned.
                    If Replace(theCert.SerialNumber, " ", "").Length > 0 And Err.Number = 0 Then
                        If LCase(Replace(CertificateSerialNumber, " ", "")) = LCase(Replace(theCert.SerialNumber, " ", "")) Then
                            certCollection = New X509Certificate2Collection(theCert)
                            Signer = New CmsSigner(theCert)

                            ' HashType is 1 to 5 at this point, since the block above replaced any
                            ' other value.
                            Select Case HashType
                                Case HashTypes.SHA1
                                    Signer.DigestAlgorithm = New Oid("1.3.14.3.2.26")
                                    ' Choosing SHA1 or SHA256 writes HashName back to all three
                                    ' registry keys, which changes the digest later calls pick
                                    ' when they pass an out-of-range HashType; a write that fails,
                                    ' for example on a missing key, is resumed past.
                                    Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Selravio\CSP", True).SetValue("HashName", "SHA1")
                                    Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Selravio\CSP", True).SetValue("HashName", "SHA1")
                                    Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Wow6432Node\Selravio\CSP", True).SetValue("HashName", "SHA1")

                                Case HashTypes.SHA256
                                    Signer.DigestAlgorithm = New Oid("2.16.840.1.101.3.4.2.1")
                                    Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Selravio\CSP", True).SetValue("HashName", "SHA256")
                                    Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Selravio\CSP", True).SetValue("HashName", "SHA256")
                                    Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Wow6432Node\Selravio\CSP", True).SetValue("HashName", "SHA256")
                                Case HashTypes.SHA384
                                    Signer.DigestAlgorithm = New Oid("2.16.840.1.101.3.4.2.2")
                                Case HashTypes.RIPEMD160
                                    Signer.DigestAlgorithm = New Oid("1.3.36.3.2.1")
                                Case HashTypes.SHA512
                                    Signer.DigestAlgorithm = New Oid("2.16.840.1.101.3.4.2.3")
                                Case HashTypes.Registry 'use registry value
                                    tempShaName = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Selravio\CSP", False).GetValue("HashName")
                                    If tempShaName = "" Then
                                        tempShaName = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Selravio\CSP", False).GetValue("HashName")
                                    End If
                                    If tempShaName = "" Then
                                        tempShaName = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Wow6432Node\Selravio\CSP", False).GetValue("HashName")
                                    End If
                                    If InStr(tempShaName, "256") > 0 Then
                                        Signer.DigestAlgorithm = New Oid("2.16.840.1.101.3.4.2.1")
                                    Else
                                        Signer.DigestAlgorithm = New Oid("1.3.14.3.2.26")
                                    End If
                                Case Else
                                    tempShaName = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Selravio\CSP", False).GetValue("HashName")
                                    If tempShaName = "" Then
                                        tempShaName = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Selravio\CSP", False).GetValue("HashName")
                                    End If
                                    If tempShaName = "" Then
                                        tempShaName = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Wow6432Node\Selravio\CSP", False).GetValue("HashName")
                                    End If

                                    If InStr(tempShaName, "256") > 0 Then
                                        Signer.DigestAlgorithm = New Oid("2.16.840.1.101.3.4.2.1")
                                    Else
                                        Signer.DigestAlgorithm = New Oid("1.3.14.3.2.26")
                                    End If
                            End Select
                            Err.Clear()
                            If MYSHAINUSE = True Then
                                Signer = Nothing
                                returnsig = Crypto.CMS_SelravioSignature(UniCodeData, SHAName, HashType, Detached, "")
                                returnByteArry = returnsig
                            Else
                                ' The signing time is added unless the flag is set; an error
                                ' adding it skips SignedCms signing, so the empty array is
                                ' returned.
                                If _DoNotIncludeSignedAttributes = False Then
                                    Signer.SignedAttributes.Add(New Pkcs9SigningTime(DateTime.Now))
                                End If
                                If Err.Number = 0 Then

                                    ' WholeChain is tried first; the True argument to
                                    ' ComputeSignature suppresses any UI, so a key needing
                                    ' interaction fails instead of prompting.
                                    Signer.IncludeOption = X509IncludeOption.WholeChain
                                    Err.Clear()
                                    signedCms = New SignedCms(myContentInfo, Detached)
                                    signedCms.ComputeSignature(Signer, True)
                                    If Err.Number = 0 Then
                                        returnsig = signedCms.Encode

                                        returnByteArry = returnsig
                                    Else
                                        ' When the whole chain cannot be built or signed, the
                                        ' signature is retried with only the end certificate; a
                                        ' second failure leaves the empty array.
                                        Err.Clear()
                                        Signer.IncludeOption = X509IncludeOption.EndCertOnly
                                        Err.Clear()
                                        signedCms = New SignedCms(myContentInfo, Detached)
                                        signedCms.ComputeSignature(Signer, True)

                                        If Err.Number = 0 Then
                                            returnsig = signedCms.Encode

                                            returnByteArry = returnsig
                                        End If
                                    End If

                                End If
                            End If
                        End If
                    End If
                End If
                signedCms = Nothing
            End If
            theCert = Nothing
            Err.Clear()
            Return returnByteArry
        End Get
    End Property

    ReadOnly Property CounterSign_CMSSignature(ByVal CertificateSerialNumber As String,
                                                ByVal PKCS7Data As Byte(),
                                                Optional ByVal HashType As Integer = SelravioCrypto.HashTypes.SHA1) As Byte()
        Get
            On Error Resume Next
            ' The input must decode as SignedCms and contain at least one certificate; an empty
            ' input returns the empty array.
            Dim signedCms As SignedCms = New SignedCms
            Dim theCert As X509Certificate2 = Nothing
            Dim certCollection As X509Certificate2Collection = Nothing
            Dim Signer As CmsSigner = Nothing
            Dim returnsig As Byte() = {}
            Dim theOID As New Oid("1.3.6.1.4.1.311.3.2.1")
            Dim returnByteArry As Byte() = returnsig
            Err.Clear()
            If PKCS7Data.Length > 0 Then
                signedCms.Decode(PKCS7Data)
                If signedCms.Certificates.Count > 0 Then

                    If Err.Number = 0 Then
                        ' The countersigning certificate is looked up by serial alone, without the
                        ' exact-serial comparison CMS_Signature makes.
                        theCert = FindCert(CertificateSerialNumber)
                        If Replace(theCert.SerialNumber, " ", "").Length > 0 Then
                            If Err.Number = 0 Then

                                certCollection = New X509Certificate2Collection(theCert)
                                Signer = New CmsSigner(theCert)
                                Dim DigestOid As Oid
                                ' DigestOid is only a fallback: the digest of the existing first
                                ' signer is preferred below.
                                Select Case HashType
                                    Case HashTypes.SHA1
                                        DigestOid = New Oid("1.3.14.3.2.26")
                                    Case HashTypes.SHA256
                                        DigestOid = New Oid("2.16.840.1.101.3.4.2.1")
                                    Case HashTypes.SHA384
                                        DigestOid = New Oid("2.16.840.1.101.3.4.2.2")
                                    Case HashTypes.RIPEMD160
                                        DigestOid = New Oid("1.3.36.3.2.1")
                                    Case HashTypes.SHA512
                                        DigestOid = New Oid("2.16.840.1.101.3.4.2.3")
                                    Case Else
                                        DigestOid = New Oid("1.3.14.3.2.26")
                                End Select
                                Dim SigningTime As New Pkcs9SigningTime(DateTime.Now)
                                If _DoNotIncludeSignedAttributes = False Then
                                    Signer.SignedAttributes.Add(SigningTime)
                                End If
                                If Err.Number = 0 Then
                                    ' Reading the first signer's algorithm normally succeeds, so
                                    ' HashType only matters when that read raises an error.
                                    Signer.DigestAlgorithm = signedCms.SignerInfos(0).DigestAlgorithm
                                    If Err.Number <> 0 Then Signer.DigestAlgorithm = DigestOid
                                    Err.Clear()
                                    Signer.IncludeOption = X509IncludeOption.WholeChain
                                    ' The countersignature is attached to the first SignerInfo
                                    ' only, and Encode returns the whole CMS with it added.
                                    signedCms.SignerInfos(0).ComputeCounterSignature(Signer)
                                    If Err.Number = 0 Then
                                        returnsig = signedCms.Encode
                                        returnByteArry = returnsig
                                    Else
                                        Err.Clear()
                                        ' On failure the countersignature is retried with only the
                                        ' end certificate, like CMS_Signature; a second failure
                                        ' leaves the empty array.
                                        Signer.IncludeOption = X509IncludeOption.EndCertOnly
                                        signedCms.SignerInfos(0).ComputeCounterSignature(Signer)
                                        If Err.Number = 0 Then
                                            returnsig = signedCms.Encode
                                            returnByteArry = returnsig
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If

                End If
            End If
            Return returnByteArry
        End Get
    End Property
    ''' <summary>
    ''' Builds CAPICOM recipients from a .NET collection by importing each certificate's raw bytes
    ''' into a CAPICOM certificate object.
    ''' </summary>
    Private Function Collection2CapiComRecipients(ByVal InputCollection As X509Certificate2Collection) As Object
        On Error Resume Next
        Dim myIndex As Integer = 0
        Dim myCertByte As Byte() = {}
        Dim myCertObj = Nothing
        ' The recipients belong to a new EnvelopedData object, and that Recipients collection is
        ' what is returned, empty when the input is empty.
        Dim destCapiComEnveloped = CreateObject("CAPICOM.EnvelopedData")
        Dim ReturnObj = Nothing
        If InputCollection.Count > 0 Then
            For myIndex = 0 To InputCollection.Count - 1
                myCertByte = Nothing
                myCertObj = Nothing
                Err.Clear()
                myCertByte = InputCollection(myIndex).GetRawCertData
                myCertObj = CreateObject("CAPICOM.Certificate")
                myCertObj.import(myCertByte)
                ' Certificates that fail to import or come back with an empty serial are skipped
                ' without stopping the loop.
                If myCertObj.serialnumber <> "" Then
                    If Err.Number = 0 Then
                        destCapiComEnveloped.Recipients.add(myCertObj)
                    End If
                End If
            Next
        End If
        ReturnObj = destCapiComEnveloped.Recipients
        myCertByte = Nothing
        Err.Clear()
        Return ReturnObj
    End Function
    ReadOnly Property AuthenticodeTimeStamp(ByVal CertificateSerialNumber As String,
                                            ByVal AuthenticodeRequest As Byte(),
                                            Optional ByVal HashType As Integer = SelravioCrypto.HashTypes.SHA1) As Byte()
        Get
            On Error Resume Next
            Dim tempBytes As Byte() = {} 'This array is for the TimeStampRequestField
            Dim attributeBytes As Byte() = {}
            Dim signingcert As X509Certificate2 = Nothing
            Dim mysignerCMS As CmsSigner = Nothing
            Dim myInfoCMS As SignedCms = Nothing
            Dim returnVal As Byte() = {}
            Dim myLen As Integer = 0
            Dim i As Integer = 0
            Dim myrequestofset As Integer = 0
            ' Both registry values are read before parsing and only used later, to raise a SHA-1
            ' request to a stronger digest.
            Dim tempshaname As String = RegistryValueHKLM_and_HKCU("Software\Selravio\CSP", "HashName", False)
            Dim authcodeshaname As String = RegistryValueHKLM_and_HKCU("Software\Selravio\TSA", "AuthenticodeHashAlgo", False)

            PlainHelper.LogFileName = "SelravioDotNetCrypto.log"
            logge("Entering AuthenticodeTimeStamp: " & CertificateSerialNumber)
            ' A blank serial falls back to the first time-stamping certificate, valid or not, then
            ' to the PFX_Serial registry value.
            If CertificateSerialNumber = "" Then CertificateSerialNumber = SerialNumberFirstTimeStampingCert(False)
            If CertificateSerialNumber = "" Then CertificateSerialNumber = RegistryValueHKLM_and_HKCU("Software\Selravio\TSA", "PFX_Serial", False)
            logge("CertificateSerialNumber: " & CertificateSerialNumber)
            PlainHelper.WriteEventLog("Authenticode Serial Number: " & CertificateSerialNumber, "Selravio", EventLogEntryType.Information, 0)

            ' Scans for the fixed eleven-byte sequence checked below, stopping at the first match;
            ' the offset skips those eleven bytes and one more, so myrequestofset points at the
            ' length byte that follows.
            For i = 1 To AuthenticodeRequest.Length - 10
                If AuthenticodeRequest(i) = 6 Then
                    If AuthenticodeRequest(i + 1) = 9 Then
                        If AuthenticodeRequest(i + 2) = &H2A Then
                            If AuthenticodeRequest(i + 3) = &H86 Then
                                If AuthenticodeRequest(i + 4) = &H48 Then
                                    If AuthenticodeRequest(i + 5) = &H86 Then
                                        If AuthenticodeRequest(i + 6) = &HF7 Then
                                            If AuthenticodeRequest(i + 7) = &H0D Then
                                                If AuthenticodeRequest(i + 8) = &H01 Then
                                                    If AuthenticodeRequest(i + 9) = &H07 Then
                                                        If AuthenticodeRequest(i + 10) = &H01 Then
                                                            myrequestofset = i + 12
                                                            Exit For
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next
            If myrequestofset > 0 Then
                Dim mySkip As Integer = 0
                Dim myDatalen As Integer = 0
                ' The length is read in one of three forms; for example, bytes 82 01 0A give
                ' "&H010A", which Val reads as 266, with the content starting three bytes after
                ' the offset.
                Select Case AuthenticodeRequest(myrequestofset)
                    Case &H82 '128+2, so the next two entries give length
                        myDatalen = Val("&H" & Right("00" & Hex(AuthenticodeRequest(myrequestofset + 1)), 2) & Right("00" & Hex(AuthenticodeRequest(myrequestofset + 2)), 2))
                        mySkip = myrequestofset + 3
                    Case &H81 '128
                        myDatalen = Val("&H" & Right("00" & Hex(AuthenticodeRequest(myrequestofset + 1)), 2))
                        mySkip = myrequestofset + 2
                    Case Else
                        ' Any other byte is itself the length, for example &H30 gives 48 and the
                        ' content starts one byte after it.
                        myDatalen = Val("&H" & Right("00" & Hex(AuthenticodeRequest(myrequestofset)), 2))
                        mySkip = myrequestofset + 1
                End Select
                ' The copy only happens if the declared length fits in what remains of the
                ' request; otherwise tempBytes stays empty and the later checks fail.
                If mySkip <= AuthenticodeRequest.Length AndAlso myDatalen >= 0 AndAlso myDatalen <= AuthenticodeRequest.Length - mySkip Then
                    tempBytes = New Byte(myDatalen - 1) {}
                    Buffer.BlockCopy(AuthenticodeRequest, mySkip, tempBytes, 0, tempBytes.Length)
                Else
                    PlainHelper.LogFileName = "SelravioDotNetCrypto.log"
                    logge("request length out of range")
                    PlainHelper.WriteEventLog("Authenticode request length out of range", "Selravio", EventLogEntryType.Error, 0)
                End If
            Else
                PlainHelper.LogFileName = "SelravioDotNetCrypto.log"
                logge("Pos not found")
                PlainHelper.WriteEventLog("Authenticode Pos not found", "Selravio", EventLogEntryType.Error, 0)
            End If
            ' The extracted content must start with the byte 4; its own length is decoded the same
            ' way, for example 04 81 C8 gives 200 bytes starting at index 3.
            If tempBytes.Length > 1 AndAlso tempBytes(0) = 4 Then
                Dim mySkip As Integer = 0
                Dim myDatalen As Integer = 0
                Select Case tempBytes(1)
                    Case &H82 '128+2, so the next two entries give length
                        myDatalen = Val("&H" & Right("00" & Hex(tempBytes(2)), 2) & Right("00" & Hex(tempBytes(3)), 2))
                        mySkip = 4
                    Case &H81 '128
                        myDatalen = Val("&H" & Right("00" & Hex(tempBytes(2)), 2))
                        mySkip = 3
                    Case Else
                        myDatalen = Val("&H" & Right("00" & Hex(tempBytes(1)), 2))
                        mySkip = 2
                End Select
                If mySkip <= tempBytes.Length AndAlso myDatalen >= 0 AndAlso myDatalen <= tempBytes.Length - mySkip Then
                    attributeBytes = New Byte(myDatalen - 1) {}
                    Buffer.BlockCopy(tempBytes, mySkip, attributeBytes, 0, attributeBytes.Length)
                Else
                    PlainHelper.LogFileName = "SelravioDotNetCrypto.log"
                    logge("request content length out of range")
                    PlainHelper.WriteEventLog("Authenticode request content length out of range", "Selravio", EventLogEntryType.Error, 0)
                End If
            Else
                PlainHelper.LogFileName = "SelravioDotNetCrypto.log"
                logge("request 0 not 4")
                PlainHelper.WriteEventLog("request 0 not 4", "Selravio", EventLogEntryType.Error, 0)
            End If

            Err.Clear()
            ' Content of 10 bytes or fewer is rejected; on that branch the property value is never
            ' assigned and it returns Nothing rather than an empty array.
            If attributeBytes.Length > 10 Then
                If Err.Number = 0 Then
                    ' The upgrades apply only while HashType is still SHA1, so the first matching
                    ' rule wins: HashName "SHA256" with AuthenticodeHashAlgo "5" gives SHA256,
                    ' because the later checks then no longer see SHA1.
                    If HashType = HashTypes.SHA1 And Trim(LCase(tempshaname)) = "sha256" Then
                        HashType = HashTypes.SHA256
                    End If
                    If HashType = HashTypes.SHA1 And Trim(LCase(tempshaname)) = "sha-256" Then
                        HashType = HashTypes.SHA256
                    End If
                    If HashType = HashTypes.SHA1 And Trim(LCase(tempshaname)) = "256" Then
                        HashType = HashTypes.SHA256
                    End If
                    If HashType = HashTypes.SHA1 And Trim(LCase(authcodeshaname)) = "2" Then
                        HashType = HashTypes.SHA256
                    End If
                    If HashType = HashTypes.SHA1 And Trim(LCase(authcodeshaname)) = "3" Then
                        HashType = HashTypes.SHA384
                    End If
                    If HashType = HashTypes.SHA1 And Trim(LCase(authcodeshaname)) = "4" Then
                        HashType = HashTypes.RIPEMD160
                    End If
                    If HashType = HashTypes.SHA1 And Trim(LCase(authcodeshaname)) = "5" Then
                        HashType = HashTypes.SHA512
                    End If
                    PlainHelper.LogFileName = "SelravioDotNetCrypto.log"
                    logge("Hashtype: " & HashType)
                    PlainHelper.WriteEventLog("Authenticode Hashtype: " & HashType, "Selravio", EventLogEntryType.Information, 0)
                    ' From here the empty array is the result unless a signature is produced.
                    AuthenticodeTimeStamp = returnVal
                    If Err.Number = 0 And tempBytes.Length > 10 Then
                        If Err.Number = 0 Then
                            ' FindCert tries the current-user store, then the local-machine store.
                            signingcert = FindCert(CertificateSerialNumber)
                            If Replace(signingcert.SerialNumber, " ", "").Length > 0 Then
                                mysignerCMS = New CmsSigner(signingcert)

                                Select Case HashType
                                    Case HashTypes.SHA1
                                        mysignerCMS.DigestAlgorithm = New Oid("1.3.14.3.2.26")
                                    Case HashTypes.SHA256
                                        mysignerCMS.DigestAlgorithm = New Oid("2.16.840.1.101.3.4.2.1")
                                    Case HashTypes.SHA384
                                        mysignerCMS.DigestAlgorithm = New Oid("2.16.840.1.101.3.4.2.2")
                                    Case HashTypes.RIPEMD160
                                        mysignerCMS.DigestAlgorithm = New Oid("1.3.36.3.2.1")
                                    Case HashTypes.SHA512
                                        mysignerCMS.DigestAlgorithm = New Oid("2.16.840.1.101.3.4.2.3")
                                    Case Else
                                        mysignerCMS.DigestAlgorithm = New Oid("1.3.14.3.2.26")
                                End Select
                                Dim SigningTime As New Pkcs9SigningTime(DateTime.Now)
                                If _DoNotIncludeSignedAttributes = False Then
                                    mysignerCMS.SignedAttributes.Add(SigningTime)
                                End If
                                If Err.Number = 0 Then
                                    mysignerCMS.IncludeOption = X509IncludeOption.WholeChain
                                    Err.Clear()
                                    ' The extracted content is embedded in the signature, since
                                    ' SignedCms is created with detached set to False.
                                    Dim myContentInfo As New ContentInfo(attributeBytes)
                                    Dim StampedContent As New ContentInfo(myContentInfo.Content)
                                    If Err.Number <> 0 Then
                                        PlainHelper.LogFileName = "SelravioDotNetCrypto.log"
                                        logge("Error in adding content: " & Err.Description)
                                        PlainHelper.WriteEventLog("Error in adding content: " & Err.Description, "Selravio", EventLogEntryType.Error, 0)
                                    End If
                                    ' ComputeSignature runs silently with the whole chain; its
                                    ' error is what triggers the end-certificate retry below.
                                    myInfoCMS = New SignedCms(StampedContent, False)
                                    myInfoCMS.ComputeSignature(mysignerCMS, True)

                                    If Err.Number = 0 Then

                                        returnVal = myInfoCMS.Encode

                                        AuthenticodeTimeStamp = returnVal

                                    Else
                                        PlainHelper.LogFileName = "SelravioDotNetCrypto.log"
                                        logge("Error in Compute Signature: " & Err.Description)
                                        PlainHelper.WriteEventLog("Error in Compute Signature: " & Err.Description, "Selravio", EventLogEntryType.Error, 0)
                                        Err.Clear()
                                        ' The second attempt includes only the signing
                                        ' certificate; if that also fails both errors are logged
                                        ' and the empty array is returned.
                                        mysignerCMS.IncludeOption = X509IncludeOption.EndCertOnly
                                        Err.Clear()
                                        myInfoCMS = New SignedCms(StampedContent, False)
                                        myInfoCMS.ComputeSignature(mysignerCMS, True)
                                        If Err.Number = 0 Then
                                            returnVal = myInfoCMS.Encode
                                            AuthenticodeTimeStamp = returnVal
                                        Else
                                            PlainHelper.LogFileName = "SelravioDotNetCrypto.log"
                                            logge("Error in Compute Signature again: " & Err.Description)
                                            PlainHelper.WriteEventLog("Error in Compute Signature again: " & Err.Description, "Selravio", EventLogEntryType.Error, 0)
                                        End If

                                    End If
                                Else
                                    PlainHelper.LogFileName = "SelravioDotNetCrypto.log"
                                    logge("Error adding signing time: " & Err.Description)
                                    PlainHelper.WriteEventLog("Error adding signing time: " & Err.Description, "Selravio", EventLogEntryType.Error, 0)
                                End If
                            Else
                                PlainHelper.LogFileName = "SelravioDotNetCrypto.log"
                                logge("Signcert Serialnumber too short")
                                PlainHelper.WriteEventLog("Signcert Serialnumber too short", "Selravio", EventLogEntryType.Error, 0)
                            End If
                        End If
                    End If
                End If
            Else
                ' Reached both when extraction failed and when the content was too short.
                PlainHelper.LogFileName = "SelravioDotNetCrypto.log"
                logge("request too short")
            End If
            Err.Clear()
        End Get
    End Property

    Private ReadOnly Property FindCert(ByVal CertificateSerialNumber As String) As X509Certificate2
        Get
            ' The current-user store is searched first; the local-machine store is searched when
            ' the found certificate has a blank serial or reading it throws.
            Try
                Dim FoundCert As X509Certificate2
                FoundCert = FindCert_old(CertificateSerialNumber, False)
                ' When the current-user search finds nothing, FoundCert is Nothing and reading
                ' SerialNumber throws. The Catch branch then performs the LocalMachine lookup.
                If Trim(FoundCert.SerialNumber) = "" Then
                    FoundCert = FindCert_old(CertificateSerialNumber, True)
                End If
                FindCert = FoundCert
            Catch ex As Exception
                PlainHelper.LogFileName = "SelravioDotNetCrypto.log"
                logge("Problem: " & ex.Message)

                ' If both stores miss, Nothing is returned, and callers' reads of SerialNumber on
                ' it raise errors they trap.
                FindCert = FindCert_old(CertificateSerialNumber, True)
            End Try
            PlainHelper.LogFileName = "SelravioDotNetCrypto.log"
            logge("Leaving FindCert Property")
            Err.Clear()


        End Get
    End Property
    Private ReadOnly Property FindCert_old(ByVal CertificateSerialNumber As String, Optional ByVal UseLocalMachineStore As Boolean = False) As X509Certificate2
        Get
            On Error Resume Next
            PlainHelper.LogFileName = "SelravioDotNetCrypto.log"
            logge("Entering FindCert: " & CertificateSerialNumber)
            Err.Clear()
            If Err.Number <> 0 Then
                PlainHelper.LogFileName = "SelravioDotNetCrypto.log"
                logge("Error1: " & Err.Description)
            End If
            Err.Clear()
            Dim myStoreLoc As System.Security.Cryptography.X509Certificates.StoreLocation
            ' The caller chooses the store; this property does not fall back by itself.
            If UseLocalMachineStore = False Then
                myStoreLoc = Security.Cryptography.X509Certificates.StoreLocation.CurrentUser
            Else
                myStoreLoc = Security.Cryptography.X509Certificates.StoreLocation.LocalMachine
            End If
            Dim myStore = New Security.Cryptography.X509Certificates.X509Store _
            (Security.Cryptography.X509Certificates.StoreName.My, myStoreLoc)
            If Err.Number <> 0 Then
                PlainHelper.LogFileName = "SelravioDotNetCrypto.log"
                logge("Error2: " & Err.Description)
            End If
            Err.Clear()
            Dim myCertCollection As Security.Cryptography.X509Certificates.X509Certificate2Collection = Nothing
            Dim myCert As Security.Cryptography.X509Certificates.X509Certificate2 = Nothing
            Dim returncert As Security.Cryptography.X509Certificates.X509Certificate2 = Nothing
            myStore.Open(Security.Cryptography.X509Certificates.OpenFlags.ReadOnly)

            If Err.Number <> 0 Then
                PlainHelper.LogFileName = "SelravioDotNetCrypto.log"
                logge("Error3: " & Err.Description)
            End If
            Err.Clear()
            ' Spaces are removed before FindBySerialNumber, and the search ignores validity, so
            ' expired certificates are returned too.
            myCertCollection = myStore.Certificates.Find(X509FindType.FindBySerialNumber, Replace(CertificateSerialNumber, " ", ""), False)
            ' A single hit is returned without rechecking its serial.
            If myCertCollection.Count = 1 Then
                PlainHelper.LogFileName = "SelravioDotNetCrypto.log"
                logge("Only one cert")
                returncert = myCertCollection(0)
            ElseIf myCertCollection.Count > 1 And Err.Number = 0 Then
                PlainHelper.LogFileName = "SelravioDotNetCrypto.log"
                logge("More than one cert")
                For Each myCert In myCertCollection
                    Err.Clear()
                    If Trim(Replace(myCert.SerialNumber, " ", "")) <> "" Then
                        If UCase(Trim(Replace(myCert.SerialNumber, " ", ""))) = UCase(Trim(Replace(CertificateSerialNumber, " ", ""))) Then
                            returncert = myCert
                            PlainHelper.LogFileName = "SelravioDotNetCrypto.log"
                            logge("Found Cert")
                            Exit For
                        End If
                    End If
                Next
            Else
                PlainHelper.LogFileName = "SelravioDotNetCrypto.log"
                logge("Did not find any certificate")
            End If
            myStore.Close()
            myStore = Nothing
            myCertCollection = Nothing
            myCert = Nothing

            Err.Clear()
            PlainHelper.LogFileName = "SelravioDotNetCrypto.log"
            ' When nothing was found returncert is Nothing, this read raises an error, and the
            ' check below logs it instead.
            logge("Leaving FindCert: " & returncert.SerialNumber)
            If Err.Number <> 0 Then
                logge("Leaving FindCert with error: " & Err.Description)
            End If
            Err.Clear()
            Return returncert


        End Get
    End Property

    Sub WriteEventLog(ByVal Value As String, Optional ByVal AModule As String = "Selravio",
                                                                  Optional ByVal EType As Integer = EventLogEntryType.Information,
                                                                  Optional ByVal EventID As Integer = 0) Implements iSelravioCrytpto.WriteEventLog

        ' Errors from writing the event log are swallowed, so logging never fails the caller.
        On Error Resume Next
        PlainHelper.WriteEventLog(Value, AModule, EType, EventID)
        Err.Clear()

    End Sub

    ReadOnly Property CertBA(ByVal SerialNumber As String, ByVal finger As String) As Byte()
        Get
            On Error Resume Next
            ' A pass-through to Crypto.CertBA; any error is cleared and whatever the helper
            ' returned, possibly Nothing, is handed back.
            Dim myba As Byte() = Crypto.CertBA(SerialNumber, finger)

            Err.Clear()
            Return myba

        End Get
    End Property
    ReadOnly Property CertObj(ByVal SerialNumber As String, ByVal finger As String) As X509Certificate2
        Get
            On Error Resume Next
            ' A pass-through to Crypto.CertObj; GetPrivateKeyNET relies on it and treats an empty
            ' Subject as not found.
            Dim theCertObj As X509Certificate2 = Crypto.CertObj(SerialNumber, finger)

            Err.Clear()
            Return theCertObj

        End Get
    End Property

End Class

End Namespace
