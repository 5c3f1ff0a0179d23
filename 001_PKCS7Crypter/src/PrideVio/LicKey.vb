Imports System.Security.Cryptography
Imports System.Text
Imports System.Math
Imports System.Security.Principal
Imports Microsoft.Win32
Namespace PrideVio
''' <summary>
''' Issues, decodes and validates license keys, and stores them per product in the registry. A
''' six-field SerialInf record (product ID, serial, option/expiry value, user count, checksum, issue
''' day) is marshalled to 12 bytes, encrypted through LicenceEncryption's Rijndael provider under a
''' key derived from the salt and ProductClass, and rendered as Base32; decoding reverses this and
''' keeps the record only when its checksum recomputes. LicenseValid and LicensedUser drive
''' checking: they decode a key into the shared Serial field, test its fields and expiry, broadcast,
''' and consult a DNS blocklist through LicenseBlocked. Per-product key lists are kept
''' TripleDES-encrypted under registry values, and an evaluation window is tracked as a day count in
''' current-user and local-machine registry keys. The IsEnabled flag gates most getters, which
''' return zero or empty while it is false; per-instance caches and shared LiceHelper caches carry
''' results between calls.
''' </summary>
Class LicKey
    ''' <summary>
    ''' Constant definig the product
    ''' </summary>
    Private Const GUID As String = "69087cc2-3689-4d5f-a7a0-c569010c2122"
    ''' <summary>
    ''' Constant definig days allowed for product evaluation
    ''' </summary>
    Private Const AllowedEvalDays As Integer = 10
#Region "Stores general info and Singletons"
    ''' <summary>
    ''' Defines if a product in class is valid and enabled, applies to every further operation!
    ''' </summary>
    Dim IsEnabled As Boolean = False
    ''' <summary>
    ''' Sotores the legal product name for license verification purposes
    ''' </summary>
    Dim ProductClass As String = "Selravio"
    ''' <summary>
    ''' Stores product info
    ''' </summary>
    Dim _isEvaluation As Boolean = Me.IsEvalVersion
    ''' <summary>
    ''' Stores the elevated cache
    ''' </summary>
    Dim IsElevatedCache As String = ""
    ''' <summary>
    ''' Stores the serial info of the current key
    ''' </summary>
    Dim Serial As SerialInf
    ''' <summary>
    ''' Key material for the Rijndael key step in CryptSerial and DecryptSerial. GenKey derives it
    ''' from the salt and ProductClass, padded or truncated to 32 characters. It stays Nothing until
    ''' the constructor runs enabled or Salt is assigned.
    ''' </summary>
    Dim SecretKey As String
    Dim SecretSalt As String
    ''' <summary>
    ''' Day zero for all dates stored in a serial
    ''' </summary>
    Public Const BaseDate As Date = #11/15/2014#
#End Region

#Region "Crypto,Com, Exceptions and general settings"
    ''' <summary>
    ''' Triple DES provider used to encrypt the license data in the registry
    ''' </summary>
    Private Shared DES As New TripleDESCryptoServiceProvider
    ''' <summary>
    ''' A unsecure service providerto be used to hash the key with MD5
    ''' </summary>
    Private Shared MD5 As New MD5CryptoServiceProvider
    ''' <summary>
    ''' Error store for Ex like errors
    ''' </summary>
    Private _LastError As String = ""
#End Region

#Region "Licensing parts"
    ''' <summary>
    ''' Defines the seriaql name for the product
    ''' </summary>
    Public Enum Products
        ''' <summary>
        ''' Enum positions 0 to 10 differ from the internal product IDs 11 to 20 stored in serials;
        ''' ProductID2ProductName and ProductName2ProductID convert between them. Each member's
        ''' ToString text is also Base32-encoded to name its registry value, so renaming a member
        ''' moves where its key list is stored.
        ''' </summary>
        unknown               'A wildcard for all not define producs 
        ZUGFeRD
        ZUGFeRDsdk
        HyperV
        PDFCrypter
        secureZIP
        PDFViewer
        Mail
        Timestamper
        SSLMapper
        EnecSysMonitor
    End Enum
    ''' <summary>
    ''' Holds the last LicenseValid result together with the key it was computed for. The cached
    ''' result is reused only when the same key, trimmed and compared case-insensitively, is asked
    ''' for again.
    ''' </summary>
    Private LicenseValidCache As Boolean = False
    Private LicenseValidKey As String = ""

    ''' <summary>
    ''' Holds the last LicenseBlocked result for one instance, keyed by the string passed to
    ''' LicenseBlocked. LicenseValid passes the serial number as text, not the key.
    ''' </summary>
    Private LicenseBlockedCache As Boolean = False
    Private LicenseBlockedKey As String = ""

    ''' <summary>
    ''' Holds the text "true" or "false" once IsEvalVersion has run; any other value means the
    ''' registry has not been consulted yet on this instance.
    ''' </summary>
    Private IsEvalCache As String = ""

    ''' <summary>
    ''' Holds the last key string DecryptSerial handled and the record it produced. The pair is
    ''' reused only while that record's Serial is above zero, so rejected keys are decoded again on
    ''' every call.
    ''' </summary>
    Private LastDecryptedSerial As String = ""
    Private LastDecrypedSerialStructure As SerialInf = Nothing

#End Region

