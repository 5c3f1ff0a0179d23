Option Strict Off
Option Explicit On

Imports System.Security
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.Security.Principal
Imports System.ServiceProcess
Imports System.Text

Namespace Licensing
''' <summary>
''' Validates license keys and tracks an evaluation period. A key is a Base32 string of
''' Rijndael-encrypted SerialInf bytes. Decoding a key (DecryptSerial, reached through the KeyCode
''' setter) overwrites the Serial field, and the SerialNo, ProductID, OptValue and similar getters
''' then read that field. Most getters return 0, blank or unknown unless IsEnabled is True.
''' </summary>
Friend Class LicKey



    ''' <summary>
    ''' Used in two ways: as the default key text for Encrypt and Decrypt (hashed to a TripleDES
    ''' key), and as the registry value name under which IsEvalVersion stores the first-use day.
    ''' </summary>
    Private Const GUID As String = "69087cc2-3689-4d5f-a7a0-c569010c2122"
    ''' <summary>
    ''' The RegistryLicenseCSV setter uses this only as a loop count for collapsing doubled commas.
    ''' IsEvalVersion compares against the literal 11 instead, so changing this constant alone does
    ''' not change the evaluation window.
    ''' </summary>
    Private Const AllowedEvalDays As Integer = 10

    ''' <summary>
    ''' Enum values are not the product IDs stored inside keys; keys carry 11 to 20, and
    ''' ProductID2ProductName / ProductName2ProductID translate between them. Each member's ToString
    ''' is Base32-encoded to form its registry value name, so renaming a member moves where that
    ''' product's keys are stored.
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

    ''' <summary>
    ''' Six UInt16 fields, marshalled in declaration order into a 12-byte block by SerialToBA and
    ''' read back by BAToSerial. That field order is the byte layout inside every key, so reordering
    ''' or retyping fields makes existing keys decode wrongly. OptVal serves both as the expiry day
    ''' count (ExpDate, LicenseValid) and as the option bit mask (OptionEnabled, SetOption).
    ''' IssueDate counts days from BaseDate.
    ''' </summary>
    Structure SerialInf
        Dim ProdID As UInt16
        Dim Serial As UInt16
        Dim OptVal As UInt16
        Dim UserCount As UInt16
        Dim CheckSum As UInt16
        Dim IssueDate As UInt16
    End Structure

    ''' <summary>
    ''' Gates almost every getter. It is set True by the constructor's passphrase match, by
    ''' LicenseProduct for a blank key on recognised executables, by LicenseValid's executable-name
    ''' fallback, and temporarily inside LicensedUser.
    ''' </summary>
    Private IsEnabled As Boolean = False
    ''' <summary>
    ''' Part of the salt text that the constructor and the Salt setter feed to GenKey, so changing
    ''' it changes SecretKey and invalidates every issued key.
    ''' </summary>
    Private ProductClass As String = "Selravio"
    ''' <summary>
    ''' Field initialisers run before the constructor body, so merely creating an instance runs
    ''' IsEvalVersion and its registry reads and writes.
    ''' </summary>
    Private _isEvaluation As Boolean = IsEvalVersion
    '===================================================
    Private Shared DES As New TripleDESCryptoServiceProvider
    Private Shared Md5 As New MD5CryptoServiceProvider

    '===================================================
    Private IsElevatedCache As String = ""
    '===================================================
    'get_LicenseValid caching
    Private LicenseValidCache As Boolean = False
    ''' <summary>
    ''' Holds the normalised (trimmed, space-free, upper-case) key whose result sits in
    ''' LicenseValidCache. LicenseValid compares an incoming key to it after only trimming and
    ''' upper-casing, so a key with inner spaces never hits this cache.
    ''' </summary>
    Private LicenseValidKey As String = ""
    '===================================================
    'LicenseBlocked
    Private LicenseBlockedCache As Boolean = False
    ''' <summary>
    ''' Per-instance counterpart of LiceHelper.LastDNSKeyTested; LicenseBlocked answers from
    ''' LicenseBlockedCache when the serial text matches.
    ''' </summary>
    Private LicenseBlockedKey As String = ""
    '==================================================
    'get_IsEvalVersion Serial-No and LastAccessTime
    Private IsEvalCache As String = ""
    '==================================================
    Private _LastError As String = ""

    ''' <summary>
    ''' Day zero for every day count in this class. Because keys store days as UInt16, representable
    ''' dates run from here to 65535 days later.
    ''' </summary>
    Public Const BaseDate As Date = #11/15/2014#
    ''' <summary>
    ''' Together with LastDecrypedSerialStructure, this forms a one-entry cache in DecryptSerial
    ''' keyed by the last key text, compared case-insensitively.
    ''' </summary>
    Private LastDecryptedSerial As String = ""
    Private LastDecrypedSerialStructure As SerialInf = New SerialInf
    ''' <summary>
    ''' The current decoded key. DecryptSerial overwrites it on every call, the property setters
    ''' edit it in place, and CryptSerial encrypts it.
    ''' </summary>
    Private Serial As SerialInf
    ''' <summary>
    ''' The 32-character Rijndael key text produced by GenKey(…, 256). It is assigned only by the
    ''' constructor when enabled, or by the Salt setter; otherwise it stays Nothing and
    ''' CryptSerial/DecryptSerial fall into their failure paths.
    ''' </summary>
    Private SecretKey As String
    Private SecretSalt As String 'Public Salt Number
    '=================================================



    Default Public ReadOnly Property IsKeyBlacklisted(ByVal Key2Check As String) As Boolean
        Get
            ' This is a substring test against one fixed string, not a list lookup. Any non-blank
            ' key that appears anywhere inside that string, even a few characters of it, returns
            ' True, and the comparison ignores case. Being the Default property, it can be called
            ' as instance(key).
            On Error Resume Next
            Dim BlackList As String = "SDYWE4KYCKHRQYO6TC3YRAFWFE"

            Dim result As Boolean = False
            Key2Check = Trim(Key2Check)
            If Trim(Key2Check) <> "" Then
                If InStr(LCase(Trim(BlackList)), LCase(Trim(Key2Check))) > 0 Then result = True
            End If

            Err.Clear()

            Return result
        End Get
    End Property

    Public Shared ReadOnly Property Calling_exe() As String
        Get
            On Error Resume Next
            Calling_exe = LiceHelper.CallingExeName
        End Get
    End Property

    Public Shared ReadOnly Property StartDate() As Date
        Get
            Return BaseDate
        End Get
    End Property

    ''' <summary>
    ''' The setter keeps the first error. A new non-blank message replaces the stored one only when
    ''' the store is blank, and a blank value always clears it. Example: setting "A" then "B" leaves
    ''' "A"; setting "" then "B" leaves "B".
    ''' </summary>
    Public Property LastError() As String
        Get
            On Error Resume Next
            LastError = _LastError
        End Get
        Set(ByVal LastErrorValue As String)
            On Error Resume Next
            If Trim(LastErrorValue) = "" Or Trim(_LastError) = "" Then
                _LastError = LastErrorValue
            End If
        End Set
    End Property

    ''' <summary>
    ''' DateDiff(Day, now, BaseDate) is negative for any date after BaseDate, so Math.Abs turns it
    ''' into the elapsed day count. HourOffset shifts "now" before counting, so a positive offset
    ''' late in the day can push the count forward by one. If the shifted computation fails, the
    ''' count is retried without the offset.
    ''' </summary>
    Public Shared ReadOnly Property Days(Optional ByVal HourOffset As Double = 0) As Long
        Get
            On Error Resume Next
            Err.Clear()

            Dim COnst_year As DateInterval = DateInterval.Day

            Dim LD1 As System.DateTime
            LD1 = Now

            Days = Math.Abs(DateDiff(COnst_year, LD1.AddHours(HourOffset), BaseDate))
            If Err.Number <> 0 Then
                Days = Math.Abs(DateDiff(DateInterval.Day, Now, BaseDate))
            End If
        End Get
    End Property



    ''' <summary>
    ''' Dates earlier than BaseDate are clamped to BaseDate first, so they yield 0 (apart from any
    ''' HourOffset effect) instead of a positive distance into the past.
    ''' </summary>
    Public Shared ReadOnly Property Days(ByVal InputDate As Date, Optional ByVal HourOffset As Double = 0) As Long
        Get
            On Error Resume Next
            If InputDate < BaseDate Then InputDate = BaseDate
            Err.Clear()

            Days = Math.Abs(DateDiff(DateInterval.Day, InputDate.AddHours(HourOffset), BaseDate))
            If Err.Number <> 0 Then
                Days = Math.Abs(DateDiff(DateInterval.Day, InputDate, BaseDate))
            End If
        End Get
    End Property

    ''' <summary>
    ''' Inverse of Days: BaseDate plus the given day count. A negative HourOffset is ignored, so
    ''' only positive hour shifts are applied.
    ''' </summary>
    Public Shared ReadOnly Property DateFromDaysFromBaseDate(ByVal Days As Long, Optional ByVal HourOffset As Double = 0) As Date
        Get
            Dim result As Date = BaseDate.AddDays(Days)
            If HourOffset > 0 Then
                result = result.AddHours(HourOffset)
            End If
            Return result
        End Get
    End Property

    ''' <summary>
    ''' The custom format uses literal dots and a four-digit year, so Days = 0 gives BaseDate as
    ''' day.month.year regardless of the current culture's date separator.
    ''' </summary>
    Public Shared ReadOnly Property DateFromDaysFromBaseDateSTR(ByVal Days As Long, Optional ByVal HourOffset As Double = 0) As String
        Get
            Dim result As Date = BaseDate.AddDays(Days)
            If HourOffset > 0 Then
                result = result.AddHours(HourOffset)
            End If
            Return result.ToString("dd.MM.yyyy")
        End Get
    End Property

    ''' <summary>
    ''' Builds a throwaway enabled instance by passing the passphrase literal, then sums users over
    ''' the stored keys for the product. LicensedUser is called without a product, so the product of
    ''' the first valid key decides which keys are counted. With no stored keys this returns 0, even
    ''' during evaluation.
    ''' </summary>
    Public Shared ReadOnly Property LicensedUserFromRegistry(ByVal ProductName As Products) As Long
        Get
            On Error Resume Next
            Dim LicKey As New Licensing.LicKey("PhiNieJoe")
            Dim Keys4App As String = LicKey.RegistryLicenseCSV(ProductName)
            LicensedUserFromRegistry = 0
            If Keys4App Is Nothing Then Keys4App = ""
            If Trim(Keys4App) <> "" Then
                LicensedUserFromRegistry = LicKey.LicensedUser(Keys4App)
            End If

            Err.Clear()
        End Get
    End Property

    ''' <summary>
    ''' Returns True during evaluation. Otherwise it walks the products in this fixed order, but it
    ''' reads the registry only while Keys4App is still blank and nothing has matched. Once one
    ''' product yields a non-empty key list, the later blocks re-test that same list instead of
    ''' reading their own.
    ''' </summary>
    Public Shared ReadOnly Property IsAnythingLicensed() As Boolean
        Get
            On Error Resume Next
            Dim LicKey As New Licensing.LicKey("PhiNieJoe")
            Dim result As Boolean = False

            Dim Keys4App As String = ""

            If result = False Then result = LicKey.IsEvalVersion

            If result = False Then


                If Trim(Keys4App) = "" And result = False Then Keys4App = LicKey.RegistryLicenseCSV(Licensing.LicKey.Products.ZUGFeRD)
                If Trim(Keys4App) <> "" Then
                    If LicKey.LicensedUser(Keys4App) > 0 Then
                        result = True
                    End If
                End If

                If Trim(Keys4App) = "" And result = False Then Keys4App = LicKey.RegistryLicenseCSV(Licensing.LicKey.Products.ZUGFeRDsdk)
                If Trim(Keys4App) <> "" Then
                    If LicKey.LicensedUser(Keys4App) > 0 Then
                        result = True
                    End If
                End If

                If Trim(Keys4App) = "" And result = False Then Keys4App = LicKey.RegistryLicenseCSV(Licensing.LicKey.Products.PDFCrypter)
                If Trim(Keys4App) <> "" Then
                    If LicKey.LicensedUser(Keys4App) > 0 Then
                        result = True
                    End If
                End If
                If Trim(Keys4App) = "" And result = False Then Keys4App = LicKey.RegistryLicenseCSV(Licensing.LicKey.Products.PDFViewer)
                If Trim(Keys4App) <> "" Then
                    If LicKey.LicensedUser(Keys4App) > 0 Then
                        result = True
                    End If
                End If


                If Trim(Keys4App) = "" And result = False Then Keys4App = LicKey.RegistryLicenseCSV(Licensing.LicKey.Products.secureZIP)
                If Trim(Keys4App) <> "" Then
                    If LicKey.LicensedUser(Keys4App) > 0 Then
                        result = True
                    End If
                End If


                If Trim(Keys4App) = "" And result = False Then Keys4App = LicKey.RegistryLicenseCSV(Licensing.LicKey.Products.SSLMapper)
                If Trim(Keys4App) <> "" Then
                    If LicKey.LicensedUser(Keys4App) > 0 Then
                        result = True
                    End If
                End If

                If Trim(Keys4App) = "" And result = False Then Keys4App = LicKey.RegistryLicenseCSV(Licensing.LicKey.Products.Mail)
                If Trim(Keys4App) <> "" Then
                    If LicKey.LicensedUser(Keys4App) > 0 Then
                        result = True
                    End If
                End If

                If Trim(Keys4App) = "" And result = False Then Keys4App = LicKey.RegistryLicenseCSV(Licensing.LicKey.Products.Timestamper)
                If Trim(Keys4App) <> "" Then
                    If LicKey.LicensedUser(Keys4App) > 0 Then
                        result = True
                    End If
                End If


                If Trim(Keys4App) = "" And result = False Then Keys4App = LicKey.RegistryLicenseCSV(Licensing.LicKey.Products.EnecSysMonitor)
                If Trim(Keys4App) <> "" Then
                    If LicKey.LicensedUser(Keys4App) > 0 Then
                        result = True
                    End If
                End If

            End If


            Err.Clear()

            Return result
        End Get
    End Property

    ''' <summary>
    ''' Reports the bitness of the current process via pointer size, not of the operating system: a
    ''' 32-bit process on 64-bit Windows gets 32. Callers pick the plain or the Wow6432Node path
    ''' from this, so both bitnesses reach the same 32-bit view of HKLM.
    ''' </summary>
    Public Function WindowsRunningMode() As Integer
        On Error Resume Next
        'Returns 32 for 32bit
        'Returns 64 for 64 Bit
        Dim result As Integer = 32
        If IntPtr.Size = 8 Then
            result = 64
        Else
            result = 32
        End If

        Err.Clear()

        Return result
    End Function

    ''' <summary>
    ''' Produces a 16-byte digest, which TripleDES accepts as a two-key key. ASCII encoding replaces
    ''' non-ASCII characters with '?', so key texts differing only in such characters hash alike.
    ''' </summary>
    Private Shared Function MD5Hash(ByVal value As String) As Byte()

        On Error Resume Next

        Dim result As Byte() = Md5.ComputeHash(Encoding.ASCII.GetBytes(value))
        Return result
    End Function

    ''' <summary>
    ''' TripleDES in ECB mode with the provider's default padding, with the result Base64-encoded.
    ''' Any exception skips the assignment under Resume Next and returns "", which the
    ''' RegistryLicenseCSV setter checks before writing.
    ''' </summary>
    Private Shared Function Encrypt(ByVal stringToEncrypt As String, Optional ByVal key As String = GUID) As String
        'DES.key needs to be either 16 or 0 characters long.
        'if DES.key > 16 then it will cause an exception when used An exception of type 'System.Security.Cryptography.CryptographicException' occurred in mscorlib.dll but was not handled in user code
        'http://msdn.microsoft.com/en-us/library/ss7swya4.aspx
        On Error Resume Next
        Dim result As String = ""
        '===================================================================================
        DES.Key = MD5Hash(key)
        DES.Mode = CipherMode.ECB

        Dim buffer As Byte() = Encoding.ASCII.GetBytes(stringToEncrypt)
        result = Convert.ToBase64String(DES.CreateEncryptor().TransformFinalBlock(buffer, 0, buffer.Length))

        Return result
    End Function

    ''' <summary>
    ''' Mirror of Encrypt. Bad Base64, a wrong key or bad padding all land in the empty Catch and
    ''' return "", which callers treat as "no stored keys".
    ''' </summary>
    Private Shared Function Decrypt(ByVal encryptedString As String, Optional ByVal key As String = GUID) As String
        '============================================================================
        Dim result As String = ""

        Try

            '============================================================================

            'DES.key needs to be either 16 or 0 characters long.
            'if DES.key > 16 then it will cause an exception when used An exception of type 'System.Security.Cryptography.CryptographicException' occurred in mscorlib.dll but was not handled in user code
            'http://msdn.microsoft.com/en-us/library/ss7swya4.aspx
            DES.Key = MD5Hash(key)
            DES.Mode = CipherMode.ECB

            Dim buffer As Byte() = Convert.FromBase64String(encryptedString)
            result = Encoding.ASCII.GetString(DES.CreateDecryptor().TransformFinalBlock(buffer, 0, buffer.Length))

        Catch ex As Exception
        End Try

        Return result
    End Function



    ''' <summary>
    ''' The getter looks up a value named by the Base32 form (padding removed) of the product's enum
    ''' name. It reads HKLM first, then HKCU when HKLM has nothing, blank or an error. The stored
    ''' text is decrypted with the GUID-derived key, and failures or blank results become "". A
    ''' missing subkey makes OpenSubKey return Nothing, so the GetValue call raises an error that
    ''' Resume Next skips, leaving tmp_str unchanged.
    ''' </summary>
    Public Property RegistryLicenseCSV(ByVal ProductName As Products) As String
        Get
            On Error Resume Next
            Dim result As String = ""

            '==============================================================================================
            Dim NetxProductName As String = ProductName.ToString ' this Name is globaly unique
            '==============================================================================================
            Dim NextProductID_Bytes() As Byte = Encoding.ASCII.GetBytes(NetxProductName)
            Dim NextProductID_Base32 As String = ""
            Dim tmp_str As String = ""
            Dim Decrypted_LicKey_CSV As String = ""
            Err.Clear()
            '==============================================================================================
            If ProductName <> Products.unknown And NetxProductName <> "" And NextProductID_Bytes.Length > 0 Then
                If Err.Number = 0 Then
                    NextProductID_Base32 = Replace(Base32.ToBase32String(NextProductID_Bytes, True), "=", "")
                    tmp_str = ""

                    If NextProductID_Base32 <> "" Then
                        Err.Clear()

                        If WindowsRunningMode() = 32 Then
                            tmp_str = Registry.LocalMachine.OpenSubKey("Software\Selravio", False).GetValue(NextProductID_Base32)
                        Else
                            tmp_str = Registry.LocalMachine.OpenSubKey("Software\Wow6432Node\Selravio", False).GetValue(NextProductID_Base32)
                        End If

                        ' GetValue returns Nothing for a missing value, while a failed OpenSubKey
                        ' leaves tmp_str at ""; both cases fall through to the HKCU lookup.
                        If tmp_str Is Nothing Then
                            Err.Clear()
                            tmp_str = Registry.CurrentUser.OpenSubKey("Software\Selravio", False).GetValue(NextProductID_Base32)
                        ElseIf Trim(tmp_str) = "" Or Err.Number <> 0 Then
                            Err.Clear()
                            tmp_str = Registry.CurrentUser.OpenSubKey("Software\Selravio", False).GetValue(NextProductID_Base32)
                        End If

                        If Trim(tmp_str) = "" Or Err.Number <> 0 Then
                            tmp_str = ""
                        End If
                        '============================
                        If tmp_str Is Nothing Then tmp_str = ""

                        If tmp_str <> "" Then
                            Err.Clear()
                            Decrypted_LicKey_CSV = Decrypt(tmp_str, GUID)
                            If Trim(Decrypted_LicKey_CSV) = "" Or Err.Number <> 0 Then
                                Decrypted_LicKey_CSV = ""
                            End If
                            '================================
                            If Decrypted_LicKey_CSV Is Nothing Then Decrypted_LicKey_CSV = ""

                            If Decrypted_LicKey_CSV <> "" Then
                                result = Decrypted_LicKey_CSV
                            End If
                        End If
                    End If
                End If
            End If
            Err.Clear()

            Return result
            '========================================================================
        End Get

        Set(ByVal value As String)
            On Error Resume Next
            Dim keys() As String = Split(Replace(value.ToUpper, " ", ""), ",")

            '==============================================================================================
            Dim NetxProductName As String = ProductName.ToString ' this Name is globaly unique
            '==============================================================================================
            Dim NextProductID_Bytes() As Byte = Encoding.ASCII.GetBytes(NetxProductName)
            Dim NextProductID_Base32 As String = ""
            Dim tmp_str As String = ""
            Dim Entries As Integer = 0
            Dim Encrypted_LicKey_CSV As String = ""
            Dim tmp_bytearray_LicKey_CSV(-1) As Byte
            Dim DeCryptedLicenseKeysCSV As String = RegistryLicenseCSV(ProductName)
            ' Working copy that is filtered entry by entry. An entry is kept only if it decodes to
            ' a non-zero serial and LicenseProduct maps it to the target product; all others are
            ' blanked. On an instance with IsEnabled False, decoding yields serial 0, so every
            ' entry is blanked.
            Dim NewValueSplit() As String = Split(Replace(value, " ", ""), ",")


            If DeCryptedLicenseKeysCSV Is Nothing Then DeCryptedLicenseKeysCSV = ""
            '===========================================================================================================================
            Err.Clear()
            If NewValueSplit.Length > 0 Then
                For Entries = LBound(NewValueSplit) To UBound(NewValueSplit)
                    Err.Clear()
                    If DecryptSerial(NewValueSplit(Entries)).Serial > 0 Then
                        If Err.Number <> 0 Then
                            NewValueSplit(Entries) = ""
                        Else
                            If LicenseProduct(NewValueSplit(Entries)) <> ProductName Then
                                NewValueSplit(Entries) = ""
                            End If
                        End If
                    Else
                        NewValueSplit(Entries) = ""
                    End If
                Next
            End If

            ' Joining blanked entries leaves runs of commas; the following loop collapses ",," to
            ' "," up to ten times, e.g. "A,,,B" becomes "A,B".
            value = Join(NewValueSplit, ",")


            '============================================================================================================
            '============================================================================================================
            For Entries = 1 To AllowedEvalDays
                value = Replace(value, ",,", ",")
                value = Replace(value, " ", "")
            Next

            If value <> "" Then
                keys = Split(Replace(value.ToUpper, " ", ""), ",")
            End If

            Err.Clear()
            If keys.Length > 0 Then
                If Err.Number = 0 Then
                    For Each TestVal As String In keys
                        '==========================================
                        tmp_str = TestVal
                        tmp_str = Trim(tmp_str.ToUpper)
                        If tmp_str <> "" Then
                            ' Merging skips any key already present as a substring of the stored
                            ' list, compared case-insensitively. When the stored list starts
                            ' empty, the first append produces a leading comma, e.g. ",K1", which
                            ' the trimming loop below removes.
                            If InStr(DeCryptedLicenseKeysCSV.ToUpper, tmp_str) = 0 Then
                                DeCryptedLicenseKeysCSV = DeCryptedLicenseKeysCSV.ToUpper & "," & tmp_str
                            End If
                        End If
                        '===========================================+
                    Next
                End If

            End If
            '==================================================================================================================================

            If DeCryptedLicenseKeysCSV <> "" Then
                ' Three passes strip at most three leading and three trailing commas.
                For Entries = 1 To 3
                    If Right(DeCryptedLicenseKeysCSV, 1) = "," Then DeCryptedLicenseKeysCSV = Left(DeCryptedLicenseKeysCSV, Len(DeCryptedLicenseKeysCSV) - 1)
                    If Left(DeCryptedLicenseKeysCSV, 1) = "," Then DeCryptedLicenseKeysCSV = Right(DeCryptedLicenseKeysCSV, Len(DeCryptedLicenseKeysCSV) - 1)
                Next

            End If

            If DeCryptedLicenseKeysCSV <> "" Then
                NextProductID_Base32 = Replace(Base32.ToBase32String(NextProductID_Bytes, True), "=", "")

                Encrypted_LicKey_CSV = Encrypt(DeCryptedLicenseKeysCSV, GUID)
                If Encrypted_LicKey_CSV <> "" Then
                    ' HKCU is written whenever the subkey exists. HKLM is written only when
                    ' running elevated or as LocalSystem, using the same bitness-based path choice
                    ' as the getter.
                    Registry.CurrentUser.OpenSubKey("Software\Selravio", True).SetValue(NextProductID_Base32, Encrypted_LicKey_CSV)
                    If IsRunAsAdmin() Or IsSystem() Then
                        If WindowsRunningMode() = 32 Then
                            Registry.LocalMachine.OpenSubKey("Software\Selravio", True).SetValue(NextProductID_Base32, Encrypted_LicKey_CSV)
                        Else
                            Registry.LocalMachine.OpenSubKey("Software\Wow6432Node\Selravio", True).SetValue(NextProductID_Base32, Encrypted_LicKey_CSV)
                        End If
                    End If
                End If
            End If

            Err.Clear()
        End Set
    End Property

    Public ReadOnly Property CallingExeName() As String
        Get
            CallingExeName = LiceHelper.CallingExeName
        End Get
    End Property


    ''' <summary>
    ''' With a blank key, the product is inferred from the calling executable's lower-cased name.
    ''' Three exact names also set IsEnabled; the two substring matches return Mail without
    ''' enabling. With a non-blank key, the instance must already be enabled. The key is then
    ''' decoded (which fills Serial) and must pass LicenseValid before its embedded product ID is
    ''' mapped to the enum.
    ''' </summary>
    Public ReadOnly Property LicenseProduct(ByVal LicKey As String) As Products
        Get
            On Error Resume Next
            Dim ExeName As String = Trim(LCase(CallingExeName))

            If Trim(LicKey) = "" Then
                Select Case ExeName
                    Case LCase(Trim("Selravio_ZUGFeRD_GUI.exe"))
                        IsEnabled = True
                        Return Products.ZUGFeRD

                    Case LCase(Trim("SelravioPDFEdit.exe"))
                        IsEnabled = True
                        Return Products.PDFViewer

                    Case LCase(Trim("SelravioPDFViewer.exe"))
                        IsEnabled = True
                        Return Products.PDFViewer

                    Case Else
                End Select
                '================================================================================


                '================================================================================
                If InStr(LCase(ExeName), "aloahaworkflow") > 0 Then
                    Return Products.Mail
                End If

                If InStr(LCase(ExeName), "aloahamail") > 0 Then
                    Return Products.Mail
                End If
                '========================================
                Return Products.unknown
            End If

            ' A disabled instance cannot decode keys, so it reports unknown rather than attempting
            ' a decode.
            If IsEnabled = False Then Return Products.unknown

            If DecryptSerial(LicKey).Serial > 0 Then
                If LicenseValid(LicKey) = False Then Return Products.unknown

                Return ProductID2ProductName(ProductID)
            End If

            Return Products.unknown

        End Get
    End Property

    ''' <summary>
    ''' Checks run in a fixed order. Evaluation mode accepts any key, even a blank one. Next comes
    ''' the single-entry cache, then a blank key resolved by executable name, then a disabled
    ''' instance, which returns False. Last is a full decode: SerialNo, ProductID, ProductUsers,
    ''' OptValue and IssueValue must all be above zero, the expiry must not be past, and the
    ''' blocklist must not flag the serial. If all of that yields False, a recognised executable
    ''' name still forces True.
    ''' </summary>
    Public ReadOnly Property LicenseValid(ByVal LicKey As String) As Boolean
        Get
            On Error Resume Next
            Dim Daysl As Long = 0
            Dim ProdSerial As String = ""

            LicenseValid = False
            If IsEvalVersion Then
                LicenseValid = True

            ElseIf Trim(LicKey) <> "" And Trim(LicenseValidKey) <> "" And Trim(LicKey.ToUpper) = Trim(LicenseValidKey.ToUpper) Then
                LicenseValid = LicenseValidCache
            Else

                If Trim(LicKey) = "" Then
                    If LicenseProduct("") = Products.unknown Then
                        LicenseValid = False
                    Else
                        LicenseValid = True
                        IsEnabled = True
                    End If

                ElseIf IsEnabled = False Then
                    LicenseValid = False

                Else

                    '================================
                    LicKey = Replace(Trim(LicKey), " ", "").ToUpper
                    '================================
                    If LicKey = "" Then
                        LicenseValid = False
                    Else
                        '============================================================================
                        KeyCode = LicKey.ToUpper
                        '============================================================================

                        If SerialNo > 0 Then ' Key has been decrypted
                            ProdSerial = CStr(SerialNo)
                            If ProductID > 0 Then
                                If ProductUsers > 0 Then
                                    If OptValue > 0 Then
                                        If IssueValue > 0 Then
                                            '========================================================================
                                            Daysl = DateDiff(DateInterval.Day, Now, DateAdd(DateInterval.Day, Serial.OptVal, BaseDate))

                                            If Daysl < 0 Then
                                                ' An expired key whose OptVal exceeds 3650 is forced
                                                ' to 3650 and therefore stays valid. Example: OptVal
                                                ' 4000 at day 4100 gives Daysl -100, then 3650, so
                                                ' the key is valid.
                                                If Serial.OptVal > 3650 Then Daysl = 3650
                                            End If

                                            If Daysl > -1 Then
                                                LicenseValid = True
                                                LicenseValidCache = True
                                                LicenseValidKey = LicKey

                                                ' Announces the decimal serial and host name through
                                                ' LiceHelper before the blocklist lookup; any
                                                ' failure there is swallowed.
                                                BroadcastInfo(ProdSerial & "_" & LiceHelper.HostNameDNS)
                                                System.Threading.Thread.Sleep(99)

                                                ' The blocklist is queried with the serial number as
                                                ' decimal text, not with the key string. A hit
                                                ' overwrites the cache entry with False for this
                                                ' key.
                                                If LicenseBlocked(ProdSerial) = True Then
                                                    LicenseValid = False
                                                    LicenseValidCache = False
                                                    LicenseValidKey = LicKey
                                                End If
                                            Else
                                                LicenseValid = False
                                                LicenseValidCache = False
                                                LicenseValidKey = LicKey
                                            End If
                                            '========================================================================
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

                If LicenseValid = False Then
                    ' This fallback also writes the cache, so a later call with the same key
                    ' returns True without decoding.
                    If Me.LicenseProduct("") <> Products.unknown Then
                        LicenseValid = True
                        IsEnabled = True
                        LicenseValidCache = True
                        LicenseValidKey = LicKey
                    End If
                End If

            End If

            Err.Clear()
            '==============================================


        End Get
    End Property

    Private Sub BroadcastInfo(ByVal BroadCast_Info As String)

        On Error Resume Next
        LiceHelper.DoBroadcast(BroadCast_Info)


        Err.Clear()
    End Sub

    Private ReadOnly Property LicenseBlocked(ByVal LicKey As String) As Boolean
        'Returns True for Blocked Keys
        Get
            On Error Resume Next
            Dim DNS_Response As String = ""
            Dim DNS_Response2 As String = ""

            LicenseBlocked = False
            LicKey = Replace(Trim(LicKey), " ", "").ToUpper


            If IsEvalVersion Then
                LicenseBlocked = False
            ElseIf Trim(LicKey) <> "" And Trim(LicenseBlockedKey) <> "" And Trim(LicKey.ToUpper) = Trim(LicenseBlockedKey.ToUpper) Then

                LicenseBlocked = LicenseBlockedCache

            ElseIf LiceHelper.LastDNSKeyTested <> "" And LiceHelper.LastDNSKeyTested.ToUpper = LicKey.ToUpper Then
                LicenseBlocked = LiceHelper.LastDNSKeyResult
            Else

                If Trim(LicKey) <> "" Then
                    DNS_Response = DNSLookup("bl.vendor.example")
                    If DNS_Response <> "" Then
                        DNS_Response2 = DNSLookup(LicKey & ".bl.vendor.example")
                        If DNS_Response2 = "127.0.0.2" Then
                            LicenseBlocked = True
                        End If
                    End If
                End If

                LiceHelper.LastDNSKeyTested = LicKey
                LicenseBlockedKey = LicKey
                LiceHelper.LastDNSKeyResult = LicenseBlocked
                LicenseBlockedCache = LicenseBlocked

            End If

            Err.Clear()
        End Get

    End Property

    Public ReadOnly Property DNSLookup(ByVal HostName As String) As String
        Get
            On Error Resume Next
            Return LiceHelper.DNSLookup(HostName)
        End Get
    End Property

    ''' <summary>
    ''' IsEnabled becomes True only when the argument equals the fixed passphrase literal, ignoring
    ''' case and surrounding spaces; any other text, including a date, leaves the instance disabled.
    ''' The enable step must precede the Serial reset, because TodayDays returns 0 on a disabled
    ''' instance. SecretKey is the first 32 characters of the three-times-repeated salt and
    ''' ProductClass text, truncated by GenKey.
    ''' </summary>
    Public Sub New(Optional ByVal TodayDateString As String = "")
        Dim Salt As String = ""
        '==============================================================================
        If SecretSalt = "" Then
            SecretSalt = "PhiNieJoe"
        End If

        If ProductClass = "" Then
            ProductClass = "Selravio"
        End If

        If LCase(Trim(TodayDateString)) = LCase(Trim("PhiNieJoe")) Then
            IsEnabled = True
        Else
            IsEnabled = False
        End If
        '==============================================================================
        Serial = New LicKey.SerialInf ' Blank LicenseKey
        Serial.Serial = 0
        Serial.ProdID = 0
        Serial.OptVal = 0
        Serial.UserCount = 0
        Serial.CheckSum = 0
        Serial.IssueDate = TodayDays


        If IsEnabled = True Then
            Salt = SecretSalt & ProductClass & SecretSalt & ProductClass & SecretSalt & ProductClass
            SecretKey = GenKey(Salt, 256)
        End If

        Err.Clear()
        '==============================================================================
    End Sub

    ''' <summary>
    ''' The day count is narrowed to UInt16 without error handling, so a clock set before BaseDate,
    ''' or more than 65535 days after it, throws from this getter and from the constructor that
    ''' calls it.
    ''' </summary>
    Public ReadOnly Property TodayDays() As UInt16 ' Todays Date - Basedate
        Get
            If IsEnabled = False Then Return 0

            Return DateDiff(DateInterval.Day, BaseDate, Now)
        End Get
    End Property

    ''' <summary>
    ''' Random.Next excludes its upper bound, so results fall in 1 to 65534, never 0 or 65535.
    ''' </summary>
    Public ReadOnly Property RandomUINT16() As UInt16
        Get
            On Error Resume Next
            Dim R As New Random()

            RandomUINT16 = R.Next(1, UInt16.MaxValue)

            R = Nothing

        End Get
    End Property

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
    ''' For most members the key ID is the enum value plus 10, e.g. 14 gives enum value 4. Mail (7)
    ''' and PDFViewer (6) are exceptions: they use 16 and 17. IDs 1 to 10 and anything above 20 map
    ''' to unknown.
    ''' </summary>
    Public ReadOnly Property ProductID2ProductName(ByVal ProductID As Integer) As Products
        Get
            On Error Resume Next
            Dim ProductName As Products = Products.unknown

            Select Case ProductID
                Case 0
                    Return Products.unknown
                Case 11
                    ProductName = Products.ZUGFeRD
                Case 12
                    ProductName = Products.ZUGFeRDsdk
                Case 13
                    ProductName = Products.HyperV
                Case 14
                    ProductName = Products.PDFCrypter
                Case 15
                    ProductName = Products.secureZIP

                Case 16
                    ProductName = Products.Mail

                Case 17
                    ProductName = Products.PDFViewer

                Case 18
                    ProductName = Products.Timestamper

                Case 19
                    ProductName = Products.SSLMapper
                Case 20
                    ProductName = Products.EnecSysMonitor

                Case Else
                    ProductName = Products.unknown
            End Select

            Return ProductName
        End Get
    End Property

    ''' <summary>
    ''' Stores the first-use day under a GUID-named value in both HKCU\Software and HKLM\Software,
    ''' with HKLM written only when elevated or running as LocalSystem. A missing or zero copy is
    ''' replaced with today. When the two differ, the smaller day wins and is written back to the
    ''' other hive, so deleting one copy does not restart the trial. Evaluation lasts while the
    ''' absolute difference from today is below 11. Example: first day 3000 gives True at day 3010
    ''' and False at 3011, and moving the clock back eleven or more days also ends it.
    ''' </summary>
    Public ReadOnly Property IsEvalVersion() As Boolean
        Get
            On Error Resume Next
            Dim Todays As Integer = DateDiff(DateInterval.Day, BaseDate, Now)
            Dim LastLoc1 As Integer = 0
            Dim LastLoc2 As Integer = 0

            Dim EvalDayFarFromSerial As Integer = 0
            '================================================
            'Detect total time Eval-Version ist used
            If Trim(IsEvalCache) = "true" Or Trim(IsEvalCache) = "false" Then
                If Trim(IsEvalCache) = "true" Then
                    IsEvalVersion = True
                Else
                    IsEvalVersion = False
                End If
            Else
                '====================================================================================
                Err.Clear()

                '=============================================================
                LastLoc1 = Registry.CurrentUser.OpenSubKey("Software", False).GetValue(GUID)
                If Err.Number <> 0 Or LastLoc1 = 0 Then
                    LastLoc1 = Todays
                    Registry.CurrentUser.OpenSubKey("Software", True).SetValue(GUID, LastLoc1)
                End If
                '=============================================================
                Err.Clear()

                '=============================================================
                LastLoc2 = Registry.LocalMachine.OpenSubKey("Software", False).GetValue(GUID)
                If Err.Number <> 0 Or LastLoc2 = 0 Then
                    LastLoc2 = Todays
                    If IsSystem() Or IsRunAsAdmin() Then
                        Registry.LocalMachine.OpenSubKey("Software", True).SetValue(GUID, LastLoc2)
                    End If
                End If
                '=============================================================

                Err.Clear()


                If LastLoc1 < LastLoc2 Then ' Somone changed that one
                    LastLoc2 = LastLoc1
                    If IsSystem() Or IsRunAsAdmin() Then
                        Registry.LocalMachine.OpenSubKey("Software", True).SetValue(GUID, LastLoc1)
                    End If
                End If

                If LastLoc2 < LastLoc1 Then
                    LastLoc1 = LastLoc2
                    Registry.CurrentUser.OpenSubKey("Software", True).SetValue(GUID, LastLoc2)
                End If

                EvalDayFarFromSerial = Math.Abs(Todays - LastLoc1)
                If EvalDayFarFromSerial < 11 Then
                    IsEvalVersion = True
                    IsEvalCache = "true"
                Else
                    IsEvalVersion = False
                    IsEvalCache = "false"
                End If
                '===================================================
            End If

            Err.Clear()
        End Get

    End Property

    ''' <summary>
    ''' True only for the LocalSystem account, read from the current Windows identity.
    ''' </summary>
    Public Function IsSystem() As Boolean
        On Error Resume Next
        Dim CurID As WindowsIdentity = WindowsIdentity.GetCurrent()
        Dim CurPrincipal As WindowsPrincipal = New WindowsPrincipal(CurID)
        '=====================================================================
        If CurID.IsSystem = True Then
            Return True
        Else
            Return False
        End If

        Err.Clear()
        '=====================================================================

    End Function

    ''' <summary>
    ''' Checks the current token for the built-in Administrators role; under UAC, a non-elevated
    ''' token of an administrator returns False.
    ''' </summary>
    Friend Function IsRunAsAdmin() As Boolean
        On Error Resume Next
        Dim principal As WindowsPrincipal = New WindowsPrincipal(WindowsIdentity.GetCurrent())
        Return principal.IsInRole(WindowsBuiltInRole.Administrator)
    End Function

    ''' <summary>
    ''' Returns 9999 during evaluation. Otherwise the list is normalised: spaces and dashes are
    ''' removed, CR and LF become commas, duplicate commas collapse, and edge commas are trimmed.
    ''' The result comes from LiceHelper's shared cache when the normalised list matches and the
    ''' cached count is positive. Failing that, the instance is enabled temporarily, duplicates are
    ''' blanked, and the UserCount of every valid key for the product is summed before IsEnabled is
    ''' restored. Example: "AAA,BBB,AAA" where AAA carries 5 users and BBB 3 for the same product
    ''' gives 8.
    ''' </summary>
    Public ReadOnly Property LicensedUser(ByVal LicenseKeys_CSV As String, Optional ByVal ProductName As Products = Products.unknown) As Integer
        Get
            On Error Resume Next
            Dim LicenseKeys As String() = {}
            Dim LicKey As String = ""
            Dim OldCache As Boolean = IsEnabled
            Dim SumUsers As Integer = 0
            Dim Entries1 As Integer = 0
            Dim Entries2 As Integer = 0

            If IsEvalVersion Then
                LicensedUser = 9999
            Else
                LicensedUser = 0
                LicenseKeys_CSV = Trim(Replace(LicenseKeys_CSV, " ", ""))
                LicenseKeys_CSV = Trim(Replace(LicenseKeys_CSV, "-", ""))

                LicenseKeys_CSV = Trim(Replace(LicenseKeys_CSV, vbCr, ","))
                LicenseKeys_CSV = Trim(Replace(LicenseKeys_CSV, ",,", ","))
                '===========================
                LicenseKeys_CSV = Trim(Replace(LicenseKeys_CSV, vbLf, ","))
                LicenseKeys_CSV = Trim(Replace(LicenseKeys_CSV, ",,", ","))

                LicenseKeys_CSV = Trim(Replace(LicenseKeys_CSV, ",,", ","))
                For Entries1 = 1 To 3
                    If Right(LicenseKeys_CSV, 1) = "," Then LicenseKeys_CSV = Left(LicenseKeys_CSV, Len(LicenseKeys_CSV) - 1)
                    If Left(LicenseKeys_CSV, 1) = "," Then LicenseKeys_CSV = Right(LicenseKeys_CSV, Len(LicenseKeys_CSV) - 1)
                Next

                If Trim(LiceHelper.LastLicenseKeysCSV.ToUpper) <> "" And Trim(LicenseKeys_CSV.ToUpper) <> "" And Trim(LiceHelper.LastLicenseKeysCSV.ToUpper) = Trim(LicenseKeys_CSV.ToUpper) And LiceHelper.LastLicenseKyesCSVCount > 0 Then
                    LicensedUser = LiceHelper.LastLicenseKyesCSVCount
                Else


                    IsEnabled = True

                    If LicenseKeys_CSV <> "" Then
                        LicenseKeys = Split(LicenseKeys_CSV, ",")

                        If LicenseKeys.Length = 0 Then
                            Array.Resize(LicenseKeys, 1)
                            LicenseKeys(0) = LicenseKeys_CSV
                        End If

                        Err.Clear()
                        If LicenseKeys.Length > 0 Then

                            If LicenseKeys.Length > 1 Then
                                'Delete Double Keys
                                Entries1 = 0
                                For Each LicKey_O As String In LicenseKeys
                                    LicKey = LicKey_O
                                    If Trim(LicKey) <> "" Then
                                        If Entries1 + 1 <= LicenseKeys.Length Then
                                            For Entries2 = Entries1 + 1 To LicenseKeys.Length
                                                If LicenseKeys(Entries2) <> "" Then
                                                    If Trim(LicenseKeys(Entries2).ToUpper) = Trim(LicKey.ToUpper) Then
                                                        LicenseKeys(Entries2) = ""
                                                    End If
                                                End If
                                            Next

                                        End If
                                    End If
                                    Entries1 += 1
                                Next
                                '================
                            End If
                            Err.Clear()
                            If LicenseKeys(0) <> "" Then
                                If Err.Number = 0 Then
                                    For Each LicKey_O As String In LicenseKeys
                                        LicKey = LicKey_O
                                        LicKey = Trim(LicKey)
                                        If LicKey <> "" Then
                                            KeyCode = LicKey
                                            '=======================================================================
                                            If ProductName <> Products.unknown Then
                                                If LicenseProduct(LicKey) = ProductName Then
                                                    If LicenseValid(LicKey) = False Then
                                                        LicKey = ""
                                                    End If
                                                Else
                                                    LicKey = ""
                                                End If
                                            End If
                                            '=======================================================================
                                            If LicKey <> "" Then
                                                KeyCode = LicKey
                                                If LicenseValid(LicKey) = True Then
                                                    ' With no product given, the first valid key fixes
                                                    ' the product, and later keys are compared against
                                                    ' it.
                                                    If ProductName = Products.unknown Then
                                                        ProductName = LicenseProduct(LicKey)
                                                    End If
                                                    '=======================================================================
                                                    If ProductName <> Products.unknown Then
                                                        ' Re-decodes the key just before reading
                                                        ' Serial.UserCount, because LicenseValid may have
                                                        ' answered from its cache without touching Serial.
                                                        KeyCode = LicKey
                                                        SumUsers += Serial.UserCount

                                                        ' The shared cache is refreshed after each counted
                                                        ' key, so after the loop it holds the full total for
                                                        ' this normalised list.
                                                        LiceHelper.LastLicenseKeysCSV = LicenseKeys_CSV.ToUpper
                                                        LiceHelper.LastLicenseKyesCSVCount = SumUsers

                                                        '=======================================================================
                                                    End If
                                                End If
                                            End If
                                        End If

                                    Next
                                End If
                            End If
                        End If

                    End If
                    ' Restores the caller's IsEnabled even though LicenseValid or LicenseProduct
                    ' may have set it during the loop.
                    IsEnabled = OldCache
                    LicensedUser = SumUsers
                End If
            End If

            Err.Clear()
        End Get

    End Property

    ''' <summary>
    ''' Inverse of ProductID2ProductName, with the same Mail/PDFViewer exception to the "enum value
    ''' plus 10" pattern.
    ''' </summary>
    Public ReadOnly Property ProductName2ProductID(ByVal ProductName As Products) As Integer
        Get
            On Error Resume Next
            Dim tmp_val As Integer = 0


            Select Case ProductName
                Case Products.unknown
                    tmp_val = 0
                Case Products.ZUGFeRD
                    tmp_val = 11
                Case Products.ZUGFeRDsdk
                    tmp_val = 12
                Case Products.HyperV
                    tmp_val = 13
                Case Products.PDFCrypter
                    tmp_val = 14
                Case Products.secureZIP
                    tmp_val = 15

                Case Products.Mail
                    tmp_val = 16

                Case Products.PDFViewer
                    tmp_val = 17

                Case Products.Timestamper
                    tmp_val = 18

                Case Products.SSLMapper
                    tmp_val = 19
                Case Products.EnecSysMonitor
                    tmp_val = 20

                Case Else
                    tmp_val = 0

            End Select

            Err.Clear()

            Return tmp_val
        End Get

    End Property

    ''' <summary>
    ''' Binary text of the key product ID, formatted by LiceHelper.Integer2BinString; unknown maps
    ''' to ID 0.
    ''' </summary>
    Public ReadOnly Property Product2BitMask(ByVal ProductName As Products) As String
        Get
            On Error Resume Next
            Dim tmp_val As Integer = 0
            tmp_val = ProductName2ProductID(ProductName)
            Return Integer2BinString(tmp_val)
        End Get
    End Property

    Public ReadOnly Property BitMask2ProductID(ByVal ProductBitMask As String) As Integer
        ' Binary "10110100" = decial 180
        Get
            On Error Resume Next
            ProductBitMask = Replace(ProductBitMask, " ", "")
            Return Binary2Integer(ProductBitMask)
        End Get
    End Property

    ''' <summary>
    ''' The getter reports 0 on a disabled instance, while the setter writes Serial regardless of
    ''' IsEnabled.
    ''' </summary>
    Public Property SerialNo() As UInt16
        Get
            On Error Resume Next
            If IsEnabled Then
                Return Serial.Serial
            Else
                Return 0
            End If

            Err.Clear()

        End Get

        Set(ByVal Serial_Value As UInt16)
            Err.Clear()
            Serial.Serial = Serial_Value
        End Set

    End Property

    Public Property ProductID() As UInt16
        Get
            On Error Resume Next
            If IsEnabled Then
                ProductID = Serial.ProdID
            Else
                ProductID = 0
            End If
        End Get

        Set(ByVal ProdID_Value As UInt16)
            Serial.ProdID = ProdID_Value
        End Set
    End Property

    Public Property ProductUsers() As UInt16
        Get
            On Error Resume Next
            If IsEnabled Then
                ProductUsers = Serial.UserCount
            Else
                ProductUsers = 0
            End If
        End Get

        Set(ByVal Users As UInt16)
            Serial.UserCount = Users
        End Set
    End Property

    Public Property OptValue() As UInt16
        Get
            On Error Resume Next
            If IsEnabled Then
                OptValue = Serial.OptVal
            Else
                OptValue = 0
            End If
        End Get

        Set(ByVal value As UInt16)
            On Error Resume Next
            Serial.OptVal = value

        End Set
    End Property

    Public ReadOnly Property IssueValue() As UInt16
        Get
            On Error Resume Next
            If IsEnabled Then
                IssueValue = Serial.IssueDate
            Else
                IssueValue = 0
            End If

        End Get
    End Property

    ''' <summary>
    ''' The getter encrypts the current Serial into a new Base32 key. The setter decodes a key into
    ''' Serial and is how LicenseValid and LicensedUser load a key before reading its fields.
    ''' </summary>
    Public Property KeyCode() As String
        Get
            On Error Resume Next
            If IsEnabled Then
                KeyCode = CryptSerial()
            Else
                KeyCode = ""
            End If
        End Get

        Set(ByVal value As String)
            On Error Resume Next
            Serial = DecryptSerial(value)
            Err.Clear()
        End Set
    End Property

    ''' <summary>
    ''' Rebuilds SecretKey from the new salt, with blank input falling back to the passphrase
    ''' literal. Keys issued under another salt then fail to decrypt or fail the checksum, and
    ''' decode as a blank Serial. IsEnabled is left unchanged.
    ''' </summary>
    Public WriteOnly Property Salt() As String
        Set(ByVal Salt2Set As String)
            On Error Resume Next

            Dim RawSalt As String = ""

            If ProductClass = "" Then
                ProductClass = "Selravio"
            End If

            SecretSalt = Salt2Set
            If SecretSalt = "" Then
                SecretSalt = "PhiNieJoe"
            End If

            RawSalt = SecretSalt & ProductClass & SecretSalt & ProductClass & SecretSalt & ProductClass
            SecretKey = GenKey(RawSalt, 256)
            Err.Clear()
        End Set
    End Property

    Public ReadOnly Property IssueDate() As Date
        Get
            On Error Resume Next
            If IsEnabled Then
                IssueDate = DateAdd(DateInterval.Day, CLng(Serial.IssueDate), BaseDate)
            Else
                IssueDate = BaseDate
            End If
        End Get
    End Property

    ''' <summary>
    ''' In the setter, Days is a UInt16, so a date before BaseDate or beyond 65535 days fails on
    ''' conversion. Resume Next then skips the assignment, Days stays 0 and OptVal becomes 0, rather
    ''' than the ArgumentException being thrown.
    ''' </summary>
    Public Property ExpDate() As Date
        Get
            On Error Resume Next
            If IsEnabled Then
                ExpDate = DateAdd(DateInterval.Day, CLng(Serial.OptVal), BaseDate)
            Else
                ExpDate = BaseDate
            End If
        End Get

        Set(ByVal value As Date)
            On Error Resume Next
            Dim Days As UInt16 = DateDiff(DateInterval.Day, BaseDate, value)
            If Days <= UInt16.MaxValue Then
                Serial.OptVal = Days
            Else
                Throw New ArgumentException("Date out of range")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Tests bit OptNo-1 of OptVal. Example: OptVal 5 (binary 101) enables options 1 and 3. Because
    ''' OptVal is also the expiry day count, option bits and ExpDate always change together. OptNo
    ''' outside 1 to 16 returns the default False.
    ''' </summary>
    Public Function OptionEnabled(ByVal OptNo As Integer) As Boolean
        On Error Resume Next
        Dim option_value As UInt16 = 0
        If OptNo > 0 And OptNo <= 16 Then 'UInt16 = 16 bit = 16 options
            option_value = ((Serial.OptVal >> (OptNo - 1)) And 1)
            If option_value > 0 Then Return True
            Return False
        Else
            Err.Clear()
        End If
    End Function

    ''' <summary>
    ''' Sets bit OptNo-1. Example: SetOption(3) on OptVal 0 gives 4; option 16 sets bit 15, value
    ''' 32768.
    ''' </summary>
    Public Sub SetOption(ByVal OptNo As Integer)
        On Error Resume Next
        Dim option_value As UInt16 = 0
        If OptNo > 0 And OptNo <= 16 Then 'UInt16 = 16 bit = 16 options
            option_value = (1 << (OptNo - 1))
            Serial.OptVal = Serial.OptVal Or option_value
        End If
        Err.Clear()

    End Sub

    ''' <summary>
    ''' Clears bit OptNo-1 using the complemented mask. Example: UnsetOption(1) on 5 gives 4.
    ''' </summary>
    Public Sub UnsetOption(ByVal OptNo As Integer)
        On Error Resume Next
        Dim option_value As UInt16 = 0
        If OptNo > 0 And OptNo <= 16 Then 'UInt16 = 16 bit = 16 options
            option_value = (1 << (OptNo - 1))
            option_value = Not option_value
            Serial.OptVal = Serial.OptVal And option_value
        End If
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Converts Serial to 12 bytes (SerialToBA also fills the checksum), encrypts them with
    ''' Rijndael under SecretKey, and encodes the result as Base32. A disabled instance or any
    ''' exception returns "".
    ''' </summary>
    Private Function CryptSerial() As String

        If IsEnabled = False Then Return ""
        '=============================================================================================================
        Dim SerialBA() As Byte
        Dim eSymmetric As LicenceEncryption.Symmetric
        Dim SecretKeyBA As LicenceEncryption.Data
        Dim EncryptedSerial As LicenceEncryption.Data
        Dim EncryptedKey As String

        Try
            SerialBA = SerialToBA(Serial)
            eSymmetric = New LicenceEncryption.Symmetric(LicenceEncryption.Symmetric.Provider.Rijndael, True)
            SecretKeyBA = New LicenceEncryption.Data(SecretKey)

            EncryptedSerial = eSymmetric.Encrypt(New LicenceEncryption.Data(SerialBA), SecretKeyBA)
            EncryptedKey = EncryptedSerial.ToBase32()
            Return EncryptedKey
        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Always overwrites the Serial field. A disabled instance, a decryption exception or a
    ''' checksum mismatch yields a blank SerialInf with serial 0 and IssueDate set to today's day
    ''' count. DecryptError is set on a cache hit, which happens only when the last decoded key
    ''' matches and had a non-zero serial. A mismatch caches a blank result with serial 0, which
    ''' never counts as a hit, so a bad key is decrypted again on every call.
    ''' </summary>
    Private Function DecryptSerial(ByVal KeyCode As String) As SerialInf
        Dim SerialInfSet As SerialInf
        Dim SerialInfSet_re As SerialInf
        Dim Checksum As UInt16 = 0
        Dim DecryptError As Boolean = False


        SerialInfSet = New SerialInf  ' Blank LicenseKey
        SerialInfSet.OptVal = 0
        SerialInfSet.ProdID = 0
        SerialInfSet.Serial = 0
        SerialInfSet.UserCount = 0
        SerialInfSet.CheckSum = 0
        SerialInfSet.IssueDate = TodayDays


        '=================================================================================
        If IsEnabled = True Then

            Err.Clear()
            If LastDecryptedSerial <> "" AndAlso LastDecryptedSerial.ToUpper = KeyCode.ToUpper AndAlso LastDecrypedSerialStructure.Serial > 0 AndAlso Err.Number = 0 Then
                DecryptError = True
            End If

            If DecryptError = True Then
                SerialInfSet_re = LastDecrypedSerialStructure
                Serial = LastDecrypedSerialStructure
                Return LastDecrypedSerialStructure
            End If


            Try
                Dim symmetricProvider As New LicenceEncryption.Symmetric(LicenceEncryption.Symmetric.Provider.Rijndael, True)
                Dim encryptedData As New LicenceEncryption.Data()
                encryptedData.Base32 = KeyCode ' Encrypted Key in Base32 Format
                Dim secretKeyData As New LicenceEncryption.Data(SecretKey)
                Dim decryptedData As LicenceEncryption.Data = symmetricProvider.Decrypt(encryptedData, secretKeyData)
                Dim decryptedBytes As Byte() = decryptedData.Bytes
                SerialInfSet_re = BAToSerial(decryptedBytes)
                ' Checksum is the integer average of the other five fields. Example: OptVal 3650,
                ' IssueDate 3000, ProdID 14, Serial 1001 and UserCount 5 sum to 7670, and 7670 \ 5
                ' = 1534.
                Checksum = CInt((CLng(SerialInfSet_re.OptVal) + CLng(SerialInfSet_re.IssueDate) + CLng(SerialInfSet_re.ProdID) + CLng(SerialInfSet_re.Serial) + CLng(SerialInfSet_re.UserCount)) \ 5)
                If Checksum = SerialInfSet_re.CheckSum Then ' Crypting Key ok
                    LastDecryptedSerial = KeyCode
                    LastDecrypedSerialStructure = SerialInfSet_re
                    Serial = SerialInfSet_re
                    Return SerialInfSet_re
                Else
                    LastDecryptedSerial = KeyCode
                    LastDecrypedSerialStructure = SerialInfSet
                    Serial = SerialInfSet
                    Return SerialInfSet
                End If



            Catch ex As Exception
                Serial = SerialInfSet
                Return SerialInfSet
            End Try

        Else
            Serial = SerialInfSet
            Return SerialInfSet
        End If

        '================================================================================
    End Function

    ''' <summary>
    ''' Output length is Bits/8 characters. Longer input is truncated; shorter input is padded with
    ''' consecutive character codes starting at 65 and wrapping from 122 back to 65. Example: "abc"
    ''' with 48 bits gives "abcABC".
    ''' </summary>
    Private Function GenKey(ByVal InVal As String, ByVal Bits As Integer) As String
        On Error Resume Next
        Dim outVal As String = ""
        Dim InLen As Integer = InVal.Length
        Dim StillNeed As Integer = CInt(Bits / 8)
        Dim j As Integer = 0
        Dim b As Integer = 64

        If InLen >= StillNeed Then
            outVal = Left(InVal, StillNeed)
        Else
            outVal = InVal
            For j = 1 To StillNeed - InLen
                b = b + 1
                If b > 122 Then b = 65
                outVal = outVal & CStr(Chr(b)).Trim
            Next
        End If
        Err.Clear()
        Return outVal
    End Function

    ''' <summary>
    ''' The struct is passed by value, so the forced minimum UserCount of 1 and the computed
    ''' CheckSum appear only in the returned bytes, not in the caller's Serial. The struct is copied
    ''' through an unmanaged buffer, which is freed after the copy.
    ''' </summary>
    Private Function SerialToBA(ByVal SI As SerialInf) As Byte()
        On Error Resume Next
        Dim i As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(SI))
        Dim b(Marshal.SizeOf(SI) - 1) As Byte

        If SI.UserCount < 1 Then SI.UserCount = 1
        SI.CheckSum = CInt((CLng(SI.OptVal) + CLng(SI.IssueDate) + CLng(SI.ProdID) + CLng(SI.Serial) + CLng(SI.UserCount)) \ 5)
        Marshal.StructureToPtr(SI, i, False)
        Marshal.Copy(i, b, 0, Marshal.SizeOf(SI))
        Marshal.FreeHGlobal(i)

        Err.Clear()
        Return b

    End Function

    ''' <summary>
    ''' Pins the byte array so the struct can be read straight from its address. Under Option Strict
    ''' Off, the returned Object is converted back to SerialInf.
    ''' </summary>
    Private Function BAToSerial(ByVal BA As Byte()) As SerialInf
        On Error Resume Next
        Dim pinnedPacket As GCHandle

        Dim SI As SerialInf
        Dim obj_ As Object


        pinnedPacket = GCHandle.Alloc(BA, GCHandleType.Pinned)
        obj_ = Marshal.PtrToStructure(pinnedPacket.AddrOfPinnedObject, SI.GetType)
        pinnedPacket.Free()
        Err.Clear()
        Return obj_
    End Function


End Class
End Namespace
