Imports System.IO.Compression
Imports System.Net
Imports System.Text
Imports System.Threading
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Security.Principal

Imports Microsoft.Win32
Imports System.Security

Namespace PKCS7Crypter
#Region "Licensing Stuff"
''' <summary>
''' Turns a six-field serial structure into a Base32 license key and back, using a salt-derived
''' Rijndael key. It also decides whether a key is valid, expired or blocklisted, sums licensed
''' users over a list of keys, keeps a trial window in the registry and stores encrypted key lists
''' per product there. Most members run under On Error Resume Next, so failures show up as zero,
''' empty or False results rather than exceptions.
''' </summary>
Friend Class LicKey

#Region "General Vars"
    ''' <summary>
    ''' Within this class the constant only sets how many passes the registry setter makes when
    ''' collapsing doubled commas; IsEvalVersion compares against its own literal.
    ''' </summary>
    Private Const AllowedEvalDays As Integer = 10
    ''' <summary>
    ''' IsEnabled gates every serial getter, TodayDays, KeyCode and DecryptSerial. It starts False
    ''' and becomes True in the constructor only when the matching salt text is passed, or later
    ''' when LicenseProduct, LicenseValid or LicensedUser switch it on.
    ''' </summary>
    Private IsEnabled As Boolean = False, ProductClass As String = "Selravio"
    ''' <summary>
    ''' Field initializers run in declaration order before the constructor body, so creating an
    ''' instance evaluates IsEvalVersion and may write the trial-start registry values. IsEvalCache
    ''' is initialized further down, which resets the cache this call just filled.
    ''' </summary>
    Private _isEvaluation As Boolean = IsEvalVersion
    Private IsElevatedCache As String = ""
    ''' <summary>
    ''' Working copy of the serial that the ProductID, SerialNo, ProductUsers, OptValue and
    ''' IssueValue getters read. KeyCode's setter, DecryptSerial and the constructor overwrite it,
    ''' so any validation call changes what these getters report.
    ''' </summary>
    Private Serial As SerialInf
    ''' <summary>
    ''' Key material for the Rijndael step, built from the salt by GenKey; it stays Nothing on a
    ''' disabled instance until the Salt property is set.
    ''' </summary>
    Private SecretKey As String
    Private SecretSalt As String
    ''' <summary>
    ''' One-entry caches: checking the same key again (compared trimmed and uppercased) returns the
    ''' stored result without decrypting, broadcasting or a DNS query.
    ''' </summary>
    Private LicenseValidCache As Boolean = False, LicenseValidKey As String = ""
    Private LicenseBlockedCache As Boolean = False, LicenseBlockedKey As String = ""
    Private IsEvalCache As String = ""
    Private _LastError As String = ""
    ''' <summary>
    ''' Memo for DecryptSerial: the last key text and its decoded structure, reused only when the
    ''' stored serial number is above zero.
    ''' </summary>
    Private LastDecryptedSerial As String = ""
    Private LastDecrypedSerialStructure As New SerialInf
    ''' <summary>
    ''' Day zero for every day count in this class; IssueDate and OptVal in the serial are stored as
    ''' days after this date.
    ''' </summary>
    Public Const BaseDate As Date = #11/15/2014#

#End Region

#Region "Constructors"
    ''' <summary>
    ''' Only a caller passing the exact salt text (compared trimmed and case-insensitively) gets an
    ''' enabled instance with a derived SecretKey. Any other argument, including the default, leaves
    ''' the instance disabled, so its serial getters return zero and KeyCode returns an empty
    ''' string.
    ''' </summary>
    Sub New(Optional ByVal TodayDateString As String = "")
        Dim SaltString As String = ""
        If SecretSalt = "" Then
            SecretSalt = "YOUR_SECRET_SALT"
        End If
        If ProductClass = "" Then
            ProductClass = "Selravio"
        End If
        If LCase(Trim(TodayDateString)) = LCase(Trim("YOUR_SECRET_SALT")) Then
            IsEnabled = True
        Else
            IsEnabled = False
        End If
        Serial = New SerialInf
        Serial.Serial = 0
        Serial.ProdID = 0
        Serial.OptVal = 0
        Serial.UserCount = 0
        Serial.CheckSum = 0
        ' TodayDays already sees the IsEnabled value set above, so an enabled instance starts with
        ' today's day offset as its issue day while a disabled one starts with zero.
        Serial.IssueDate = TodayDays
        If (IsEnabled = True) Then
            ' The salt and product class are repeated three times, and GenKey then keeps only the
            ' first 32 characters (256 bits divided by 8), padding only if the concatenation were
            ' shorter.
            SaltString = SecretSalt & ProductClass & SecretSalt & ProductClass & SecretSalt & ProductClass
            SecretKey = GenKey(SaltString, 256)
        End If
        Err.Clear()
    End Sub
#End Region