#Region "Keys as class methods"
    ''' <summary>
    ''' Checks if Key2Check is in a list of blacklisted keys
    ''' </summary>
    Default Public ReadOnly Property IsKeyBlacklisted(ByVal Key2Check As String) As Boolean
        Get
            ' Default property, so indexing an instance with a string calls it. The result is True
            ' when the trimmed key is non-blank and occurs case-insensitively anywhere inside the
            ' fixed string below; a fragment of that string also matches.
            On Error Resume Next
            Dim ValidKey As String = ""
            Dim found As Boolean = False
            Key2Check = Trim(Key2Check)
            ValidKey = "SDYWE4KYCKHRQYO6TC3YRAFWFE"
            If Trim(Key2Check) <> "" Then
                If InStr(LCase(Trim(ValidKey)), LCase(Trim(Key2Check))) > 0 Then
                    found = True
                End If
            End If

            Err.Clear()
            Return found
        End Get
    End Property

    ''' <summary>
    ''' Shared pass-through to LiceHelper.CallingExeName; errors are swallowed and yield the default
    ''' empty result.
    ''' </summary>
    Public Shared ReadOnly Property Calling_exe As String
        Get
            On Error Resume Next
            Return LiceHelper.CallingExeName
        End Get
    End Property

    Public Shared ReadOnly Property StartDate() As Date
        Get
            Return BaseDate
        End Get
    End Property


    ''' <summary>
    ''' Counts the day boundaries between now, shifted by HourOffset hours, and BaseDate. Abs makes
    ''' the count positive on either side of the base. If AddHours raises an error, for example when
    ''' the shift leaves the Date range, the count is redone without the offset. Example: with now
    ''' 100 days after base and HourOffset 24, the result is 101.
    ''' </summary>
    Public Shared ReadOnly Property Days(Optional ByVal HourOffset As Double = 0) As Long
        Get
            On Error Resume Next
            Err.Clear()
            Dim myNow As Date = Now
            Dim d As Long = Abs(DateDiff(DateInterval.Day, myNow.AddHours(HourOffset), BaseDate))
            If Err.Number <> 0 Then
                d = Abs(DateDiff(DateInterval.Day, Now, BaseDate))
            End If

            Return d
        End Get

    End Property

    ''' <summary>
    ''' Same count for a given date. Dates before BaseDate are first clamped to it, so they count
    ''' from the base plus any offset. Example: an earlier date with HourOffset -24 becomes base
    ''' minus one day, and Abs turns the result into 1.
    ''' </summary>
    Public Shared ReadOnly Property Days(ByVal InputDate As Date, Optional ByVal HourOffset As Double = 0) As Long
        Get
            On Error Resume Next
            If InputDate < BaseDate Then
                InputDate = BaseDate
            End If
            Err.Clear()
            Dim d As Long = Abs(DateDiff(DateInterval.Day, InputDate.AddHours(HourOffset), BaseDate))
            If Err.Number <> 0 Then
                d = Abs(DateDiff(DateInterval.Day, InputDate, BaseDate))
            End If

            Return d
        End Get
    End Property


    ''' <summary>
    ''' Inverse of Days: adds the day count to BaseDate. The hour offset is applied only when
    ''' positive, so negative offsets are ignored here although Days honours them. Example: Days 30
    ''' and HourOffset 12 give base plus 30 days and 12 hours.
    ''' </summary>
    Public Shared ReadOnly Property DateFromDaysFromBaseDate(ByVal Days As Long, Optional ByVal HourOffset As Double = 0) As Date
        Get
            Dim Out As Date = BaseDate.AddDays(Days)
            If HourOffset > 0 Then
                Out = Out.AddHours(HourOffset)
            End If
            Return Out
        End Get
    End Property

    ''' <summary>
    ''' Same date as DateFromDaysFromBaseDate, formatted as day, month and four-digit year separated
    ''' by dots, for display.
    ''' </summary>
    Public Shared ReadOnly Property DateFromDaysFromBaseDateSTR(ByVal Days As Long, Optional ByVal HourOffset As Double = 0) As String
        Get
            Dim Out As Date = BaseDate.AddDays(Days)
            If HourOffset > 0 Then
                Out = Out.AddHours(HourOffset)
            End If
            Return Out.ToString("dd.MM.yyyy")
        End Get
    End Property

    ''' <summary>
    ''' Returns amount of licensed user for given product by evaluation of valid keys in registry
    ''' </summary>
    Public Shared ReadOnly Property LicensedUserFromRegistry(ByVal ProductName As Products) As Long
        Get
            ' Builds a throwaway enabled instance, reads the decrypted key list stored for the
            ' product, and sums user counts with LicensedUser. That call passes no product filter,
            ' so the first valid key in the list picks the product. While the evaluation window is
            ' open, LicensedUser returns 9999 instead.
            On Error Resume Next
            ' Passing the salt literal as the constructor argument is what sets IsEnabled and
            ' derives SecretKey on this instance.
            Dim Key As New LicKey("YOUR_SECRET_SALT")
            Dim LicsCSV As String = Key.RegistryLicenseCSV(ProductName)
            Dim UserCount As Long = 0
            If LicsCSV Is Nothing Then LicsCSV = ""
            If Trim(LicsCSV) <> "" Then
                UserCount = Key.LicensedUser(LicsCSV)
            End If

            Err.Clear()
            Return UserCount
        End Get
    End Property

    ''' <summary>
    ''' Returns true if anything of software is licensed
    ''' </summary>
    Public Shared ReadOnly Property IsAnythingLicensed() As Boolean
        Get
            ' Returns True during evaluation. Otherwise each block below reads a product's stored
            ' list only while LicsCSV is still blank and nothing has been found. Once one list has
            ' been read, later blocks skip their read and re-test that same list. The outcome
            ' therefore rests on the first product, in this order, that has any stored list.
            On Error Resume Next
            Dim Key As New LicKey("YOUR_SECRET_SALT")
            Dim Lics As Boolean = False
            Dim LicsCSV As String = ""

            If Lics = False Then Lics = Key.IsEvalVersion

            If Lics = False Then
                If Trim(LicsCSV) = "" And Lics = False Then
                    LicsCSV = Key.RegistryLicenseCSV(Products.ZUGFeRD)
                End If

                If Trim(LicsCSV) <> "" Then
                    If Key.LicensedUser(LicsCSV) > 0 Then
                        Lics = True
                    End If
                End If

                If Trim(LicsCSV) = "" And Lics = False Then
                    LicsCSV = Key.RegistryLicenseCSV(Products.ZUGFeRDsdk)
                End If

                If Trim(LicsCSV) <> "" Then
                    If Key.LicensedUser(LicsCSV) > 0 Then
                        Lics = True
                    End If
                End If

                If Trim(LicsCSV) = "" And Lics = False Then
                    LicsCSV = Key.RegistryLicenseCSV(Products.PDFCrypter)
                End If

                If Trim(LicsCSV) <> "" Then
                    If Key.LicensedUser(LicsCSV) > 0 Then
                        Lics = True
                    End If
                End If


                If Trim(LicsCSV) = "" And Lics = False Then
                    LicsCSV = Key.RegistryLicenseCSV(Products.PDFViewer)
                End If

                If Trim(LicsCSV) <> "" Then
                    If Key.LicensedUser(LicsCSV) > 0 Then
                        Lics = True
                    End If
                End If

                If Trim(LicsCSV) = "" And Lics = False Then
                    LicsCSV = Key.RegistryLicenseCSV(Products.secureZIP)
                End If

                If Trim(LicsCSV) <> "" Then
                    If Key.LicensedUser(LicsCSV) > 0 Then
                        Lics = True
                    End If
                End If


                If Trim(LicsCSV) = "" And Lics = False Then
                    LicsCSV = Key.RegistryLicenseCSV(Products.SSLMapper)
                End If

                If Trim(LicsCSV) <> "" Then
                    If Key.LicensedUser(LicsCSV) > 0 Then
                        Lics = True
                    End If
                End If

                If Trim(LicsCSV) = "" And Lics = False Then
                    LicsCSV = Key.RegistryLicenseCSV(Products.Mail)
                End If

                If Trim(LicsCSV) <> "" Then
                    If Key.LicensedUser(LicsCSV) > 0 Then
                        Lics = True
                    End If
                End If

                If Trim(LicsCSV) = "" And Lics = False Then
                    LicsCSV = Key.RegistryLicenseCSV(Products.Timestamper)
                End If

                If Trim(LicsCSV) <> "" Then
                    If Key.LicensedUser(LicsCSV) > 0 Then
                        Lics = True
                    End If
                End If

                If Trim(LicsCSV) = "" And Lics = False Then
                    LicsCSV = Key.RegistryLicenseCSV(Products.EnecSysMonitor)
                End If

                If Trim(LicsCSV) <> "" Then
                    If Key.LicensedUser(LicsCSV) > 0 Then
                        Lics = True
                    End If
                End If
            End If


            Err.Clear()

            Return Lics
        End Get
    End Property

    ''' <summary>
    ''' Reports the bitness of the running process (pointer size), not of the OS. It decides which
    ''' registry path is used for the machine-wide key lists.
    ''' </summary>
    Public Function WindowsRunningMode() As Integer
        On Error Resume Next
        If IntPtr.Size = 8 Then Return 64 Else Return 32
    End Function

#End Region

#Region "Encryption"

    ''' <summary>
    ''' Returns the 16-byte MD5 digest of the ASCII bytes of the value; characters outside ASCII
    ''' become '?'. Sixteen bytes is a valid TripleDES key length, which is why the digest can be
    ''' used directly as DES.Key.
    ''' </summary>
    Private Shared Function MD5Hash(ByVal value As String) As Byte()
        On Error Resume Next
        Dim Inp As Byte() = Encoding.ASCII.GetBytes(value)
        Dim Out As Byte() = MD5.ComputeHash(Inp)
        Return Out
    End Function

    ''' <summary>
    ''' Encrypts the string's ASCII bytes with TripleDES in ECB mode on the shared provider and
    ''' returns Base64. Key and Mode are reassigned on every call because Decrypt changes the same
    ''' shared instance. Default padding applies, and ECB uses no IV.
    ''' </summary>
    Private Shared Function Encrypt(ByVal stringToEncrypt As String, Optional ByVal key As String = GUID) As String
        On Error Resume Next
        Dim Base64Value As String = ""
        DES.Key = MD5Hash(key)
        DES.Mode = CipherMode.ECB
        Dim buffer As Byte() = Encoding.ASCII.GetBytes(stringToEncrypt)
        Base64Value = Convert.ToBase64String(DES.CreateEncryptor().TransformFinalBlock(buffer, 0, buffer.Length))
        Return Base64Value
    End Function
    ''' <summary>
    ''' Mirror of Encrypt: Base64-decodes, then decrypts with the MD5-derived key. Any failure, such
    ''' as bad Base64, a wrong key or bad padding, is caught and yields an empty string.
    ''' </summary>
    Private Shared Function Decrypt(ByVal encryptedString As String, Optional ByVal key As String = GUID) As String
        Dim DeCrypted As String = ""
        Try
            DES.Key = MD5Hash(key)
            DES.Mode = CipherMode.ECB
            Dim buffer As Byte() = Convert.FromBase64String(encryptedString)
            DeCrypted = Encoding.ASCII.GetString(DES.CreateDecryptor().TransformFinalBlock(buffer, 0, buffer.Length))


        Catch ex As Exception

        End Try
        Return DeCrypted
    End Function
#End Region

#Region "Registry data support"

    ''' <summary>
    ''' Reads a product's key list. The value name is the Base32 text of the enum name with '='
    ''' padding removed. The machine-wide value is tried first; if it is missing, blank or raises an
    ''' error, the current-user value is tried. The text is then TripleDES-decrypted with the GUID
    ''' key, and any failure returns "".
    ''' </summary>
    Public Property RegistryLicenseCSV(ByVal ProductName As Products) As String
        Get
            On Error Resume Next
            Dim SerialCSV As String = ""
            Dim SerialCSVLegalName As String = ProductName.ToString
            ' Local constant shadows the class GUID with the same text; it is the TripleDES key
            ' used for the registry lists, and the setter must use the same one.
            Const GUID As String = "69087cc2-3689-4d5f-a7a0-c569010c2122"
            Dim Base = System.Text.Encoding.ASCII.GetBytes(SerialCSVLegalName)
            Dim RegistryValueName As String = ""


            Dim RegistryCSVDecrypted As String = ""
            Dim FinalResult As String = ""

            Err.Clear()

            If (ProductName <> Products.unknown) And SerialCSVLegalName <> "" And Base.Length > 0 Then
                If Err.Number = 0 Then

                    ' Value names are derived, not stored, so the getter and setter must build
                    ' them identically from the enum name.
                    RegistryValueName = Replace(Base32.ToBase32String(Base, True), "=", "")
                    SerialCSVLegalName = ""
                    If RegistryValueName <> "" Then

                        Err.Clear()
                        'Try to get From SYSTEM registry path
                        If WindowsRunningMode() = 32 Then
                            ' In a 32-bit process on 64-bit Windows the plain path is redirected
                            ' to Wow6432Node, and a 64-bit process names Wow6432Node explicitly.
                            ' Both branches therefore reach the same 32-bit registry view. If
                            ' OpenSubKey finds no key, the chained GetValue raises, the assignment
                            ' is skipped, and the variable stays "".
                            SerialCSVLegalName = Registry.LocalMachine.OpenSubKey("Software\Selravio", False).GetValue(RegistryValueName)
                        Else
                            SerialCSVLegalName = Registry.LocalMachine.OpenSubKey("Software\Wow6432Node\Selravio", False).GetValue(RegistryValueName)
                        End If
                        ' A null value or an empty or failed read both fall back to the per-user
                        ' key under the same path and value name.
                        If SerialCSVLegalName Is Nothing Then
                            Err.Clear()
                            'Try to get From user registry path
                            SerialCSVLegalName = Registry.CurrentUser.OpenSubKey("Software\Selravio", False).GetValue(RegistryValueName)
                        ElseIf Trim(SerialCSVLegalName) = "" Or Err.Number <> 0 Then
                            Err.Clear()
                            'Try to get From user registry path
                            SerialCSVLegalName = Registry.CurrentUser.OpenSubKey("Software\Selravio", False).GetValue(RegistryValueName)
                        End If
                        ' Normalises every failure mode (error, blank, Nothing) to "" so the
                        ' decrypt step runs only on real content.
                        If (Trim(SerialCSVLegalName) = "") Or Err.Number <> 0 Then SerialCSVLegalName = ""

                        If SerialCSVLegalName Is Nothing Then SerialCSVLegalName = ""

                        If SerialCSVLegalName <> "" Then
                            Err.Clear()

                            ' An undecryptable value comes back as "" and leaves FinalResult empty
                            ' rather than raising.
                            RegistryCSVDecrypted = Decrypt(SerialCSVLegalName, GUID)
                            If Trim(RegistryCSVDecrypted) = "" Or Err.Number <> 0 Then RegistryCSVDecrypted = ""
                            If RegistryCSVDecrypted Is Nothing Then RegistryCSVDecrypted = ""
                            If RegistryCSVDecrypted <> "" Then
                                FinalResult = RegistryCSVDecrypted
                            End If
                        End If

                    End If
                End If
            End If


            Err.Clear()
            Return FinalResult
        End Get
        Set(ByVal value As String)
            ' Merges the given comma-separated keys into the product's stored list. Each entry
            ' must decode to a serial above zero and resolve to this same product, otherwise it is
            ' blanked. Survivors are appended upper-cased when not already present. The merged
            ' list is re-encrypted and written to the current-user value, and also to the
            ' machine-wide value when running elevated or as SYSTEM.
            On Error Resume Next


            ' SerialArray starts from the raw, unfiltered input; it is rebuilt from the filtered
            ' list only when that list is non-empty (see the check after the comma cleanup).
            Dim SerialArray() As String = Split(Replace(value.ToUpper, " ", ""), ",")
            Dim SerialCSVLegalName As String = ProductName.ToString
            Const GUID As String = "69087cc2-3689-4d5f-a7a0-c569010c2122"
            Dim Base = System.Text.Encoding.ASCII.GetBytes(SerialCSVLegalName)
            Dim RegistryValueName As String = ""
            Dim RegistryCSVDecrypted As String = ""
            Dim Serials As Integer = 0
            Dim RegistryCSVCrypted As String = ""

            Dim RegistryCSVArray() As Byte = {}

            ' Reads the existing decrypted list through the getter so new keys are appended to it
            ' rather than replacing it.
            Dim RegistryCSV_Content As String = Me.RegistryLicenseCSV(ProductName)
            Dim SerialArrayReady() As String = Split(Replace(value, " ", ""), ",")


            If RegistryCSV_Content Is Nothing Then RegistryCSV_Content = ""

            Err.Clear()
            If SerialArrayReady.Length > 0 Then
                Dim Lower As Integer = LBound(SerialArrayReady)
                Dim Higher As Integer = UBound(SerialArrayReady)
                For Serials = Lower To Higher
                    Err.Clear()
                    ' DecryptSerial and LicenseProduct both require IsEnabled, so on a disabled
                    ' instance every entry decodes to serial 0 and is blanked.
                    If Me.DecryptSerial(SerialArrayReady.GetValue(Serials)).Serial > 0 Then
                        If Err.Number <> 0 Then
                            SerialArrayReady.SetValue("", Serials)
                        Else
                            If Me.LicenseProduct(SerialArrayReady.GetValue(Serials)) <> ProductName Then
                                SerialArrayReady.SetValue("", Serials)
                            End If
                        End If
                    Else
                        SerialArrayReady.SetValue("", Serials)
                    End If
                Next
            End If

            value = Join(SerialArrayReady, ",")

            ' Each pass halves runs of commas left by blanked entries; the evaluation-days
            ' constant only sets the pass count of 10. Example: ",,,,," becomes ",,," then ",,"
            ' then ",".
            For Serials = 1 To AllowedEvalDays
                value = Replace(value, ",,", ",")
                value = Replace(value, " ", "")
            Next

            If value <> "" Then
                SerialArray = Split(Replace(value.ToUpper, " ", ""), ",")
            End If

            Err.Clear()
            If SerialArray.Length > 0 Then
                If Err.Number = 0 Then
                    For Each Key In SerialArray
                        RegistryCSVDecrypted = Key


                        RegistryCSVDecrypted = Trim(RegistryCSVDecrypted.ToUpper)
                        If RegistryCSVDecrypted <> "" Then
                            ' Presence is a substring test on the upper-cased content, so a key
                            ' contained inside a longer stored key also counts as already stored.
                            If InStr(CStr(RegistryCSV_Content.ToUpper), CStr(RegistryCSVDecrypted)) = 0 Then
                                ' Appending to empty content produces a leading comma, which the
                                ' trimming loop below removes.
                                RegistryCSV_Content = RegistryCSV_Content.ToUpper & "," & RegistryCSVDecrypted
                            End If
                        End If
                    Next
                End If
            End If

            If RegistryCSV_Content <> "" Then
                ' Strips at most three leading and three trailing commas; that covers the single
                ' leading comma the append step can add.
                For Serials = 1 To 3
                    If Right(RegistryCSV_Content, 1) = "," Then
                        RegistryCSV_Content = Left(RegistryCSV_Content, Len(RegistryCSV_Content) - 1)
                    End If
                    If Left(RegistryCSV_Content, 1) = "," Then
                        RegistryCSV_Content = Right(RegistryCSV_Content, Len(RegistryCSV_Content) - 1)
                    End If
                Next

            End If


            If RegistryCSV_Content <> "" Then
                RegistryValueName = Replace(Base32.ToBase32String(Base, True), "=", "")

                ' Must use the same GUID key as the getter, or the stored list becomes unreadable.
                RegistryCSVCrypted = Encrypt(RegistryCSV_Content, GUID)
                If RegistryCSVCrypted <> "" Then
                    ' OpenSubKey does not create the key; if it is absent the call returns
                    ' Nothing, the chained SetValue raises, and On Error Resume Next skips the
                    ' write.
                    Registry.CurrentUser.OpenSubKey("Software\Selravio", True).SetValue(RegistryValueName, RegistryCSVCrypted)
                    ' Local-machine writes need administrator or SYSTEM rights; unprivileged runs
                    ' update only the per-user copy.
                    If IsRunAsAdmin() = True Or IsSystem() = True Then
                        If WindowsRunningMode() = 32 Then
                            Registry.LocalMachine.OpenSubKey("Software\Selravio", True).SetValue(RegistryValueName, RegistryCSVCrypted)
                        Else
                            Registry.LocalMachine.OpenSubKey("Software\Wow6432Node\Selravio", True).SetValue(RegistryValueName, RegistryCSVCrypted)
                        End If
                    End If

                End If
            End If


            Err.Clear()
        End Set
    End Property
#End Region

    Public ReadOnly Property CallingExeName() As String
        Get
            Return LiceHelper.CallingExeName
        End Get
    End Property

    ''' <summary>
    ''' The setter keeps the first error message. It overwrites only when the stored text is blank
    ''' or the new text is blank, and a blank value clears it. Example: set "A" stores "A", then "B"
    ''' leaves "A", then "" clears it, then "B" stores "B".
    ''' </summary>
    Public Property LastError() As String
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

