#Region "Imports"
Imports System.Text
Imports System.Configuration.Install
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Pkcs
Imports System.ServiceProcess
Imports System.Runtime.Remoting
Imports System.Windows.Forms
Imports Microsoft.Win32
#End Region
Namespace PKCS7Crypter
''' <summary>
''' Being a Module, every field below is shared by all callers in the process: the license caches
''' and locks, the certificate filter settings, the private-key flag and the last error text. Calls
''' from different threads share and overwrite the same values.
''' </summary>
Module Crypto

    ''' <summary>
    ''' Holds a late-bound licensing object, so members such as info, AnaCalled and
    ''' HighestLicenseCount are resolved only at run time. LicModule or Load_LicDLL set it.
    ''' LicensedHighestCount sets it back to Nothing when its info check fails, so that Load_LicDLL
    ''' builds a new one.
    ''' </summary>
    Dim LicDLL As Object
#Region "Structures&Enums"
    ''' <summary>
    ''' These integer codes are read by the Select Case in the byte-array CMS_Signature. An integer
    ''' outside this set falls into Case Else and gets the same digest OID as SHA1. SHA1 is also the
    ''' default for every signing overload.
    ''' </summary>
    Public Enum HashTypes As Integer
        SHA1 = 1
        SHA256 = 2
        SHA384 = 3
        RIPEMD160 = 4
        SHA512 = 5
    End Enum