#Region "General Functions"
    ''' <summary>
    ''' Default (indexed) property: the trimmed key is searched as a case-insensitive substring of
    ''' the packed list, so any key text that occurs anywhere inside it counts as listed; blank keys
    ''' return False.
    ''' </summary>
    Default Public ReadOnly Property IsKeyBlacklisted(ByVal Key2Check As String) As Boolean
        Get
            On Error Resume Next
            Dim BlackList As String = "SDYWE4KYCKHRQYO6TC3YRAFWFE"
            Dim IsListed As Boolean = False
            Key2Check = Trim(Key2Check)
            If Trim(Key2Check) <> "" Then
                If InStr(LCase(Trim(BlackList)), LCase(Trim(Key2Check))) > 0 Then
                    IsListed = True
                End If
            End If
            Err.Clear()
            Return IsListed
        End Get
    End Property

    Public Shared ReadOnly Property Calling_exe As String
        Get
            On Error Resume Next
            Return LiceHelper.CallingExeName
        End Get
    End Property

    Public Shared ReadOnly Property StartDate As Date
        Get
            Return BaseDate
        End Get
    End Property

    ''' <summary>
    ''' The setter keeps the first error: a new message replaces the stored one only when nothing is
    ''' stored or the new value is blank. Example: setting "A" then "B" leaves "A"; setting ""
    ''' clears it, and a later "B" is then kept.
    ''' </summary>
    Public Property LastError As String
        Get
            On Error Resume Next
            Return _LastError
        End Get
        Set(ByVal value As String)
            On Error Resume Next
            If Trim(value) = "" Or Trim(_LastError) = "" Then
                _LastError = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns the absolute whole-day distance between now (shifted by HourOffset hours) and
    ''' BaseDate, so dates on either side give a positive count. Example: on 25 Nov 2014 with no
    ''' offset the result is 10. If the shifted calculation raises an error, the unshifted count is
    ''' used instead.
    ''' </summary>
    Public Shared ReadOnly Property Days(Optional ByVal HourOffset As Double = 0) As Long
        Get
            On Error Resume Next
            Err.Clear()
            Dim Interval As DateInterval = DateInterval.Day
            Dim CurrentTime As Date = Now
            Dim DayCount As Long = Math.Abs(DateDiff(Interval, CurrentTime.AddHours(HourOffset), BaseDate))
            If Err.Number <> 0 Then
                DayCount = Math.Abs(DateDiff(DateInterval.Day, Now, BaseDate))
            End If
            Return DayCount
        End Get
    End Property

    ''' <summary>
    ''' Dates before BaseDate are clamped to it first, so they yield 0 instead of a positive
    ''' distance back in time.
    ''' </summary>
    Public Shared ReadOnly Property Days(ByVal InputDate As Date, Optional ByVal HourOffset As Double = 0) As Long
        Get
            On Error Resume Next
            If InputDate < BaseDate Then
                InputDate = BaseDate
            End If
            Err.Clear()
            Dim DayCount As Long = Math.Abs(DateDiff(DateInterval.Day, InputDate.AddHours(HourOffset), BaseDate))
            If Err.Number <> 0 Then
                DayCount = Math.Abs(DateDiff(DateInterval.Day, InputDate, BaseDate))
            End If
            Return DayCount
        End Get
    End Property

    ''' <summary>
    ''' Inverse of Days: adds the day count to BaseDate. Only a positive HourOffset is applied; zero
    ''' or negative offsets are ignored. Example: Days = 10 gives 25 Nov 2014.
    ''' </summary>
    Public Shared ReadOnly Property DateFromDaysFromBaseDate(ByVal Days As Long, Optional ByVal HourOffset As Double = 0) As Date
        Get
            Dim StartDay As Date = BaseDate
            Dim Result As Date = StartDay.AddDays(Days)
            If HourOffset > 0 Then
                Result = Result.AddHours(HourOffset)
            End If
            Return Result
        End Get
    End Property

    ''' <summary>
    ''' Same calculation as DateFromDaysFromBaseDate, returned as day.month.year text with dots; for
    ''' example 10 becomes "25.11.2014".
    ''' </summary>
    Public Shared ReadOnly Property DateFromDaysFromBaseDateSTR(ByVal Days As Long, Optional ByVal HourOffset As Double = 0) As String
        Get
            Dim StartDay As Date = BaseDate
            Dim Result As Date = StartDay.AddDays(Days)
            If HourOffset > 0 Then
                Result = Result.AddHours(HourOffset)
            End If
            Return Result.ToString("dd.MM.yyyy")
        End Get
    End Property

    ''' <summary>
    ''' Builds an enabled checker, reads the stored key list for the given product and counts users
    ''' across it with no product filter, so the first valid key's product decides which keys count.
    ''' Nothing or blank in the registry gives 0; during the trial window LicensedUser answers 9999.
    ''' </summary>
    Public Shared ReadOnly Property LicensedUserFromRegistry(ByVal ProductName As Products) As Long
        Get
            On Error Resume Next
            Dim Checker As New LicKey("YOUR_SECRET_SALT")
            Dim KeysCSV As String = Checker.RegistryLicenseCSV(ProductName)
            Dim UserCount As Long = 0
            If KeysCSV Is Nothing Then
                KeysCSV = ""
            End If
            If Trim(KeysCSV) <> "" Then
                UserCount = Checker.LicensedUser(KeysCSV, Products.unknown)
            End If
            Err.Clear()
            Return UserCount
        End Get
    End Property

    ''' <summary>
    ''' Returns True during the trial window. Otherwise product lists are read from the registry in
    ''' a fixed order until one is non-empty. KeysCSV is never cleared, so after the first non-empty
    ''' list no later product is read, and the remaining blocks only recount that same list. The
    ''' enum member with value 3 is not part of this chain.
    ''' </summary>
    Public Shared ReadOnly Property IsAnythingLicensed As Boolean
        Get
            On Error Resume Next
            Dim Checker As New LicKey("YOUR_SECRET_SALT")
            Dim IsLicensed As Boolean = False
            Dim KeysCSV As String = ""
            If Not IsLicensed Then
                IsLicensed = Checker.IsEvalVersion
            End If
            If Not IsLicensed Then
                If Trim(KeysCSV) = "" And Not IsLicensed Then
                    KeysCSV = Checker.RegistryLicenseCSV(Products.ZUGFeRD)
                End If
                If Trim(KeysCSV) <> "" Then
                    If Checker.LicensedUser(KeysCSV, Products.unknown) > 0 Then
                        IsLicensed = True
                    End If
                End If
                If Trim(KeysCSV) = "" And Not IsLicensed Then
                    KeysCSV = Checker.RegistryLicenseCSV(Products.ZUGFeRDsdk)
                End If
                If Trim(KeysCSV) <> "" Then
                    If Checker.LicensedUser(KeysCSV, Products.unknown) > 0 Then
                        IsLicensed = True
                    End If
                End If
                If Trim(KeysCSV) = "" And Not IsLicensed Then
                    KeysCSV = Checker.RegistryLicenseCSV(Products.PDFCrypter)
                End If
                If Trim(KeysCSV) <> "" Then
                    If Checker.LicensedUser(KeysCSV, Products.unknown) > 0 Then
                        IsLicensed = True
                    End If
                End If
                If Trim(KeysCSV) = "" And Not IsLicensed Then
                    KeysCSV = Checker.RegistryLicenseCSV(Products.PDFViewer)
                End If
                If Trim(KeysCSV) <> "" Then
                    If Checker.LicensedUser(KeysCSV, Products.unknown) > 0 Then
                        IsLicensed = True
                    End If
                End If
                If Trim(KeysCSV) = "" And Not IsLicensed Then
                    KeysCSV = Checker.RegistryLicenseCSV(Products.secureZIP)
                End If
                If Trim(KeysCSV) <> "" Then
                    If Checker.LicensedUser(KeysCSV, Products.unknown) > 0 Then
                        IsLicensed = True
                    End If
                End If
                If Trim(KeysCSV) = "" And Not IsLicensed Then
                    KeysCSV = Checker.RegistryLicenseCSV(Products.SSLMapper)
                End If
                If Trim(KeysCSV) <> "" Then
                    If Checker.LicensedUser(KeysCSV, Products.unknown) > 0 Then
                        IsLicensed = True
                    End If
                End If
                If Trim(KeysCSV) = "" And Not IsLicensed Then
                    KeysCSV = Checker.RegistryLicenseCSV(Products.Mail)
                End If
                If Trim(KeysCSV) <> "" Then
                    If Checker.LicensedUser(KeysCSV, Products.unknown) > 0 Then
                        IsLicensed = True
                    End If
                End If
                If Trim(KeysCSV) = "" And Not IsLicensed Then
                    KeysCSV = Checker.RegistryLicenseCSV(Products.Timestamper)
                End If
                If Trim(KeysCSV) <> "" Then
                    If Checker.LicensedUser(KeysCSV, Products.unknown) > 0 Then
                        IsLicensed = True
                    End If
                End If
                If Trim(KeysCSV) = "" And Not IsLicensed Then
                    KeysCSV = Checker.RegistryLicenseCSV(Products.EnecSysMonitor)
                End If
                If Trim(KeysCSV) <> "" Then
                    If Checker.LicensedUser(KeysCSV, Products.unknown) > 0 Then
                        IsLicensed = True
                    End If
                End If
            End If
            Err.Clear()
            Return IsLicensed
        End Get
    End Property

    ''' <summary>
    ''' IntPtr.Size reports the bitness of the current process, not of Windows; RegistryLicenseCSV
    ''' uses it to choose between the plain and the Wow6432Node registry path.
    ''' </summary>
    Public Function WindowsRunningMode() As Integer
        On Error Resume Next
        If IntPtr.Size = 8 Then
            Return 64
        Else
            Return 32
        End If
        Err.Clear()
    End Function

    ''' <summary>
    ''' Today's day offset from BaseDate as a 16-bit value. A disabled instance reports 0, which
    ''' also becomes the issue day of the rejected-key placeholder in DecryptSerial.
    ''' </summary>
    ReadOnly Property TodayDays As UInt16
        Get
            If (IsEnabled = True) Then
                Return (DateDiff(DateInterval.Day, BaseDate, Now()))
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' A new Random seeded from the clock on each read; Next(1, 65535) excludes its upper bound, so
    ''' results lie in 1 to 65534.
    ''' </summary>
    ReadOnly Property RandomUINT16 As UInt16
        Get
            On Error Resume Next
            Dim rRand As Random
            rRand = New Random()
            RandomUINT16 = rRand.Next(1, 65535)
            rRand = Nothing
        End Get
    End Property

    ''' <summary>
    ''' True only when the current token is in the built-in Administrators role, which under UAC
    ''' requires an elevated process; together with IsSystem it decides whether HKLM is written.
    ''' </summary>
    Friend Function IsRunAsAdmin() As Boolean
        On Error Resume Next
        Dim identity As WindowsIdentity = WindowsIdentity.GetCurrent()
        Dim principal As New WindowsPrincipal(identity)

        Return principal.IsInRole(
         WindowsBuiltInRole.Administrator)
    End Function

    ''' <summary>
    ''' Enum values are not the product IDs inside a serial; ProductID2ProductName and
    ''' ProductName2ProductID map between them. Mostly ID = value + 10, except that values 6 and 7
    ''' map to IDs 17 and 16.
    ''' </summary>
    Public Enum Products
        unknown = 0
        ZUGFeRD = 1
        ZUGFeRDsdk = 2
        HyperV = 3
        PDFCrypter = 4
        secureZIP = 5
        PDFViewer = 6
        Mail = 7
        Timestamper = 8
        SSLMapper = 9
        EnecSysMonitor = 10
    End Enum
