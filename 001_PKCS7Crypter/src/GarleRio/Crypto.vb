Imports System.Configuration.Install
Imports System.Drawing
Imports System.IO
Imports System.Reflection
Imports System.Security
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.X509Certificates
Imports System.ServiceProcess
Imports System.Text
Imports Microsoft.Win32
Namespace GarleRio
Module Crypto

    Private LicDLL As Object

    Private PASSWORD_CHARS_LCASE As String = "abcdefgijkmnopqrstwxyz"
    Private PASSWORD_CHARS_UCASE As String = "ABCDEFGHJKLMNPQRSTWXYZ"
    Private PASSWORD_CHARS_NUMERIC As String = "1234567890"
    Private PASSWORD_CHARS_SPECIAL As String = "*$-+?_&=!%{}/"
    Private Cache_Key As String = ""
    Private RunningModeCache As Integer = 0


    Public Function GenerateMD5Hash(ByVal SourceText As String, Optional ByVal AsBase64 As Boolean = True) As String
        On Error Resume Next
        Dim Result As String = ""

        ' Convert the input string to a byte array and compute the hash.
        Dim ByteSourceText() As Byte = Encoding.Unicode.GetBytes(SourceText)

        Dim Md5 As System.Security.Cryptography.MD5CryptoServiceProvider = New  _
            System.Security.Cryptography.MD5CryptoServiceProvider
        Dim ByteHash As Byte()
        ByteHash = Md5.ComputeHash(ByteSourceText)

        Err.Clear()
        If AsBase64 = True Then
            Result = Convert.ToBase64String(ByteHash)
            Return Result
        End If

        If ByteHash.Length > 0 Then
            Dim b As Byte
            For Each b In ByteHash
                Result = Result & UCase(Right("00" & Hex(b), 2))
            Next b
        End If

        Return Result
    End Function

    Private TempFolderBackup As String = ""
    Private ReadOnly Property TempFolder() As String
        Get
            If TempFolderBackup <> "" Then
                Return TempFolderBackup
            End If

            Dim BackString As String = ""
            BackString = Path.GetTempPath()
            If BackString <> "" Then
                If Right(BackString, 1) <> "\" Then
                    BackString = BackString & "\"
                End If
            End If

            If Right(BackString, 1) = "\" Then
                TempFolderBackup = BackString
            End If

            Return BackString
        End Get
    End Property

    Private Function Load_LicDLL() As Boolean

        On Error Resume Next
        Dim Result As Boolean = False


        Err.Clear()

        If getWindowsRunningMode() = 32 Then
            If LicDLL.info > 0 Then
                If Err.Number = 0 Then
                    Result = True
                Else
                    Result = False
                End If
            End If

            If Result = False Then
                Err.Clear()
                LicDLL = CreateObject("SelravioLic.Licensing")
                If LicDLL.info > 0 Then
                    If Err.Number = 0 Then
                        Result = True
                    End If
                End If
            End If
            If Result = False Then
                Err.Clear()
                LicDLL = CreateObject("SelravioLic.Licensing")
                If LicDLL.info > 0 Then
                    If Err.Number = 0 Then
                        Result = True
                    End If
                End If
            End If
        End If

        Err.Clear()
        Return Result
    End Function
    Public WriteOnly Property LicModule() As Object
        Set(ByVal value As Object)
            On Error Resume Next
            If value.info > 0 Then
                If Err.Number = 0 Then
                    LicDLL = value
                End If
            End If
        End Set
    End Property


    Private LastError As String = ""

    Private LK As New LicKey("PhiNieJoe")
    Private License As Boolean = IsLicensed
    Private ReadOnly Property IsLicensed() As Boolean
        Get
            On Error Resume Next
            If License = True Then
                IsLicensed = True
            End If

            If License = False Then
                License = LK.IsEvalVersion
                IsLicensed = License
            End If

            If License = False Then
                License = LicKey.IsAnythingLicensed
                IsLicensed = License
            End If


            If License = False Then
                'Gemalto on USB trial???
                If LicensedHighestCount > 0 Or PlainHelper.HasGemaltoDrive = True Then
                    License = True
                    IsLicensed = True
                End If
            End If


            If License = False Then
                'Feature Complete???
                If PlainHelper.LicensedHighestCount > 0 Then
                    License = True
                    IsLicensed = True
                End If
            End If


            Return License
        End Get
    End Property

    Public ReadOnly Property LicensedBitMaskUser(ByVal BitPos As Integer) As Integer
        Get
            On Error Resume Next
            Dim HighestCount As Integer = 0
            Dim CacheCount As Integer = 0

            If TimeLicensed Then
                LicensedBitMaskUser = 1001
            Else
                LicensedBitMaskUser = 0
                Err.Clear()
                Dim LicObject As Object = CreateObject("SelravioCertInstaller.icache")
                If Err.Number = 0 Then
                    If LicObject Is Nothing Then
                        If Err.Number <> 0 Then
                            LicensedBitMaskUser = 0
                        End If
                    Else
                        LicensedBitMaskUser = LicObject.LicensedBitMaskUser(BitPos)
                        CacheCount = LicObject.LicensedHighestCount
                    End If
                Else
                    LicensedBitMaskUser = 0
                End If

                If CacheCount > 999 Then
                    LicensedBitMaskUser = CacheCount
                End If
                LicObject = Nothing

                If LicensedBitMaskUser = 0 Then
                    Err.Clear()
                    LicObject = CreateObject("SelravioLic.Licensing")
                    LicensedBitMaskUser = LicObject.BitUser(BitPos)
                    LicObject = Nothing
                    HighestCount = LicensedHighestCount
                    If Err.Number = 0 And HighestCount > 999 Then
                        LicensedBitMaskUser = 1001
                    End If
                End If

                If LicensedBitMaskUser = 0 Then
                    If PlainHelper.HasGemaltoDrive() Then
                        LicensedBitMaskUser = 1
                    End If
                End If
            End If

            Err.Clear()
        End Get
    End Property

    Public ReadOnly Property TimeLicensed() As Boolean
        Get
            On Error Resume Next
            Dim CurrentDate As Date = Now
            TimeLicensed = IsLicensed
            If TimeLicensed = False Then
                If CurrentDate.Year < 2016 Then
                    If CurrentDate.Month < 4 Then
                        TimeLicensed = True
                    End If
                End If
            End If
            Err.Clear()
        End Get
    End Property

    Public ReadOnly Property CrypterLicenses() As Integer
        Get
            On Error Resume Next
            If TimeLicensed Then
                CrypterLicenses = 1001
            Else
                Dim HighestCount As Integer = LicensedBitMaskUser(0)
                Dim Count1 As Integer = LicensedBitMaskUser(1)
                Dim Count9 As Integer = LicensedBitMaskUser(9)
                Dim Count3 As Integer = LicensedBitMaskUser(3)
                If Count1 > HighestCount Then
                    HighestCount = Count1
                End If
                If Count9 > HighestCount Then
                    HighestCount = Count9
                End If
                If Count3 > HighestCount Then
                    HighestCount = Count3
                End If
                CrypterLicenses = HighestCount
            End If
            Err.Clear()
        End Get
    End Property

    Private LicensedHighestCount_64_lock As Boolean = False

    Public ReadOnly Property LicensedHighestCount_64() As Integer
        Get
            On Error Resume Next
            LicensedHighestCount_64 = 0
            If LicensedHighestCount_64_lock = False Then
                LicensedHighestCount_64_lock = True
                If IsLicensed Then
                    LicensedHighestCount_64 = 1001
                End If
                If LicensedHighestCount_64 = 0 Then
                    If TimeLicensed Then
                        LicensedHighestCount_64 = 1001
                    End If
                End If
                If LicensedHighestCount_64 < 1 Then
                    If getWindowsRunningMode() = 32 Then
                        LicensedHighestCount_64 = LicensedHighestCount
                    Else
                        Dim CacheObject As Object = CreateObject("SelravioCertInstaller.icache")
                        LicensedHighestCount_64 = CacheObject.LicensedHighestCount
                        If LicensedHighestCount_64 < 1 Then
                            LicensedHighestCount_64 = LicensedHighestCount
                        End If
                        CacheObject = Nothing
                    End If
                End If
                LicensedHighestCount_64_lock = False
            End If
            Err.Clear()
        End Get
    End Property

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
        End If

        Err.Clear()
        RunningModeCache = 32
        Return 32
    End Function

    Public ReadOnly Property LicensedHighestCount() As Integer
        Get
            On Error Resume Next
            Dim HighestCount As Integer = -1
            LicensedHighestCount = 0
            If LicensedHighestCount_Lock = False Then
                LicensedHighestCount_Lock = True
                If IsLicensed Then
                    HighestCount = 1001
                End If
                If HighestCount < 1 Then
                    If TimeLicensed Then
                        HighestCount = 1001
                    End If
                End If

                If HighestCount > 0 Then
                    LicensedHighestCount = HighestCount
                ElseIf TimeLicensed Then
                    LicensedHighestCount = 1001
                Else
                    If LicensedHighestCountLock <> "true" Then
                        LicensedHighestCountLock = "true"
                        If getWindowsRunningMode() = 64 Then
                            Err.Clear()
                            HighestCount = LicensedHighestCount_64
                        Else
                            Err.Clear()
                            If LicDLL.info < 1 Then
                                LicDLL = Nothing
                            ElseIf Err.Number <> 0 Then
                                LicDLL = Nothing
                                Err.Clear()
                            End If

                            Err.Clear()
                            If Load_LicDLL() Then
                                LicDLL.AnaCalled = False
                                Err.Clear()
                                HighestCount = LicDLL.HighestLicenseCount
                                If Err.Number <> 0 Then
                                    HighestCount = 0
                                    Err.Clear()
                                End If
                            Else
                                HighestCount = 0
                            End If

                            If Err.Number <> 0 Then
                                HighestCount = 0
                            End If

                            Err.Clear()
                            If Cache_Key <> "" Then
                                If CInt(Cache_Key) > 0 Then
                                    If CInt(Cache_Key) > HighestCount Then
                                        If Err.Number = 0 Then
                                            HighestCount = CInt(Cache_Key)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                        Err.Clear()
                        LicensedHighestCountLock = ""
                    End If

                    If HighestCount < 0 Then
                        HighestCount = PlainHelper.LicensedBitMaskUser(3)
                    End If
                    If HighestCount < 0 Then
                        HighestCount = PlainHelper.LicensedBitMaskUser(0)
                    End If
                    If HighestCount < 0 Then
                        HighestCount = PlainHelper.LicensedBitMaskUser(1)
                    End If
                    If HighestCount < 0 Then
                        HighestCount = PlainHelper.LicensedBitMaskUser(9)
                    End If
                    LicensedHighestCount = HighestCount
                End If
                LicensedHighestCount_Lock = False
            End If
            Err.Clear()
        End Get
    End Property

    Private Function SecureRandomNext(ByVal Rng As RNGCryptoServiceProvider, ByVal MinValue As Integer, ByVal MaxValue As Integer) As Integer
        If MaxValue <= MinValue Then Return MinValue
        Dim RandomBytes(3) As Byte
        Rng.GetBytes(RandomBytes)
        Dim RandomValue As UInteger = BitConverter.ToUInt32(RandomBytes, 0)
        Return MinValue + CInt(RandomValue Mod CUInt(MaxValue - MinValue))
    End Function

    Public Function Generate(ByVal PassLength As Integer) As String
        ' Make a string full of allowed password characters.
        On Error Resume Next
        Dim numLowerChars As Integer = 8
        Dim numUpperChars As Integer = 8
        If PassLength < 8 Then PassLength = 8
        numLowerChars = PassLength
        numUpperChars = PassLength

        If (numLowerChars <= 0) Or (numUpperChars <= 0) Or _
            (numLowerChars > numUpperChars) Then Generate = Nothing
        ' Make constant arrays.
        Dim CHAR_GROUPS As Char()() = New Char(3)() {}

        CHAR_GROUPS(0) = PASSWORD_CHARS_LCASE.ToCharArray()
        CHAR_GROUPS(1) = PASSWORD_CHARS_UCASE.ToCharArray()
        CHAR_GROUPS(2) = PASSWORD_CHARS_NUMERIC.ToCharArray()
        CHAR_GROUPS(3) = PASSWORD_CHARS_SPECIAL.ToCharArray()

        Dim char_group_num_chars As Integer() = New Integer(CHAR_GROUPS.Length - 1) {}
        For i As Integer = 0 To char_group_num_chars.Length - 1
            char_group_num_chars(i) = CHAR_GROUPS(i).Length
        Next i

        ' Get unique characters.  char_group_permutation
        Dim char_group_permutation As Integer() = New Integer( _
            CHAR_GROUPS.Length - 1) {}
        For i As Integer = 0 To char_group_permutation.Length - 1
            char_group_permutation(i) = i
        Next i

        ' Build a random number generator.
        Dim rand As New RNGCryptoServiceProvider()

        ' Allocate the result array.
        Dim result As Char() = Nothing
        If numLowerChars < numUpperChars Then
            'Created Password with a Variable Length
            result = New Char(SecureRandomNext(rand, numLowerChars - 1, numUpperChars)) {}
        Else
            result = New Char(numLowerChars - 1) {}
        End If
        Dim unusedCharGroups As Integer = char_group_permutation.Length - 1


        ' Pick random characters.
        For i As Integer = 0 To result.Length - 1
            ' Pick a random group.
            Dim rnd_group As Integer
            If unusedCharGroups = 0 Then
                rnd_group = 0
            Else
                rnd_group = SecureRandomNext(rand, 0, unusedCharGroups)
            End If
            Dim group_num As Integer = char_group_permutation( _
                rnd_group)

            ' Pick a random character from this group.
            Dim rnd_char As Integer
            Dim unusedCharsInGroup As Integer = _
                char_group_num_chars(group_num) - 1
            If unusedCharsInGroup = 0 Then
                rnd_char = 0
            Else
                rnd_char = SecureRandomNext(rand, 0, unusedCharsInGroup + 1)
            End If
            result(i) = CHAR_GROUPS(group_num)(rnd_char)

            ' Remove the character from the group so it won't be picked again.
            If unusedCharsInGroup = 0 Then
                char_group_num_chars(group_num) = CHAR_GROUPS(group_num).Length
            Else
                If rnd_char <> unusedCharsInGroup Then
                    Dim temp As Char = CHAR_GROUPS(group_num)(unusedCharsInGroup)
                    CHAR_GROUPS(group_num)(unusedCharsInGroup) = CHAR_GROUPS(group_num)(rnd_char)
                    CHAR_GROUPS(group_num)(rnd_char) = temp
                End If
                char_group_num_chars(group_num) -= 1
            End If

            ' Remove the group from the group list if empty.
            If unusedCharGroups = 0 Then
                unusedCharGroups = char_group_permutation.Length - 1
            Else
                If rnd_group <> unusedCharGroups Then
                    Dim temp As Integer = char_group_permutation( _
                        unusedCharGroups)
                    char_group_permutation(unusedCharGroups) = _
                        char_group_permutation(rnd_group)
                    char_group_permutation(rnd_group) = temp
                End If
                unusedCharGroups -= 1
            End If
        Next i
        Return New String(result)
    End Function
    Public Enum HashTypes
        SHA1 = 1
        SHA256 = 2
        SHA384 = 3
        RIPEMD160 = 4
        SHA512 = 5
    End Enum

    Public Function CMS_Signer(ByVal Data() As Byte, ByRef OrgData() As Byte) As  _
        System.Security.Cryptography.Pkcs.SignerInfo
        Dim SignedCms As New System.Security.Cryptography.Pkcs. _
            SignedCms
        Dim SignerInfos As System.Security.Cryptography.Pkcs. _
            SignerInfo = Nothing
        Dim SignerInfo As System.Security.Cryptography.Pkcs. _
            SignerInfo = Nothing
        Dim ResultBA(-1) As Byte
        Dim StrRes As String = ""
        Dim UUin() As Byte = {}
        Dim Count As Long = 0


        OrgData = ResultBA
        CMS_Signer = SignerInfos

        Try

            StrRes = ByteArrayToTextString(Data)
            If InStr(LCase(StrRes), LCase("BEGIN PKCS7")) > 0 Then
                Count = 1
                Do
                    If Left(StrRes, 1) = Chr(10) Or Left(StrRes, 1) = Chr(13) Then
                        StrRes = Right(StrRes, Len(StrRes) - 1)
                    ElseIf Right(StrRes, 1) = Chr(10) Or Right(StrRes, 1) = Chr(13) Then
                        StrRes = Left(StrRes, Len(StrRes) - 1)
                    Else : Exit Do
                    End If
                    Count = Count + 1
                    If Count > 100 Then Exit Do
                Loop

                StrRes = Replace(StrRes, "-----BEGIN PKCS7-----" & Chr(13) & Chr(10), "")
                StrRes = Replace(StrRes, "-----BEGIN PKCS7-----" & Chr(13), "")
                StrRes = Replace(StrRes, "-----BEGIN PKCS7-----" & Chr(10), "")
                StrRes = Replace(StrRes, "-----BEGIN PKCS7-----" & Chr(10), "")
                StrRes = Replace(StrRes, "-----BEGIN PKCS7-----" & Chr(13), "")
                StrRes = Replace(StrRes, Chr(13) & Chr(10) & "-----BEGIN PKCS7-----", "")
                StrRes = Replace(StrRes, Chr(13) & "-----BEGIN PKCS7-----", "")
                StrRes = Replace(StrRes, Chr(10) & "-----BEGIN PKCS7-----", "")
                StrRes = Replace(StrRes, Chr(10) & "-----BEGIN PKCS7-----", "")
                StrRes = Replace(StrRes, Chr(13) & "-----BEGIN PKCS7-----", "")
                StrRes = Replace(StrRes, "-----END PKCS7-----" & Chr(13) & Chr(10), "")
                StrRes = Replace(StrRes, "-----END PKCS7-----" & Chr(13), "")
                StrRes = Replace(StrRes, "-----END PKCS7-----" & Chr(10), "")
                StrRes = Replace(StrRes, "-----END PKCS7-----" & Chr(10), "")
                StrRes = Replace(StrRes, "-----END PKCS7-----" & Chr(13), "")
                StrRes = Replace(StrRes, Chr(13) & Chr(10) & "-----END PKCS7-----", "")
                StrRes = Replace(StrRes, Chr(13) & "-----END PKCS7-----", "")
                StrRes = Replace(StrRes, Chr(10) & "-----END PKCS7-----", "")
                StrRes = Replace(StrRes, Chr(10) & "-----END PKCS7-----", "")
                StrRes = Replace(StrRes, Chr(13) & "-----END PKCS7-----", "")

                Count = 1
                Do
                    If Left(StrRes, 1) = Chr(10) Or Left(StrRes, 1) = Chr(13) Then
                        StrRes = Right(StrRes, Len(StrRes) - 1)
                    ElseIf Right(StrRes, 1) = Chr(10) Or Right(StrRes, 1) = Chr(13) Then
                        StrRes = Left(StrRes, Len(StrRes) - 1)
                    Else : Exit Do
                    End If
                    Count = Count + 1
                    If Count > 100 Then Exit Do
                Loop

                StrRes = Replace(StrRes, Chr(10), "")
                StrRes = Replace(StrRes, Chr(13), "")

                UUin = Convert.FromBase64String(StrRes)

                If UUin.Length > 10 Then
                    Data = UUin
                End If
            End If


            SignedCms.Decode(Data)
            SignedCms.CheckSignature(True)


            Dim ig As System.Security.Cryptography.Pkcs.SignerInfoEnumerator = SignedCms.SignerInfos.GetEnumerator

            Do While ig.MoveNext
                SignerInfo = ig.Current
                OrgData = SignedCms.ContentInfo.Content
                Return SignerInfo
            Loop


        Catch ex As Exception
            OrgData = ResultBA
            Return SignerInfos
        End Try

    End Function

    Private Function Bytes_To_HEX(ByVal bytes_Input() As Byte) As String
        On Error Resume Next

        Dim HEX_Result As New System.Text.StringBuilder(bytes_Input.Length * 2)

        For Each b As Byte In bytes_Input
            HEX_Result.Append(Right("00" & Hex(b), 2))
        Next b


        Return HEX_Result.ToString

    End Function


    Public CertFilter As String = ""
    Public IssuerFilter As String = ""
    Public ForceTimeExpriration As Boolean = False
    Private Sub FilterCerts(ByRef CertCol As X509Certificate2Collection)

        On Error Resume Next

        If CertFilter Is Nothing Then
            CertFilter = ""
        End If

        IssuerFilter = Replace(IssuerFilter, " ", "")
        IssuerFilter = Trim(IssuerFilter)
        IssuerFilter = LCase(IssuerFilter)

        Err.Clear()
        If IssuerFilter <> "" And CertCol.Count > 0 Then
            If Err.Number = 0 Then
                Dim NewCC As New X509Certificate2Collection
                Dim OneCert As X509Certificate2

                Dim CertEnum As X509Certificate2Enumerator = CertCol.GetEnumerator()
                While CertEnum.MoveNext
                    OneCert = CertEnum.Current
                    If OneCert Is Nothing = False Then

                        Dim ext_ As X509Extension = Nothing
                        Dim ExtEnum As X509ExtensionEnumerator = OneCert.Extensions.GetEnumerator()
                        While ExtEnum.MoveNext
                            ext_ = ExtEnum.Current

                            If ext_.Oid.FriendlyName = "Authority Key Identifier" Or ext_.Oid.Value = "2.5.29.35" Then
                                Err.Clear()
                                Dim BA_KID() As Byte = ext_.RawData
                                Err.Clear()
                                If BA_KID.Length > 2 Then
                                    If Err.Number = 0 Then
                                        Dim HS_KID As String = LCase(Trim(Replace(Bytes_To_HEX(BA_KID), " ", "")))
                                        If HS_KID Is Nothing Then HS_KID = ""
                                        If HS_KID <> "" Then
                                            If InStr(HS_KID, IssuerFilter) > 0 Then
                                                NewCC.Add(OneCert)
                                            End If
                                        End If
                                        Exit While
                                    End If
                                End If
                            End If

                        End While

                    End If


                End While
                CertCol = NewCC
            End If
        End If


        Err.Clear()
        If CertFilter <> "" And CertCol.Count > 0 Then
            If Err.Number = 0 Then
                Dim NewCC As New X509Certificate2Collection
                Dim OneCert As X509Certificate2


                Dim CertEnum As X509Certificate2Enumerator = CertCol.GetEnumerator()
                While CertEnum.MoveNext
                    OneCert = CertEnum.Current
                    If OneCert Is Nothing = False Then
                        Dim IssName As String = ""
                        IssName = LCase(Trim(OneCert.IssuerName.Name))
                        If InStr(Replace(IssName, " ", ""), LCase(Replace(CertFilter, " ", ""))) > 0 Then
                            NewCC.Add(OneCert)
                        End If
                    End If


                End While
                CertCol = NewCC
            End If
        End If


        Err.Clear()
        If ForceTimeExpriration = True And CertCol.Count > 0 Then
            If Err.Number = 0 Then
                Dim NewCC As New X509Certificate2Collection
                Dim OneCert As X509Certificate2

                Dim CertEnum As X509Certificate2Enumerator = CertCol.GetEnumerator()
                While CertEnum.MoveNext
                    OneCert = CertEnum.Current
                    If OneCert Is Nothing = False Then
                        Dim MyNoAfter As Date = Today
                        Dim MyNoBefore As Date = Today

                        MyNoAfter = OneCert.NotAfter
                        MyNoBefore = OneCert.NotBefore

                        Dim DeadDaysCount As Long = DateDiff(DateInterval.Day, Today, MyNoAfter) - 1
                        Dim AliveDaysCount As Long = DateDiff(DateInterval.Day, MyNoBefore, Today) + 1

                        If AliveDaysCount > 0 And DeadDaysCount > 0 Then
                            NewCC.Add(OneCert)
                        End If
                    End If


                End While
                CertCol = NewCC
            End If
        End If
    End Sub
    Public Function Encrypt(ByVal strText As String, Optional ByVal strEncrKey As String = "") As String

        Dim byKey() As Byte = {}
        Dim IV() As Byte = {&H90, &HAB, &HCD, &HEF, &H12, &H34, &H56, &H78}

        Dim StrBack As String


        If Trim(strEncrKey) = "" Then
            strEncrKey = "YOUR_DEFAULT_ENCRYPTION_KEY_HERE"
        Else
            strEncrKey = Left(strEncrKey & "YOUR_DEFAULT_ENCRYPTION_KEY_HERE", Len("YOUR_DEFAULT_ENCRYPTION_KEY_HERE"))
        End If
        Try

            byKey = System.Text.Encoding.UTF8.GetBytes(Left(strEncrKey, 24))
            Dim des As New TripleDESCryptoServiceProvider
            Dim inputByteArray() As Byte = Encoding.UTF8.GetBytes(strText)

            Dim ms As New MemoryStream
            Dim cs As New CryptoStream(ms, des.CreateEncryptor(byKey, IV), CryptoStreamMode.Write)
            cs.Write(inputByteArray, 0, inputByteArray.Length)
            cs.FlushFinalBlock()
            StrBack = Convert.ToBase64String(ms.ToArray)
            Return StrBack
        Catch ex As Exception
            StrBack = ""
            Return StrBack
        End Try

    End Function

    Public Function Decrypt(ByVal strText As String, Optional ByVal sDecrKey As String = "") As String

        Dim byKey() As Byte = {}
        Dim IV() As Byte = {&H90, &HAB, &HCD, &HEF, &H12, &H34, &H56, &H78}
        Dim inputByteArray(strText.Length) As Byte

        Dim StrBack As String

        If Trim(sDecrKey) = "" Then
            sDecrKey = "YOUR_DEFAULT_ENCRYPTION_KEY_HERE"
        Else
            sDecrKey = Left(sDecrKey & "YOUR_DEFAULT_ENCRYPTION_KEY_HERE", Len("YOUR_DEFAULT_ENCRYPTION_KEY_HERE"))
        End If
        Try
            byKey = System.Text.Encoding.UTF8.GetBytes(Left(sDecrKey, 24))
            Dim des As New TripleDESCryptoServiceProvider
            inputByteArray = Convert.FromBase64String(strText)
            Dim ms As New System.IO.MemoryStream
            Dim cs As New CryptoStream(ms, des.CreateDecryptor(byKey, IV), CryptoStreamMode.Write)
            cs.Write(inputByteArray, 0, inputByteArray.Length)
            cs.FlushFinalBlock()
            Dim TextEncoding As System.Text.Encoding = System.Text.Encoding.UTF8
            StrBack = TextEncoding.GetString(ms.ToArray)
            Return StrBack
        Catch ex As Exception
            StrBack = ""
            Return StrBack
        End Try

    End Function


    Public Function DecryptWithCerts(ByVal EncryptedData() As Byte, Optional ByRef DecryptionError As String = "") As String
        On Error Resume Next
        Dim res() As Byte = {}
        Dim res2() As Byte = {}
        Dim ErrS As String = ""
        Dim Result As String = ""
        Dim MyEnvelopedCms As New System.Security.Cryptography.Pkcs.EnvelopedCms
        MyEnvelopedCms.Decode(EncryptedData)
        MyEnvelopedCms.Decrypt()
        res = MyEnvelopedCms.ContentInfo.Content
        Result = System.Text.Encoding.ASCII.GetString(res)
        If res(0) = Asc("|") And res(res.Length - 1) = Asc("|") Or res(0) = Asc("\") And res(res.Length - 1) = Asc("\") Then
            Err.Clear()
            Array.Resize(res2, res.Length - 2)
            Err.Clear()
            Array.Copy(res, 1, res2, 0, res.Length - 2)
            Result = System.Text.Encoding.ASCII.GetString(res2)
            Return Result
        End If

        Err.Clear()
        Return Result


    End Function


    Public Function DecryptBytesWithCerts(ByRef EncryptedData() As Byte, Optional ByRef DecryptionError As String = "", Optional ByRef RecipientList() As String = Nothing) As Byte()
        On Error Resume Next
        Dim res() As Byte = {}
        Dim res2() As Byte = {}
        Dim ErrS As String = ""
        Dim MyEnvelopedCms As New System.Security.Cryptography.Pkcs.EnvelopedCms
        Dim DecryptedData() As Byte = {}
        Dim Subjects() As String = {}
        Dim oneCertSerial As String = ""
        Dim My_User_Store As X509Store = Nothing
        Dim My_Addressbook_Store As X509Store = Nothing

        Array.Resize(RecipientList, 0)
        Array.Resize(Subjects, 0)
        Array.Resize(DecryptedData, 0)
        DecryptionError = ""

        Err.Clear()

        MyEnvelopedCms.Decode(EncryptedData)
        If Err.Number = 0 Then

            My_User_Store = New X509Store("MY", StoreLocation.CurrentUser)
            My_User_Store.Open(OpenFlags.OpenExistingOnly)

            My_Addressbook_Store = New X509Store("AddressBook", StoreLocation.CurrentUser)
            My_Addressbook_Store.Open(OpenFlags.OpenExistingOnly)


            Dim enum1 As System.Security.Cryptography.Pkcs.RecipientInfoEnumerator = MyEnvelopedCms.RecipientInfos.GetEnumerator()
            While enum1.MoveNext
                Dim One_Cert_Of_MSG As System.Security.Cryptography.Pkcs.RecipientInfo = enum1.Current
                If One_Cert_Of_MSG Is Nothing = False Then
                    oneCertSerial = ""
                    oneCertSerial = One_Cert_Of_MSG.RecipientIdentifier.Value.serialnumber

                    If oneCertSerial Is Nothing = False Then
                        If oneCertSerial <> "" Then
                            If oneCertSerial.Length > 1 Then
                                Dim ThisCert As X509Certificate2 = Nothing

                                Dim Cert_Collection_In_User_Store As X509Certificate2Collection = My_User_Store.Certificates
                                Dim UserFound As X509Certificate2Collection = Cert_Collection_In_User_Store.Find(X509FindType.FindBySerialNumber, oneCertSerial, False)

                                Dim Cert_Collection_In_Adress_Book_Store As X509Certificate2Collection = My_Addressbook_Store.Certificates
                                Dim AddressBookFound As X509Certificate2Collection = Cert_Collection_In_Adress_Book_Store.Find(X509FindType.FindBySerialNumber, oneCertSerial, False)

                                Err.Clear()

                                If Not UserFound(0) Is Nothing Then
                                    If Err.Number = 0 Then
                                        ThisCert = UserFound(0)
                                    End If
                                End If

                                If ThisCert Is Nothing Then
                                    Err.Clear()
                                    If Not AddressBookFound(0) Is Nothing Then
                                        If Err.Number = 0 Then
                                            ThisCert = AddressBookFound(0)
                                        End If
                                    End If
                                End If

                                If ThisCert Is Nothing = False Then
                                    Array.Resize(Subjects, Subjects.Length + 1)
                                    Subjects(Subjects.Length - 1) = ThisCert.Subject

                                End If
                            End If

                        End If


                    End If
                End If

            End While
            My_Addressbook_Store.Close()


            Err.Clear()
            If Err.Number <> 0 Then
                If ErrS = "" Then
                    ErrS = Err.Description
                End If
                If ErrS <> "" Then
                    DecryptionError = ErrS
                End If
                GC.Collect()
                Return DecryptedData
            End If

            MyEnvelopedCms.Decrypt(My_User_Store.Certificates)
            My_User_Store.Close()
            If Err.Number <> 0 Then
                If ErrS = "" Then
                    ErrS = Err.Description
                End If
                If ErrS <> "" Then
                    DecryptionError = ErrS
                End If
                GC.Collect()
                Return DecryptedData
            End If


            res = MyEnvelopedCms.ContentInfo.Content
            If Err.Number <> 0 Then
                If ErrS = "" Then
                    ErrS = Err.Description
                End If
                If ErrS <> "" Then
                    DecryptionError = ErrS
                End If
                GC.Collect()
                Return DecryptedData
            End If


            Dim ByteStrResult As String = System.Text.Encoding.ASCII.GetString(res)
            Dim ByteStrEncr As String = System.Text.Encoding.ASCII.GetString(EncryptedData)

            If ByteStrResult.Length > ByteStrEncr.Length Or ByteStrResult.Length = ByteStrEncr.Length Then
                If ErrS = "" Then
                    ErrS = "Size of result is not correct"
                End If
                If ErrS <> "" Then
                    DecryptionError = ErrS
                End If
                GC.Collect()
                Return DecryptedData
            End If

            If InStr(ByteStrEncr, ByteStrResult) > 0 Then
                If ErrS = "" Then
                    ErrS = "Validity of result is not correct"
                End If
                If ErrS <> "" Then
                    DecryptionError = ErrS
                End If
                GC.Collect()
                Return DecryptedData
            End If


            RecipientList = Subjects

            If res(0) = Asc("|") And res(res.Length - 1) = Asc("|") Or res(0) = Asc("\") And res(res.Length - 1) = Asc("\") Then
                Array.Resize(res2, res.Length - 2)
                Err.Clear()
                Array.Copy(res, 1, res2, 0, res.Length - 2)
                Return res2
            End If


            Err.Clear()

            Return res
        End If

        If ErrS = "" Then
            ErrS = Err.Description
        End If
        If ErrS <> "" Then
            DecryptionError = ErrS
        End If
        GC.Collect()

        Return DecryptedData
    End Function
    Public Function EncryptFileWithCerts(ByVal File2BeEncrypted As String, Optional ByVal BitMask As String = "", Optional ByVal StorePath As String = "", Optional ByVal AlwaysStorePath As String = "", Optional ByRef RecipientList() As String = Nothing, Optional ByRef EncError As String = "") As Byte()
        On Error Resume Next
        Dim ResultBA() As Byte = {}
        Array.Resize(RecipientList, 0)
        Dim Result() As Byte = ResultBA
        If Trim(File2BeEncrypted) <> "" Then
            If File.Exists(File2BeEncrypted) = True Then

                Dim CertCollection As X509Certificate2Collection = AllChoosenCerts(BitMask, False, True, StorePath, AlwaysStorePath)
                Result = EncryptFileWithCerts(File2BeEncrypted, CertCollection, RecipientList, EncError)

            End If
        End If


        Err.Clear()
        Return Result

    End Function
    Public Had_Private_key_While_Encrypting As Boolean = False
    Public Function EncryptFileWithCerts(ByVal File2BeEncrypted As String, ByVal CertCollection As X509Certificate2Collection, Optional ByRef RecipientList() As String = Nothing, Optional ByRef EncError As String = "") As Byte()
        On Error Resume Next
        Const P7_DATA_OID As String = "1.2.840.113549.1.7.1"
        Dim oRecipients As New CmsRecipientCollection
        Dim OrgData() As Byte = {}
        Dim Result() As Byte = {}

        Dim oContentInfoOid As New Oid(P7_DATA_OID)
        Dim oAlgorithm As New Oid("1.2.840.113549.3.7", "3des")
        Dim oKeyAlgorithmIdentifier As New AlgorithmIdentifier(oAlgorithm)
        Dim Alreadyfound_Private_key As Boolean = False
        Dim CertsForFiles(-1) As String
        Dim EncrError As String = ""

        Array.Resize(RecipientList, 0)
        Array.Resize(CertsForFiles, 0)
        Had_Private_key_While_Encrypting = False

        If CertCollection.Count > 0 And File.Exists(File2BeEncrypted) = True Then

            Dim CertEnum As X509Certificate2Enumerator = CertCollection.GetEnumerator()
            Dim OneCert As X509Certificate2

            While CertEnum.MoveNext
                OneCert = CertEnum.Current

                Dim rCMS As CmsRecipient = Nothing

                If Not OneCert Is Nothing Then

                    Array.Resize(CertsForFiles, CertsForFiles.Length + 1)
                    CertsForFiles(CertsForFiles.Length - 1) = OneCert.Subject

                    If Alreadyfound_Private_key = False Then
                        If OneCert.HasPrivateKey = True Then
                            Alreadyfound_Private_key = True
                            Had_Private_key_While_Encrypting = True
                        End If
                    End If

                    rCMS = New CmsRecipient(OneCert)
                    oRecipients.Add(rCMS)
                End If
                rCMS = Nothing

            End While

            If oRecipients.Count > 0 Then

                Dim ec As New EnvelopedCms

                Err.Clear()
                OrgData = System.IO.File.ReadAllBytes(File2BeEncrypted)
                If OrgData.Length = 0 Then
                    Using InputStream As New System.IO.FileStream(File2BeEncrypted, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                        Err.Clear()
                        Array.Resize(OrgData, InputStream.Length)
                        If Err.Number = 0 Then
                            Dim numBytesRead As Long = InputStream.Read(OrgData, 0, OrgData.Length)
                            If Err.Number = 0 Then
                                If numBytesRead > 0 Then
                                    Err.Clear()
                                    GoTo FileIsReaded
                                Else
                                    Array.Resize(OrgData, 0)
                                    GoTo FileIsReaded
                                End If
                            Else
                                Array.Resize(OrgData, 0)
                                GoTo FileIsReaded
                            End If
                        Else
                            Array.Resize(OrgData, 0)
                        End If
                    End Using
                End If
FileIsReaded:
                If OrgData.Length > 0 Then
                    Dim ContInf As New ContentInfo(oContentInfoOid, OrgData)

                    ec = New EnvelopedCms(ContInf, oKeyAlgorithmIdentifier)
                    ec.Encrypt(oRecipients)
                    Result = ec.Encode()
                    ec = Nothing
                    RecipientList = CertsForFiles
                Else
                    If Err.Number <> 0 Then
                        EncrError = Err.Description

                        If EncError Is Nothing Then EncError = ""
                        If Trim(EncError) = "" Then
                            If Trim(EncrError) <> "" Then
                                EncError = Trim(EncrError)
                            End If
                        End If
                    End If
                End If


            End If
            OneCert = Nothing

        End If
        CertCollection = Nothing
        Err.Clear()
        Return Result
    End Function

    Public Function EncryptWithCerts(ByVal String2BeEncrypted As String, ByVal CertCollection As X509Certificate2Collection) As Byte()
        On Error Resume Next
        Dim oRecipients As New CmsRecipientCollection
        Dim Data() As Byte = {}
        Dim Result() As Byte = {}
        Dim oAlgorithm As New Oid("1.2.840.113549.3.7", "3des")
        Dim oKeyAlgorithmIdentifier As New AlgorithmIdentifier(oAlgorithm)
        Dim CertEnum As X509Certificate2Enumerator
        Dim OneCert As X509Certificate2

        If CertCollection.Count > 0 Then
            CertEnum = CertCollection.GetEnumerator()
            While CertEnum.MoveNext
                OneCert = CertEnum.Current
                Dim rCMS As CmsRecipient = Nothing
                rCMS = New CmsRecipient(OneCert)
                oRecipients.Add(rCMS)
                rCMS = Nothing
            End While


            If oRecipients.Count > 0 Then
                Dim ec As New EnvelopedCms
                Data = Str2ByteArray("|" & String2BeEncrypted & "|")
                Dim contI As New ContentInfo(Data)
                ec = New EnvelopedCms(contI, oKeyAlgorithmIdentifier)
                ec.Encrypt(oRecipients)
                Result = ec.Encode()
                ec = Nothing
            End If
            OneCert = Nothing
        End If
        CertCollection = Nothing
        Err.Clear()
        Return Result
    End Function


    Public Function ByteArrayToTextString(ByRef Barr() As Byte) As String
        On Error Resume Next
        Dim En As New System.Text.ASCIIEncoding
        Return En.GetString(Barr)
    End Function


    Public Function Str2ByteArray(ByVal str As String) As Byte()
        On Error Resume Next
        Dim btstr(str.Length - 1) As Byte
        For countB As Integer = 0 To str.Length - 1
            btstr(countB) = CByte(Asc(Mid(str, countB + 1, 1)))
        Next

        Err.Clear()
        Return btstr
    End Function


    Private Function Logon2Card(ByRef cert As X509Certificate2, ByRef PIN As String) As Boolean
        Dim success As Boolean = False

        Dim param As New CspParameters()
        Dim rsa As New RSACryptoServiceProvider()
        Dim securePIN As SecureString = Nothing

        Try
            If PIN.Length > 0 AndAlso cert.HasPrivateKey Then

                rsa = DirectCast(cert.PrivateKey, RSACryptoServiceProvider)
                param = New CspParameters(rsa.CspKeyContainerInfo.ProviderType, rsa.CspKeyContainerInfo.ProviderName)
                param.KeyNumber = 1
                param.Flags = CspProviderFlags.UseDefaultKeyContainer

                securePIN = New SecureString()
                For Each c As Char In PIN
                    securePIN.AppendChar(c)
                Next

                param.KeyPassword = securePIN
                PIN = ""

                rsa = New RSACryptoServiceProvider(param)
                success = True
            End If

        Catch ex As Exception
            PIN = ""

        End Try

        PIN = ""
        Return success

    End Function

    Public ReadOnly Property CMS_Signature(ByVal DataSTR As String, Optional ByVal SignerCertificateCollection As X509Certificate2Collection = Nothing, Optional ByVal HashType As Integer = HashTypes.SHA1, Optional ByVal Detached As Boolean = False, Optional ByVal FileName As String = "", Optional ByVal Comment As String = "", Optional ByVal ExportAsUU As Boolean = False) As Byte()
        Get
            On Error Resume Next
            Dim Result As Byte() = {}
            Dim strResult As String = ""
            Dim DataBA As Byte() = {}
            Dim NewResultCMS As String = ""

            CMS_Signature = Result

            If Len(DataSTR) > 300 Then
                GoTo ISStringCode
            End If
            If File.Exists(DataSTR) = True Then
                If Err.Number = 0 Then
                    Result = File.ReadAllBytes(DataSTR)
                    If Result.Length = 0 Or Err.Number <> 0 Then
                        Using file2 As New System.IO.FileStream(DataSTR, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                            Err.Clear()
                            Array.Resize(Result, file2.Length)
                            If Err.Number = 0 Then
                                Dim numBytesRead As Long = file2.Read(Result, 0, Result.Length)
                                If Err.Number = 0 Then
                                    If numBytesRead > 0 Then
                                        Err.Clear()
                                        GoTo FileIsLoaded_1
                                    Else
                                        Array.Resize(Result, 0)
                                        GoTo FileIsLoaded_1
                                    End If
                                Else
                                    Array.Resize(Result, 0)
                                    GoTo FileIsLoaded_1
                                End If
                            Else
                                Array.Resize(Result, 0)
                            End If
                        End Using
                    End If
FileIsLoaded_1:

                    If FileName = "" Then
                        FileName = DataSTR
                    End If

                    If Comment = "" Then
                        Comment = FileName
                    End If

                    DataBA = CMS_Signature(Result, SignerCertificateCollection, HashType, Detached, FileName, Comment)

                    GoTo SkipOthers1
                End If
            End If
ISStringCode:
            DataBA = CMS_Signature(Str2ByteArray(DataSTR), SignerCertificateCollection, HashType, Detached, FileName, Comment)

SkipOthers1:

            If ExportAsUU = True Then
                strResult = Convert.ToBase64String(DataBA)
            Else
                strResult = ""
            End If

            If Trim(strResult) <> "" Then
                If Left(strResult, 2) = Chr(13) & Chr(10) Then strResult = Right(strResult, Len(strResult) - 2)
                If Right(strResult, 2) = Chr(13) & Chr(10) Then strResult = Left(strResult, Len(strResult) - 2)
                If Left(strResult, 2) = Chr(13) Then strResult = Right(strResult, Len(strResult) - 1)
                If Right(strResult, 2) = Chr(13) Then strResult = Left(strResult, Len(strResult) - 1)
                If Left(strResult, 2) = Chr(10) Then strResult = Right(strResult, Len(strResult) - 1)
                If Right(strResult, 2) = Chr(10) Then strResult = Left(strResult, Len(strResult) - 1)
            End If

            If Trim(strResult) <> "" Then
                If InStr(strResult, Chr(13) & Chr(10)) > 0 Then
                    strResult = "-----BEGIN PKCS7-----" & Chr(13) & Chr(10) & strResult & Chr(13) & Chr(10) & "-----END PKCS7-----"
                ElseIf InStr(strResult, Chr(13)) > 0 Then
                    strResult = "-----BEGIN PKCS7-----" & Chr(13) & strResult & Chr(13) & "-----END PKCS7-----"
                Else

Again101:
                    If NewResultCMS = "" Then NewResultCMS = "-----BEGIN PKCS7-----" & Chr(10)
                    If Len(strResult) > 65 Then
                        NewResultCMS = NewResultCMS & Left(strResult, 65) & Chr(10)
                        strResult = Right(strResult, Len(strResult) - 65)
                        If Len(strResult) = 65 Then
                            NewResultCMS = NewResultCMS & strResult & Chr(10)
                            strResult = ""
                        End If
                    Else
                        NewResultCMS = NewResultCMS & strResult & Chr(10)
                        strResult = ""
                    End If
                    If strResult <> "" Then
                        GoTo Again101
                    Else
                        NewResultCMS = NewResultCMS & "-----END PKCS7-----"
                    End If
                    strResult = NewResultCMS
                    DataBA = Str2ByteArray(NewResultCMS)
                End If

            End If

            CMS_Signature = DataBA

            Err.Clear()
        End Get
    End Property


    Public ReadOnly Property AllChoosenCerts(Optional ByVal StoreMask As String = "01", Optional ByVal IsSignatureEnabledOnly As Boolean = False, Optional ByVal OnlyEncryptionCapable As Boolean = False, Optional ByVal StorePath As String = "", Optional ByVal AlwaysStorePath As String = "") As X509Certificate2Collection
        Get
            On Error Resume Next

            Dim AllCertDirectory() As String = {}
            If AlwaysStorePath Is Nothing Then AlwaysStorePath = ""
            AlwaysStorePath = Trim(AlwaysStorePath)
            If AlwaysStorePath <> "" Then
                If Not Directory.Exists(AlwaysStorePath) Then
                    AlwaysStorePath = ""
                Else
                    Dim AlwaysFolder1 As New DirectoryInfo(AlwaysStorePath)
                    Dim InThisFolder As FileInfo() = AlwaysFolder1.GetFiles("*.cer")

                    If InThisFolder.Length < 1 Then
                        AlwaysStorePath = ""
                    Else
                        For Each AllCert As FileInfo In InThisFolder
                            Array.Resize(AllCertDirectory, AllCertDirectory.Length + 1)
                            AllCertDirectory(AllCertDirectory.Length - 1) = AllCert.FullName
                        Next
                    End If
                End If
            End If

            If OnlyEncryptionCapable = True Then IsSignatureEnabledOnly = False

            Dim ResCert2 As New X509Certificate2Collection

            If StoreMask = "sign" Then
                IsSignatureEnabledOnly = True
            End If

            If IsSignatureEnabledOnly = True Then
                StoreMask = "sign"
            End If

            If AllCertDirectory.Length > 1 And Right("00" & StoreMask, 2) = "00" Then
            Else
                Dim ResCert As X509Certificate2Collection = AllCerts(StoreMask, IsSignatureEnabledOnly, OnlyEncryptionCapable, StorePath)

                If ResCert.Count > 1 Then
                    If IsSignatureEnabledOnly = True Then
                        ResCert2 = X509Certificate2UI.SelectFromCollection(ResCert, "Certificate Select", "Select a certificate from the following list to get information on that certificate", X509SelectionFlag.SingleSelection)
                    Else
                        ResCert2 = X509Certificate2UI.SelectFromCollection(ResCert, "Certificate Select", "Select a certificate from the following list to get information on that certificate", X509SelectionFlag.MultiSelection)
                    End If
                Else
                    ResCert2 = ResCert
                End If
            End If

            If AllCertDirectory.Length > 0 Then

                For Each AllCert As String In AllCertDirectory
                    If File.Exists(AllCert) = True Then

                        Dim NewCert2 As X509Certificate2 = Nothing

                        NewCert2 = New X509Certificate2(AllCert)

                        If NewCert2 Is Nothing = False Then
                            If ResCert2 Is Nothing = True Then
                                ResCert2 = New X509Certificate2Collection
                            End If
                            If ResCert2.Contains(NewCert2) = False Then
                                ResCert2.Add(NewCert2)
                            End If

                        End If
                        NewCert2 = Nothing
                    End If
                Next

            End If
            Err.Clear()
            FilterCerts(ResCert2)

            Return ResCert2
        End Get
    End Property

    Public ReadOnly Property AllCerts(Optional ByVal StoreMask As String = "01", Optional ByVal IsSignatureEnabledOnly As Boolean = False, Optional ByVal OnlyEncryptionCapable As Boolean = False, Optional ByVal StorePath As String = "") As X509Certificate2Collection
        Get
            On Error Resume Next
            Dim ResCert As New X509Certificate2Collection
            Dim AllCertDirectory() As String = {}
            Array.Resize(AllCertDirectory, 0)
            If OnlyEncryptionCapable = True Then IsSignatureEnabledOnly = False
            If StoreMask = "sign" Then
                IsSignatureEnabledOnly = True
                OnlyEncryptionCapable = False
                StoreMask = "10"
            End If

            If StorePath Is Nothing Then StorePath = ""
            StorePath = Trim(StorePath)

            If StorePath <> "" Then
                If Not Directory.Exists(StorePath) Then
                    StorePath = ""
                Else
                    Dim StoreFolder As New DirectoryInfo(StorePath)
                    Dim InThisFolder1 As FileInfo() = StoreFolder.GetFiles("*.cer")
                    If InThisFolder1.Length < 1 Then
                        StorePath = ""
                    Else
                        For Each AllCert As FileInfo In InThisFolder1
                            Array.Resize(AllCertDirectory, AllCertDirectory.Length + 1)
                            AllCertDirectory(AllCertDirectory.Length - 1) = AllCert.FullName
                        Next
                    End If
                End If
            End If

            If AllCertDirectory.Length > 0 Then

                For Each AllCert As String In AllCertDirectory
                    If File.Exists(AllCert) = True Then

                        Dim NewCert2 As X509Certificate2 = Nothing

                        NewCert2 = New X509Certificate2(AllCert)

                        If NewCert2 Is Nothing = False Then
                            If ResCert.Contains(NewCert2) = False Then
                                ResCert.Add(NewCert2)
                            End If

                        End If
                        NewCert2 = Nothing
                    End If
                Next
                FilterCerts(ResCert)
            End If


            If StoreMask = "1" Then StoreMask = "01"

            If AllCertDirectory.Length < 1 Then
                If Trim(CLng(StoreMask)) = 0 Then
                    StoreMask = "01"
                End If
            End If
            StoreMask = Right("00" & StoreMask, 2)


            If IsSignatureEnabledOnly = True Then
                StoreMask = "10"
                OnlyEncryptionCapable = False
            End If

            If Left(StoreMask, 1) = "1" Then
                Dim userCaStore1 As New X509Store("MY", StoreLocation.CurrentUser)
                userCaStore1.Open(OpenFlags.OpenExistingOnly)
                Dim userCaStc1 As X509Certificate2Collection = userCaStore1.Certificates
                Dim findResult1 As X509Certificate2Collection = userCaStc1.Find(X509FindType.FindByTimeValid, DateTime.Now(), False)


                If findResult1.Count > 0 Then
                    Dim certD1 As X509Certificate2
                    Dim eun1 As X509Certificate2Enumerator = findResult1.GetEnumerator()
                    While eun1.MoveNext
                        certD1 = eun1.Current
                        If IsSignatureEnabledOnly = False Then
                            If CertisEncryptionEnabled(certD1) = True Then
                                If ResCert.Contains(certD1) = False Then
                                    ResCert.Add(certD1)

                                End If
                            End If
                        Else
                            If certD1.HasPrivateKey = True Then
                                If CertisSignatureEnabled(certD1) = True Then
                                    If ResCert.Contains(certD1) = False Then
                                        ResCert.Add(certD1)
                                    End If
                                End If
                            End If
                        End If


                    End While
                End If
                userCaStore1.Close()


            End If
            If Right(StoreMask, 1) = "1" Then
                Dim userCaStore2 As New X509Store("AddressBook", StoreLocation.CurrentUser)
                userCaStore2.Open(OpenFlags.OpenExistingOnly)
                Dim userCaStc2 As X509Certificate2Collection = userCaStore2.Certificates
                Dim findResult2 As X509Certificate2Collection = userCaStc2.Find(X509FindType.FindByTimeValid, DateTime.Now(), False)

                If findResult2.Count > 0 Then
                    Dim certD2 As X509Certificate2
                    Dim eun2 As X509Certificate2Enumerator = findResult2.GetEnumerator()
                    While eun2.MoveNext
                        certD2 = eun2.Current
                        If IsSignatureEnabledOnly = False Then
                            If CertisEncryptionEnabled(certD2) = True Then
                                If ResCert.Contains(certD2) = False Then
                                    ResCert.Add(certD2)
                                End If
                            End If
                        Else
                            If certD2.HasPrivateKey = True Then
                                If CertisSignatureEnabled(certD2) = True Then
                                    If ResCert.Contains(certD2) = False Then
                                        ResCert.Add(certD2)
                                    End If
                                End If
                            End If
                        End If
                    End While
                End If
                userCaStore2.Close()
            End If


            FilterCerts(ResCert)

            Return ResCert
        End Get
    End Property

    Public ReadOnly Property CertBA(ByVal SerialNumber As String, ByVal finger As String) As Byte()
        Get
            On Error Resume Next
            Dim ResultBA(-1) As Byte

            Dim certCollection As New X509Certificate2Collection
            Dim certCollection1 As New X509Certificate2Collection
            Dim certCollection2 As New X509Certificate2Collection

            Dim UStore As New X509Store("MY", StoreLocation.CurrentUser)
            Dim LStore As New X509Store("MY", StoreLocation.LocalMachine)
            UStore.Open(OpenFlags.OpenExistingOnly)

            LStore.Open(OpenFlags.OpenExistingOnly)

            Dim xC1 As X509Certificate2Collection = UStore.Certificates
            Dim xC2 As X509Certificate2Collection = LStore.Certificates


            If Replace(Trim(SerialNumber), " ", "") <> "" Then
                certCollection1 = xC1.Find(X509FindType.FindBySerialNumber, Replace(SerialNumber, " ", ""), True)
                certCollection2 = xC2.Find(X509FindType.FindBySerialNumber, Replace(SerialNumber, " ", ""), True)

                If certCollection1.Count = 1 Then

                    certCollection = certCollection1
                ElseIf certCollection2.Count = 1 Then
                    certCollection = certCollection2
                End If
            End If


            If Replace(Trim(finger), " ", "") <> "" And certCollection.Count < 1 Then
                certCollection1 = xC1.Find(X509FindType.FindByThumbprint, Replace(finger, " ", ""), True)
                certCollection2 = xC2.Find(X509FindType.FindByThumbprint, Replace(finger, " ", ""), True)

                If certCollection1.Count = 1 Then

                    certCollection = certCollection1
                ElseIf certCollection2.Count = 1 Then
                    certCollection = certCollection2
                End If
            End If


            Dim FoundCert As X509Certificate2 = Nothing

            If certCollection.Count = 1 Then
                FoundCert = certCollection(0)

                ResultBA = FoundCert.Export(X509ContentType.Cert)
            End If

            UStore.Close()
            LStore.Close()

            Err.Clear()
            Return ResultBA
        End Get
    End Property

    Public ReadOnly Property CertObj(ByVal SerialNumber As String, ByVal finger As String) As X509Certificate2
        Get
            On Error Resume Next
            Dim certCollection As New X509Certificate2Collection
            Dim certCollection1 As New X509Certificate2Collection
            Dim certCollection2 As New X509Certificate2Collection

            Dim UStore As New X509Store("MY", StoreLocation.CurrentUser)
            Dim LStore As New X509Store("MY", StoreLocation.LocalMachine)
            UStore.Open(OpenFlags.OpenExistingOnly)
            LStore.Open(OpenFlags.OpenExistingOnly)

            Dim xC1 As X509Certificate2Collection = UStore.Certificates
            Dim xC2 As X509Certificate2Collection = LStore.Certificates


            If Replace(Trim(SerialNumber), " ", "") <> "" Then
                certCollection1 = xC1.Find(X509FindType.FindBySerialNumber, Replace(SerialNumber, " ", ""), True)
                certCollection2 = xC2.Find(X509FindType.FindBySerialNumber, Replace(SerialNumber, " ", ""), True)

                If certCollection1.Count = 1 Then

                    certCollection = certCollection1
                ElseIf certCollection2.Count = 1 Then
                    certCollection = certCollection2
                End If
            End If


            If Replace(Trim(finger), " ", "") <> "" And certCollection.Count < 1 Then
                certCollection1 = xC1.Find(X509FindType.FindByThumbprint, Replace(finger, " ", ""), True)
                certCollection2 = xC2.Find(X509FindType.FindByThumbprint, Replace(finger, " ", ""), True)

                If certCollection1.Count = 1 Then

                    certCollection = certCollection1
                ElseIf certCollection2.Count = 1 Then
                    certCollection = certCollection2
                End If
            End If


            Dim FoundCert As X509Certificate2 = Nothing
            Dim toRet As X509Certificate2 = Nothing

            If certCollection.Count = 1 Then
                FoundCert = certCollection(0)

                toRet = FoundCert
            End If

            UStore.Close()
            LStore.Close()

            Err.Clear()
            Return toRet
        End Get
    End Property

    Private Function CertisSignatureEnabled(ByVal x509 As System.Security.Cryptography.X509Certificates.X509Certificate2) As Boolean
        On Error Resume Next
        Dim Exts As System.Security.Cryptography.X509Certificates.X509ExtensionCollection = x509.Extensions
        Dim ExtsName As String = ""
        Dim ExtsValue As String = ""
        Dim newProperty As Integer = 0
        Dim FullProperty As String = ""
        Dim KeyFound As Boolean = False
        Dim EnableSignature As Boolean = False

        Err.Clear()

        Dim ExtEnum As X509ExtensionEnumerator = Exts.GetEnumerator
        Dim extNow As X509Extension
        Do While ExtEnum.MoveNext
            extNow = ExtEnum.Current

            ExtsName = Trim(LCase(extNow.Oid.FriendlyName))
            ExtsValue = extNow.Oid.Value


            If ExtsName = "key usage" Or ExtsValue = "2.5.29.15" Then
                KeyFound = True
                Dim KeyUsageExt As X509KeyUsageExtension = CType(extNow, X509KeyUsageExtension)
                Dim FirstPart As X509KeyUsageFlags = KeyUsageExt.KeyUsages
                FullProperty = Right("000000000000" & Convert.ToString(FirstPart, 2), 8)


                If FullProperty = "10000000" Then
                    EnableSignature = True
                    Exit Do
                Else


                    If Left(Right(FullProperty, 7), 1) = "1" Then
                        EnableSignature = True
                    ElseIf Replace(Replace(FullProperty, "0", ""), " ", "") = "" Then
                        EnableSignature = True
                    ElseIf Left(Right(FullProperty, 2), 1) = "1" Then
                        EnableSignature = True
                    ElseIf Left(Right(FullProperty, 3), 1) = "1" Then
                        EnableSignature = True
                    ElseIf Left(Right(FullProperty, 4), 1) = "1" Then
                        EnableSignature = True
                    ElseIf Left(Right(FullProperty, 8), 1) = "1" Then
                        EnableSignature = True

                    End If
                End If
            End If
        Loop
        If KeyFound = False Then
            EnableSignature = True
        End If

        Err.Clear()

        Return EnableSignature
    End Function
    Private Function CertisEncryptionEnabled(ByVal x509 As System.Security.Cryptography.X509Certificates.X509Certificate2) As Boolean
        On Error Resume Next
        Dim Exts As System.Security.Cryptography.X509Certificates.X509ExtensionCollection = x509.Extensions
        Dim ExtsName As String = ""
        Dim ExtsValue As String = ""
        Dim newProperty As Integer = 0
        Dim FullProperty As String = ""
        Dim KeyFound As Boolean = False
        Dim EnableEncryption As Boolean = True

        Err.Clear()

        Dim ExtEnum As X509ExtensionEnumerator = Exts.GetEnumerator
        Dim extNow As X509Extension
        Do While ExtEnum.MoveNext
            extNow = ExtEnum.Current

            ExtsName = Trim(LCase(extNow.Oid.FriendlyName))
            ExtsValue = extNow.Oid.Value


            If ExtsName = "key usage" Or ExtsValue = "2.5.29.15" Then
                KeyFound = True
                Dim KeyUsageExt As X509KeyUsageExtension = CType(extNow, X509KeyUsageExtension)
                Dim FirstPart As X509KeyUsageFlags = KeyUsageExt.KeyUsages
                FullProperty = Right("000000000000" & Convert.ToString(FirstPart, 2), 8)

                If FullProperty = "10000000" Then
                    EnableEncryption = False
                    Exit Do
                Else

                    If Left(Right(FullProperty, 7), 1) = "1" Then
                        EnableEncryption = False
                    End If

                    If Replace(Replace(FullProperty, "0", ""), " ", "") = "" Then
                        EnableEncryption = True
                    ElseIf Left(Right(FullProperty, 5), 1) = "1" Then
                        EnableEncryption = True 'Encipher
                    ElseIf Left(Right(FullProperty, 4), 1) = "1" Then
                        EnableEncryption = True
                    ElseIf Left(Right(FullProperty, 6), 1) = "1" Then
                        EnableEncryption = True 'KeyEncipher
                    End If
                End If

            End If
        Loop

        If KeyFound = False Then
            EnableEncryption = True
        End If

        Err.Clear()
        Return EnableEncryption
    End Function

    Private _
        LicensedHighestCountLock As String = ""
    Private LicensedHighestCount_Lock As Boolean = False

    Public ReadOnly Property CMS_SelravioSignature(ByVal Data() As Byte, Optional ByVal UniqueContainerName As String = "", Optional ByVal HashType As Integer = HashTypes.SHA1, Optional ByVal Detached As Boolean = False, Optional ByVal FileName As String = "") As Byte()
        Get
            On Error Resume Next

            Dim AL As Object = CreateObject("SelravioCertInstaller.aloPKCS7")
            Dim LoadALDone As Boolean = False

            Dim FolderToUse As String = TempFolder
            Dim TargetFile As String = TempFolder
            Dim bRes() As Byte = {}
            Dim Detached_P7 As Boolean = False
            Dim strReturn1 As String = ""

            If InStr(LCase(UniqueContainerName), "selravio_") > 0 And Data.Length > 0 Then

                Err.Clear()

                If AL.info > 0 Then
                    If Err.Number = 0 Then
                        LoadALDone = True
                    End If
                End If

                If LoadALDone = False Then
                    AL = CreateObject("aloahacsp.PKCS7")
                End If

                Err.Clear()
                If AL.info > 0 Then
                    If Err.Number = 0 Then
                        LoadALDone = True
                    End If
                End If

                Err.Clear()
                If AL.info > 0 Then
                    If Err.Number = 0 Then
                        LoadALDone = True
                    End If
                End If


                If LoadALDone = True Then
                    If InStr(FileName, "\") > 0 Then
                        FileName = Split(FileName, "\")(UBound(Split(FileName, "\")))
                    End If
                    If InStr(FileName, ".") = 0 Then FileName = ""

                    If Trim(FileName) <> "" Then
                        If FolderToUse <> "" Then
                            If Right(FolderToUse, 1) <> "\" Then FolderToUse = FolderToUse & "\"
                            TargetFile = FolderToUse & FileName
                        Else
                            TargetFile = Path.GetTempFileName()
                        End If
                    Else
                        TargetFile = Path.GetTempFileName()
                    End If



                    If File.Exists(TargetFile) Then
                        File.Delete(TargetFile)
                    End If

                    System.IO.File.WriteAllBytes(TargetFile, Data)

                    If File.Exists(TargetFile) Then

                        Detached_P7 = Detached
                        strReturn1 = AL.create_P7x(TargetFile, UniqueContainerName, Detached_P7, True)
                        If strReturn1 <> "" Then
                            If File.Exists(strReturn1) Then

                                bRes = File.ReadAllBytes(strReturn1)

                                CMS_SelravioSignature = bRes

                                File.Delete(strReturn1)
                            End If
                        End If
                        File.Delete(TargetFile)
                    End If
                End If
            End If
            AL = Nothing
            Err.Clear()
        End Get
    End Property


    Public ReadOnly Property GetUniqueContainerName(ByVal FingerPrint As String) As String
        Get
            On Error Resume Next

            If uclast <> "" And FingerPrintUC <> "" And FingerPrint = FingerPrintUC Then
                GetUniqueContainerName = uclast
            Else

                Dim AL As Object = CreateObject("SelravioCertInstaller.aloPKCS7")
                Dim LoadALDone As Boolean = False

                Err.Clear()

                If AL.info > 0 Then
                    If Err.Number = 0 Then
                        LoadALDone = True
                    End If
                End If

                If LoadALDone = False Then
                    AL = CreateObject("aloahacsp.PKCS7")
                End If


                Err.Clear()
                If AL.info > 0 Then
                    If Err.Number = 0 Then
                        LoadALDone = True
                    End If
                End If

                Err.Clear()
                If AL.info > 0 Then
                    If Err.Number = 0 Then
                        LoadALDone = True
                    End If
                End If

                If LoadALDone = True Then
                    GetUniqueContainerName = AL.GetUniqueContainerName(FingerPrint)

                    If GetUniqueContainerName <> "" Then
                        uclast = GetUniqueContainerName
                        FingerPrintUC = FingerPrint
                    End If

                End If
                AL = Nothing
            End If

            Err.Clear()
        End Get
    End Property
    Private uclast As String = ""
    Private FingerPrintUC As String = ""

    Public ReadOnly Property CMS_Signature(ByVal Data() As Byte, Optional ByVal SignerCertificateCollection As X509Certificate2Collection = Nothing, Optional ByVal HashType As Integer = HashTypes.SHA1, Optional ByVal Detached As Boolean = False, Optional ByVal FileName As String = "", Optional ByVal Comment As String = "") As Byte()
        Get
            On Error Resume Next
            Const P7_DATA_OID As String = "1.2.840.113549.1.7.1"
            Const P7_SIG_OID As String = "1.2.840.113549.1.7.2"
            Dim Block As New System.Security.Cryptography.Pkcs.ContentInfo(Data)
            Dim SignedCms As System.Security.Cryptography.Pkcs.SignedCms = Nothing
            Dim CmsSigner As System.Security.Cryptography.Pkcs.CmsSigner = Nothing
            Dim ResultBA(-1) As Byte
            Dim DigestOid As System.Security.Cryptography.Oid = Nothing
            Dim P7Type As New Oid(P7_DATA_OID)
            Dim P7Attachment As New Oid(P7_SIG_OID)
            Dim UniqueContainerName As String = ""
            Dim RSA As RSACryptoServiceProvider = Nothing
            Dim CSPKCI As System.Security.Cryptography.CspKeyContainerInfo = Nothing
            Dim ResultBytes(-1) As Byte
            Dim SelravioSignatureDone As Boolean = False
            Dim MoveToFile As String = ""
            Dim Chain As System.Security.Cryptography.X509Certificates.X509Chain = Nothing

            P7Type = P7Attachment


            Dim ResultCMSSignature As Byte() = ResultBA

            Err.Clear()

            If Data.Length = 0 Or Block.Content.Length = 0 Then
                If Err.Number = 0 Then
                    If FileName <> "" Then
                        If File.Exists(FileName) = True Then
                            Data = File.ReadAllBytes(FileName)
                            If Data.Length > 0 Then
                                Block = Nothing
                                Block = New System.Security.Cryptography.Pkcs.ContentInfo(Data)
                            Else
                                MoveToFile = System.IO.Path.GetTempFileName
                                If MoveToFile <> "" Then
                                    File.Copy(FileName, MoveToFile, True)
                                    If File.Exists(MoveToFile) = True Then
                                        Err.Clear()
                                        Data = File.ReadAllBytes(FileName)
                                        If Data.Length > 0 Then
                                            Block = Nothing
                                            Block = New System.Security.Cryptography.Pkcs.ContentInfo(Data)
                                        End If
                                        File.Delete(MoveToFile)
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            If SignerCertificateCollection Is Nothing = True Then
                SignerCertificateCollection = AllChoosenCerts("10", True)
            End If

            Err.Clear()
            If SignerCertificateCollection(0).SerialNumber <> "" Then
                If Err.Number <> 0 Then
                    SignerCertificateCollection = AllChoosenCerts("10", True)
                End If
            Else
                SignerCertificateCollection = AllChoosenCerts("10", True)
            End If


            Err.Clear()

            CmsSigner = New System.Security.Cryptography.Pkcs.CmsSigner(System.Security.Cryptography.Pkcs.SubjectIdentifierType.IssuerAndSerialNumber, SignerCertificateCollection(0))

            If CmsSigner Is Nothing Or Err.Number <> 0 Then
                Err.Clear()
                CmsSigner = New System.Security.Cryptography.Pkcs.CmsSigner(SignerCertificateCollection(0))
            End If


            Select Case HashType
                Case HashTypes.SHA1
                    DigestOid = New Oid("1.3.14.3.2.26")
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
                If CmsSigner.Certificate.HasPrivateKey = True Then
                    If Trim(UniqueContainerName) = "" Then
                        UniqueContainerName = GetUniqueContainerName(CmsSigner.Certificate.Thumbprint)
                    End If
                    If Trim(UniqueContainerName) = "" Then
                        RSA = CType(CmsSigner.Certificate.PrivateKey, RSACryptoServiceProvider)
                        CSPKCI = RSA.CspKeyContainerInfo
                        UniqueContainerName = CSPKCI.UniqueKeyContainerName
                    End If
                    If Trim(UniqueContainerName) = "" Then
                        UniqueContainerName = GetUniqueContainerName(CmsSigner.Certificate.Thumbprint)
                    End If
                    If Trim(UniqueContainerName) = "" Then
                        RSA = CType(CmsSigner.Certificate.PrivateKey, RSACryptoServiceProvider)
                        CSPKCI = RSA.CspKeyContainerInfo
                        UniqueContainerName = CSPKCI.UniqueKeyContainerName
                    End If

                    If InStr(LCase(UniqueContainerName), "selravio_") > 0 And Err.Number = 0 Then
                        If InStr(LCase(UniqueContainerName), "selravio_") > 0 Then
                            ResultBytes = CMS_SelravioSignature(Data, UniqueContainerName, HashType, Detached, FileName)
                            If ResultBytes.Length > 1 Then
                                SelravioSignatureDone = True
                                ResultCMSSignature = ResultBytes
                                ResultBA = ResultCMSSignature
                            End If
                        End If
                    End If
                End If
            End If


            If SelravioSignatureDone = True Then
                GoTo Return_Result
            End If
            CmsSigner.DigestAlgorithm = DigestOid

            CmsSigner.SignedAttributes.Add(New System.Security.Cryptography.Pkcs.Pkcs9SigningTime(System.DateTime.Now))

            If FileName <> "" Then
                If InStr(FileName, "\") > 0 Then
                    FileName = Split(FileName, "\")(UBound(Split(FileName, "\")))
                End If
                If InStr(FileName, "/") > 0 Then
                    FileName = Split(FileName, "/")(UBound(Split(FileName, "/")))
                End If
            End If

            If FileName <> "" Then
                CmsSigner.SignedAttributes.Add(New System.Security.Cryptography.Pkcs.Pkcs9DocumentName(FileName))
                If Comment = "" Then
                    CmsSigner.SignedAttributes.Add(New System.Security.Cryptography.Pkcs.Pkcs9DocumentDescription(FileName))
                End If
            End If


            If Trim(Comment) = "" Then
                Comment = FileName
            End If

            If Comment <> "" Then
                CmsSigner.SignedAttributes.Add(New System.Security.Cryptography.Pkcs.Pkcs9DocumentDescription(Comment))
            End If


            If Err.Number = 0 Then
                CmsSigner.IncludeOption = X509IncludeOption.WholeChain
                Err.Clear()
                SignedCms = New System.Security.Cryptography.Pkcs.SignedCms(Block, Detached)
                SignedCms.ComputeSignature(CmsSigner, True)
                If Err.Number = 0 Then
                    ResultBytes = SignedCms.Encode()
                    ResultCMSSignature = ResultBytes
                    ResultBA = ResultCMSSignature
                Else
                    If Trim(LastError) = "" Then
                        LastError = Err.Description
                    End If
                    Err.Clear()
                    LastError = ""
                    CmsSigner.IncludeOption = X509IncludeOption.EndCertOnly
                    Err.Clear()
                    SignedCms = New System.Security.Cryptography.Pkcs.SignedCms(Block, Detached)
                    SignedCms.ComputeSignature(CmsSigner, True)
                    If Err.Number = 0 Then
                        ResultBytes = SignedCms.Encode()
                        ResultCMSSignature = ResultBytes
                        ResultBA = ResultCMSSignature
                    Else
                        If Trim(LastError) = "" Then
                            LastError = Err.Description
                        End If
                    End If
                End If
            End If


Return_Result:
            CmsSigner = Nothing
            Err.Clear()

            Return ResultCMSSignature
        End Get
    End Property

    Public ReadOnly Property AloahasignHASH_BA(ByVal CertificateThumbPrint As String, ByVal inputHASH() As Byte) As Byte()
        Get
            On Error Resume Next

            Dim i1 As Integer = 0
            Dim Prov_Number As Integer = 1
            Dim Alg_Number As Integer = 1
            Dim inpulHashLength As Byte = 0
            Dim findRes As Integer = -1
            Dim findContnName As String = ""
            Dim findPubK() As Byte = {}

            CertificateThumbPrint = Replace(UCase(CertificateThumbPrint), " ", "")
            If CertificateThumbPrint <> "" Then
                Dim p1 As Object = CreateObject("SelravioCertinstaller.provider")

                inpulHashLength = inputHASH.Length
                Select Case inpulHashLength
                    Case 16
                        Alg_Number = 2
                    Case 20
                        Alg_Number = 1
                    Case 32
                        Alg_Number = 4
                    Case 48
                        Alg_Number = 5
                    Case 64
                        Alg_Number = 6
                    Case 36
                        Alg_Number = 3
                    Case Else
                        Alg_Number = 1
                End Select

                For i1 = 0 To 2
                    findContnName = ""

                    findRes = p1.findCertificate(CertificateThumbPrint, 2, i1, findContnName, findPubK)

                    If findRes > -1 Then
                        If findContnName <> "" Then
                            If LCase(Trim(Replace(findContnName, " ", ""))) = LCase(Trim(Replace(CertificateThumbPrint, " ", ""))) Then
                                Prov_Number = i1
                                Exit For
                            End If
                        End If
                    End If

                Next
                Prov_Number = p1
                AloahasignHASH_BA = p1.signHASH_BA(CertificateThumbPrint, Prov_Number, inputHASH, 1, Alg_Number, 1)


                p1.disconnect()
                p1 = Nothing
            End If

            Err.Clear()
        End Get
    End Property
End Module
End Namespace