#End Region
#Region "Public_Variables"
    ''' <summary>
    ''' Tries each license source in turn and stops at the first that sets License True. Every later
    ''' check tests License = False, so a true result is kept in the field and later reads return at
    ''' the first line. Under On Error Resume Next, a source that raises leaves License False and
    ''' the next source is tried. LicensedHighestCount reads this property again, but its own lock
    ''' makes that nested read return 0, so the recursion ends.
    ''' </summary>
    Private ReadOnly Property IsLicensed As Boolean
        Get
            On Error Resume Next
            If License = True Then IsLicensed = True
            If License = False Then
                License = LK.IsEvalVersion
                IsLicensed = License
            End If
            If License = False Then
                License = LicKey.IsAnythingLicensed
                IsLicensed = License
            End If
            If License = False Then
                ' Or, unlike OrElse, evaluates both sides, so the drive check on PlainHelper runs
                ' even when the count is already positive.
                If LicensedHighestCount > 0 Or PlainHelper.HasGemaltoDrive() Then
                    License = True
                    IsLicensed = True
                End If
            End If
            If License = False Then
                If PlainHelper.LicensedHighestCount > 0 Then
                    License = True
                    IsLicensed = True
                End If
            End If
            Return License
        End Get
    End Property
    ''' <summary>
    ''' Keeps the supplied object only if reading its info member works and returns a value above
    ''' zero; otherwise LicDLL stays unchanged. Under Resume Next, an error inside an If condition
    ''' still continues into the block, so the inner Err.Number test is what turns away an object
    ''' whose info member fails.
    ''' </summary>
    Public WriteOnly Property LicModule As Object
        Set(value As Object)
            On Error Resume Next
            If value.info > 0 Then
                If Err.Number = 0 Then LicDLL = value
            End If
        End Set
    End Property

#End Region
#Region "Functions"
#Region "Password Utilities"
    ''' <summary>
    ''' These four character groups feed Generate. Only characters in these strings can appear in a
    ''' generated password. Generate works on ToCharArray copies, so its swaps never change these
    ''' strings.
    ''' </summary>
    Private PASSWORD_CHARS_LCASE As String = "abcdefgijkmnopqrstwxyz"
    Private PASSWORD_CHARS_UCASE As String = "ABCDEFGHJKLMNPQRSTWXYZ"
    Private PASSWORD_CHARS_NUMERIC As String = "1234567890"
    Private PASSWORD_CHARS_SPECIAL As String = "*$-+?_&=!%{}/"
    ''' <summary>
    ''' When non-empty and numeric, LicensedHighestCount uses this as a floor for the count it reads
    ''' from the licensing object.
    ''' </summary>
    Private Cache_Key As String = ""
    ''' <summary>
    ''' The string "true" marks that LicensedHighestCount is inside its 32/64-bit branch. A nested
    ''' call then skips that branch and uses the PlainHelper fallbacks instead.
    ''' </summary>
    Private LicensedHighestCountLock As String = ""
    ''' <summary>
    ''' Stays 0 until getWindowsRunningMode stores 32 or 64; after that the stored value is returned
    ''' without checking again.
    ''' </summary>
    Private RunningModeCache As Integer = 0
    ''' <summary>
    ''' Filled only with a path that ends in a backslash, so an empty temp path is looked up again
    ''' on the next read.
    ''' </summary>
    Private TempFolderBackup As String = ""
    ''' <summary>
    ''' FingerPrintUC and uclast together form a one-entry cache for GetUniqueContainerName: the
    ''' last fingerprint and the non-empty container name returned for it.
    ''' </summary>
    Private FingerPrintUC As String = ""
    Private uclast As String = ""
    ''' <summary>
    ''' Written by the byte-array CMS_Signature when ComputeSignature fails.
    ''' </summary>
    Private LastError As String = ""
#End Region
    ''' <summary>
    ''' Returns the system temp path with a trailing backslash added, for example C:\Temp becomes
    ''' C:\Temp\. The result is cached after the first good read. If GetTempPath yields an empty
    ''' string, that empty string is returned and not cached.
    ''' </summary>
    Private ReadOnly Property TempFolder() As String
        Get
            If TempFolderBackup <> "" Then Return TempFolderBackup
            Dim ret As String
            ret = System.IO.Path.GetTempPath()
            If ret <> "" Then
                If Right(ret, 1) <> "\" Then
                    ret &= "\"
                End If
            End If
            If Right(ret, 1) = "\" Then
                TempFolderBackup = ret
            End If
            Return ret
        End Get
    End Property

    ''' <summary>
    ''' Works only in a 32-bit process; in a 64-bit process it returns False and leaves LicDLL
    ''' alone. It first accepts the existing LicDLL if its info is positive. Otherwise it creates
    ''' the licensing COM object from its ProgID, and makes the same creation attempt once more if
    ''' the first one did not answer.
    ''' </summary>
    Private Function Load_LicDLL() As Boolean
        On Error Resume Next

        Load_LicDLL = False
        Err.Clear()
        If getWindowsRunningMode() = 32 Then
            ' If LicDLL is Nothing, reading info raises. Resume Next then enters this block, and
            ' the Err.Number test keeps the result False.
            If LicDLL.info > 0 Then
                If Err.Number = 0 Then
                    Load_LicDLL = True
                Else
                    Load_LicDLL = False
                End If
            End If
            If Load_LicDLL = False Then
                Err.Clear()
                LicDLL = CreateObject("SelravioLic.Licensing")
                If LicDLL.info > 0 Then
                    If Err.Number = 0 Then Load_LicDLL = True
                End If
            End If
            If Load_LicDLL = False Then
                Err.Clear()
                LicDLL = CreateObject("SelravioLic.Licensing")
                If LicDLL.info > 0 Then
                    If Err.Number = 0 Then Load_LicDLL = True
                End If
            End If
        End If
        ' Clears any error left over, so callers that test Err.Number afterwards start clean.
        Err.Clear()
    End Function
    ''' <summary>
    ''' Builds a per-bit license value from several sources in order. TimeLicensed gives 1001 at
    ''' once. Otherwise the installer COM cache's bit value is read, and replaced by its highest
    ''' count when that count is above 999. Next come the licensing object's BitUser and a
    ''' LicensedHighestCount above 999, which forces 1001. Last, a drive check on PlainHelper gives
    ''' 1. Each later source is consulted only while the result is still 0.
    ''' </summary>
    Public ReadOnly Property LicensedBitMaskUser(ByVal BitPos As Integer) As Integer
        Get
            On Error Resume Next
            Dim tmp As Integer = 0
            Dim icache_Value As Integer = 0
            Dim icache As Object
            If TimeLicensed = True Then Return 1001
            LicensedBitMaskUser = 0
            Err.Clear()
            icache = CreateObject("SelravioCertInstaller.icache")
            If Err.Number = 0 Then
                If icache Is Nothing Then
                    If Err.Number <> 0 Then
                        LicensedBitMaskUser = 0
                    End If
                Else
                    ' The highest count is read along with the bit value, so that a cache
                    ' reporting more than 999 can override a bit value of 0.
                    LicensedBitMaskUser = icache.LicensedBitMaskUser(BitPos)
                    icache_Value = icache.LicensedHighestCount
                End If
            Else
                LicensedBitMaskUser = 0
            End If
            If icache_Value > 999 Then
                LicensedBitMaskUser = icache_Value
            End If
            icache = Nothing

            If LicensedBitMaskUser = 0 Then
                Err.Clear()
                icache = CreateObject("SelravioLic.Licensing")
                LicensedBitMaskUser = icache.BitUser(BitPos)
                icache = Nothing
                ' LicensedHighestCount may return 0 here when its lock is already held higher in
                ' the call stack, so this override applies only outside such nested calls.
                tmp = LicensedHighestCount
                If Err.Number = 0 And tmp > 999 Then LicensedBitMaskUser = 1001
            End If
            If LicensedBitMaskUser = 0 Then
                If PlainHelper.HasGemaltoDrive() = True Then LicensedBitMaskUser = 1
            End If

            Err.Clear()
        End Get
    End Property
    ''' <summary>
    ''' Adds a clock-based grant on top of IsLicensed. tmplic becomes True only when both the
    ''' current year and the current month are below their limits. Because the two are tested
    ''' separately, only the first months of any earlier year qualify. Errors are cleared before
    ''' returning.
    ''' </summary>
    Public ReadOnly Property TimeLicensed As Boolean
        Get
            On Error Resume Next
            Dim dtNow As Date = Now()
            Dim tmplic As Boolean = IsLicensed
            If tmplic = False Then
                If dtNow.Year < 2016 Then
                    If dtNow.Month < 4 Then
                        tmplic = True
                    End If
                End If
            End If
            Err.Clear()
            Return tmplic
        End Get
    End Property
    ''' <summary>
    ''' Returns the largest LicensedBitMaskUser value over bit positions 0, 1, 9 and 3, or 1001 at
    ''' once when TimeLicensed holds. For example, values 0, 5, 1001 and 2 give 1001; values 0, 3, 0
    ''' and 2 give 3.
    ''' </summary>
    Public ReadOnly Property CrypterLicenses() As Integer
        Get
            On Error Resume Next
            If TimeLicensed = True Then Return 1001
            Dim k1, k2, k3, k4 As Integer
            k1 = LicensedBitMaskUser(0)
            k2 = LicensedBitMaskUser(1)
            k3 = LicensedBitMaskUser(9)
            k4 = LicensedBitMaskUser(3)
            If k2 > k1 Then k1 = k2
            If k3 > k1 Then k1 = k3
            If k4 > k1 Then k1 = k4

            Err.Clear()
            Return k1
        End Get
    End Property
    ''' <summary>
    ''' Gives a license count, trying sources in order: IsLicensed or TimeLicensed (1001), then
    ''' LicensedHighestCount in a 32-bit process, or the installer COM cache in a 64-bit one with
    ''' LicensedHighestCount as a fallback when the cache gives less than 1. The lock field makes a
    ''' re-entrant read return 0, because Exit Property returns the Integer default.
    ''' </summary>
    Public ReadOnly Property LicensedHighestCount_64() As Integer
        Get
            On Error Resume Next
            Dim tmp64 As Integer = 0
            ' Leaving here does not touch the lock, because the outer call that set it will clear
            ' it.
            If LicensedHighestCount_64_lock = True Then Exit Property
            LicensedHighestCount_64_lock = True
            If IsLicensed = True Then tmp64 = 1001
            If tmp64 = 0 Then If TimeLicensed = True Then tmp64 = 1001
            If tmp64 < 1 Then
                If getWindowsRunningMode() = 32 Then
                    tmp64 = LicensedHighestCount
                Else
                    Dim icache As Object
                    icache = CreateObject("SelravioCertInstaller.icache")
                    tmp64 = icache.LicensedHighestCount
                    If tmp64 < 1 Then
                        tmp64 = LicensedHighestCount
                    End If
                    icache = Nothing
                End If
            End If
            LicensedHighestCount_64_lock = False
            Err.Clear()
            Return tmp64
        End Get
    End Property
    ''' <summary>
    ''' Reports the bitness of the current process from IntPtr.Size, not the bitness of Windows. A
    ''' 32-bit process on 64-bit Windows therefore gets 32. The first answer is cached in
    ''' RunningModeCache.
    ''' </summary>
    Public Function getWindowsRunningMode() As Integer

        On Error Resume Next
        If RunningModeCache = 32 Or RunningModeCache = 64 Then
            Err.Clear()
            Return RunningModeCache
        End If
        If IntPtr.Size = 8 Then
            Err.Clear()
            RunningModeCache = 64
            Return 64
        Else
            Err.Clear()
            RunningModeCache = 32
            Return 32
        End If
    End Function
    ''' <summary>
    ''' Declared before License because module fields are initialised in textual order, and
    ''' License's initialiser reads IsLicensed, which uses LK.
    ''' </summary>
    Private LK As New LicKey("YOUR_LICENSE_KEY")
    ''' <summary>
    ''' Set by evaluating IsLicensed during module initialisation, then refreshed by every later
    ''' read of IsLicensed.
    ''' </summary>
    Private License As Boolean = IsLicensed
    ''' <summary>
    ''' LicensedHighestCount_Lock and LicensedHighestCount_64_lock stop the two count properties
    ''' from recursing into each other forever; a nested read while the lock is set returns 0.
    ''' </summary>
    Private LicensedHighestCount_Lock As Boolean = False
    Private LicensedHighestCount_64_lock As Boolean = False
    ''' <summary>
    ''' Returns 1001 when IsLicensed or TimeLicensed holds. Otherwise a 64-bit process delegates to
    ''' LicensedHighestCount_64. A 32-bit process checks and, if needed, reloads LicDLL, reads its
    ''' HighestLicenseCount and raises it to Cache_Key when that is larger. Every path leaves
    ''' through outExit, which releases the lock.
    ''' </summary>
    Public ReadOnly Property LicensedHighestCount() As Integer
        Get
            On Error Resume Next
            Dim TmpLicCount As Integer = -1
            Dim ret As Integer = 0
            If LicensedHighestCount_Lock = True Then Exit Property
            LicensedHighestCount_Lock = True
            If IsLicensed = True Then TmpLicCount = 1001
            If TmpLicCount < 1 Then
                If TimeLicensed = True Then TmpLicCount = 1001
            End If
            If TmpLicCount > 0 Then
                ret = TmpLicCount
                GoTo outExit
            End If
            If TimeLicensed = True Then
                ret = 1001
                GoTo outExit
            End If

            ' If this branch is skipped because a nested call already holds the string lock,
            ' TmpLicCount stays -1 and the PlainHelper fallbacks below decide the result.
            If LicensedHighestCountLock <> "true" Then
                LicensedHighestCountLock = "true"
                If getWindowsRunningMode() = 64 Then
                    Err.Clear()
                    TmpLicCount = LicensedHighestCount_64
                Else
                    Err.Clear()
                    ' A failing info read makes Resume Next run the Then statement, so an object
                    ' that either answers below 1 or cannot answer at all is discarded before
                    ' Load_LicDLL runs.
                    If LicDLL.info < 1 Then
                        LicDLL = Nothing
                    Else
                        If Err.Number <> 0 Then
                            LicDLL = Nothing
                            Err.Clear()
                        End If
                    End If
                    Err.Clear()
                    If Load_LicDLL() = True Then
                        LicDLL.AnaCalled = False
                        Err.Clear()
                        TmpLicCount = LicDLL.HighestLicenseCount
                        ' A failed read of the count counts as 0 rather than leaving the -1 start
                        ' value, so the PlainHelper fallbacks do not run after a real attempt.
                        If Err.Number <> 0 Then
                            TmpLicCount = 0
                            Err.Clear()
                        End If
                    Else
                        TmpLicCount = 0
                    End If
                    If Err.Number <> 0 Then
                        TmpLicCount = 0
                    End If

                    Err.Clear()
                    ' Example: Cache_Key "25" with a licensing count of 10 gives 25. For a
                    ' non-numeric Cache_Key, CInt raises and Resume Next enters the blocks anyway,
                    ' but the Err.Number test stops the assignment.
                    If Cache_Key <> "" Then
                        If CInt(Cache_Key) > 0 Then
                            If CInt(Cache_Key) > TmpLicCount Then
                                If Err.Number = 0 Then
                                    TmpLicCount = CInt(Cache_Key)
                                End If
                            End If
                        End If
                    End If
                End If
                Err.Clear()
                LicensedHighestCountLock = ""
            End If

            ' The PlainHelper bit positions are tried in the order 3, 0, 1, 9, each only while the
            ' value is still negative.
            If TmpLicCount < 0 Then TmpLicCount = PlainHelper.LicensedBitMaskUser(3)
            If TmpLicCount < 0 Then TmpLicCount = PlainHelper.LicensedBitMaskUser(0)
            If TmpLicCount < 0 Then TmpLicCount = PlainHelper.LicensedBitMaskUser(1)
            If TmpLicCount < 0 Then TmpLicCount = PlainHelper.LicensedBitMaskUser(9)
            ret = TmpLicCount
' Every path, including the early 1001 results, passes here, so the lock is always released before
' returning.
outExit:

            LicensedHighestCount_Lock = False
            Err.Clear()
            Return ret
        End Get
    End Property

    ''' <summary>
    ''' Encrypts UTF-8 text with TripleDES under a fixed IV and returns Base64. A blank key uses the
    ''' default key text. Any other key is padded with the default text, then cut to 24 characters.
    ''' Example: key "abc" becomes "abc" followed by the default's first 21 characters. Non-ASCII
    ''' key characters make the UTF-8 key longer than 24 bytes, which TripleDES rejects, and the
    ''' Catch returns "". An empty strText still yields one padding block, so "" signals only
    ''' failure.
    ''' </summary>
    Public Function Encrypt(ByVal strText As String, Optional ByVal strEncrKey As String = "") As String
        Dim byKey() As Byte = {}
        Dim IV() As Byte = {&H90, &HAB, &HCD, &HEF, &H12, &H34, &H56, &H78}

        If Trim(strEncrKey) = "" Then
            strEncrKey = "DEFAULT-KEY-PLACEHOLDER-CHANGE-ME"
        Else
            strEncrKey = Left$(strEncrKey & "DEFAULT-KEY-PLACEHOLDER-CHANGE-ME", Len("DEFAULT-KEY-PLACEHOLDER-CHANGE-ME"))
        End If
        Try
            byKey = System.Text.Encoding.UTF8.GetBytes(Left(strEncrKey, 24))
            Dim des As New TripleDESCryptoServiceProvider
            Dim inputByteArray() As Byte

            inputByteArray = Encoding.UTF8.GetBytes(strText)

            Dim ms As New System.IO.MemoryStream
            Dim cs As New CryptoStream(ms, des.CreateEncryptor(byKey, IV), CryptoStreamMode.Write)
            cs.Write(inputByteArray, 0, inputByteArray.Length)
            ' FlushFinalBlock writes the last padded block into ms. Without it, ToArray would miss
            ' the final bytes and Decrypt would fail its padding check.
            cs.FlushFinalBlock()
            Return Convert.ToBase64String(ms.ToArray)
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Reverses Encrypt and must use the same key text, which is padded and cut the same way, and
    ''' the same IV. Input that is not Base64, or a key that fails the padding check, ends in the
    ''' Catch and returns "".
    ''' </summary>
    Public Function Decrypt(ByVal strText As String, Optional ByVal sDecrKey As String = "") As String
        Dim byKey() As Byte = {}
        Dim IV() As Byte = {&H90, &HAB, &HCD, &HEF, &H12, &H34, &H56, &H78}
        Dim inputByteArray(strText.Length) As Byte

        If Trim(sDecrKey) = "" Then
            sDecrKey = "DEFAULT-KEY-PLACEHOLDER-CHANGE-ME"
        Else
            sDecrKey = Left$(sDecrKey & "DEFAULT-KEY-PLACEHOLDER-CHANGE-ME", Len("DEFAULT-KEY-PLACEHOLDER-CHANGE-ME"))
        End If
        Try
            byKey = System.Text.Encoding.UTF8.GetBytes(Left(sDecrKey, 24))
            Dim des As New TripleDESCryptoServiceProvider
            inputByteArray = Convert.FromBase64String(strText)
            Dim ms As New System.IO.MemoryStream
            Dim cs As New CryptoStream(ms, des.CreateDecryptor(byKey, IV), CryptoStreamMode.Write)
            cs.Write(inputByteArray, 0, inputByteArray.Length)
            cs.FlushFinalBlock()
            Dim textEncoding As System.Text.Encoding = _
                System.Text.Encoding.UTF8
            Return textEncoding.GetString(ms.ToArray)
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Decodes a CMS enveloped message, decrypts it with whatever matching private key the platform
    ''' finds, and returns the content as ASCII text. Content wrapped by EncryptWithCerts in a pair
    ''' of "|" markers, or in a pair of "\" markers, comes back without them. For example, "|hello|"
    ''' becomes "hello". Errors are swallowed by Resume Next; there is no return path that reports a
    ''' failure.
    ''' </summary>
    Public Function DecryptWithCerts(EncryptedData() As Byte, Optional ByRef DecryptionError As String = "") As String
        On Error Resume Next
        Dim ret() As Byte = {}
        Dim ret_noQuotes() As Byte = {}
        Dim ret_str As String = ""
        Dim DecError As String = ""
        Dim emcms As New EnvelopedCms

        emcms.Decode(EncryptedData)
        emcms.Decrypt()
        ret = emcms.ContentInfo.Content

        ret_str = System.Text.Encoding.ASCII.GetString(ret)
        ' Both ends must carry the same marker. "|x|" and "\x\" are trimmed; "|x\" is returned as
        ' it is.
        If ((ret(0) = CByte(Asc("|"))) And (ret(ret.Length - 1) = CByte(Asc("|")))) Or ((ret(0) = CByte(Asc("\"))) And (ret(ret.Length - 1) = CByte(Asc("\")))) Then
            Err.Clear()
            Array.Resize(ret_noQuotes, ret.Length - 2)
            Err.Clear()
            Array.Copy(ret, 1, ret_noQuotes, 0, ret.Length - 2)
            ret_str = System.Text.Encoding.ASCII.GetString(ret_noQuotes)
            Return ret_str
        Else
            Err.Clear()
            Return ret_str
        End If
    End Function
    ''' <summary>
    ''' Decodes the envelope and, for each recipient identified by issuer and serial number, looks
    ''' for its certificate first in the current user's personal store, then in the AddressBook
    ''' store, collecting the subjects found. It then decrypts using the personal store as an extra
    ''' store, checks the size and content of the result, and strips "|" or "\" markers. On any
    ''' failure it returns an empty array with DecryptionError set where text is available.
    ''' </summary>
    Public Function DecryptBytesWithCerts(ByRef EncryptedData() As Byte, Optional ByRef DecryptionError As String = "", Optional ByRef RecipientList() As String = Nothing) As Byte()
        On Error Resume Next
        Dim ret() As Byte = {}
        Dim ret_noQuotes() As Byte = {}
        Dim ret_str As String = ""
        Dim emcms As New EnvelopedCms
        Dim ret_err() As Byte = {}
        Dim RetrievedCerts() As String = {}
        Dim MySerial As String = ""
        Dim storeMy As X509Store = Nothing
        Dim storeAddress As X509Store = Nothing
        Dim DecError As String = ""

        ' The ByRef outputs are reset first, so on every error path the caller sees an empty
        ' recipient list.
        Array.Resize(RecipientList, 0)
        Array.Resize(RetrievedCerts, 0)
        Array.Resize(ret_err, 0)
        DecryptionError = ""
        Err.Clear()
        emcms.Decode(EncryptedData)
        If Err.Number = 0 Then

            storeMy = New X509Store("MY", StoreLocation.CurrentUser)
            storeMy.Open(OpenFlags.OpenExistingOnly)
            storeAddress = New X509Store("AddressBook", StoreLocation.CurrentUser)
            storeAddress.Open(OpenFlags.OpenExistingOnly)

            Dim item As RecipientInfo
            Dim mcert As X509Certificate2
            Dim foundCertCollectionMy As X509Certificate2Collection
            Dim foundCertCollectionAddress As X509Certificate2Collection

            Dim re As RecipientInfoEnumerator
            re = emcms.RecipientInfos.GetEnumerator()
            While re.MoveNext()
                item = re.Current()
                If item Is Nothing = False Then
                    MySerial = ""
                    ' The identifier's Value is read late-bound. For a recipient identified by
                    ' subject key, Value has no serialnumber member, the read raises, and MySerial
                    ' keeps the "" set just before, so that recipient is skipped.
                    MySerial = item.RecipientIdentifier.Value.serialnumber

                    If MySerial Is Nothing = False Then
                        If MySerial <> "" Then
                            If MySerial.Length > 1 Then
                                mcert = Nothing

                                foundCertCollectionMy = storeMy.Certificates()
                                foundCertCollectionMy = foundCertCollectionMy.Find(X509FindType.FindBySerialNumber, MySerial, False)
                                foundCertCollectionAddress = storeAddress.Certificates()
                                foundCertCollectionAddress = foundCertCollectionAddress.Find(X509FindType.FindBySerialNumber, MySerial, False)
                                Err.Clear()
                                ' Indexing an empty Find result raises. Resume Next enters the
                                ' block, and the Err.Number test keeps mcert Nothing, so the
                                ' AddressBook store is tried next.
                                If foundCertCollectionMy(0) Is Nothing = False Then
                                    If Err.Number = 0 Then
                                        mcert = foundCertCollectionMy(0)
                                    End If
                                End If
                                If mcert Is Nothing Then
                                    Err.Clear()
                                    If foundCertCollectionAddress(0) Is Nothing = False Then
                                        If Err.Number = 0 Then
                                            mcert = foundCertCollectionAddress(0)
                                        End If
                                    End If
                                End If
                                If mcert Is Nothing = False Then
                                    Array.Resize(RetrievedCerts, RetrievedCerts.Length + 1)
                                    RetrievedCerts(RetrievedCerts.Length - 1) = mcert.Subject
                                End If
                            End If
                        End If
                    End If
                End If
            End While
            storeAddress.Close()
            Err.Clear()
            If Err.Number <> 0 Then
                If DecError = "" Then DecError = Err.Description
                If DecError <> "" Then DecryptionError = DecError
                GC.Collect()
                Return ret_err
            End If
            ' The current user's personal certificates are passed as an extra store for the
            ' recipient's private key. storeMy is closed only after this call, because the
            ' collection comes from it.
            emcms.Decrypt(storeMy.Certificates)
            storeMy.Close()
            If Err.Number <> 0 Then
                If DecError = "" Then DecError = Err.Description
                If DecError <> "" Then DecryptionError = DecError
                GC.Collect()
                Return ret_err
            End If
            ret = emcms.ContentInfo.Content
            If Err.Number <> 0 Then
                If DecError = "" Then DecError = Err.Description
                If DecError <> "" Then DecryptionError = DecError
                GC.Collect()
                Return ret_err
            End If
            Dim ByteStrResult As String = System.Text.Encoding.ASCII.GetString(ret)
            Dim ByteStrEncr As String = System.Text.Encoding.ASCII.GetString(EncryptedData)
            ' Decrypted content must be shorter than the encoded envelope that carries it.
            ' Example: a 1200-byte envelope yielding 50 bytes passes, while a result of 1200 bytes
            ' or more is rejected as not really decrypted.
            If ByteStrResult.Length > ByteStrEncr.Length Or ByteStrResult.Length = ByteStrEncr.Length Then
                If DecError = "" Then DecError = "Size of result is not correct"
                If DecError <> "" Then DecryptionError = DecError
                GC.Collect()
                Return ret_err
            End If
            ' If the result's text appears word for word inside the envelope bytes, it is treated
            ' as content that was never encrypted, and it is rejected.
            If InStr(ByteStrEncr, ByteStrResult) > 0 Then
                If DecError = "" Then DecError = "Validity of result is not correct"
                If DecError <> "" Then DecryptionError = DecError
                GC.Collect()
                Return ret_err
            End If
            ' The recipient subjects are handed back only once all checks have passed; on the
            ' error paths the list stays empty.
            RecipientList = RetrievedCerts
            If ((ret(0) = CByte(Asc("|"))) And (ret(ret.Length - 1) = CByte(Asc("|")))) Or ((ret(0) = CByte(Asc("\"))) And (ret(ret.Length - 1) = CByte(Asc("\")))) Then

                Array.Resize(ret_noQuotes, ret.Length - 2)
                Err.Clear()
                Array.Copy(ret, 1, ret_noQuotes, 0, ret.Length - 2)
                Return ret_noQuotes
            Else
                Err.Clear()
                Return ret
            End If
        Else
            If DecError = "" Then DecError = Err.Description
            If DecError <> "" Then DecryptionError = DecError
            GC.Collect()
            Return ret_err
        End If
    End Function
    ''' <summary>
    ''' Picks recipient certificates through AllChoosenCerts, with BitMask as the store mask and
    ''' encryption-capable certificates only, which can show a selection dialog. It then delegates
    ''' to the collection overload. A blank or missing file returns an empty array without calling
    ''' AllChoosenCerts and without setting EncError.
    ''' </summary>
    Public Function EncryptFileWithCerts(File2BeEncrypted As String _
                                         , Optional BitMask As String = "" _
                                         , Optional StorePath As String = "" _
                                         , Optional AlwaysStorePath As String = "" _
                                         , Optional ByRef RecipientList() As String = Nothing _
                                         , Optional ByRef EncError As String = "") As Byte()
        On Error Resume Next

        Dim InputData() As Byte = {}
        Array.Resize(RecipientList, 0)
        Dim Result() As Byte = InputData
        If Trim(File2BeEncrypted) <> "" Then
            If File.Exists(File2BeEncrypted) = True Then
                Result = EncryptFileWithCerts(File2BeEncrypted, AllChoosenCerts(BitMask, False, True, StorePath, AlwaysStorePath), RecipientList, EncError)
            End If
        End If

        Err.Clear()
        Return Result
    End Function
    ''' <summary>
    ''' Builds one CMS recipient from each non-null certificate and records its subject. It then
    ''' reads the file and wraps its bytes as data content, encrypted under the algorithm OID named
    ''' 3des, and returns the encoded envelope. RecipientList gets the subjects only when an
    ''' envelope was produced. An empty collection, a missing file or content that reads as empty
    ''' gives an empty array.
    ''' </summary>
    Public Function EncryptFileWithCerts(File2BeEncrypted As String _
                                         , CertCollection As X509Certificate2Collection _
                                         , Optional ByRef RecipientList() As String = Nothing _
                                         , Optional ByRef EncError As String = "") As Byte()
        On Error Resume Next
        Dim oRecipients As New CmsRecipientCollection
        Dim Inputdata() As Byte = {}
        Dim ReturnData() As Byte = {}
        Dim oContentInfoOid As Oid = New Oid("1.2.840.113549.1.7.1")
        Dim oAlgorithm As Oid = New Oid("1.2.840.113549.3.7", "3des")
        Dim oKeyAlgorithmIdentifier As AlgorithmIdentifier = New AlgorithmIdentifier(oAlgorithm)
        Dim HasPrivateKey As Boolean = False
        Dim AllSubjects(-1) As String
        Dim EncrError As String = ""
        Array.Resize(RecipientList, 0)
        Array.Resize(AllSubjects, 0)
        ' Reset on every call, then set if any recipient certificate has a private key, which
        ' tells the caller the local user can also open the result. Being module-wide, it reflects
        ' only the latest call.
        Had_Private_key_While_Encrypting = False

        If CertCollection.Count < 1 Or File.Exists(File2BeEncrypted) = False Then
            GoTo EncrClearOut
        End If
        For Each oCertificate As X509Certificate2 In CertCollection
            Dim ocmsrecipient As CmsRecipient = Nothing
            If oCertificate Is Nothing = False Then
                Array.Resize(AllSubjects, AllSubjects.Length + 1)
                AllSubjects(AllSubjects.Length - 1) = oCertificate.Subject
                If HasPrivateKey = False Then
                    If oCertificate.HasPrivateKey = True Then
                        HasPrivateKey = True
                        Had_Private_key_While_Encrypting = True
                    End If
                End If
                ocmsrecipient = New CmsRecipient(oCertificate)
                oRecipients.Add(ocmsrecipient)
            End If
            ocmsrecipient = Nothing
        Next

        If oRecipients.Count < 1 Then GoTo EncrClearOut


        Dim EmCms As EnvelopedCms = New EnvelopedCms
        Dim ContentInfo As ContentInfo

        Err.Clear()
        Inputdata = File.ReadAllBytes(File2BeEncrypted)
        ' When ReadAllBytes yields nothing, whether it raised or read zero bytes, the file is read
        ' again through a FileStream sized from its reported length. The array is emptied again if
        ' that read also gets no bytes or fails.
        If Inputdata.Length = 0 Then
            Using reader As New FileStream(File2BeEncrypted, FileMode.Open, FileAccess.Read)
                Err.Clear()
                Array.Resize(Inputdata, reader.Length)
                If Err.Number = 0 Then
                    Dim bytesRead As Long = reader.Read(Inputdata, 0, Inputdata.Length)
                    If Err.Number = 0 Then
                        If bytesRead > 0 Then
                            Err.Clear()

                        Else
                            Array.Resize(Inputdata, 0)
                        End If
                    Else
                        Array.Resize(Inputdata, 0)
                    End If
                Else
                    Array.Resize(Inputdata, 0)
                End If
            End Using
        End If
        If Inputdata.Length > 0 Then
            ContentInfo = New ContentInfo(oContentInfoOid, Inputdata)
            EmCms = New EnvelopedCms(ContentInfo, oKeyAlgorithmIdentifier)
            EmCms.Encrypt(oRecipients)
            ReturnData = EmCms.Encode()
            'Here EmCms is ByteEncrypted
            EmCms = Nothing
            RecipientList = AllSubjects
        Else
            ' EncError is filled only when no content was read and an error is pending, and only
            ' if the caller passed it in empty, so text the caller supplied is kept.
            If Err.Number <> 0 Then
                EncrError = Err.Description
                If EncError Is Nothing = True Then EncError = ""
                If Trim(EncError) = "" Then
                    If Trim(EncrError) <> "" Then EncError = Trim(EncrError)
                End If
            End If
        End If
EncrClearOut:
        ' CertCollection is a ByVal parameter, so clearing it drops only this local reference; the
        ' caller's collection is left untouched.
        CertCollection = Nothing
        Err.Clear()
        '*********************************************************************
        Return ReturnData
    End Function
    ''' <summary>
    ''' Wraps the string in "|" markers, converts it byte by byte with Str2ByteArray and encrypts it
    ''' for every certificate in the collection with the 3des-named algorithm OID. The markers are
    ''' what DecryptWithCerts and DecryptBytesWithCerts strip again. Example: "abc" becomes the five
    ''' bytes of "|abc|". An empty collection returns an empty array.
    ''' </summary>
    Public Function EncryptWithCerts(String2BeEncrypted As String, CertCollection As X509Certificate2Collection) As Byte()
        On Error Resume Next
        Dim oRecipients As New CmsRecipientCollection
        Dim MyBytes() As Byte = {}
        Dim ReturnData() As Byte = {}
        Dim oAlgorithm As Oid = New Oid("1.2.840.113549.3.7", "3des")
        Dim oKeyAlgorithmIdentifier As AlgorithmIdentifier = New AlgorithmIdentifier(oAlgorithm)
        If CertCollection.Count > 0 Then
            For Each oCertificate As X509Certificate2 In CertCollection
                Dim ocmsrecipient As CmsRecipient = Nothing
                ocmsrecipient = New CmsRecipient(oCertificate)
                oRecipients.Add(ocmsrecipient)
                ocmsrecipient = Nothing
            Next
            If oRecipients.Count > 0 Then
                Dim EmCmsBase64 As EnvelopedCms = New EnvelopedCms
                MyBytes = Str2ByteArray("|" & String2BeEncrypted & "|")
                Dim ContentInfo As ContentInfo = New ContentInfo(MyBytes)
                EmCmsBase64 = New EnvelopedCms(ContentInfo, oKeyAlgorithmIdentifier)
                EmCmsBase64.Encrypt(oRecipients)
                ReturnData = EmCmsBase64.Encode()
                EmCmsBase64 = Nothing
            End If
        End If
        CertCollection = Nothing
        Err.Clear()
        '*********************************************************************
        Return ReturnData
    End Function
    ''' <summary>
    ''' ASCIIEncoding turns every byte above 127 into "?", so only 7-bit text comes back unchanged.
    ''' </summary>
    Public Function ByteArrayToTextString(ByRef Barr() As Byte) As String
        On Error Resume Next
        Dim enc As New ASCIIEncoding()
        Return enc.GetString(Barr)
    End Function
    ''' <summary>
    ''' Converts one character per byte using Asc, the code-page value. A character whose Asc value
    ''' does not fit a byte makes CByte raise, and Resume Next leaves that byte 0. An empty string
    ''' gives a zero-length array, because the bounds 0 To -1 are allowed.
    ''' </summary>
    Public Function Str2ByteArray(ByVal str As String) As Byte()
        On Error Resume Next
        Dim ar(0 To str.Length - 1) As Byte
        For i As Integer = 0 To str.Length - 1
            ar(i) = CByte(Asc(Mid(str, i + 1, 1)))
        Next
        Err.Clear()
        Return ar
    End Function
    ''' <summary>
    ''' Returns the certificates to use. Candidates from AllCerts are offered in a selection dialog
    ''' only when there are more than one: single selection in signature mode, multiple otherwise.
    ''' Every .cer file in AlwaysStorePath is then added without asking, skipping duplicates, and
    ''' FilterCerts runs last. A missing folder, or one without .cer files, is treated as if no
    ''' AlwaysStorePath had been given.
    ''' </summary>
    Public ReadOnly Property AllChoosenCerts(Optional ByVal StoreMask As String = "01", Optional ByVal IsSignatureEnabledOnly As Boolean = False, Optional ByVal OnlyEncryptionCapable As Boolean = False, Optional ByVal StorePath As String = "", Optional ByVal AlwaysStorePath As String = "") As X509Certificate2Collection
        Get
            On Error Resume Next

            Dim AlwaysStoreFiles() As String = {}
            If AlwaysStorePath Is Nothing = True Then AlwaysStorePath = ""
            AlwaysStorePath = Trim(AlwaysStorePath)
            If AlwaysStorePath <> "" Then
                If Directory.Exists(AlwaysStorePath) = False Then
                    AlwaysStorePath = ""
                Else
                    Dim dir__INFO As DirectoryInfo = New DirectoryInfo(AlwaysStorePath)
                    Dim thisTemp2 As FileInfo() = dir__INFO.GetFiles("*.cer")
                    If thisTemp2.Length >= 1 Then

                        For Each thisTemp As FileInfo In thisTemp2
                            Array.Resize(AlwaysStoreFiles, AlwaysStoreFiles.Length + 1)
                            AlwaysStoreFiles(AlwaysStoreFiles.Length - 1) = thisTemp.FullName
                        Next
                    Else
                        AlwaysStorePath = ""
                    End If
                End If
            End If

            ' Encryption-only takes priority. After these lines, the mask "sign" and
            ' IsSignatureEnabledOnly always agree, and neither can be set together with
            ' OnlyEncryptionCapable.
            If OnlyEncryptionCapable = True Then IsSignatureEnabledOnly = False
            Dim ret As New X509Certificate2Collection()
            If StoreMask = "sign" Then IsSignatureEnabledOnly = True
            If IsSignatureEnabledOnly = True Then StoreMask = "sign"
            ' With always-store files present, no StorePath and a mask of zeros, the store query
            ' and the dialog are skipped. Example: mask "0" pads to "00", so only the .cer files
            ' are returned.
            If AlwaysStoreFiles.Length > 0 And Trim(StorePath) = "" Then
                If Right("00" & StoreMask, 2) = "00" Then
                    GoTo RetIMP
                End If
            End If

            Dim allcoll As X509Certificate2Collection = AllCerts(StoreMask, IsSignatureEnabledOnly, OnlyEncryptionCapable, StorePath)

            If allcoll.Count > 1 Then
                If IsSignatureEnabledOnly = True Then
                    ret = X509Certificate2UI.SelectFromCollection(allcoll, "Certificate Select", "Select a certificate from the following list to get information on that certificate", X509SelectionFlag.SingleSelection)
                Else
                    ret = X509Certificate2UI.SelectFromCollection(allcoll, "Certificate Select", "Select a certificate from the following list to get information on that certificate", X509SelectionFlag.MultiSelection)
                End If
            Else
                ret = allcoll
            End If

            'Here If Ret.Count = 1 It has already some certificate
RetIMP:

            If AlwaysStoreFiles.Length > 0 Then
                For Each f As String In AlwaysStoreFiles
                    If File.Exists(f) = True Then
                        Dim cert As X509Certificate2 = Nothing
                        ' A file that is not a readable certificate makes the constructor raise.
                        ' Resume Next leaves cert as Nothing, and that file is skipped.
                        cert = New X509Certificate2(f)
                        If cert Is Nothing = False Then
                            If ret Is Nothing Then ret = New X509Certificate2Collection
                            If ret.Contains(cert) = False Then ret.Add(cert)
                        End If
                        cert = Nothing
                    End If
                Next
            End If

            Err.Clear()
            FilterCerts(ret)
            Return ret
        End Get
    End Property
    ''' <summary>
    ''' CertFilter, IssuerFilter and ForceTimeExpriration are module-wide settings that FilterCerts
    ''' reads on every AllCerts and AllChoosenCerts call, until the caller changes them.
    ''' </summary>
    Public CertFilter As String = ""
    Public IssuerFilter As String = ""
    Public ForceTimeExpriration As Boolean = False
    Public Had_Private_key_While_Encrypting As Boolean = False
    ''' <summary>
    ''' Writes two uppercase hex digits per byte; for example, bytes 0A and FF give "0AFF".
    ''' FilterCerts lowercases the result before comparing.
    ''' </summary>
    Private Function Bytes_To_HEX(ByVal bytes_Input() As Byte) As String
        On Error Resume Next
        '<<Dim to store the manipulated HEX String>>
        Dim sbReturn As New Text.StringBuilder(bytes_Input.Length * 2)
        '<<Convert the Byte to HEX and append>>
        For Each bytes_current As Byte In bytes_Input
            sbReturn.Append(Right("00" & Hex(bytes_current), 2))
        Next
        Return sbReturn.ToString()
    End Function

    ''' <summary>
    ''' Runs up to three passes, each replacing CertCol with a new collection when its setting is
    ''' active and CertCol is not empty. First, IssuerFilter must appear in the hex of the raw
    ''' Authority Key Identifier extension. Second, CertFilter must appear in the issuer name,
    ''' ignoring case and spaces. Third, with ForceTimeExpriration, the certificate must already be
    ''' valid and stay valid beyond tomorrow. The passes keep only matches, so running them twice
    ''' gives the same result.
    ''' </summary>
    Private Sub FilterCerts(ByRef CertCol As X509Certificate2Collection)
        On Error Resume Next
        Dim ExtensionNow As X509Extension
        If CertFilter Is Nothing = True Then CertFilter = ""
        IssuerFilter = IssuerFilter
        ' The cleaned filter is written back to the public field, so callers later see it without
        ' spaces and in lowercase.
        IssuerFilter = Replace(IssuerFilter, " ", "")
        IssuerFilter = Trim(IssuerFilter)
        IssuerFilter = LCase(IssuerFilter)
        Err.Clear()
        If IssuerFilter <> "" Then
            If CertCol.Count > 0 Then
                If Err.Number = 0 Then
                    Dim NewCC As New X509Certificate2Collection
                    For Each oX In CertCol
                        If oX Is Nothing = False Then

                            Dim exts As X509ExtensionCollection = oX.Extensions
                            Dim ExtEnum As X509ExtensionEnumerator = exts.GetEnumerator
                            While ExtEnum.MoveNext
                                ExtensionNow = ExtEnum.Current
                                ' RawData includes the extension's DER header bytes, but the test
                                ' is a substring search, so a bare key identifier in hex still
                                ' matches. A certificate without this extension is dropped
                                ' whenever IssuerFilter is set.
                                If ExtensionNow.Oid.FriendlyName = "Authority Key Identifier" Or ExtensionNow.Oid.Value = "2.5.29.35" Then
                                    Err.Clear()
                                    Dim rd() As Byte = ExtensionNow.RawData
                                    Err.Clear()
                                    If rd.Length > 2 Then
                                        If Err.Number = 0 Then
                                            Dim myHex As String = LCase(Trim(Replace(Bytes_To_HEX(rd), " ", "")))
                                            If myHex Is Nothing = True Then myHex = ""
                                            If myHex <> "" Then
                                                If InStr(myHex, IssuerFilter) > 0 Then
                                                    NewCC.Add(oX)
                                                    ' Only the first Authority Key Identifier extension
                                                    ' is examined; the loop ends after it whether or not
                                                    ' it matched.
                                                    Exit While
                                                Else
                                                    Exit While
                                                End If
                                            Else
                                                Exit While
                                            End If
                                        End If
                                    End If
                                End If
                            End While

                        End If
                    Next
                    CertCol = NewCC
                End If
            End If

        End If


        Err.Clear()
        If CertFilter <> "" Then
            If CertCol.Count > 0 Then
                If Err.Number = 0 Then
                    Dim NewCC As New X509Certificate2Collection
                    For Each oX In CertCol
                        If oX Is Nothing = False Then
                            Dim IssName As String = ""
                            IssName = LCase(Trim(oX.IssuerName.Name))
                            If InStr(Replace(IssName, " ", ""), LCase(Replace(CertFilter, " ", ""))) > 0 Then
                                NewCC.Add(oX)
                            End If
                        End If
                    Next
                    CertCol = NewCC
                End If
            End If
        End If
        Err.Clear()

        If ForceTimeExpriration = True Then
            If CertCol.Count > 0 Then
                If Err.Number = 0 Then
                    Dim NewCC As New X509Certificate2Collection
                    For Each oX In CertCol
                        If oX Is Nothing = False Then

                            Dim MyNoAfter As Date = Today
                            Dim MyNoBefore As Date = Today

                            MyNoAfter = oX.NotAfter
                            MyNoBefore = oX.NotBefore

                            ' DateDiff counts day boundaries. Taking today as day D: NotAfter on
                            ' D+1 gives 0 and is dropped, while D+2 gives 1 and is kept. NotBefore
                            ' on D+1 gives an AliveDaysCount of 0 and is dropped, while NotBefore
                            ' on D or earlier is kept.
                            Dim DeadDaysCount = DateDiff(DateInterval.Day, Today, MyNoAfter) - 1
                            Dim AliveDaysCount = DateDiff(DateInterval.Day, MyNoBefore, Today) + 1

                            If AliveDaysCount > 0 And DeadDaysCount > 0 Then
                                NewCC.Add(oX)

                            End If


                        End If
                    Next
                    CertCol = NewCC
                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' StoreMask is two characters: a first "1" reads the current user's personal store, and a
    ''' second "1" reads the AddressBook store. "1" becomes "01". A zero mask with no StorePath
    ''' files becomes "01". "sign" becomes "10" in signature mode. Store certificates must be valid
    ''' now and pass the usage check; signature mode also requires a private key. Certificates from
    ''' StorePath .cer files skip the time and usage checks and are only filtered.
    ''' </summary>
    Public ReadOnly Property AllCerts(Optional ByVal StoreMask As String = "01", Optional ByVal IsSignatureEnabledOnly As Boolean = False, Optional ByVal OnlyEncryptionCapable As Boolean = False, Optional ByVal StorePath As String = "") As X509Certificate2Collection
        Get
            On Error Resume Next

            Dim ret As New X509Certificate2Collection()
            Dim MyCertNo As Integer = 0
            Dim AlwaysStoreFiles(-1) As String
            Array.Resize(AlwaysStoreFiles, 0)
            If OnlyEncryptionCapable = True Then IsSignatureEnabledOnly = False
            If StoreMask = "sign" Then
                IsSignatureEnabledOnly = True
                OnlyEncryptionCapable = False
                StoreMask = "10"
            End If
            If StorePath Is Nothing = True Then StorePath = ""
            StorePath = Trim(StorePath)
            If StorePath <> "" Then
                If Directory.Exists(StorePath) = False Then
                    StorePath = ""
                Else
                    Dim dir__INFO As DirectoryInfo = New DirectoryInfo(StorePath)
                    Dim thisTemp2 As FileInfo() = dir__INFO.GetFiles("*.cer")
                    If thisTemp2.Length >= 1 Then

                        For Each thisTemp As FileInfo In thisTemp2
                            Array.Resize(AlwaysStoreFiles, AlwaysStoreFiles.Length + 1)
                            AlwaysStoreFiles(AlwaysStoreFiles.Length - 1) = thisTemp.FullName
                        Next
                    Else
                        StorePath = ""
                    End If
                End If
            End If
            If AlwaysStoreFiles.Length > 0 Then
                For Each f As String In AlwaysStoreFiles
                    If File.Exists(f) = True Then
                        Dim cert As X509Certificate2 = Nothing
                        cert = New X509Certificate2(f)
                        If cert Is Nothing = False Then
                            If ret.Contains(cert) = False Then ret.Add(cert)
                        End If
                        cert = Nothing
                    End If
                Next
                FilterCerts(ret)
            End If

            Dim strIsEnabled As Boolean = False

            If StoreMask = "1" Then StoreMask = "01"
            If AlwaysStoreFiles.Length < 1 Then
                ' This compares the mask's numeric value with 0. For example, "00" and "0" both
                ' become "01", but only when StorePath gave no files.
                If Trim(CType(StoreMask, Long)) = 0 Then StoreMask = "01"
            End If
            StoreMask = Right("00" & StoreMask, 2)
            ' Signature mode always narrows the search to the personal store, whatever mask was
            ' passed.
            If IsSignatureEnabledOnly = True Then StoreMask = "10" : OnlyEncryptionCapable = False

            If Left(StoreMask, 1) = "1" Then
                Dim store As New X509Store("MY", StoreLocation.CurrentUser)
                store.Open(OpenFlags.OpenExistingOnly)
                Dim Store_Certificates As X509Certificate2Collection
                Dim Store_Certificates_foundCertCollection As X509Certificate2Collection


                Store_Certificates = store.Certificates()
                Store_Certificates_foundCertCollection = Store_Certificates.Find(X509FindType.FindByTimeValid, DateAndTime.Now, False)


                If Store_Certificates_foundCertCollection.Count > 0 Then
                    For Each currentCertificate As X509Certificate2 In Store_Certificates_foundCertCollection

                        If IsSignatureEnabledOnly = False Then
                            If CertisEncryptionEnabled(currentCertificate) = True Then
                                If ret.Contains(currentCertificate) = False Then ret.Add(currentCertificate)
                            End If
                        Else
                            If currentCertificate.HasPrivateKey = True Then
                                If CertisSignatureEnabled(currentCertificate) = True Then
                                    If ret.Contains(currentCertificate) = False Then ret.Add(currentCertificate)
                                End If
                            End If
                        End If
                    Next
                End If
                store.Close()
                '----------------------------------------------------
            End If

            If Right(StoreMask, 1) = "1" Then
                Dim storead As New X509Store("AddressBook", StoreLocation.CurrentUser)
                storead.Open(OpenFlags.OpenExistingOnly)
                Dim Store_Certificatesad As X509Certificate2Collection
                Dim Store_Certificates_foundCertCollectionad As X509Certificate2Collection
                Store_Certificatesad = storead.Certificates()
                Store_Certificates_foundCertCollectionad = Store_Certificatesad.Find(X509FindType.FindByTimeValid, DateAndTime.Now, False)


                If Store_Certificates_foundCertCollectionad.Count > 0 Then
                    For Each currentCertificatead As X509Certificate2 In Store_Certificates_foundCertCollectionad

                        If IsSignatureEnabledOnly = False Then
                            If CertisEncryptionEnabled(currentCertificatead) = True Then
                                If ret.Contains(currentCertificatead) = False Then ret.Add(currentCertificatead)
                            End If
                        Else
                            If currentCertificatead.HasPrivateKey = True Then
                                If CertisSignatureEnabled(currentCertificatead) = True Then
                                    If ret.Contains(currentCertificatead) = False Then ret.Add(currentCertificatead)
                                End If
                            End If
                        End If
                        '----------------------------------------------------
                    Next
                End If
                storead.Close()
            End If

            '****************************************************************************************
            FilterCerts(ret)
            '*********************************************************************
            Return ret
        End Get
    End Property
    ''' <summary>
    ''' Looks a certificate up by serial number (spaces removed, so "01 A3 FF" becomes "01A3FF"),
    ''' first in the current user's personal store and then in the local machine's personal store.
    ''' Find is called with validOnly True. A thumbprint search runs only when the serial search
    ''' found nothing. Exactly one match is required, and that certificate is exported as DER bytes.
    ''' Anything else returns an empty array.
    ''' </summary>
    Public ReadOnly Property CertBA(ByVal SerialNumber As String, ByVal finger As String) As Byte()
        Get

            On Error Resume Next

            Dim ret As Byte() = {}

            Dim foundCertCollection As New X509Certificate2Collection()
            Dim foundCertCollectionMy As New X509Certificate2Collection()
            Dim foundCertCollectionAddress As New X509Certificate2Collection()
            Dim storeMy As X509Store = New X509Store("MY", StoreLocation.CurrentUser)
            Dim storeAddress As X509Store = New X509Store("MY", StoreLocation.LocalMachine)
            storeMy.Open(OpenFlags.OpenExistingOnly)
            ' If the machine store cannot be opened, its Find call fails under Resume Next and its
            ' collection stays empty, so only the user store can match.
            storeAddress.Open(OpenFlags.OpenExistingOnly)
            Dim PersistCertificates As X509Certificate2Collection = storeMy.Certificates()
            Dim MachineCertificates As X509Certificate2Collection = storeAddress.Certificates()

            'Check for SerialNumber
            If Replace(Trim(SerialNumber), " ", "") <> "" Then
                foundCertCollectionMy = PersistCertificates.Find(X509FindType.FindBySerialNumber, Replace(SerialNumber, " ", ""), True)
                foundCertCollectionAddress = MachineCertificates.Find(X509FindType.FindBySerialNumber, Replace(SerialNumber, " ", ""), True)
                If foundCertCollectionMy.Count = 1 Then
                    foundCertCollection = foundCertCollectionMy
                Else
                    If foundCertCollectionAddress.Count = 1 Then
                        foundCertCollection = foundCertCollectionAddress
                    End If
                End If
            End If

            'Check for Thumbprint

            If Replace(Trim(finger), " ", "") <> "" Then
                If foundCertCollection.Count < 1 Then
                    foundCertCollectionMy = PersistCertificates.Find(X509FindType.FindByThumbprint, Replace(finger, " ", ""), True)
                    foundCertCollectionAddress = MachineCertificates.Find(X509FindType.FindByThumbprint, Replace(finger, " ", ""), True)
                    If foundCertCollectionMy.Count = 1 Then
                        foundCertCollection = foundCertCollectionMy
                    Else
                        If foundCertCollectionAddress.Count = 1 Then
                            foundCertCollection = foundCertCollectionAddress
                        End If
                    End If
                End If
            End If

            If foundCertCollection.Count = 1 Then
                Dim FoundCert As X509Certificate2 = foundCertCollection(0)
                ret = FoundCert.Export(X509ContentType.Cert)
            End If

            storeMy.Close()
            storeAddress.Close()
            Err.Clear()
            Return ret
        End Get
    End Property
    ''' <summary>
    ''' Uses the same lookup as CertBA, serial number first and then thumbprint, with exactly one
    ''' match required, but returns the certificate object itself, or Nothing when there is no
    ''' single match.
    ''' </summary>
    Public ReadOnly Property CertObj(ByVal SerialNumber As String, ByVal finger As String) As X509Certificate2
        Get
            On Error Resume Next
            Dim ret As X509Certificate2 = Nothing

            Dim foundCertCollection As New X509Certificate2Collection()
            Dim foundCertCollectionMy As New X509Certificate2Collection()
            Dim foundCertCollectionAddress As New X509Certificate2Collection()
            Dim storeMy As X509Store = New X509Store("MY", StoreLocation.CurrentUser)
            Dim storeAddress As X509Store = New X509Store("MY", StoreLocation.LocalMachine)
            storeMy.Open(OpenFlags.OpenExistingOnly)
            storeAddress.Open(OpenFlags.OpenExistingOnly)
            Dim PersistCertificates As X509Certificate2Collection = storeMy.Certificates()
            Dim MachineCertificates As X509Certificate2Collection = storeAddress.Certificates()

            'Check for SerialNumber
            If Replace(Trim(SerialNumber), " ", "") <> "" Then
                foundCertCollectionMy = PersistCertificates.Find(X509FindType.FindBySerialNumber, Replace(SerialNumber, " ", ""), True)
                foundCertCollectionAddress = MachineCertificates.Find(X509FindType.FindBySerialNumber, Replace(SerialNumber, " ", ""), True)
                If foundCertCollectionMy.Count = 1 Then
                    foundCertCollection = foundCertCollectionMy
                Else
                    If foundCertCollectionAddress.Count = 1 Then
                        foundCertCollection = foundCertCollectionAddress
                    End If
                End If
            End If

            'Check for Thumbprint

            If Replace(Trim(finger), " ", "") <> "" Then
                If foundCertCollection.Count < 1 Then
                    foundCertCollectionMy = PersistCertificates.Find(X509FindType.FindByThumbprint, Replace(finger, " ", ""), True)
                    foundCertCollectionAddress = MachineCertificates.Find(X509FindType.FindByThumbprint, Replace(finger, " ", ""), True)
                    If foundCertCollectionMy.Count = 1 Then
                        foundCertCollection = foundCertCollectionMy
                    Else
                        If foundCertCollectionAddress.Count = 1 Then
                            foundCertCollection = foundCertCollectionAddress
                        End If
                    End If
                End If
            End If

            If foundCertCollection.Count = 1 Then
                Dim FoundCert As X509Certificate2 = foundCertCollection(0)
                ret = FoundCert
            End If

            storeMy.Close()
            storeAddress.Close()
            Err.Clear()
            Return ret
        End Get
    End Property
    ''' <summary>
    ''' Writes the KeyUsage flags as an 8-character binary string, dropping any bit above the low
    ''' byte. Right(XBool, n) starting with "1" tests bit n-1. True results come from
    ''' DigitalSignature alone, NonRepudiation, KeyAgreement, KeyCertSign, CrlSign, DigitalSignature
    ''' in any combination, or no low-byte bits at all. A missing KeyUsage extension also counts as
    ''' True. Example: KeyEncipherment alone is "00100000" and gives False.
    ''' </summary>
    Private Function CertisSignatureEnabled(ByVal x509 As X509Certificate2) As Boolean
        On Error Resume Next
        Dim exts As X509ExtensionCollection = x509.Extensions
        Dim XName As String = ""
        Dim XOIdValue As String = ""
        Dim i As Integer = 0
        Dim XBool As String = ""
        Dim HasKeyUsage As Boolean = False
        Dim RetBool As Boolean = False
        Err.Clear()
        Dim ExtEnum As X509ExtensionEnumerator = exts.GetEnumerator
        While ExtEnum.MoveNext
            Dim extNow As X509Extension = ExtEnum.Current
            XName = Trim(LCase(extNow.Oid.FriendlyName))
            XOIdValue = extNow.Oid.Value
            If XName = "key usage" Or XOIdValue = "2.5.29.15" Then
                HasKeyUsage = True
                Dim KeyUsageExt As X509KeyUsageExtension = extNow
                Dim KU As X509KeyUsageFlags = KeyUsageExt.KeyUsages
                XBool = Right("000000000000" & Convert.ToString(KU, 2), 8)
                If XBool = "10000000" Then RetBool = True : Exit While
                If Left(Right(XBool, 7), 1) = "1" Then RetBool = True
                ' A usage with only bits above the low byte, such as DecipherOnly, truncates to
                ' "00000000" and is treated like an empty usage, so it returns True.
                If Replace(Replace(XBool, "0", ""), " ", "") = "" Then RetBool = True
                If Left(Right(XBool, 2), 1) = "1" Then RetBool = True
                If Left(Right(XBool, 3), 1) = "1" Then RetBool = True
                If Left(Right(XBool, 4), 1) = "1" Then RetBool = True
                If Left(Right(XBool, 8), 1) = "1" Then RetBool = True
            End If
        End While
        If HasKeyUsage = False Then RetBool = True
        Err.Clear()
        Return RetBool
    End Function
    ''' <summary>
    ''' Starts from True. DigitalSignature alone ("10000000") gives False at once. NonRepudiation
    ''' sets False, but a later KeyEncipherment, DataEncipherment or KeyAgreement bit, or an empty
    ''' low byte, sets True again. Examples: DigitalSignature plus NonRepudiation ("11000000") gives
    ''' False. NonRepudiation plus KeyEncipherment ("01100000") gives True. No KeyUsage extension
    ''' gives True.
    ''' </summary>
    Private Function CertisEncryptionEnabled(ByVal x509 As X509Certificate2) As Boolean
        On Error Resume Next
        Dim exts As X509ExtensionCollection = x509.Extensions
        Dim XName As String = ""
        Dim XOIdValue As String = ""
        Dim i As Integer = 0
        Dim XBool As String = ""
        Dim HasKeyUsage As Boolean = False
        Dim RetBool As Boolean = True
        Err.Clear()
        Dim ExtEnum As X509ExtensionEnumerator = exts.GetEnumerator
        While ExtEnum.MoveNext
            Dim extNow As X509Extension = ExtEnum.Current
            XName = Trim(LCase(extNow.Oid.FriendlyName))
            XOIdValue = extNow.Oid.Value
            If XName = "key usage" Or XOIdValue = "2.5.29.15" Then
                HasKeyUsage = True
                Dim KeyUsageExt As X509KeyUsageExtension = extNow
                Dim KU As X509KeyUsageFlags = KeyUsageExt.KeyUsages
                XBool = Right("000000000000" & Convert.ToString(KU, 2), 8)
                If XBool = "10000000" Then RetBool = False : Exit While
                If Left(Right(XBool, 7), 1) = "1" Then RetBool = False
                If Replace(Replace(XBool, "0", ""), " ", "") = "" Then RetBool = True
                If Left(Right(XBool, 5), 1) = "1" Then RetBool = True
                If Left(Right(XBool, 4), 1) = "1" Then RetBool = True
                If Left(Right(XBool, 6), 1) = "1" Then RetBool = True
            End If
        End While
        If HasKeyUsage = False Then RetBool = True
        Err.Clear()
        Return RetBool
    End Function
    ''' <summary>
    ''' Returns a value from minValue up to but not including maxValue, using the remainder of a
    ''' random 32-bit number. Example: 0 and 3 give 0, 1 or 2. When maxValue is not above minValue,
    ''' minValue is returned without drawing.
    ''' </summary>
    Private Function SecureNext(ByVal rng As RNGCryptoServiceProvider, ByVal minValue As Integer, ByVal maxValue As Integer) As Integer
        If maxValue <= minValue Then Return minValue
        Dim buffer(3) As Byte
        rng.GetBytes(buffer)
        Return minValue + CInt(BitConverter.ToUInt32(buffer, 0) Mod CUInt(maxValue - minValue))
    End Function
    'Genera password sicure automaticamente.
    Public Function Generate(ByVal PassLength As Integer) As String
        On Error Resume Next
        Dim PasswordLengthMin As Integer = 8
        Dim PasswordLengthMax As Integer = 8
        If PassLength < 8 Then PassLength = 8
        PasswordLengthMin = PassLength : PasswordLengthMax = PassLength
        If PasswordLengthMin <= 0 Or PasswordLengthMax <= 0 Or PasswordLengthMin > PasswordLengthMax Then _
            Return Nothing

        Dim charGroups As Char()() = New Char()() { _
            PASSWORD_CHARS_LCASE.ToCharArray(), _
            PASSWORD_CHARS_UCASE.ToCharArray(), _
            PASSWORD_CHARS_NUMERIC.ToCharArray(), _
            PASSWORD_CHARS_SPECIAL.ToCharArray() _
           }

        Dim charsLeftInGroup As Integer() = New Integer(charGroups.Length - 1) {}

        For i As Integer = 0 To charsLeftInGroup.Length - 1
            charsLeftInGroup(i) = charGroups(i).Length
        Next

        Dim leftGroupsOrder As Integer() = New Integer(charGroups.Length - 1) {}

        For i As Integer = 0 To leftGroupsOrder.Length - 1
            leftGroupsOrder(i) = i
        Next

        Dim rng As New RNGCryptoServiceProvider()

        Dim chars As Char() = Nothing

        If PasswordLengthMin < PasswordLengthMax Then
            chars = New Char(SecureNext(rng, PasswordLengthMin - 1, PasswordLengthMax) + 1 - 1) {}
        Else
            chars = New Char(PasswordLengthMin - 1) {}
        End If

        Dim lastLeftGroupsOrderIdx As Integer = leftGroupsOrder.Length - 1

        For i As Integer = 0 To chars.Length - 1
            Dim leftGroupsOrderIdx As Integer

            If lastLeftGroupsOrderIdx = 0 Then
                leftGroupsOrderIdx = 0
            Else
                ' The upper bound is exclusive, so this draws only from positions below
                ' lastLeftGroupsOrderIdx. Each chosen group is swapped past that index, keeping
                ' unused groups at the front until the round of four ends.
                leftGroupsOrderIdx = SecureNext(rng, 0, lastLeftGroupsOrderIdx)
            End If

            Dim nextLeftGroupsOrderIdx As Integer = leftGroupsOrder(leftGroupsOrderIdx)
            Dim lastCharIdx As Integer = charsLeftInGroup(nextLeftGroupsOrderIdx) - 1
            Dim nextCharIdx As Integer

            If lastCharIdx = 0 Then
                nextCharIdx = 0
            Else
                nextCharIdx = SecureNext(rng, 0, lastCharIdx + 1)
            End If

            chars(i) = charGroups(nextLeftGroupsOrderIdx)(nextCharIdx)

            ' When the last unused character of a group is taken, the group's count is reset to
            ' its full length, starting a new round over all of its characters.
            If lastCharIdx = 0 Then
                charsLeftInGroup(nextLeftGroupsOrderIdx) = charGroups(nextLeftGroupsOrderIdx).Length
            Else
                If lastCharIdx <> nextCharIdx Then
                    Dim temp As Char = charGroups(nextLeftGroupsOrderIdx)(lastCharIdx)

                    charGroups(nextLeftGroupsOrderIdx)(lastCharIdx) = charGroups(nextLeftGroupsOrderIdx)(nextCharIdx)
                    charGroups(nextLeftGroupsOrderIdx)(nextCharIdx) = temp
                End If

                charsLeftInGroup(nextLeftGroupsOrderIdx) -= 1
            End If

            If lastLeftGroupsOrderIdx = 0 Then
                lastLeftGroupsOrderIdx = leftGroupsOrder.Length - 1
            Else
                If lastLeftGroupsOrderIdx <> leftGroupsOrderIdx Then
                    Dim temp As Integer = leftGroupsOrder(lastLeftGroupsOrderIdx)
                    leftGroupsOrder(lastLeftGroupsOrderIdx) = leftGroupsOrder(leftGroupsOrderIdx)
                    leftGroupsOrder(leftGroupsOrderIdx) = temp
                End If

                lastLeftGroupsOrderIdx -= 1
            End If
        Next

        Return New String(chars)

    End Function


    ''' <summary>
    ''' Accepts a signed CMS message as DER bytes or as PEM text containing "BEGIN PKCS7" (any
    ''' case). It checks only the signature, not trust in the signer. It returns the first
    ''' SignerInfo and puts the embedded content in OrgData. An undecodable message or a failed
    ''' signature ends in the Catch, which returns Nothing with OrgData empty.
    ''' </summary>
    Public Function CMS_Signer(Data() As Byte, ByRef OrgData() As Byte) As SignerInfo

        Dim CMSOBJ As New SignedCms
        Dim signer As SignerInfo = Nothing
        Dim retSignerELEM As SignerInfo = Nothing
        Dim RetArr() As Byte = {}
        Dim PEM_B64 As String = ""
        Dim retBefore() As Byte = {}
        Dim Cnt As Long = 0
        OrgData = RetArr

        Try
            PEM_B64 = ByteArrayToTextString(Data)
            If InStr(LCase(PEM_B64), LCase("BEGIN PKCS7")) > 0 Then
                Cnt = 1
                ' Trims up to 100 CR or LF characters from the two ends. Any left over are removed
                ' anyway by the Replace calls on all line breaks below.
                While Cnt <= 100
                    If (Left(PEM_B64, 1) = Chr(10)) Or (Left(PEM_B64, 1) = Chr(13)) Then
                        PEM_B64 = Right(PEM_B64, Len(PEM_B64) - 1)
                    Else
                        If (Right(PEM_B64, 1) = Chr(10)) Or (Right(PEM_B64, 1) = Chr(13)) Then
                            PEM_B64 = Left(PEM_B64, Len(PEM_B64) - 1)
                        Else
                            Exit While
                        End If
                    End If
                    Cnt = Cnt + 1
                End While
                ' The armour lines are removed only where they touch a line break. Example: a
                ' CRLF, the begin line, a CRLF, the Base64 body, a CRLF, the end line and a CRLF
                ' reduce to the body alone. A begin line with no line break next to it stays in,
                ' and FromBase64String then fails into the Catch.
                PEM_B64 = Replace(PEM_B64, "-----BEGIN PKCS7-----" & Chr(13) & Chr(10), "")
                PEM_B64 = Replace(PEM_B64, "-----BEGIN PKCS7-----" & Chr(13), "")
                PEM_B64 = Replace(PEM_B64, "-----BEGIN PKCS7-----" & Chr(10), "")
                PEM_B64 = Replace(PEM_B64, "-----BEGIN PKCS7-----" & Chr(10), "")
                PEM_B64 = Replace(PEM_B64, "-----BEGIN PKCS7-----" & Chr(13), "")
                PEM_B64 = Replace(PEM_B64, Chr(13) & Chr(10) & "-----BEGIN PKCS7-----", "")
                PEM_B64 = Replace(PEM_B64, Chr(13) & "-----BEGIN PKCS7-----", "")
                PEM_B64 = Replace(PEM_B64, Chr(10) & "-----BEGIN PKCS7-----", "")
                PEM_B64 = Replace(PEM_B64, Chr(10) & "-----BEGIN PKCS7-----", "")
                PEM_B64 = Replace(PEM_B64, Chr(13) & "-----BEGIN PKCS7-----", "")

                PEM_B64 = Replace(PEM_B64, "-----END PKCS7-----" & Chr(13) & Chr(10), "")
                PEM_B64 = Replace(PEM_B64, "-----END PKCS7-----" & Chr(13), "")
                PEM_B64 = Replace(PEM_B64, "-----END PKCS7-----" & Chr(10), "")
                PEM_B64 = Replace(PEM_B64, "-----END PKCS7-----" & Chr(10), "")
                PEM_B64 = Replace(PEM_B64, "-----END PKCS7-----" & Chr(13), "")
                PEM_B64 = Replace(PEM_B64, Chr(13) & Chr(10) & "-----END PKCS7-----", "")
                PEM_B64 = Replace(PEM_B64, Chr(13) & "-----END PKCS7-----", "")
                PEM_B64 = Replace(PEM_B64, Chr(10) & "-----END PKCS7-----", "")
                PEM_B64 = Replace(PEM_B64, Chr(10) & "-----END PKCS7-----", "")
                PEM_B64 = Replace(PEM_B64, Chr(13) & "-----END PKCS7-----", "")

                Cnt = 1
                While Cnt <= 100
                    If (Left(PEM_B64, 1) = Chr(10)) Or (Left(PEM_B64, 1) = Chr(13)) Then
                        PEM_B64 = Right(PEM_B64, Len(PEM_B64) - 1)
                    Else
                        If (Right(PEM_B64, 1) = Chr(10)) Or (Right(PEM_B64, 1) = Chr(13)) Then
                            PEM_B64 = Left(PEM_B64, Len(PEM_B64) - 1)
                        Else
                            Exit While
                        End If
                    End If
                    Cnt = Cnt + 1
                End While
                PEM_B64 = Replace(PEM_B64, Chr(10), "")
                PEM_B64 = Replace(PEM_B64, Chr(13), "")
                retBefore = Convert.FromBase64String(PEM_B64)
                ' Data is a ByVal parameter, so swapping in the decoded bytes changes only the
                ' local copy. A decode of 10 bytes or fewer keeps the original input.
                If retBefore.Length > 10 Then
                    Data = retBefore
                End If
            End If
            CMSOBJ.Decode(Data)

            ' Passing True checks the signature only; CheckSignature raises when it fails, which
            ' is what routes an invalid message to the Catch.
            CMSOBJ.CheckSignature(True) 'Checks the signature only, not the trust in the signer's certificate

            Dim ItemEnumerator As SignerInfoEnumerator
            ItemEnumerator = CMSOBJ.SignerInfos.GetEnumerator()
            While ItemEnumerator.MoveNext()
                signer = ItemEnumerator.Current()
                OrgData = CMSOBJ.ContentInfo.Content
                retSignerELEM = signer
                Exit While
            End While

        Catch Ex As Exception
            OrgData = RetArr
            Return retSignerELEM
        End Try

        'Returns signer elem
        Return retSignerELEM

    End Function
    ''' <summary>
    ''' Text longer than 300 characters is always signed as content. A shorter string naming an
    ''' existing file has the file's bytes signed, with FileName and Comment defaulting to that
    ''' path. Otherwise the string's own bytes are signed. ExportAsUU False returns the DER
    ''' signature unchanged; True returns the ASCII bytes of a PEM block.
    ''' </summary>
    Public ReadOnly Property CMS_Signature(DataSTR As String, _
            Optional SignerCertificateCollection As X509Certificate2Collection = Nothing, _
            Optional HashType As Integer = HashTypes.SHA1, _
            Optional Detached As Boolean = False, _
            Optional FileName As String = "", _
            Optional Comment As String = "", Optional ExportAsUU As Boolean = False _
            ) As Byte()
        Get

            On Error Resume Next
            Dim retByte() As Byte = {}
            Dim retStr As String = ""
            Dim FIleByteArr() As Byte = {}
            Dim retFULL As String = ""
            Dim retArr() As Byte = retByte
            If Len(DataSTR) > 300 Then
                'Contenuto
                FIleByteArr = CMS_Signature(Str2ByteArray(DataSTR), SignerCertificateCollection, HashType, Detached, FileName, Comment)
            Else
                If File.Exists(DataSTR) = True Then
                    If Err.Number = 0 Then
                        retByte = File.ReadAllBytes(DataSTR)
                        ' Uses the same second read as EncryptFileWithCerts: a FileStream sized
                        ' from the file's reported length, when ReadAllBytes raised or read
                        ' nothing.
                        If (retByte.Length = 0) Or (Err.Number <> 0) Then
                            Using reader As New FileStream(DataSTR, FileMode.Open, FileAccess.Read)
                                Err.Clear()
                                Array.Resize(retByte, reader.Length)
                                If Err.Number = 0 Then
                                    Dim bytesRead As Long = reader.Read(retByte, 0, retByte.Length)
                                    If Err.Number = 0 Then
                                        If bytesRead > 0 Then
                                            Err.Clear()

                                        Else
                                            Array.Resize(retByte, 0)
                                        End If
                                    Else
                                        Array.Resize(retByte, 0)
                                    End If
                                Else
                                    Array.Resize(retByte, 0)
                                End If
                            End Using
                        End If
                        If FileName = "" Then FileName = DataSTR
                        If Comment = "" Then Comment = FileName
                        'First File byte stream second DataSTR String
                        FIleByteArr = CMS_Signature(retByte, SignerCertificateCollection, HashType, Detached,
                                              FileName, Comment)
                    Else
                        'Contenuto
                        FIleByteArr = CMS_Signature(Str2ByteArray(DataSTR), SignerCertificateCollection, HashType, Detached,
                              FileName, Comment)
                    End If
                Else
                    'Contenuto
                    FIleByteArr = CMS_Signature(Str2ByteArray(DataSTR), SignerCertificateCollection, HashType, Detached,
                            FileName, Comment)
                End If
            End If

            If ExportAsUU = True Then
                retStr = Convert.ToBase64String(FIleByteArr)
            Else
                retStr = ""
            End If
            If Trim(retStr) <> "" Then
                If Left(retStr, 2) = vbCrLf Then retStr = Right(retStr, Len(retStr) - 2)
                If Right(retStr, 2) = vbCrLf Then retStr = Left(retStr, Len(retStr) - 2)
                If Left(retStr, 2) = vbCr Then retStr = Right(retStr, Len(retStr) - 1)
                If Right(retStr, 2) = vbCr Then retStr = Left(retStr, Len(retStr) - 1)
                If Left(retStr, 2) = vbLf Then retStr = Right(retStr, Len(retStr) - 1)
                If Right(retStr, 2) = vbLf Then retStr = Left(retStr, Len(retStr) - 1)
            End If
            If Trim(retStr) <> "" Then
                If InStr(retStr, vbCrLf) > 0 Then
                    retStr = "-----BEGIN PKCS7-----" & vbCrLf & retStr & vbCrLf & "-----END PKCS7-----"
                ElseIf InStr(retStr, vbCr) > 0 Then
                    retStr = "-----BEGIN PKCS7-----" & vbCr & retStr & vbCr & "-----END PKCS7-----"
                Else
                    ' Splits the Base64 into 65-character lines ending in LF, between the begin
                    ' and end lines. Example: 140 characters give lines of 65, 65 and 10. 130
                    ' characters give exactly two lines of 65 before the end line.
                    Do
                        If retFULL = "" Then retFULL = "-----BEGIN PKCS7-----" & vbLf
                        If Len(retStr) > 65 Then
                            retFULL = retFULL & Left(retStr, 65) & vbLf
                            retStr = Right(retStr, Len(retStr) - 65)
                            If Len(retStr) = 65 Then
                                retFULL = retFULL & retStr & vbLf
                                retStr = ""
                            End If
                        Else
                            retFULL = retFULL & retStr & vbLf
                            retStr = ""
                        End If
                        If retStr = "" Then retFULL = retFULL & "-----END PKCS7-----" : Exit Do
                    Loop
                    retStr = retFULL
                    FIleByteArr = Str2ByteArray(retFULL)
                End If
            End If
            retArr = FIleByteArr
            Err.Clear()
            Return retArr
        End Get
    End Property
    ''' <summary>
    ''' Hashes the UTF-16 little-endian bytes of the text with MD5, so "a" is hashed as the bytes 61
    ''' 00, not as a single byte. The result is either 24 Base64 characters or 32 uppercase hex
    ''' digits.
    ''' </summary>
    Public Function GenerateMD5Hash(ByVal SourceText As String, Optional ByVal AsBase64 As Boolean = True) As String
        On Error Resume Next
        Dim ret As String = ""
        Dim ue As New UnicodeEncoding
        Dim ByteSourceText() As Byte = ue.GetBytes(SourceText)
        Dim MD5 As New MD5CryptoServiceProvider
        Dim ByteHash() As Byte = MD5.ComputeHash(ByteSourceText)
        Err.Clear()
        If AsBase64 = True Then
            Return Convert.ToBase64String(ByteHash)
        End If
        If ByteHash.Length > 0 Then
            For Each b As Byte In ByteHash
                ret &= UCase(Right("00" & Hex(b), 2))
            Next
        End If
        Return ret
    End Function
    ''' <summary>
    ''' Returns the cached name when the fingerprint matches the last one answered. Otherwise it
    ''' asks a COM signing object, trying a second COM class when the first does not report a
    ''' positive info. The answer is cached only when it is non-empty. When no object answers, the
    ''' property ends without a Return and yields Nothing, which the Trim tests in CMS_Signature
    ''' treat as empty.
    ''' </summary>
    Public ReadOnly Property GetUniqueContainerName(ByVal FingerPrint As String) As String
        Get
            On Error Resume Next
            If uclast <> "" And FingerPrintUC <> "" Then
                If FingerPrint = FingerPrintUC Then
                    Return uclast
                End If
            End If
            Dim LicServ As Object = CreateObject("SelravioCertInstaller.aloPKCS7")
            Dim licServOk As Boolean = False
            Err.Clear()
            If LicServ.info > 0 Then
                If Err.Number = 0 Then licServOk = True
            End If
            If licServOk = False Then LicServ = CreateObject("aloahacsp.PKCS7")
            Err.Clear()
            If LicServ.info > 0 Then
                If Err.Number = 0 Then licServOk = True
            End If
            Err.Clear()
            If LicServ.info > 0 Then
                If Err.Number = 0 Then licServOk = True
            End If
            If licServOk = True Then
                Dim ret As String = LicServ.GetUniqueContainerName(FingerPrint)
                If ret <> "" Then uclast = ret : FingerPrintUC = FingerPrint
                Return ret
            End If
            LicServ = Nothing
            Err.Clear()
        End Get
    End Property
    ''' <summary>
    ''' Signs through an external COM signing object, but only for a container name containing the
    ''' required prefix and non-empty data. It writes the data to a temp file, asks the object for a
    ''' signature file, reads that file and deletes both files. Any miss along the way returns an
    ''' empty array.
    ''' </summary>
    Public ReadOnly Property CMS_SelravioSignature(Data() As Byte, _
                                        Optional ByVal UniqueContainerName As String = "", _
                                        Optional ByVal HashType As Integer = HashTypes.SHA1, _
                                        Optional ByVal Detached As Boolean = False, _
                                        Optional ByVal FileName As String = "") As Byte()
        Get
            On Error Resume Next
            Dim LicServ As Object = CreateObject("SelravioCertInstaller.aloPKCS7")
            Dim licServOk As Boolean = False
            Dim tmp As String = TempFolder
            Dim myTempFile As String = TempFolder
            Dim retArr() As Byte = {}
            Dim RetbOOL As Boolean = False
            Dim retPath As String = ""
            If InStr(LCase(UniqueContainerName), "selravio_") > 0 And Data.Length > 0 Then
                Err.Clear()
                If LicServ.info > 0 Then
                    If Err.Number = 0 Then licServOk = True
                End If
                If licServOk = False Then LicServ = CreateObject("aloahacsp.PKCS7")
                Err.Clear()
                If LicServ.info > 0 Then
                    If Err.Number = 0 Then licServOk = True
                End If
                Err.Clear()
                If LicServ.info > 0 Then
                    If Err.Number = 0 Then licServOk = True
                End If
                If licServOk = True Then
                    ' Only the last path segment is kept, and a name without a dot is dropped.
                    ' Example: C:\docs\a.pdf becomes the temp folder plus a.pdf, while
                    ' C:\docs\readme falls back to a generated temp file name.
                    If InStr(FileName, "\") > 0 Then FileName = Split(FileName, "\")(UBound(Split(FileName, "\")))
                    If InStr(FileName, ".") = 0 Then FileName = ""
                    If Trim(FileName) <> "" Then
                        If tmp <> "" Then
                            If Right(tmp, 1) <> "\" Then tmp = tmp & "\"
                            myTempFile = tmp & FileName
                        Else
                            myTempFile = System.IO.Path.GetTempFileName()
                        End If
                    Else
                        myTempFile = System.IO.Path.GetTempFileName()
                    End If

                    ' GetTempFileName creates an empty file, and a same-named file may already
                    ' exist, so the target is deleted before the data is written.
                    If File.Exists(myTempFile) = True Then File.Delete(myTempFile)
                    File.WriteAllBytes(myTempFile, Data)

                    If File.Exists(myTempFile) = True Then
                        RetbOOL = Detached
                        retPath = LicServ.create_P7x(myTempFile, UniqueContainerName, RetbOOL, True)
                        If retPath <> "" Then
                            If File.Exists(retPath) = True Then
                                retArr = File.ReadAllBytes(retPath)
                                File.Delete(retPath)
                            End If
                        End If
                        File.Delete(myTempFile)
                    End If
                End If
            End If
            LicServ = Nothing
            Err.Clear()
            Return retArr
        End Get
    End Property
    ''' <summary>
    ''' Copies the PIN into a SecureString and builds CSP parameters from the provider type and name
    ''' of the certificate's RSA key, then opens that key with them. It returns True once the
    ''' provider is constructed. An empty PIN, a certificate without a private key, or any
    ''' exception, including a key that is not a CSP RSA key, gives False. The caller's PIN string
    ''' is cleared on every path.
    ''' </summary>
    Private Function Logon2Card(ByRef cert As X509Certificate2, ByRef PIN As String) As Boolean
        Logon2Card = False
        Dim cspParams As CspParameters = New CspParameters()
        Dim rsaCsr As RSACryptoServiceProvider = New RSACryptoServiceProvider()
        Dim sec As System.Security.SecureString = Nothing
        Try
            If PIN.Length > 0 AndAlso cert.HasPrivateKey = True Then
                rsaCsr = CType(cert.PrivateKey, RSACryptoServiceProvider)
                cspParams = New CspParameters(rsaCsr.CspKeyContainerInfo.ProviderType, rsaCsr.CspKeyContainerInfo.ProviderName)
                cspParams.KeyNumber = 1
                cspParams.Flags = CspProviderFlags.UseDefaultKeyContainer
                sec = New System.Security.SecureString()
                For Each c As Char In PIN
                    sec.AppendChar(c)
                Next
                cspParams.KeyPassword = sec
                PIN = ""
                rsaCsr = New RSACryptoServiceProvider(cspParams)
                Return True
            End If
        Catch ex As Exception
            PIN = ""
        End Try

        PIN = ""
    End Function
    ''' <summary>
    ''' Signs Data as CMS with the first certificate of the collection, prompting through
    ''' AllChoosenCerts in signature mode when no usable certificate was passed. For SHA256 with a
    ''' private key whose container name has the required prefix, the COM signing property does the
    ''' work. Otherwise SignedCms signs with a signing time, a document name and description
    ''' attributes, including the whole chain and retrying with only the end certificate. It returns
    ''' an empty array when every attempt fails.
    ''' </summary>
    Public ReadOnly Property CMS_Signature(Data() As Byte, _
            Optional SignerCertificateCollection As X509Certificate2Collection = Nothing, _
            Optional HashType As Integer = HashTypes.SHA1, _
            Optional Detached As Boolean = False, _
            Optional FileName As String = "", _
            Optional Comment As String = "") As Byte()
        Get
            On Error Resume Next
            Dim cInfo As New ContentInfo(Data)
            Dim CertExt As X509ExtensionCollection
            Dim cms As SignedCms = Nothing
            Dim Signer As CmsSigner = Nothing
            Dim signPKCS7 As Byte() = {}
            Dim DigestOid As Oid = Nothing
            Dim P7Type As New Oid("1.2.840.113549.1.7.1")
            Dim P7Attachment As New Oid("1.2.840.113549.1.7.2")
            Dim UniqueContainerName As String = ""
            Dim RSAProv As RSACryptoServiceProvider = Nothing
            Dim CSPKE As CspKeyContainerInfo = Nothing
            Dim RetAloaSignature() As Byte = {}
            Dim SelravioSignatureDone As Boolean = False
            Dim PrintedFileName As String = ""
            Dim Ch As X509Chain = Nothing
            P7Type = P7Attachment
            Dim retFinalLocal() As Byte = signPKCS7
            Err.Clear()
            ' Empty Data falls back to reading FileName. If that also reads as empty, the file is
            ' copied to a temp file and the copy is read, then deleted.
            If (Data.Length = 0) Or (cInfo.Content.Length = 0) Then
                If Err.Number = 0 Then
                    If FileName <> "" Then
                        If File.Exists(FileName) = True Then
                            Data = File.ReadAllBytes(FileName)
                            If Data.Length > 0 Then
                                cInfo = Nothing
                                cInfo = New ContentInfo(Data)
                            Else
                                PrintedFileName = System.IO.Path.GetTempFileName()
                                If PrintedFileName <> "" Then
                                    File.Copy(FileName, PrintedFileName, True)
                                    If File.Exists(PrintedFileName) = True Then
                                        Err.Clear()
                                        Data = File.ReadAllBytes(PrintedFileName)
                                        If Data.Length > 0 Then
                                            cInfo = Nothing
                                            cInfo = New ContentInfo(Data)
                                        End If
                                        File.Delete(PrintedFileName)
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            '***********************************************************************************

            If SignerCertificateCollection Is Nothing Then
                SignerCertificateCollection = AllChoosenCerts("10", True)
            End If

            Err.Clear()
            ' Indexing an empty collection raises. Resume Next enters the block and Err.Number is
            ' set, so the user is prompted for a signing certificate in that case too.
            If SignerCertificateCollection(0).SerialNumber <> "" Then
                If Err.Number <> 0 Then
                    SignerCertificateCollection = AllChoosenCerts("10", True)
                End If
            Else
                SignerCertificateCollection = AllChoosenCerts("10", True)
            End If
            Err.Clear()
            Signer = New CmsSigner(SubjectIdentifierType.IssuerAndSerialNumber _
                , SignerCertificateCollection(0))
            ' If the issuer-and-serial form of the signer cannot be built, the constructor that
            ' takes only the certificate is tried instead.
            If Signer Is Nothing Or Err.Number <> 0 Then
                Err.Clear()
                Signer = New CmsSigner(SignerCertificateCollection(0))

            End If
            Select Case HashType
                Case HashTypes.SHA1
                    DigestOid = New Oid("1.3.14.3.2.26")
                    ' Only SHA1 and SHA256 write the HashName value, to the user key and both
                    ' machine keys. A missing key makes OpenSubKey return Nothing, the SetValue
                    ' call then raises, and Resume Next skips that write.
                    Registry.CurrentUser.OpenSubKey("Software\Selravio\CSP", True).SetValue("HashName", "SHA1")
                    Registry.LocalMachine.OpenSubKey("Software\Selravio\CSP", True).SetValue("HashName", "SHA1")
                    Registry.LocalMachine.OpenSubKey("Software\Wow6432Node\Selravio\CSP", True).SetValue("HashName", "SHA1")
                Case HashTypes.SHA256
                    DigestOid = New Oid("2.16.840.1.101.3.4.2.1")
                    Registry.CurrentUser.OpenSubKey("Software\Selravio\CSP", True).SetValue("HashName", "SHA256")
                    Registry.LocalMachine.OpenSubKey("Software\Selravio\CSP", True).SetValue("HashName", "SHA256")
                    Registry.LocalMachine.OpenSubKey("Software\Wow6432Node\Selravio\CSP", True).SetValue("HashName", "SHA256")
                Case HashTypes.SHA384
                    DigestOid = New Oid("2.16.840.1.101.3.4.2.2")
                Case HashTypes.RIPEMD160
                    DigestOid = New Oid("1.3.36.3.2.1")
                Case HashTypes.SHA512
                    DigestOid = New Oid("2.16.840.1.101.3.4.2.3")
                Case Else
                    DigestOid = New Oid("1.3.14.3.2.26")
            End Select
            SelravioSignatureDone = False
            Err.Clear()
            If HashType = HashTypes.SHA256 Then
                If Signer.Certificate.HasPrivateKey = True Then


                    ' The COM lookup and the key's own container name are each tried twice, in
                    ' alternation, until one gives a non-empty name.
                    If Trim(UniqueContainerName) = "" Then
                        UniqueContainerName = GetUniqueContainerName(Signer.Certificate.Thumbprint)
                    End If
                    If Trim(UniqueContainerName) = "" Then
                        ' A private key that is not an RSA CSP key makes this assignment raise.
                        ' The error stays pending and blocks the COM path in the test below.
                        RSAProv = Signer.Certificate.PrivateKey
                        CSPKE = RSAProv.CspKeyContainerInfo
                        UniqueContainerName = CSPKE.UniqueKeyContainerName
                    End If
                    If Trim(UniqueContainerName) = "" Then
                        UniqueContainerName = GetUniqueContainerName(Signer.Certificate.Thumbprint)
                    End If
                    If Trim(UniqueContainerName) = "" Then
                        RSAProv = Signer.Certificate.PrivateKey
                        CSPKE = RSAProv.CspKeyContainerInfo
                        UniqueContainerName = CSPKE.UniqueKeyContainerName
                    End If

                    ' A pending error from the container lookups disables the COM path, even when
                    ' the name has the prefix.
                    If InStr(LCase(UniqueContainerName), "selravio_") > 0 And Err.Number = 0 Then
                        If InStr(LCase(UniqueContainerName), "selravio_") > 0 Then
                            RetAloaSignature = CMS_SelravioSignature(Data, UniqueContainerName, HashType, Detached, FileName)
                            If RetAloaSignature.Length > 1 Then
                                SelravioSignatureDone = True
                                signPKCS7 = RetAloaSignature
                                retFinalLocal = signPKCS7
                            End If
                        End If
                    End If
                End If
            End If

            If SelravioSignatureDone = False Then
                Signer.DigestAlgorithm = DigestOid
                Signer.SignedAttributes.Add(New Pkcs9SigningTime(DateTime.Now))
                If FileName <> "" Then
                    ' Keeps the leaf of either kind of path for the document-name attribute; for
                    ' example, C:\a\b.txt and /a/b.txt both become b.txt.
                    If InStr(FileName, "\") > 0 Then FileName = Split(FileName, "\")(UBound(Split(FileName, "\")))
                    If InStr(FileName, "/") > 0 Then FileName = Split(FileName, "/")(UBound(Split(FileName, "/")))
                End If
                If FileName <> "" Then
                    Signer.SignedAttributes.Add(New Pkcs9DocumentName(FileName))
                    If Comment = "" Then Signer.SignedAttributes.Add(New Pkcs9DocumentDescription(FileName))

                End If
                If Trim(Comment) = "" Then Comment = FileName
                If Comment <> "" Then Signer.SignedAttributes.Add(New Pkcs9DocumentDescription(Comment))

                ' An error raised while the attributes were being added skips signing entirely,
                ' and the empty array from the start is returned.
                If Err.Number = 0 Then
                    Signer.IncludeOption = X509IncludeOption.WholeChain
                    Err.Clear()

                    cms = New SignedCms(cInfo, Detached)
                    ' Passing True for silent means no UI is shown. A key that needs a prompt
                    ' makes the call fail, which sends control to the end-certificate retry.
                    cms.ComputeSignature(Signer, True)
                    If Err.Number = 0 Then
                        signPKCS7 = cms.Encode()
                        retFinalLocal = signPKCS7
                    Else
                        If Trim(LastError) = "" Then LastError = Err.Description
                        Err.Clear()
                        LastError = ""

                        ' Signing is retried with only the end certificate, covering the case
                        ' where including the whole chain failed.
                        Signer.IncludeOption = X509IncludeOption.EndCertOnly
                        Err.Clear()

                        cms = New SignedCms(cInfo, Detached)
                        cms.ComputeSignature(Signer, True)
                        If Err.Number = 0 Then
                            signPKCS7 = cms.Encode()
                            retFinalLocal = signPKCS7
                        Else
                            If Trim(LastError) = "" Then LastError = Err.Description
                        End If
                    End If
                End If
            End If

            Signer = Nothing
            Err.Clear()
            '*********************************************************************

            Return retFinalLocal
        End Get
    End Property

    ''' <summary>
    ''' Sends an already computed hash to a COM provider for signing with the certificate whose
    ''' thumbprint is given. Spaces are removed and letters uppercased, so "ab cd" becomes "ABCD".
    ''' The hash length picks the algorithm code sent along: 16, 20, 32, 36, 48 and 64 bytes each
    ''' map to their own code, and any other length gets the code used for 20. An empty thumbprint
    ''' returns Nothing without creating the provider.
    ''' </summary>
    Public ReadOnly Property AloahasignHASH_BA(ByVal CertificateThumbPrint As String, ByVal inputHASH() As Byte) As Byte()
        Get
            On Error Resume Next
            Dim iCert As Integer = 0
            Dim iCert_no As Integer = 1
            Dim alg As Integer = 1
            Dim sigLen As Byte = 0L
            Dim errored As Integer = -1
            Dim operr As String = ""
            Dim ErrVal() As Byte = {}
            CertificateThumbPrint = Replace(UCase(CertificateThumbPrint), " ", "")
            If CertificateThumbPrint <> "" Then
                Dim obj As Object = CreateObject("SelravioCertinstaller.provider")
                ' sigLen is a Byte, so a hash longer than 255 bytes overflows. Resume Next leaves
                ' it 0, which falls into Case Else.
                sigLen = inputHASH.Length
                Select Case sigLen
                    Case 16
                        alg = 2
                    Case 20
                        alg = 1
                    Case 32
                        alg = 4
                    Case 48
                        alg = 5
                    Case 64
                        alg = 6
                    Case 36
                        alg = 3
                    Case Else
                        alg = 1
                End Select
                iCert = 0
                ' Asks the provider about certificate indexes 0 to 2. A match needs a non-negative
                ' return and operr equal to the thumbprint, ignoring case and spaces.
                Do
                    operr = ""
                    errored = obj.findCertificate(CertificateThumbPrint, 2, iCert, operr, ErrVal)
                    If errored > -1 Then
                        If operr <> "" Then
                            If LCase(Trim(Replace(operr, " ", ""))) = LCase(Trim(Replace(CertificateThumbPrint, " ", ""))) Then
                                iCert_no = iCert
                                Exit Do
                            End If
                        End If
                    End If
                    iCert = iCert + 1
                Loop While iCert <= 2
                iCert_no = obj
                AloahasignHASH_BA = obj.signHASH_BA(CertificateThumbPrint, iCert_no, inputHASH, 1, alg, 1)
                ' The provider is disconnected before its reference is released.
                obj.disconnect()
                obj = Nothing
            End If
            Err.Clear()
        End Get
    End Property
#End Region
End Module
End Namespace