#End Region

#Region "Product Licensing"
    Public ReadOnly Property Integer2BinString(ByVal InputNumber As Integer) As String
        Get
            On Error Resume Next
            Return LiceHelper.Integer2BinString(InputNumber)
        End Get
    End Property

    Public ReadOnly Property Binary2Integer(ByVal BinString As String) As Integer
        Get
            On Error Resume Next
            Return LiceHelper.Binary2Integer(BinString)
        End Get
    End Property

    ''' <summary>
    ''' Maps the product ID decoded from a serial to the enum. IDs 11 to 20 are recognised;
    ''' everything else, including 0, gives unknown. Example: ID 14 yields the member with value 4.
    ''' </summary>
    Public ReadOnly Property ProductID2ProductName(ByVal ProductID As Integer) As Products
        Get
            On Error Resume Next
            ProductID2ProductName = Products.unknown
            Select Case ProductID
                Case 0 : ProductID2ProductName = Products.unknown : Exit Property
                Case 11 : ProductID2ProductName = Products.ZUGFeRD : Exit Property
                Case 12 : ProductID2ProductName = Products.ZUGFeRDsdk : Exit Property
                Case 13 : ProductID2ProductName = Products.HyperV : Exit Property
                Case 14 : ProductID2ProductName = Products.PDFCrypter : Exit Property
                Case 15 : ProductID2ProductName = Products.secureZIP : Exit Property
                Case 16 : ProductID2ProductName = Products.Mail : Exit Property
                Case 17 : ProductID2ProductName = Products.PDFViewer : Exit Property
                Case 18 : ProductID2ProductName = Products.Timestamper : Exit Property
                Case 19 : ProductID2ProductName = Products.SSLMapper : Exit Property
                Case 20 : ProductID2ProductName = Products.EnecSysMonitor : Exit Property
                Case Else : ProductID2ProductName = Products.unknown : Exit Property
            End Select
        End Get
    End Property

    ''' <summary>
    ''' A string cache ("true"/"false") makes the registry check run once per instance. The
    ''' first-use day is kept under the same value name in HKCU\Software and HKLM\Software. A
    ''' missing value (GetValue gives Nothing, which converts to 0) or a zero value is replaced by
    ''' today. Both copies are then aligned to the earlier day, so deleting one does not restart the
    ''' trial. HKLM is written only when running as admin or SYSTEM.
    ''' </summary>
    Public ReadOnly Property IsEvalVersion As Boolean
        Get
            On Error Resume Next
            Dim TodayDays As Integer = DateDiff(DateInterval.Day, BaseDate, Now())
            Dim SingleUserDate As Integer = 0, AdminInstallDays As Integer = 0, DiffDays As Integer = 0
            Dim IsEval As Boolean = False
            If Trim(IsEvalCache) = "true" Or Trim(IsEvalCache) = "false" Then
                If Trim(IsEvalCache) = "true" Then
                    Return True
                Else
                    Return False
                End If
            End If
            Err.Clear()
            SingleUserDate = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software").GetValue("69087cc2-3689-4d5f-a7a0-c569010c2122")
            If Err.Number <> 0 Or SingleUserDate = 0 Then
                SingleUserDate = TodayDays
                Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", True).SetValue("69087cc2-3689-4d5f-a7a0-c569010c2122", SingleUserDate)
            End If
            Err.Clear()
            AdminInstallDays = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software").GetValue("69087cc2-3689-4d5f-a7a0-c569010c2122")
            If Err.Number <> 0 Or AdminInstallDays = 0 Then
                AdminInstallDays = TodayDays
                If IsSystem() Or IsRunAsAdmin() Then Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software", True).SetValue("69087cc2-3689-4d5f-a7a0-c569010c2122", AdminInstallDays)
            End If
            Err.Clear()
            If SingleUserDate < AdminInstallDays Then
                AdminInstallDays = SingleUserDate
                If IsSystem() Or IsRunAsAdmin() Then Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software", True).SetValue("69087cc2-3689-4d5f-a7a0-c569010c2122", SingleUserDate)
            End If

            If AdminInstallDays < SingleUserDate Then
                SingleUserDate = AdminInstallDays
                Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", True).SetValue("69087cc2-3689-4d5f-a7a0-c569010c2122", AdminInstallDays)
            End If
            ' The trial lasts while the distance to the first-use day is 0 to 10 days. Example:
            ' first use on day 3650 and today 3658 gives 8, so evaluation; today 3661 gives 11, so
            ' the trial is over. Math.Abs makes a first-use day in the future count the same way.
            DiffDays = Math.Abs(TodayDays - SingleUserDate)
            If DiffDays < 11 Then
                IsEval = True
                IsEvalCache = "true"
            Else
                IsEval = False
                IsEvalCache = "false"
            End If

            Err.Clear()
            Return IsEval
        End Get
    End Property

    ''' <summary>
    ''' The MD5 of the key text (16 bytes) becomes the TripleDES key in ECB mode with the provider's
    ''' default padding. Input is taken as ASCII, so characters outside it are replaced before
    ''' encryption. Errors are swallowed and can leave an empty result; the output is Base64 text
    ''' that fits a registry string.
    ''' </summary>
    Private Shared Function Encrypt(ByVal stringToEncrypt As String, Optional ByVal key As String = "69087cc2-3689-4d5f-a7a0-c569010c2122") As String
        On Error Resume Next
        Dim EncryptedString As String = ""

        DES.Key = MD5Hash(key)
        DES.Mode = CipherMode.ECB
        Dim buffer As Byte() = Encoding.ASCII.GetBytes(stringToEncrypt)
        EncryptedString = Convert.ToBase64String(DES.CreateEncryptor().TransformFinalBlock(buffer, 0, buffer.Length))
        Return EncryptedString
    End Function

    ''' <summary>
    ''' Mirror of Encrypt with the same key derivation and mode. Any failure (bad Base64, wrong key,
    ''' bad padding) is caught and returns an empty string, which callers treat as nothing stored.
    ''' </summary>
    Private Shared Function Decrypt(ByVal encryptedString As String, Optional ByVal key As String = "69087cc2-3689-4d5f-a7a0-c569010c2122") As String
        Dim DecryptedString As String = ""
        Try
            DES.Key = MD5Hash(key)
            DES.Mode = CipherMode.ECB
            Dim buffer As Byte() = Convert.FromBase64String(encryptedString)
            DecryptedString = Encoding.ASCII.GetString(DES.CreateDecryptor().TransformFinalBlock(buffer, 0, buffer.Length))
        Catch e As Exception
        End Try
        Return DecryptedString
    End Function
    ''' <summary>
    ''' Shared providers: Encrypt and Decrypt set Key and Mode on this one instance before each use.
    ''' </summary>
    Private Shared DES As New TripleDESCryptoServiceProvider()
    Private Shared MD5 As New MD5CryptoServiceProvider()

    Private Shared Function MD5Hash(ByVal value As String) As Byte()
        On Error Resume Next
        Return MD5.ComputeHash(Encoding.ASCII.GetBytes(value))
    End Function

    ''' <summary>
    ''' Getter: the value name is the Base32 form of the enum member's name with '=' padding
    ''' removed. The machine-wide list is read first; a 64-bit process goes through Wow6432Node, so
    ''' both bitnesses read the same 32-bit view. When that value is missing, blank or errors, the
    ''' per-user copy is read. The text is decrypted with the GUID constant, and any failure or an
    ''' unknown product yields an empty string.
    ''' </summary>
    Property RegistryLicenseCSV(ByVal ProductName As Products) As String
        Get
            On Error Resume Next
            Dim FinalRegKey As String = ""
            Dim RegKey As String = ProductName.ToString()
            Dim XCache As Byte() = System.Text.ASCIIEncoding.ASCII.GetBytes(RegKey)
            Dim RegCache As String = ""
            Dim DecKey As String = ""
            Dim FinalRetKey As String = ""
            Err.Clear()
            If ProductName <> Products.unknown And RegKey <> "" And XCache.Length > 0 Then
                If Err.Number = 0 Then
                    FinalRegKey = Replace(Base32.ToBase32String(XCache, True), "=", "")
                    RegKey = ""
                    If FinalRegKey <> "" Then
                        Err.Clear()
                        If WindowsRunningMode() = 32 Then
                            ' If the subkey does not exist, OpenSubKey returns Nothing and
                            ' GetValue raises an error that On Error Resume Next skips. RegKey
                            ' then keeps the empty string set above, and the blank test below
                            ' falls through to HKCU.
                            RegKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Selravio", False).GetValue(FinalRegKey)
                        Else
                            RegKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Wow6432Node\Selravio", False).GetValue(FinalRegKey)
                        End If

                        If RegKey Is Nothing Then
                            Err.Clear()
                            RegKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Selravio", False).GetValue(FinalRegKey)
                        ElseIf Trim(RegKey) = "" Or Err.Number <> 0 Then
                            Err.Clear()
                            RegKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Selravio", False).GetValue(FinalRegKey)
                        End If
                        If Trim(RegKey) = "" Or Err.Number <> 0 Then
                            RegKey = ""
                        End If
                        If RegKey Is Nothing Then RegKey = ""
                        If RegKey <> "" Then
                            Err.Clear()
                            DecKey = Decrypt(RegKey, GUID)
                            If Trim(DecKey) = "" Or Err.Number <> 0 Then
                                DecKey = ""
                            End If
                            If DecKey Is Nothing Then DecKey = ""
                            If DecKey <> "" Then
                                FinalRetKey = DecKey
                            End If
                        End If
                    End If
                End If
            End If
            Err.Clear()
            Return FinalRetKey
        End Get
        Set(ByVal value As String)
            ' Setter: merges incoming keys into the stored list rather than replacing it, so keys
            ' are only ever added. Each incoming key is checked with DecryptSerial and
            ' LicenseProduct and blanked unless it decodes to a nonzero serial for this product;
            ' on a disabled instance both checks fail. These checks also overwrite Serial.
            On Error Resume Next
            Dim ValLines As String() = Split(Replace(value.ToUpper, " ", ""), ",")

            Dim ProductString As String = ProductName.ToString()
            Dim XCache As Byte() = System.Text.ASCIIEncoding.ASCII.GetBytes(ProductString)
            Dim FinalRegKey As String = ""
            Dim OneKey As String = ""
            Dim I As Integer = 0
            Dim EncKey As String = ""
            Dim Cache As Byte() = {}
            ' Reading the current list through the getter before filtering means the merged result
            ' keeps everything already stored.
            Dim ExistingSerial As String = RegistryLicenseCSV(ProductName)
            Dim OtherSerials As String() = Split(Replace(value, " ", ""), ",")
            If ExistingSerial Is Nothing Then ExistingSerial = ""
            Err.Clear()
            If OtherSerials.Length > 0 Then
                For I = LBound(OtherSerials) To UBound(OtherSerials)
                    Err.Clear()
                    If DecryptSerial(OtherSerials(I)).Serial > 0 Then
                        If Err.Number <> 0 Then
                            OtherSerials(I) = ""
                        Else
                            If LicenseProduct(OtherSerials(I)) <> ProductName Then
                                OtherSerials(I) = ""
                            End If
                        End If
                    Else
                        OtherSerials(I) = ""
                    End If
                Next I
            End If

            ' Rejected keys are blanked, not removed, so the join leaves runs of commas; ten
            ' passes of replacing ",," with "," shrink them. ValLines is re-split from the
            ' filtered text only when that text is non-empty.
            value = Join(OtherSerials, CStr(","))
            For I = 1 To AllowedEvalDays
                value = Replace(value, ",,", ",")
                value = Replace(value, " ", "")
            Next
            If value <> "" Then ValLines = Split(Replace(value.ToUpper, " ", ""), ",")
            Err.Clear()
            If ValLines.Length > 0 Then
                If Err.Number = 0 Then
                    For Each OneKey In ValLines
                        OneKey = Trim(OneKey.ToUpper)
                        If (OneKey <> "") Then
                            ' The duplicate test is a substring search in the uppercased existing
                            ' list, so a key that appears inside a longer stored key is also
                            ' skipped.
                            If InStr(ExistingSerial.ToUpper, OneKey) = 0 Then
                                ExistingSerial = ExistingSerial.ToUpper & "," & OneKey
                            End If
                        End If
                    Next
                End If
            End If

            If ExistingSerial <> "" Then
                ' Appending to an empty list produces a leading comma; up to three leading and
                ' trailing commas are stripped here.
                For I = 1 To 3
                    If Right(ExistingSerial, 1) = "," Then ExistingSerial = Left(ExistingSerial, Len(ExistingSerial) - 1)
                    If Left(ExistingSerial, 1) = "," Then ExistingSerial = Right(ExistingSerial, Len(ExistingSerial) - 1)
                Next
            End If

            If ExistingSerial <> "" Then
                FinalRegKey = Replace(Base32.ToBase32String(XCache, True), "=", "")

                ' The merged list is encrypted with the GUID constant and always written to HKCU.
                ' It goes to the machine-wide path only when elevated or running as SYSTEM, using
                ' the same bitness-dependent path the getter reads.
                EncKey = Encrypt(ExistingSerial, GUID)
                If EncKey <> "" Then
                    Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Selravio", True).SetValue(FinalRegKey, EncKey)
                    If IsRunAsAdmin() Or IsSystem() Then
                        If WindowsRunningMode() = 32 Then
                            Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Selravio", True).SetValue(FinalRegKey, EncKey)
                        Else
                            Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Wow6432Node\Selravio", True).SetValue(FinalRegKey, EncKey)
                        End If
                    End If
                End If
            End If
            Err.Clear()
        End Set
    End Property

    Public ReadOnly Property CallingExeName As String
        Get
            Return LiceHelper.CallingExeName
        End Get
    End Property

    ReadOnly Property LicenseProduct(ByVal LicKey As String) As Products
        Get
            On Error Resume Next
            ' With an empty key the product is inferred from the calling executable's name: three
            ' exact names enable the instance, and names containing either of two fragments map to
            ' the same product without enabling it. With a key, the instance must already be
            ' enabled, and the key must decode to a nonzero serial and pass LicenseValid. The
            ' product then comes from the ProductID left in Serial. The empty-key branch returns
            ' before calling LicenseValid, so the two properties do not recurse into each other.
            Dim CallingExe As String = Trim(LCase(Me.CallingExeName))
            If Trim(LicKey) = "" Then
                Select Case CallingExe
                    Case LCase(Trim("Selravio_ZUGFeRD_GUI.exe")) : IsEnabled = True : Return Products.ZUGFeRD
                    Case LCase(Trim("SelravioPDFEdit.exe")) : IsEnabled = True : Return Products.PDFViewer
                    Case LCase(Trim("SelravioPDFViewer.exe")) : IsEnabled = True : Return Products.PDFViewer
                    Case Else
                        If InStr(LCase(CallingExe), "aloahaworkflow") > 0 Then
                            Return Products.Mail
                        ElseIf InStr(LCase(CallingExe), "aloahamail") > 0 Then
                            Return Products.Mail
                        End If
                        Return Products.unknown
                End Select
            End If
            If Not IsEnabled Then Return Products.unknown
            If DecryptSerial(LicKey).Serial > 0 Then
                Dim isLicValid As Boolean = LicenseValid(LicKey)
                If Not isLicValid Then
                    Return Products.unknown
                End If
                Return ProductID2ProductName(ProductID)
            Else
                Return Products.unknown
            End If
        End Get
    End Property

    ''' <summary>
    ''' Used as the registry value name for the trial-start day and as the key text for encrypting
    ''' stored key lists.
    ''' </summary>
    Private Const GUID As String = "69087cc2-3689-4d5f-a7a0-c569010c2122"

    ReadOnly Property LicenseValid(ByVal LicKey As String) As Boolean
        Get
            ' During the trial every key, including garbage, counts as valid. Otherwise a cache
            ' hit returns the stored result, a blank key falls back to the calling executable, and
            ' a disabled instance returns False. For a real check the key is normalized and
            ' decoded through KeyCode, and all five serial fields must be above zero.
            On Error Resume Next
            Dim ExpireDays As Long = 0
            Dim SerNo As String = ""

            Dim ReturnValue As Boolean = False
            If IsEvalVersion Then
                ReturnValue = True
            ElseIf Trim(LicKey) <> "" And Trim(LicenseValidKey) <> "" And Trim(LicKey.ToUpper) = Trim(LicenseValidKey.ToUpper) Then
                ReturnValue = LicenseValidCache
            Else
                If Trim(LicKey) = "" Then
                    If LicenseProduct("") <> Products.unknown Then
                        ReturnValue = True
                        IsEnabled = True
                    End If
                ElseIf Not IsEnabled Then
                    ReturnValue = False
                Else
                    LicKey = Replace(Trim(LicKey), " ", "").ToUpper
                    If LicKey = "" Then
                        ReturnValue = False
                    Else
                        KeyCode = LicKey.ToUpper()
                        If SerialNo > 0 Then
                            SerNo = CStr(SerialNo)
                            If ProductID > 0 Then
                                If ProductUsers > 0 Then
                                    If OptValue > 0 Then
                                        If IssueValue > 0 Then
                                            ' OptVal is read here as the expiry day offset from
                                            ' BaseDate; the same field also carries option bits
                                            ' for OptionEnabled. ExpireDays counts days from now
                                            ' until that date. Example: OptVal 300 expires on 11
                                            ' Sep 2015; afterwards ExpireDays is negative and the
                                            ' key fails.
                                            ExpireDays = (DateDiff(DateInterval.Day, Now(), DateAdd(DateInterval.Day, CDbl(Serial.OptVal), BaseDate)))
                                            ' A passed expiry is ignored when OptVal exceeds 3650,
                                            ' so offsets above about ten years mark keys that
                                            ' never expire. Example: OptVal 4000 stays valid after
                                            ' its date has passed.
                                            If ExpireDays < 0 Then
                                                If Serial.OptVal > 3650 Then
                                                    ExpireDays = 3650 'OK, non-expiring key
                                                End If
                                            End If
                                            If ExpireDays > -1 Then
                                                'proper key
                                                ReturnValue = True
                                                LicenseValidCache = True
                                                LicenseValidKey = LicKey
                                                ' A valid key reports its serial number and this
                                                ' host's DNS name, then waits 99 ms before the
                                                ' blocklist lookup; a blocked serial turns the
                                                ' cached result to False.
                                                BroadcastInfo(SerNo & "_" & LiceHelper.HostNameDNS)
                                                Thread.Sleep(99)
                                                If LicenseBlocked(SerNo) Then
                                                    ReturnValue = False
                                                    LicenseValidCache = False
                                                    LicenseValidKey = LicKey
                                                End If
                                            Else
                                                ReturnValue = False
                                                LicenseValidCache = False
                                                LicenseValidKey = LicKey
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

                ' Last resort: any failed key is still accepted when the calling executable is
                ' recognised, and that key is then cached as valid.
                If ReturnValue = False Then
                    If LicenseProduct("") <> Products.unknown Then
                        ReturnValue = True
                        IsEnabled = True
                        LicenseValidCache = True
                        LicenseValidKey = LicKey
                    End If
                End If
            End If
            Err.Clear()
            Return ReturnValue
        End Get
    End Property
    ''' <summary>
    ''' Inform Selravio Server of Usage
    ''' </summary>
    ''' <param name="BroadCast_Info"></param>
    ''' <remarks></remarks>
    Private Sub BroadcastInfo(ByVal BroadCast_Info As String)
        On Error Resume Next
        ' The message has the form serial, underscore, host name; errors are cleared so a failed
        ' report never changes the validation result.
        LiceHelper.DoBroadcast(BroadCast_Info)
        Err.Clear()
    End Sub

    Private ReadOnly Property LicenseBlocked(ByVal LicKey As String) As Boolean
        Get
            ' The argument is the serial number as text, not the full key, and evaluation mode
            ' skips DNS entirely. Results are cached per instance and in shared LiceHelper fields,
            ' so a process queries a serial again only after a different serial was checked in
            ' between.
            On Error Resume Next
            Dim IsBlocked As String = ""
            Dim TestBlackList As String = ""

            Dim ReturnValue As Boolean = False
            LicKey = Replace(Trim(LicKey), " ", "").ToUpper
            If IsEvalVersion Then
                'NO dns checks
                ReturnValue = False
            ElseIf Trim(LicKey) <> "" And Trim(LicenseBlockedKey) <> "" And Trim(LicKey.ToUpper) = Trim(LicenseBlockedKey.ToUpper) Then
                ReturnValue = LicenseBlockedCache
            ElseIf LiceHelper.LastDNSKeyTested <> "" And LiceHelper.LastDNSKeyTested.ToUpper = LicKey.ToUpper Then
                ReturnValue = LiceHelper.LastDNSKeyResult
            Else
                If Trim(LicKey) <> "" Then
                    ' The zone's own name is probed first. If it does not resolve (offline, DNS
                    ' failure), the serial is treated as not blocked and that answer is cached.
                    ' Only when the probe answers is the serial-prefixed name queried, and only
                    ' the one answer compared below marks a block.
                    TestBlackList = DNSLookup("bl.blocklist.example")
                    If TestBlackList <> "" Then
                        IsBlocked = DNSLookup(LicKey & ".bl.blocklist.example")
                        If IsBlocked = "127.0.0.2" Then
                            ReturnValue = True
                        End If
                    End If
                End If
                LiceHelper.LastDNSKeyTested = LicKey
                LicenseBlockedKey = LicKey
                LiceHelper.LastDNSKeyResult = ReturnValue
                LicenseBlockedCache = ReturnValue
            End If
            Err.Clear()
            Return ReturnValue
        End Get
    End Property

    ReadOnly Property DNSLookup(ByVal HostName As String) As String
        Get
            ' On an error the property returns Nothing, which VB string comparison treats as equal
            ' to an empty string, so LicenseBlocked sees a failed lookup as no answer.
            On Error Resume Next
            Return LiceHelper.DNSLookup(HostName)
        End Get

    End Property

#End Region


    Function IsSystem() As Boolean
        ' True only when the process runs under the LocalSystem account; used next to IsRunAsAdmin
        ' to allow HKLM writes.
        On Error Resume Next
        Dim identity As WindowsIdentity = WindowsIdentity.GetCurrent()
        Dim principal As New WindowsPrincipal(identity)
        If identity.IsSystem Then
            Return True
        Else
            Return False
        End If
        Err.Clear()
    End Function
    ''' <summary>
    ''' Returns number of licensed users
    ''' </summary>
    ''' <param name="LicenseKeys_CSV">Comma or new line separated license keys in one string.</param>      
    ReadOnly Property LicensedUser(ByVal LicenseKeys_CSV As String, Optional ByVal ProductName As Products = Products.unknown) As Integer
        Get
            ' During the trial the count is fixed at 9999 without parsing the keys. Otherwise
            ' spaces and dashes are removed, CR and LF become commas, doubled commas are collapsed
            ' and up to three leading or trailing commas are trimmed. Example: "AB-CD" CR LF "EF"
            ' becomes "ABCD,,EF" and then "ABCD,EF".
            On Error Resume Next
            Dim LicenseKeys(-1) As String
            Dim OneKey As String = ""
            Dim OldEnable As Boolean = IsEnabled
            Dim CountedLicensedUsers As Integer = 0
            Dim X As Integer = 0, Y As Integer = 0
            Dim RetVal As Integer = 0
            If IsEvalVersion Then Return 9999
            RetVal = 0

            'Trim if needed unneccessary carriage return and comas!
            LicenseKeys_CSV = Trim(Replace(LicenseKeys_CSV, " ", ""))
            LicenseKeys_CSV = Trim(Replace(LicenseKeys_CSV, "-", ""))
            LicenseKeys_CSV = Trim(Replace(LicenseKeys_CSV, vbCr, ","))
            LicenseKeys_CSV = Trim(Replace(LicenseKeys_CSV, ",,", ","))
            LicenseKeys_CSV = Trim(Replace(LicenseKeys_CSV, vbLf, ","))
            LicenseKeys_CSV = Trim(Replace(LicenseKeys_CSV, ",,", ","))
            LicenseKeys_CSV = Trim(Replace(LicenseKeys_CSV, ",,", ","))

            For X = 1 To 3
                If Right(LicenseKeys_CSV, 1) = "," Then LicenseKeys_CSV = Left(LicenseKeys_CSV, Len(LicenseKeys_CSV) - 1)
                If Left(LicenseKeys_CSV, 1) = "," Then LicenseKeys_CSV = Right(LicenseKeys_CSV, Len(LicenseKeys_CSV) - 1)
            Next
            ' A shared cache keyed by the uppercase normalized list returns the previous count
            ' without decrypting, but only when that count was above zero, so lists that counted
            ' zero are checked again each time.
            If Trim((LiceHelper.LastLicenseKeysCSV.ToUpper)) <> "" And Trim((LicenseKeys_CSV.ToUpper)) <> "" And _
                Trim(LiceHelper.LastLicenseKeysCSV.ToUpper) = Trim(LicenseKeys_CSV.ToUpper) And LiceHelper.LastLicenseKyesCSVCount > 0 Then
                RetVal = LiceHelper.LastLicenseKyesCSVCount
            Else
                ' The instance is enabled for the count so DecryptSerial and the getters work, and
                ' restored to its earlier state afterwards.
                IsEnabled = True
                If LicenseKeys_CSV <> "" Then
                    LicenseKeys = Split(LicenseKeys_CSV, ",")
                    If LicenseKeys.Length = 0 Then
                        Array.Resize(LicenseKeys, 1)
                        LicenseKeys(0) = LicenseKeys_CSV
                    End If
                    Err.Clear()
                    If LicenseKeys.Length > 0 Then
                        ' Duplicates are removed case-insensitively by blanking every later copy
                        ' of each key, so entry 0 is never blanked by this pass. Example: "A,B,a"
                        ' leaves "A", "B" and a blank.
                        If LicenseKeys.Length > 1 Then
                            X = 0
                            For Each OneKey In LicenseKeys
                                If Trim(OneKey) <> "" Then
                                    If X + 1 <= LicenseKeys.Length Then
                                        For Y = X + 1 To LicenseKeys.Length
                                            If LicenseKeys(Y) <> "" Then
                                                If Trim(LicenseKeys(Y).ToUpper) = Trim(OneKey.ToUpper) Then
                                                    LicenseKeys(Y) = ""
                                                End If
                                            End If
                                        Next Y
                                    End If
                                End If
                                X = X + 1
                            Next
                        End If
                        Err.Clear()
                        If LicenseKeys(0) <> "" Then
                            If Err.Number = 0 Then
                                For Each OneKey In LicenseKeys
                                    OneKey = Trim(OneKey)
                                    If (OneKey <> "") Then
                                        KeyCode = OneKey
                                        ' With a product filter, keys for other products or
                                        ' failing LicenseValid are dropped. Without one, the first
                                        ' valid key fixes ProductName, so every later key must
                                        ' belong to that same product to be counted.
                                        If ProductName <> Products.unknown Then
                                            If LicenseProduct(OneKey) <> ProductName Then
                                                OneKey = ""
                                            Else
                                                If LicenseValid(OneKey) = False Then OneKey = ""
                                            End If
                                        End If
                                        If OneKey <> "" Then
                                            KeyCode = OneKey
                                            If LicenseValid(OneKey) Then
                                                If ProductName = Products.unknown Then ProductName = LicenseProduct(OneKey)
                                                If ProductName <> Products.unknown Then
                                                    KeyCode = OneKey
                                                    ' Serial now holds the decoded fields of this key,
                                                    ' so its UserCount is added, and the shared cache is
                                                    ' updated after each counted key. Example: two
                                                    ' distinct keys for the same product with 5 and 3
                                                    ' users give 8.
                                                    CountedLicensedUsers += Serial.UserCount
                                                    LiceHelper.LastLicenseKeysCSV = LicenseKeys_CSV.ToUpper
                                                    LiceHelper.LastLicenseKyesCSVCount = CountedLicensedUsers
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    End If
                End If
                IsEnabled = OldEnable
                RetVal = CountedLicensedUsers
            End If
            Err.Clear()
            Return RetVal
        End Get
    End Property

    ''' <summary>
    ''' Inverse of ProductID2ProductName; the hex literals run from &amp;HB (11) to &amp;H14 (20).
    ''' Example: the member with value 4 gives &amp;HE, which is 14.
    ''' </summary>
    ReadOnly Property ProductName2ProductID(ByVal ProductName As Products) As Integer
        Get
            On Error Resume Next
            Dim PID As Integer = 0
            Select Case ProductName
                Case Products.unknown : PID = &H0%
                Case Products.ZUGFeRD : PID = &HB%
                Case Products.ZUGFeRDsdk : PID = &HC%
                Case Products.HyperV : PID = &HD%
                Case Products.PDFCrypter : PID = &HE%
                Case Products.secureZIP : PID = &HF%
                Case Products.Mail : PID = &H10%
                Case Products.PDFViewer : PID = &H11%
                Case Products.Timestamper : PID = &H12%
                Case Products.SSLMapper : PID = &H13%
                Case Products.EnecSysMonitor : PID = &H14%
                Case Else : PID = &H0%
            End Select
            Err.Clear()
            Return PID
        End Get
    End Property

    ''' <summary>
    ''' Returns the product ID written as a binary digit string by LiceHelper.
    ''' </summary>
    Public ReadOnly Property Product2BitMask(ByVal ProductName As Products) As String
        Get
            On Error Resume Next
            Return LiceHelper.Integer2BinString(ProductName2ProductID(ProductName))
        End Get
    End Property

    Public ReadOnly Property BitMask2ProductID(ByVal ProductBitMask As String) As Integer
        Get
            On Error Resume Next
            ' Spaces are stripped so grouped bit strings can be passed back; LiceHelper converts
            ' the rest to an integer.
            ProductBitMask = Replace(ProductBitMask, " ", "")
            Return LiceHelper.Binary2Integer(ProductBitMask)
        End Get
    End Property

#Region "Product Serial enc/desc"
    Property SerialNo As UInt16
        Get
            ' Getters in this region read the working Serial and return 0 on a disabled instance.
            ' Setters write even when disabled, but the values reach a key only when KeyCode is
            ' read on an enabled instance.
            On Error Resume Next
            If (IsEnabled = True) Then
                Return Serial.Serial
            Else
                Return 0
            End If
            Err.Clear()
        End Get
        Set(ByVal value As UInt16)
            Err.Clear()
            Serial.Serial = value
        End Set
    End Property

    Property ProductID As UInt16
        Get
            On Error Resume Next
            If (IsEnabled = True) Then
                Return Serial.ProdID
            Else
                Return 0
            End If
        End Get
        Set(ByVal value As UInt16)
            Serial.ProdID = value
        End Set
    End Property

    Property ProductUsers As UInt16
        Get
            On Error Resume Next
            If (IsEnabled = True) Then
                Return Serial.UserCount
            Else
                Return 0
            End If
        End Get
        Set(ByVal value As UInt16)
            Serial.UserCount = value
        End Set
    End Property
    Property OptValue As UInt16
        Get
            On Error Resume Next
            If (IsEnabled = True) Then
                Return Serial.OptVal
            Else
                Return 0
            End If
        End Get
        Set(ByVal value As UInt16)
            On Error Resume Next
            Serial.OptVal = value
        End Set
    End Property

    ReadOnly Property IssueValue() As UInt16
        Get
            On Error Resume Next

            If (IsEnabled = True) Then
                Return Serial.IssueDate
            Else
                Return 0

            End If

        End Get
    End Property

    Property KeyCode() As String
        Get
            ' Reading KeyCode encrypts the current Serial into a new key with a fresh checksum.
            ' Writing it decodes the given key and replaces Serial, using a zero-field placeholder
            ' when decoding or the checksum fails. Issuing a key therefore means setting the
            ' fields and then reading this property.
            On Error Resume Next

            If (IsEnabled = True) Then
                Return CryptSerial()
            Else
                Return ""
            End If
        End Get
        Set(ByVal value As String)
            On Error Resume Next
            Serial = DecryptSerial(value)
            Err.Clear()
        End Set
    End Property

    WriteOnly Property Salt() As String
        Set(ByVal value As String)
            ' Empty input falls back to the default salt text. SecretKey is rederived, so keys
            ' made under another salt fail decryption or the checksum. The DecryptSerial memo is
            ' not cleared, so set the salt before any key is decoded.
            On Error Resume Next
            Dim SaltString As String = ""
            If ProductClass = "" Then
                ProductClass = "Selravio"
            End If
            SecretSalt = value
            If SecretSalt = "" Then
                SecretSalt = "YOUR_SECRET_SALT"
            End If
            SaltString = SecretSalt & ProductClass & SecretSalt & ProductClass & SecretSalt & ProductClass
            SecretKey = GenKey(SaltString, 256)
            Err.Clear()
        End Set
    End Property

    ReadOnly Property IssueDate() As Date
        Get
            ' Converts the stored issue day offset back to a date; a disabled instance reports
            ' BaseDate.
            On Error Resume Next
            If (IsEnabled = True) Then
                Return (DateAdd(DateInterval.Day, CDbl(Serial.IssueDate), BaseDate))
            Else
                Return BaseDate
            End If
        End Get

    End Property

    Property ExpDate() As Date
        Get
            ' Reads OptVal as days after BaseDate; the setter stores the day distance from
            ' BaseDate into OptVal. Example: 15 Nov 2015 stores 365.
            On Error Resume Next

            If (IsEnabled = True) Then
                Return (DateAdd(DateInterval.Day, CDbl(Serial.OptVal), BaseDate))
            Else
                Return BaseDate

            End If

        End Get
        Set(ByVal value As Date)
            On Error Resume Next
            Dim ExpDays As UInt16 = 0
            ExpDays = DateDiff(DateInterval.Day, BaseDate, value)
            If ExpDays <= 65535 Then
                Serial.OptVal = ExpDays
            Else
                Throw New ArgumentException("Date out of range")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Options 1 to 16 map to bits 0 to 15 of OptVal (&amp;H11 is 17, the exclusive bound), and
    ''' numbers outside that range return False. Example: OptVal 5 (binary 101) enables options 1
    ''' and 3 but not 2. The same field also holds the expiry day, so option bits and expiry share
    ''' one value.
    ''' </summary>
    Function OptionEnabled(ByVal OptNo As Integer) As Boolean
        On Error Resume Next
        Dim Opt As UInt16 = 0
        If OptNo > 0 And OptNo < &H11% Then
            Opt = Serial.OptVal >> ((OptNo - 1) And &HF%)
            Opt = Opt And &H1%
            If (Opt > 0) Then
                Return True
            Else
                Return False
            End If
        Else
            Err.Clear()
        End If
    End Function

    ''' <summary>
    ''' Sets bit OptNo-1 with OR; out-of-range numbers are ignored. Example: OptVal 4 with
    ''' SetOption(1) becomes 5.
    ''' </summary>
    Sub SetOption(ByVal OptNo As Integer)
        On Error Resume Next
        Dim Opt As UInt16
        If OptNo > 0 And OptNo < &H11% Then
            Opt = 1 << (OptNo - 1)
            Serial.OptVal = Serial.OptVal Or Opt
        End If
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Clears the bit by ANDing with its 16-bit complement. Example: OptVal 5 with UnsetOption(3)
    ''' becomes 1.
    ''' </summary>
    Sub UnsetOption(ByVal OptNo As Integer)
        On Error Resume Next
        Dim Opt As UInt16
        If OptNo > 0 And OptNo < &H11% Then
            Opt = 1 << (OptNo - 1)
            Opt = Not Opt
            Serial.OptVal = Serial.OptVal And Opt
        End If
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Packs Serial into bytes, with SerialToBA also setting the checksum and a minimum user count.
    ''' The bytes are encrypted with Rijndael under SecretKey via LicenceEncryption and returned as
    ''' Base32 text. A disabled instance or any exception gives an empty string.
    ''' </summary>
    Private Function CryptSerial() As String
        Dim ByteArrayB As Byte()
        Dim CryptInstance As LicenceEncryption.Symmetric
        Dim SK As LicenceEncryption.Data
        Dim DataIn, DataOut As LicenceEncryption.Data
        Dim ret As String
        If (IsEnabled = True) Then
            Try
                ByteArrayB = Me.SerialToBA(Serial)
                CryptInstance = New LicenceEncryption.Symmetric(LicenceEncryption.Symmetric.Provider.Rijndael, True)
                SK = New LicenceEncryption.Data(SecretKey)
                DataIn = New LicenceEncryption.Data(ByteArrayB)
                DataOut = CryptInstance.Encrypt(DataIn, SK)
                ret = DataOut.ToBase32
                Return ret
            Catch ex As Exception
                Return ""
            End Try
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' The rejected-key placeholder has all fields zero and today's day offset as issue day (0 when
    ''' disabled). A failed decode therefore fails every validation check that needs a field above
    ''' zero. Every path also writes the result into Serial.
    ''' </summary>
    Private Function DecryptSerial(ByVal KeyCode As String) As SerialInf
        Dim BadSerial As SerialInf
        BadSerial.OptVal = 0

        BadSerial.ProdID = 0
        BadSerial.Serial = 0
        BadSerial.UserCount = 0
        BadSerial.CheckSum = 0

        BadSerial.IssueDate = TodayDays
        Dim CalculatedSum As UInt16 = 0
        Dim CheckSumValid As Boolean = False
        If (IsEnabled = True) Then
            Err.Clear()
            ' Repeating the last key (compared case-insensitively) reuses the memo, but only when
            ' it held a real serial; rejected keys are decoded again each time.
            If LastDecryptedSerial <> "" AndAlso LastDecryptedSerial.ToUpper = KeyCode.ToUpper AndAlso LastDecrypedSerialStructure.Serial > 0 AndAlso Err.Number = 0 Then
                CheckSumValid = True
            End If
            If CheckSumValid Then
                DecryptSerial = LastDecrypedSerialStructure
                Serial = LastDecrypedSerialStructure
            Else
                Try
                    Dim CryptInstance As New LicenceEncryption.Symmetric(LicenceEncryption.Symmetric.Provider.Rijndael, True)
                    Dim DataIn As New LicenceEncryption.Data
                    DataIn.Base32 = KeyCode
                    Dim SK As New LicenceEncryption.Data(SecretKey)
                    Dim DataOut As LicenceEncryption.Data
                    DataOut = CryptInstance.Decrypt(DataIn, SK)
                    Dim ByteArray() As Byte
                    ByteArray = DataOut.Bytes
                    DecryptSerial = BAToSerial(ByteArray)
                    ' The checksum is the integer mean of the other five fields; casting the first
                    ' term to Long keeps the sum from overflowing UInt16. Example: OptVal 400,
                    ' IssueDate 100, ProdID 14, Serial 7 and UserCount 5 sum to 526, and 526 \ 5 =
                    ' 105.
                    CalculatedSum = (CType(DecryptSerial.OptVal, Long) + DecryptSerial.IssueDate + DecryptSerial.ProdID + DecryptSerial.Serial + DecryptSerial.UserCount) \ 5

                    If CalculatedSum = DecryptSerial.CheckSum Then
                        LastDecryptedSerial = KeyCode
                        LastDecrypedSerialStructure = DecryptSerial
                        Serial = DecryptSerial
                    Else
                        LastDecryptedSerial = KeyCode
                        LastDecrypedSerialStructure = BadSerial
                        Serial = BadSerial
                        DecryptSerial = BadSerial
                    End If
                Catch ex As Exception
                    ' Decryption or Base32 errors give the placeholder without touching the memo.
                    Serial = BadSerial
                    DecryptSerial = BadSerial
                End Try
            End If
        Else
            Serial = BadSerial
            Return BadSerial
        End If
    End Function
#End Region

#Region "Private generic Serial functions"
    ''' <summary>
    ''' Generate a key of the requested size from a string by cutting it from the Left or padding it
    ''' </summary>
    ''' <param name="InVal">Input value</param>
    ''' <param name="Bits">Key size requested in bits</param>
    ''' <returns>Key string</returns>
    ''' <remarks></remarks>
    Private Function GenKey(ByVal InVal As String, ByVal Bits As Integer) As String
        ' Length is counted in characters. Longer input is cut from the left; shorter input is
        ' padded with consecutive characters starting at "A" and wrapping back to "A" after "z".
        ' Example: "abc" with 48 bits (6 characters) becomes "abcABC".
        On Error Resume Next
        Dim ByteNum As Integer, RetStr As String = "", I As Integer = 0

        ByteNum = InVal.Length
        Dim BytesReq As Integer = CInt(Bits / 8)
        If (ByteNum >= BytesReq) Then
            RetStr = Microsoft.VisualBasic.Left(InVal, BytesReq)

        Else
            Dim OneChar As String
            RetStr = InVal
            Dim NextChar As Integer = AscW("A") - 1
            For I = 1 To BytesReq - ByteNum
                NextChar = NextChar + 1
                If NextChar > AscW("z") Then NextChar = AscW("A")
                OneChar = Chr(NextChar)
                RetStr = RetStr & OneChar.Trim
            Next
        End If
        Err.Clear()
        Return RetStr
    End Function

    ''' <summary>
    ''' SerialInf has six UInt16 fields, so marshalling yields 12 bytes in field order. SI is a
    ''' ByVal copy, so raising UserCount to at least 1 and computing the checksum affect only the
    ''' bytes produced, not the caller's Serial. The unmanaged buffer is freed after the copy.
    ''' </summary>
    Private Function SerialToBA(ByVal SI As SerialInf) As Byte()
        On Error Resume Next
        Dim Ptr As System.IntPtr = System.Runtime.InteropServices.Marshal.AllocHGlobal(System.Runtime.InteropServices.Marshal.SizeOf(SI))
        Dim ByteArrayB((System.Runtime.InteropServices.Marshal.SizeOf(SI) - 1)) As Byte
        If SI.UserCount < 1 Then SI.UserCount = 1
        SI.CheckSum = (CType(SI.OptVal, Long) + SI.IssueDate + SI.ProdID + SI.Serial + SI.UserCount) \ 5
        System.Runtime.InteropServices.Marshal.StructureToPtr(SI, Ptr, False)

        System.Runtime.InteropServices.Marshal.Copy(Ptr, ByteArrayB, 0, System.Runtime.InteropServices.Marshal.SizeOf(SI))
        System.Runtime.InteropServices.Marshal.FreeHGlobal(Ptr)
        Err.Clear()
        Return ByteArrayB
    End Function

    ''' <summary>
    ''' Pins the array and reads the fields back in the order SerialToBA wrote them, so a decrypted
    ''' 12-byte block turns back into the original fields; the handle is released before returning.
    ''' </summary>
    Private Function BAToSerial(ByVal BA() As Byte) As SerialInf
        On Error Resume Next
        Dim pinnedPacket As GCHandle
        pinnedPacket = GCHandle.Alloc(BA, GCHandleType.Pinned)
        Dim ss As New SerialInf
        Dim BAS As Object
        BAS = Marshal.PtrToStructure(pinnedPacket.AddrOfPinnedObject(), ss.GetType)
        pinnedPacket.Free()
        Err.Clear()
        Return BAS
    End Function

    ''' <summary>
    ''' Field order and types define the 12-byte layout inside every key, so reordering or resizing
    ''' a field makes existing keys decode to different values and fail the checksum.
    ''' </summary>
    Structure SerialInf
        Dim ProdID As UInt16
        Dim Serial As UInt16
        Dim OptVal As UInt16
        Dim UserCount As UInt16
        Dim CheckSum As UInt16
        Dim IssueDate As UInt16 '2 bytes = 64K days = 179 years
    End Structure
#End Region
End Class
#End Region
End Namespace