#Region "The part that makes it work"

    ''' <summary>
    ''' With a blank key, the product comes from the calling executable's name. The three exact-name
    ''' cases also set IsEnabled; the two substring cases return a product without enabling. With a
    ''' key, the instance must already be enabled. The key is then decoded into Serial, must pass
    ''' LicenseValid, and its ProdID is mapped through ProductID2ProductName.
    ''' </summary>
    ReadOnly Property LicenseProduct(ByVal LicKey As String) As Products
        Get
            On Error Resume Next
            Dim Caller As String = Trim(LCase(Me.CallingExeName))
            If Trim(LicKey) = "" Then
                Select Case Caller
                    Case LCase(Trim("Selravio_ZUGFeRD_GUI.exe")) : IsEnabled = True : Return Products.ZUGFeRD
                    Case LCase(Trim("SelravioPDFEdit.exe")) : IsEnabled = True : Return Products.PDFViewer
                    Case LCase(Trim("SelravioPDFViewer.exe")) : IsEnabled = True : Return Products.PDFViewer
                End Select
                If InStr(LCase(Caller), "aloahaworkflow") > 0 Then Return Products.Mail
                If InStr(LCase(Caller), "aloahamail") > 0 Then Return Products.Mail

                Return Products.unknown
            End If

            If IsEnabled = False Then
                Return Products.unknown
            End If

            ' DecryptSerial also assigns Serial, so the ProductID read below reflects this key.
            ' LicenseValid decodes the same key again through KeyCode before the read.
            If Me.DecryptSerial(LicKey).Serial > 0 Then
                If Me.LicenseValid(LicKey) = False Then Return Products.unknown
                Return Me.ProductID2ProductName(Me.ProductID)
            End If

            Return Products.unknown
        End Get

    End Property

    ''' <summary>
    ''' Tries to cache values in case the same info is requested again
    ''' </summary>
    ReadOnly Property LicenseValid(ByVal LicKey As String) As Boolean
        Get
            ' Checks run in this order: an open evaluation window returns True, a cached answer
            ' for the same key returns it, a blank key falls back to the caller-name lookup, and a
            ' disabled instance returns False. Otherwise the key is decoded and must have non-zero
            ' serial, product ID, users, option value and issue day, plus a non-negative number of
            ' days left. A valid key is then broadcast and checked against the blocklist. Any
            ' False result finally gets one more chance through the caller-name lookup.
            On Error Resume Next

            Dim DaysTodateRound As Long = 0
            Dim WeeksDevided As String = ""
            Dim result As Boolean = False

            'Tries to cache values in case the same info is requested again
            If Me.IsEvalVersion = True Then
                result = True
            ElseIf (Trim(LicKey) <> "") And (Trim(Me.LicenseValidKey) <> "") And Trim(LicKey.ToUpper) = Trim(Me.LicenseValidKey.ToUpper) Then
                result = Me.LicenseValidCache
            Else
                If Trim(LicKey) = "" Then
                    'Try to find a valid key for this host+user
                    'return a valid structure even if no license is found
                    If Me.LicenseProduct("") <> Products.unknown Then
                        result = True
                        IsEnabled = True
                    End If

                ElseIf IsEnabled = False Then
                    'Call allowed only if prior to here we have a valid key and an active license object
                    result = False
                Else
                    'Clean key before procedding
                    LicKey = Replace(Trim(LicKey), " ", "").ToUpper
                    If LicKey = "" Then
                        result = False
                    Else
                        ' The KeyCode setter runs DecryptSerial, which fills Serial. A key whose
                        ' checksum fails leaves Serial zeroed, and the field checks below then
                        ' fail.
                        Me.KeyCode = LicKey.ToUpper
                        If Me.SerialNo > 0 Then
                            ' The serial number as text is both part of the broadcast payload and
                            ' the lookup key for the blocklist, so blocking works per serial
                            ' number rather than per key string.
                            WeeksDevided = CStr(Me.SerialNo)
                            If Me.ProductID > 0 Then
                                If Me.ProductUsers > 0 Then
                                    If Me.OptValue > 0 Then
                                        If Me.IssueValue > 0 Then
                                            ' Days from today until BaseDate plus OptVal. Example:
                                            ' with OptVal 400, a day count of 390 since base gives
                                            ' 10 and passes, while 401 gives -1 and fails.
                                            DaysTodateRound = DateDiff(DateInterval.Day, Now, DateAdd(DateInterval.Day, Me.Serial.OptVal, BaseDate))
                                            ' An expired key whose OptVal exceeds 3650 is forced
                                            ' to 3650 days left, so such values never expire.
                                            ' Example: OptVal 4000 on day 4100 gives -100, which
                                            ' is replaced by 3650 and passes.
                                            If DaysTodateRound < 0 Then
                                                If Me.Serial.OptVal > 3650 Then
                                                    DaysTodateRound = 3650
                                                End If
                                            End If

                                            If DaysTodateRound > -1 Then
                                                result = True
                                                LicenseValidCache = True
                                                LicenseValidKey = LicKey
                                                ' The broadcast runs before the blocklist check and
                                                ' is not undone if the key turns out to be blocked.
                                                Me.BroadcastInfo(WeeksDevided & "_" & LiceHelper.HostNameDNS)
                                                Threading.Thread.Sleep(99)
                                                ' A blocklist hit overrides a valid expiry and
                                                ' caches False for this key.
                                                If Me.LicenseBlocked(WeeksDevided) = True Then
                                                    result = False
                                                    LicenseValidCache = False
                                                    LicenseValidKey = LicKey
                                                End If
                                            Else
                                                result = False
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

                'Try current host+user as alternative
                If result = False Then
                    'Try to find a valid key for this host+user
                    'return a valid structure even if no license is found
                    If Me.LicenseProduct("") <> Products.unknown Then
                        result = True
                        IsEnabled = True
                        LicenseValidCache = True
                        LicenseValidKey = LicKey
                    End If
                End If
            End If

            Err.Clear()
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Forwards the payload to LiceHelper.DoBroadcast and swallows any error, so the broadcast can
    ''' never fail validation.
    ''' </summary>
    Private Sub BroadcastInfo(ByVal BroadCast_Info As String)
        On Error Resume Next
        LiceHelper.DoBroadcast(BroadCast_Info)
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Checks a license against the internal blaclistDB
    ''' </summary>
    Private ReadOnly Property LicenseBlocked(ByVal LicKey As String) As Boolean
        Get
            ' Evaluation installs are never reported as blocked. Otherwise the instance cache is
            ' tried, then the shared LiceHelper cache of the last tested key. Only then does a DNS
            ' query run: the blocklist zone's own name must resolve before the key is looked up as
            ' a label under it. Only one specific answer address counts as blocked.
            On Error Resume Next
            Dim LastRes As String = ""
            Dim result As Boolean = False
            Dim bl_server As String = ""
            LicKey = Replace(Trim(LicKey), " ", "").ToUpper
            'Tries to cache values in case the same info is requested again
            'A eval is never blocked
            If Me.IsEvalVersion = True Then
                result = False
            ElseIf (Trim(LicKey) <> "") And (Trim(Me.LicenseBlockedKey) <> "") And Trim(LicKey.ToUpper) = Trim(Me.LicenseBlockedKey.ToUpper) Then
                result = Me.LicenseBlockedCache
            ElseIf LiceHelper.LastDNSKeyTested <> "" And LiceHelper.LastDNSKeyTested.ToUpper = LicKey.ToUpper Then
                result = LiceHelper.LastDNSKeyResult
            Else
                'no cache info
                'evaluate the dns query now
                If Trim(LicKey) <> "" Then
                    ' If the zone itself does not resolve, for example offline, the key is treated
                    ' as not blocked, and that False is cached below like a real answer.
                    bl_server = Me.DNSLookup("bl.selravio.com")

                    If bl_server <> "" Then
                        LastRes = Me.DNSLookup(LicKey & ".bl.selravio.com")
                        If LastRes = "127.0.0.2" Then result = True
                    End If
                End If
                ' Both the shared and the per-instance caches are written even when no query was
                ' made, so a key is looked up at most once per cache lifetime.
                LiceHelper.LastDNSKeyTested = LicKey
                Me.LicenseBlockedKey = LicKey
                LiceHelper.LastDNSKeyResult = result
                Me.LicenseBlockedCache = result
            End If

            Err.Clear()
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Pass-through to LiceHelper.DNSLookup; errors are swallowed and give the default empty
    ''' result.
    ''' </summary>
    Public ReadOnly Property DNSLookup(ByVal HostName As String) As String
        Get
            On Error Resume Next
            Return LiceHelper.DNSLookup(HostName)
        End Get
    End Property

#End Region
#Region "Class Constructor and impacting features"
    ''' <summary>
    ''' The argument, despite its name, is compared case-insensitively to the salt literal, and only
    ''' a match enables the instance. Field initializers, including the one that calls
    ''' IsEvalVersion, run before this body, so every construction reads and may write the
    ''' evaluation registry values. Serial starts zeroed with today's day count as issue day; that
    ''' count is 0 when disabled.
    ''' </summary>
    Public Sub New(Optional ByVal TodayDateString As String = "")
        Dim SMTH As String = ""
        ' SecretSalt has no initializer, and Nothing compares equal to "" in VB, so this branch
        ' always assigns the literal here.
        If SecretSalt = "" Then
            SecretSalt = "YOUR_SECRET_SALT"
        End If
        If ProductClass = "" Then ProductClass = "Selravio"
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
        Serial.IssueDate = TodayDays

        If IsEnabled = True Then
            ' The salt and class name are repeated three times so that GenKey normally truncates,
            ' rather than pads, to 32 characters.
            SMTH = SecretSalt & ProductClass & SecretSalt & ProductClass & SecretSalt & ProductClass
            SecretKey = GenKey(SMTH, 256)
        End If

        Err.Clear()

    End Sub

    ''' <summary>
    ''' Returns today date in days since BaseDate
    ''' </summary>
    ReadOnly Property TodayDays() As UInt16
        Get
            ' Returns whole days since BaseDate as an unsigned 16-bit value, or 0 while disabled.
            ' A record built on a disabled instance therefore carries issue day 0, which
            ' LicenseValid rejects.
            If IsEnabled = True Then
                Return DateDiff(DateInterval.Day, BaseDate, Now)
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns a random UInt16 for security reason
    ''' </summary>
    ReadOnly Property RandomUINT16() As UInt16
        Get
            ' Draws four cryptographic random bytes, reads them as a UInt32, and maps the value
            ' into 1 to 65534 with modulo 65534 plus 1. Example: a raw value of 65534 gives 1, and
            ' 65533 gives 65534, so 0 and 65535 never occur.
            On Error Resume Next
            Dim randomizer As New RNGCryptoServiceProvider
            Dim RandomBytes(3) As Byte
            randomizer.GetBytes(RandomBytes)
            RandomUINT16 = CType(1 + (BitConverter.ToUInt32(RandomBytes, 0) Mod 65534UI), UInt16)
            randomizer = Nothing
        End Get
    End Property

    ''' <summary>
    ''' Pass-through to LiceHelper.Integer2BinString.
    ''' </summary>
    ReadOnly Property Integer2BinString(ByVal InputNumber As Integer) As String
        Get
            On Error Resume Next
            Return LiceHelper.Integer2BinString(InputNumber)
        End Get
    End Property

    ''' <summary>
    ''' Pass-through to LiceHelper.Binary2Integer.
    ''' </summary>
    ReadOnly Property Binary2Integer(ByVal BinString As String) As Integer
        Get
            On Error Resume Next
            Return LiceHelper.Binary2Integer(BinString)
        End Get
    End Property

    ''' <summary>
    ''' Maps the internal IDs 11 to 20 stored in a serial to enum members; 0 and any other value map
    ''' to unknown. It must stay the exact inverse of ProductName2ProductID, or issued keys resolve
    ''' to the wrong product.
    ''' </summary>
    ReadOnly Property ProductID2ProductName(ByVal ProductID As Integer) As Products
        Get
            On Error Resume Next
            Dim PID As Products = Products.unknown
            Select Case ProductID
                Case 0
                    PID = Products.unknown : Return PID
                Case 11
                    PID = Products.ZUGFeRD : Return PID
                Case 12
                    PID = Products.ZUGFeRDsdk : Return PID
                Case 13
                    PID = Products.HyperV : Return PID
                Case 14
                    PID = Products.PDFCrypter : Return PID
                Case 15
                    PID = Products.secureZIP : Return PID
                Case 16
                    PID = Products.Mail : Return PID
                Case 17
                    PID = Products.PDFViewer : Return PID
                Case 18
                    PID = Products.Timestamper : Return PID
                Case 19
                    PID = Products.SSLMapper : Return PID
                Case 20
                    PID = Products.EnecSysMonitor : Return PID
                Case Else
                    PID = Products.unknown : Return PID
            End Select
        End Get
    End Property

    ''' <summary>
    ''' The evaluation start is a day count since BaseDate, stored under the GUID value name in both
    ''' the current-user and the local-machine Software key. A missing or zero entry is seeded with
    ''' today's count; the machine-wide entry is written only when elevated. The two entries are
    ''' then synced to the smaller, earlier start. The window is open while the distance to today is
    ''' at most AllowedEvalDays. Example: start 3000 is open through day 3010 and closed from 3011.
    ''' The result is cached per instance.
    ''' </summary>
    ReadOnly Property IsEvalVersion() As Boolean
        Get
            On Error Resume Next
            Dim LastDaysRegOut As Integer = DateDiff(DateInterval.Day, BaseDate, Now)
            Dim EvalRegEntryCU As Integer = 0
            Dim EvalRegEntryLM As Integer = 0
            Dim DaysDiffFromEvalStart As Integer = 0
            Dim result As Boolean = False
            If (Trim(IsEvalCache) = "true") Or (Trim(IsEvalCache) = "false") Then
                If Trim(IsEvalCache) = "true" Then
                    result = True
                Else
                    result = False
                End If
                Return result
            End If

            Err.Clear()
            ' A missing value comes back as Nothing and converts to 0, which the next check treats
            ' like a read error and reseeds.
            EvalRegEntryCU = Registry.CurrentUser.OpenSubKey("Software", False).GetValue(GUID)
            If Err.Number <> 0 Or EvalRegEntryCU = 0 Then
                EvalRegEntryCU = LastDaysRegOut
                Registry.CurrentUser.OpenSubKey("Software", True).SetValue(GUID, EvalRegEntryCU)
            End If

            Err.Clear()
            EvalRegEntryLM = Registry.LocalMachine.OpenSubKey("Software", False).GetValue(GUID)
            If Err.Number <> 0 Or EvalRegEntryLM = 0 Then
                EvalRegEntryLM = LastDaysRegOut
                If Me.IsSystem = True Or Me.IsRunAsAdmin = True Then
                    Registry.LocalMachine.OpenSubKey("Software", True).SetValue(GUID, EvalRegEntryLM)
                End If
            End If

            Err.Clear()

            ' Syncing to the smaller value means deleting one entry cannot restart the window
            ' while the other entry still exists.
            If EvalRegEntryCU < EvalRegEntryLM Then
                EvalRegEntryLM = EvalRegEntryCU
                If Me.IsSystem = True Or Me.IsRunAsAdmin = True Then
                    Registry.LocalMachine.OpenSubKey("Software", True).SetValue(GUID, EvalRegEntryCU)
                End If
            End If

            If EvalRegEntryLM < EvalRegEntryCU Then
                EvalRegEntryCU = EvalRegEntryLM
                Registry.CurrentUser.OpenSubKey("Software", True).SetValue(GUID, EvalRegEntryLM)
            End If

            ' Abs counts distance either way, so a stored start in the future also closes the
            ' window once it is more than AllowedEvalDays away.
            DaysDiffFromEvalStart = Abs(LastDaysRegOut - EvalRegEntryCU)
            If DaysDiffFromEvalStart < (AllowedEvalDays + 1) Then
                result = True
                Me.IsEvalCache = "true"
            Else
                result = False
                Me.IsEvalCache = "false"
            End If

            Err.Clear()
            Return result
        End Get
    End Property

    ''' <summary>
    ''' True only when the current Windows identity is the LocalSystem account.
    ''' </summary>
    Public Function IsSystem() As Boolean
        On Error Resume Next
        Dim identity As WindowsIdentity = WindowsIdentity.GetCurrent()
        Dim principal As WindowsPrincipal = New WindowsPrincipal(identity)

        If (identity.IsSystem = True) Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Tests the current token for the built-in Administrators role. Under UAC, an administrator's
    ''' non-elevated token is not in that role, so machine-wide registry writes are skipped in that
    ''' case.
    ''' </summary>
    Friend Function IsRunAsAdmin() As Boolean
        On Error Resume Next
        Dim wi As WindowsIdentity = WindowsIdentity.GetCurrent()
        Dim wp As WindowsPrincipal = New WindowsPrincipal(wi)


        Return wp.IsInRole(WindowsBuiltInRole.Administrator)
    End Function


    ''' <summary>
    ''' Sums user counts over the valid keys in a comma, CR or LF separated list, and returns 9999
    ''' during evaluation. The list is normalised first: spaces and hyphens are removed, line breaks
    ''' become commas, doubled commas collapse, and edge commas are trimmed. A shared LiceHelper
    ''' cache returns an earlier positive total for an identical list. The instance is temporarily
    ''' enabled, duplicate keys after the first are blanked, and IsEnabled is restored at the end.
    ''' </summary>
    ReadOnly Property LicensedUser(ByVal LicenseKeys_CSV As String, Optional ByVal ProductName As Products = Products.unknown) As Integer
        Get
            On Error Resume Next
            Dim Keys() As String = {}
            Dim key_sel As String = ""
            Dim Was As Boolean = Me.IsEnabled

            Dim CTR As Integer = 0
            Dim i As Integer = 0
            Dim j As Integer = 0

            If Me.IsEvalVersion = True Then
                Return 9999
            End If
            'tries to find a prior cached license count

            CTR = 0

            LicenseKeys_CSV = Trim(Replace(LicenseKeys_CSV, " ", ""))
            LicenseKeys_CSV = Trim(Replace(LicenseKeys_CSV, "-", ""))
            LicenseKeys_CSV = Trim(Replace(LicenseKeys_CSV, Chr(13), ","))
            LicenseKeys_CSV = Trim(Replace(LicenseKeys_CSV, ",,", ","))
            LicenseKeys_CSV = Trim(Replace(LicenseKeys_CSV, Chr(10), ","))
            LicenseKeys_CSV = Trim(Replace(LicenseKeys_CSV, ",,", ","))
            LicenseKeys_CSV = Trim(Replace(LicenseKeys_CSV, ",,", ","))
            For i = 1 To 3
                If Right(LicenseKeys_CSV, 1) = "," Then
                    LicenseKeys_CSV = Left(LicenseKeys_CSV, Len(LicenseKeys_CSV) - 1)
                End If
                If Left(LicenseKeys_CSV, 1) = "," Then
                    LicenseKeys_CSV = Right(LicenseKeys_CSV, Len(LicenseKeys_CSV) - 1)
                End If
            Next

            ' The shared cache compares the normalised, upper-cased list and is used only for a
            ' positive count, so a list that totalled 0 is recounted every call.
            If Trim(LiceHelper.LastLicenseKeysCSV.ToUpper) <> "" And Trim(LicenseKeys_CSV.ToUpper) <> "" Then
                If Trim(LiceHelper.LastLicenseKeysCSV.ToUpper) = Trim(LicenseKeys_CSV.ToUpper) Then
                    If LiceHelper.LastLicenseKyesCSVCount > 0 Then
                        Return LiceHelper.LastLicenseKyesCSVCount
                    End If
                End If


            End If

            ' Forces decoding on, because DecryptSerial and the getters return zeros when
            ' disabled; the previous state was saved in Was and is restored before returning.
            IsEnabled = True

            If LicenseKeys_CSV <> "" Then
                Keys = Split(LicenseKeys_CSV, ",")

                If Keys.Length = 0 Then
                    ReDim Preserve Keys(0)
                    Keys(0) = LicenseKeys_CSV
                End If

                Err.Clear()
                If Keys.Length > 0 Then
                    If Keys.Length > 1 Then
                        i = 0
                        For Each Key In Keys
                            key_sel = Key
                            'Clean away keys in the array with identical content, after first one
                            If Trim(key_sel) <> "" Then
                                If i + 1 <= Keys.Length Then
                                    For j = i + 1 To Keys.Length
                                        If Keys(j) <> "" Then
                                            If Trim(Keys(j).ToUpper) = Trim(key_sel.ToUpper) Then
                                                'This items is mirrored! Deleeete it
                                                Keys(j) = ""
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                            i += 1
                        Next
                    End If

                    Err.Clear()

                    ' Counting proceeds only when the first entry is non-blank; the duplicate pass
                    ' never blanks index 0.
                    If Keys(0) <> "" Then
                        If Err.Number = 0 Then
                            'SECOND ITERATION - All valid keys will deliver thir vendor (ProductID! and count of licensed users
                            For Each Key In Keys
                                key_sel = Key
                                key_sel = Trim(key_sel)
                                If key_sel <> "" Then
                                    KeyCode = key_sel
                                    ' When a product filter is given, keys for other products or
                                    ' failing LicenseValid are dropped before counting.
                                    If ProductName <> Products.unknown Then
                                        If LicenseProduct(key_sel) = ProductName Then
                                            If Me.LicenseValid(key_sel) = False Then
                                                key_sel = ""
                                            End If
                                        Else
                                            key_sel = ""
                                        End If
                                    End If

                                    'Return valid value for current product only if the name is not set
                                    If key_sel <> "" Then
                                        KeyCode = key_sel
                                        If Me.LicenseValid(key_sel) = True Then
                                            ' Without a filter, the first valid key fixes the
                                            ' product, and later keys for other products add
                                            ' nothing. Example: keys for product X with 5 and 3
                                            ' users and product Y with 10 users total 8.
                                            If ProductName = Products.unknown Then
                                                ProductName = LicenseProduct(key_sel)
                                            End If
                                            If ProductName <> Products.unknown Then
                                                KeyCode = key_sel
                                                ' Serial.UserCount is read directly, so it does not
                                                ' depend on IsEnabled. The KeyCode assignment just
                                                ' above re-decodes key_sel so that Serial belongs to
                                                ' this key.
                                                CTR = CTR + Me.Serial.UserCount
                                                ' The shared cache is refreshed after each counted
                                                ' key, so it ends holding the list's full total.
                                                LiceHelper.LastLicenseKeysCSV = LicenseKeys_CSV.ToUpper
                                                LiceHelper.LastLicenseKyesCSVCount = CTR
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
            End If

            IsEnabled = Was
            Return CTR
        End Get

    End Property

    ''' <summary>
    ''' Inverse of ProductID2ProductName: enum members map to internal IDs 11 to 20, and unknown
    ''' maps to 0.
    ''' </summary>
    ReadOnly Property ProductName2ProductID(ByVal ProductName As Products) As Integer
        Get
            On Error Resume Next
            'Converts a productName into an internal productID
            Dim PID As Integer = 0
            Select Case ProductName
                Case Products.unknown : PID = 0
                Case Products.ZUGFeRD : PID = 11
                Case Products.ZUGFeRDsdk : PID = 12
                Case Products.HyperV : PID = 13
                Case Products.PDFCrypter : PID = 14
                Case Products.secureZIP : PID = 15
                Case Products.Mail : PID = 16
                Case Products.PDFViewer : PID = 17
                Case Products.Timestamper : PID = 18
                Case Products.SSLMapper : PID = 19
                Case Products.EnecSysMonitor : PID = 20
                Case Else : PID = 0
            End Select

            Err.Clear()

            Return PID
        End Get
    End Property

    ''' <summary>
    ''' Binary-string form of the product's internal ID, produced by LiceHelper.
    ''' </summary>
    ReadOnly Property Product2BitMask(ByVal ProductName As Products) As String
        Get
            On Error Resume Next
            Return LiceHelper.Integer2BinString(Me.ProductName2ProductID(ProductName))
        End Get
    End Property

    ''' <summary>
    ''' Spaces are removed so grouped bit strings parse the same as compact ones.
    ''' </summary>
    ReadOnly Property BitMask2ProductID(ByVal ProductBitMask As String) As Integer
        Get
            On Error Resume Next
            ProductBitMask = Replace(ProductBitMask, " ", "")
            Return LiceHelper.Binary2Integer(ProductBitMask)
        End Get
    End Property

    ''' <summary>
    ''' These field properties read Serial only while IsEnabled is True and return 0 otherwise.
    ''' Their setters write Serial unconditionally, so values can be staged before the instance is
    ''' enabled.
    ''' </summary>
    Property SerialNo() As UInt16
        Get
            On Error Resume Next
            If IsEnabled = True Then
                Return Serial.Serial
            Else
                Return 0
            End If
        End Get
        Set(ByVal value As UInt16)
            Err.Clear()
            Serial.Serial = value
        End Set
    End Property

    ''' <summary>
    ''' Internal product ID (11 to 20 for known products) stored in the serial record.
    ''' </summary>
    Property ProductID() As UInt16
        'Set Reference Product Serial Number
        Get
            On Error Resume Next

            If IsEnabled = True Then
                Return Serial.ProdID
            Else
                Return 0
            End If
        End Get
        Set(ByVal value As UInt16)
            Serial.ProdID = value
        End Set
    End Property

    ''' <summary>
    ''' Licensed user count stored in the serial record.
    ''' </summary>
    Property ProductUsers() As UInt16
        'Set Referene Product number of User
        Get
            On Error Resume Next

            If IsEnabled = True Then
                Return Serial.UserCount
            Else
                Return 0
            End If
        End Get
        Set(ByVal value As UInt16)
            Serial.UserCount = value
        End Set
    End Property

    ''' <summary>
    ''' OptVal also serves as the expiry offset in ExpDate and as the option bit set in
    ''' OptionEnabled, so changing either meaning changes the other.
    ''' </summary>
    Property OptValue() As UInt16
        Get
            On Error Resume Next
            If IsEnabled = True Then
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

    ''' <summary>
    ''' Issue day count since BaseDate; there is no setter because the value is fixed when a record
    ''' is created.
    ''' </summary>
    ReadOnly Property IssueValue() As UInt16
        Get
            On Error Resume Next

            If IsEnabled = True Then
                Return Serial.IssueDate
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' The getter encrypts the current Serial into a Base32 key, or returns "" when disabled. The
    ''' setter decodes a key into Serial. Setting the fields and then reading KeyCode is how a key
    ''' is issued.
    ''' </summary>
    Property KeyCode() As String
        Get
            On Error Resume Next
            If IsEnabled = True Then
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

    ''' <summary>
    ''' Replaces the salt, with a blank salt falling back to the literal, and always re-derives
    ''' SecretKey, unlike the constructor. Keys issued under another salt then fail decryption or
    ''' the checksum and decode to a zeroed record.
    ''' </summary>
    WriteOnly Property Salt() As String
        Set(ByVal Value As String)

            On Error Resume Next
            Dim SMTH As String = ""
            If ProductClass = "" Then ProductClass = "Selravio"
            SecretSalt = Value
            If SecretSalt = "" Then
                SecretSalt = "YOUR_SECRET_SALT"
            End If
            SMTH = SecretSalt & ProductClass & SecretSalt & ProductClass & SecretSalt & ProductClass
            SecretKey = GenKey(SMTH, 256)

            Err.Clear()
        End Set
    End Property

    ''' <summary>
    ''' The issue date as BaseDate plus the stored issue day count; BaseDate itself is returned
    ''' while disabled.
    ''' </summary>
    ReadOnly Property IssueDate() As Date
        'Get License issue date in dvance of BaseDate
        Get
            On Error Resume Next

            If IsEnabled = True Then
                Return DateAdd(DateInterval.Day, Serial.IssueDate, BaseDate)
            Else
                Return BaseDate
            End If
        End Get
    End Property

    ''' <summary>
    ''' The getter gives BaseDate plus OptVal days. The setter stores the day offset of the given
    ''' date in OptVal. Example: base plus 365 days stores 365. The setter overwrites any option
    ''' bits held in OptVal.
    ''' </summary>
    Property ExpDate() As Date
        Get
            'Get Expiration Date in Advance of BaseDate
            On Error Resume Next

            If IsEnabled = True Then
                Return DateAdd(DateInterval.Day, Serial.OptVal, BaseDate)
            Else
                Return BaseDate
            End If
        End Get
        Set(ByVal value As Date)

            On Error Resume Next
            'Set Expiration Date
            Dim d As UInt16 = DateDiff(DateInterval.Day, BaseDate, value)
            If d <= UInt16.MaxValue Then
                Serial.OptVal = d
            Else
                Dim owner As New ArgumentException("Date out of range")
                Throw owner
            End If
        End Set
    End Property

    ''' <summary>
    ''' Tests bit OptNo-1 of OptVal for OptNo from 1 to 16; outside that range the function falls
    ''' through to the default False. Example: OptVal 5 (binary 101) enables options 1 and 3.
    ''' </summary>
    Function OptionEnabled(ByVal OptNo As Integer) As Boolean
        On Error Resume Next

        If OptNo > 0 And OptNo <= 16 Then
            Dim res As UInt16 = (Serial.OptVal >> (OptNo - 1)) And 1
            If res > 0 Then
                Return True
            Else
                Return False
            End If
        End If

        Err.Clear()
    End Function

    ''' <summary>
    ''' Sets bit OptNo-1 of OptVal. The same field holds the expiry offset: OptVal 365 with option 2
    ''' set becomes 367, moving the expiry two days later.
    ''' </summary>
    Sub SetOption(ByVal OptNo As Integer)
        On Error Resume Next
        If OptNo > 0 And OptNo <= 16 Then
            Dim OptBit As UInt16 = 1 << (OptNo - 1)
            Serial.OptVal = Serial.OptVal Or OptBit
        End If
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Clears bit OptNo-1 of OptVal by ANDing with the inverted mask; as with SetOption, this can
    ''' shift the expiry date.
    ''' </summary>
    Sub UnsetOption(ByVal OptNo As Integer)
        On Error Resume Next
        If OptNo > 0 And OptNo <= 16 Then
            Dim OptBit As UInt16 = 1 << (OptNo - 1)
            OptBit = Not OptBit
            Serial.OptVal = Serial.OptVal And OptBit

        End If
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Converts Serial to bytes with SerialToBA, which also sets the checksum and a minimum user
    ''' count, encrypts them with Rijndael under SecretKey, and returns Base32 text. Any exception
    ''' yields "".
    ''' </summary>
    Private Function CryptSerial() As String
        If IsEnabled = False Then
            Return ""
        End If
        Try
            Dim SerialBA() As Byte = SerialToBA(Serial)

            Dim sym As New LicenceEncryption.Symmetric(LicenceEncryption.Symmetric.Provider.Rijndael, True)
            Dim mydata As New LicenceEncryption.Data(SecretKey)
            Dim EncryptedSerial As LicenceEncryption.Data = sym.Encrypt(New LicenceEncryption.Data(SerialBA), mydata)

            Dim EncryptedSerialBase32 As String = EncryptedSerial.ToBase32
            CryptSerial = EncryptedSerialBase32
            Return CryptSerial
        Catch ex As Exception
            CryptSerial = ""
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Starts from a zeroed record with today as issue day. While disabled it returns that record.
    ''' Otherwise it reuses the cached record for the same key when that record's serial is above
    ''' zero. It then Base32-decodes, decrypts, unmarshals and recomputes the checksum: a match is
    ''' cached and returned, and a mismatch caches and returns the zeroed record. Every path also
    ''' assigns Me.Serial.
    ''' </summary>
    Private Function DecryptSerial(ByVal KeyCode As String) As SerialInf
        Dim LocalSerial As New SerialInf()
        LocalSerial.OptVal = 0
        LocalSerial.ProdID = 0
        LocalSerial.Serial = 0
        LocalSerial.UserCount = 0
        LocalSerial.CheckSum = 0
        LocalSerial.IssueDate = TodayDays
        Dim LocalChecksum As UInt16 = 0
        Dim WasTested As Boolean = False
        If IsEnabled = True Then
            'Reinterpolate serial from Key
            Err.Clear()
            If LastDecryptedSerial <> "" Then
                If LastDecryptedSerial.ToUpper = KeyCode.ToUpper Then
                    If LastDecrypedSerialStructure.Serial > 0 Then
                        'Current Serial was already tested
                        'Check result is already there, ignore following steps

                        If Err.Number = 0 Then
                            WasTested = True
                        End If
                    End If
                End If
            End If


            If WasTested = True Then
                Me.Serial = LastDecrypedSerialStructure
                Return LastDecrypedSerialStructure
            Else
                Try
                    Dim sym As New LicenceEncryption.Symmetric(LicenceEncryption.Symmetric.Provider.Rijndael, True)

                    Dim mydatakey As New LicenceEncryption.Data()
                    mydatakey.Base32 = KeyCode

                    Dim mykey As New LicenceEncryption.Data(SecretKey)

                    Dim mydata As LicenceEncryption.Data = sym.Decrypt(mydatakey, mykey)
                    Dim BADecrypted() As Byte = mydata.Bytes
                    Dim DecryptedSerial As SerialInf = BAToSerial(BADecrypted)


                    ' CLng widens the sum so five UInt16 fields cannot overflow. The largest sum,
                    ' 5 times 65535, divided by 5 still fits UInt16. Example: OptVal 400, issue
                    ' day 300, product 14, serial 1234 and 5 users sum to 1953, giving checksum
                    ' 390.
                    LocalChecksum = CInt((CLng(DecryptedSerial.OptVal) + DecryptedSerial.IssueDate + DecryptedSerial.ProdID + DecryptedSerial.Serial + DecryptedSerial.UserCount) \ 5)
                    If LocalChecksum = DecryptedSerial.CheckSum Then
                        LastDecryptedSerial = KeyCode
                        LastDecrypedSerialStructure = DecryptedSerial
                        Me.Serial = DecryptedSerial
                        Return DecryptedSerial
                    Else
                        LastDecryptedSerial = KeyCode
                        LastDecrypedSerialStructure = LocalSerial
                        Me.Serial = LocalSerial
                        Return LocalSerial
                    End If
                Catch ex As Exception
                    ' A decryption or decoding exception returns the zeroed record without caching
                    ' it.
                    Me.Serial = LocalSerial
                    Return LocalSerial
                End Try
            End If
        Else
            Me.Serial = LocalSerial
            Return LocalSerial
        End If
    End Function

    ''' <summary>
    ''' Builds a key string of Bits/8 characters, which is 32 for 256. Longer input is cut to that
    ''' length. Shorter input is padded with successive characters starting at 'A' and wrapping from
    ''' 'z' back to 'A'. Example: a 30-character input gains "AB".
    ''' </summary>
    Private Function GenKey(ByVal InVal As String, ByVal Bits As Integer) As String
        On Error Resume Next
        Dim result As String = ""
        Dim CurrentSaltLen As Integer = InVal.Length
        Dim desLen As Integer = CType(Bits / 8, Integer)
        Dim i As Integer = 0
        Dim SaltCTR As Integer = 64
        If CurrentSaltLen >= desLen Then
            result = Left(InVal, desLen)
        Else
            result = InVal
            For i = 1 To (desLen - CurrentSaltLen)
                SaltCTR += 1
                If SaltCTR > &H7A Then SaltCTR = &H41
                result = result & CStr(Chr(SaltCTR)).Trim
            Next
        End If

        Err.Clear()
        Return result
    End Function


    ''' <summary>
    ''' Structure holding all serial info
    ''' </summary>
    Public Structure SerialInf
        ''' <summary>
        ''' Six UInt16 fields marshalled in declaration order give a 12-byte record. The field order
        ''' defines the byte layout inside every issued key, so reordering or resizing fields makes
        ''' existing keys undecodable.
        ''' </summary>
        Dim ProdID As UInt16
        Dim Serial As UInt16
        Dim OptVal As UInt16
        Dim UserCount As UInt16
        Dim CheckSum As UInt16
        Dim IssueDate As UInt16
        'This structure holds all relevant variables for serial numbers in this license class
    End Structure

    ''' <summary>
    ''' Copies the record into unmanaged memory and back out as bytes. The structure is passed
    ''' ByVal, so forcing a user count of at least 1 and setting the checksum affect only the
    ''' encoded copy, not the caller's Serial.
    ''' </summary>
    Private Function SerialToBA(ByVal SI As SerialInf) As Byte()
        On Error Resume Next
        Dim Dest As IntPtr = System.Runtime.InteropServices.Marshal.AllocHGlobal(System.Runtime.InteropServices.Marshal.SizeOf(SI))
        Dim ByteStream(System.Runtime.InteropServices.Marshal.SizeOf(SI) - 1) As Byte

        If SI.UserCount < 1 Then SI.UserCount = 1 'Make it legal - avoid unlicensing due to bad calibration
        'Calculate Internal Checksum before generating result
        SI.CheckSum = CInt((CLng(SI.OptVal) + SI.IssueDate + SI.ProdID + SI.Serial + SI.UserCount) \ 5)

        System.Runtime.InteropServices.Marshal.StructureToPtr(SI, Dest, False)
        System.Runtime.InteropServices.Marshal.Copy(Dest, ByteStream, 0, System.Runtime.InteropServices.Marshal.SizeOf(SI))
        System.Runtime.InteropServices.Marshal.FreeHGlobal(Dest)
        Err.Clear()
        Return ByteStream
    End Function

    ''' <summary>
    ''' Pins the decrypted byte array and marshals it back into a SerialInf; the boxed result is
    ''' converted back to the structure on return.
    ''' </summary>
    Private Function BAToSerial(ByVal BA() As Byte) As SerialInf
        On Error Resume Next
        Dim handle As System.Runtime.InteropServices.GCHandle = System.Runtime.InteropServices.GCHandle.Alloc(BA, System.Runtime.InteropServices.GCHandleType.Pinned)
        Dim s As New LicKey.SerialInf
        Dim b As Object = System.Runtime.InteropServices.Marshal.PtrToStructure(handle.AddrOfPinnedObject, s.GetType)
        handle.Free()
        Err.Clear()
        Return b
    End Function
#End Region

End Class
End Namespace
