Imports System.IO
Imports System.Net
Namespace PrideVio
''' <summary>
''' Shared helpers for a Windows PDF program: path-string wrappers over Microsoft.Win32.Registry,
''' temp paths, language and install-folder lookup, COM object loading with registration fallbacks,
''' a licence-count query, shell association setup, web transfer and SAPI speech. Registry access
''' goes through RegHive, which turns a "HIVE\key" string into an open key and creates missing keys;
''' RegRead, regwrite and CreateKey first split the last segment off as the value or key name.
''' Lookups such as the language, common folder, app path, install path and licence count cache
''' their first result in module fields, and several routines use string or Boolean locks to stop
''' re-entry. Load_LicDLL sets the working directory and builds the DLL path from get_commondir
''' before each creation attempt. Most members run under On Error Resume Next and report failure
''' through empty strings, zero, False or Nothing instead of exceptions.
''' </summary>
Module regi

    ''' <summary>
    ''' Win32 predefined hive handle values as signed Integer literals, each long name paired with
    ''' its short alias; RegHive picks hives by name strings, not by these numbers.
    ''' </summary>
    Public Const HKCR As Integer = &H80000000
    Public Const HKEY_CLASSES_ROOT As Integer = &H80000000
    Public Const HKCU As Integer = &H80000001
    Public Const HKEY_CURRENT_USER As Integer = &H80000001
    Public Const HKLM As Integer = &H80000002
    Public Const HKEY_LOCAL_MACHINE As Integer = &H80000002
    Public Const HKU As Integer = &H80000003
    Public Const HKEY_USERS As Integer = &H80000003

    ''' <summary>
    ''' HKCC carries the handle value of HKEY_CURRENT_CONFIG under its short alias, and
    ''' HKEY_PERFORMANCE_DATA is the value one below it.
    ''' </summary>
    Public Const HKCC As Integer = &H80000005
    Public Const HKEY_PERFORMANCE_DATA As Integer = &H80000004
    
    ''' <summary>
    ''' Late-bound licensing COM object, declared without a type and so an Object; Load_LicDLL fills
    ''' it and LicensedHighestCount resets it to Nothing when its info probe fails.
    ''' </summary>
    Private LicDLL

    ''' <summary>
    ''' Speak sets Text2Speaklock to "true" while a phrase plays so a second call returns at once;
    ''' SpeakPage reads PageToSpeak; another thread can set AbortSpeak to end Speak's wait loop
    ''' early.
    ''' </summary>
    Public Text2Speaklock As String = ""
    Public PageToSpeak As String = ""
    Public AbortSpeak As Boolean = False

    ''' <summary>
    ''' Returns the current user's LANGID; only get_languageID calls it, and it caches the result.
    ''' </summary>
    Private Declare Function GetUserDefaultLangID Lib "kernel32" () As Integer

    Public ReadOnly Property TempFolder() As String
        Get
            ' Static keeps the folder for the life of the process; it is stored only once the path
            ' ends in a backslash, so an empty result is looked up again on the next read.
            Static TempFolderBackup As String

            If Not TempFolderBackup = "" Then
                Return TempFolderBackup
            End If

            Dim SysTemp As String
            SysTemp = System.IO.Path.GetTempPath()

            If Not SysTemp = "" Then
                ' Example: "C:\Temp" becomes "C:\Temp\", while a path that already ends in a
                ' backslash is left as it is.
                If Not Right(SysTemp, 1) = "\" Then
                    SysTemp = SysTemp & "\"
                End If
            End If

            If Right(SysTemp, 1) = "\" Then
                TempFolderBackup = SysTemp
            End If

            Return SysTemp
        End Get
    End Property

    ''' <summary>
    ''' Each read calls GetTempFileName, which creates a new empty file on disk and returns its full
    ''' path, so two reads give two different files.
    ''' </summary>
    Public ReadOnly Property TempFile() As String
        Get
            Dim SysTemp As String
            SysTemp = System.IO.Path.GetTempFileName()

            ' A trailing backslash, if present, is cut so the result reads as a file path rather
            ' than a folder.
            If Not SysTemp = "" Then
                If Right(SysTemp, 1) = "\" Then
                    SysTemp = Left(SysTemp, Len(SysTemp) - 1)
                End If
            End If

            Return SysTemp

        End Get
    End Property

    ''' <summary>
    ''' A new GUID's default string is 36 characters with four hyphens; removing the separators
    ''' leaves 32 hex digits, different on every read.
    ''' </summary>
    Public ReadOnly Property RandVal() As String
        Get
            Dim s As String
            Dim O As Guid
            O = Guid.NewGuid()
            s = O.ToString()

            If Not s = "" Then
                s = Replace(s, " ", "")
                s = Replace(s, "-", "")
                s = Replace(s, "_", "")
            End If

            Return s
        End Get
    End Property

    ''' <summary>
    ''' Binds to the Long overload of regwrite and clears Err, so the caller sees only the Boolean
    ''' result.
    ''' </summary>
    Public Function regwrite_dw(ByVal Pfad As String, ByVal value As Long) As Boolean
        On Error Resume Next
        regwrite_dw = regwrite(Pfad, value)
        Err.Clear()
    End Function

    ''' <summary>
    ''' Splits Pfad at its last backslash: "HKCU\SOFTWARE\App\language" writes value "language" in
    ''' key "HKCU\SOFTWARE\App". A path ending in "\" leaves wert empty, so the key's default value
    ''' is written. Returns True only when SetValue raises nothing; a key that cannot be opened
    ''' returns False.
    ''' </summary>
    Public Function regwrite(ByVal Pfad As String, ByVal value As Long) As Boolean
        On Error Resume Next
        Dim wert As String = ""
        Dim RegKey As Microsoft.Win32.RegistryKey = Nothing
        If Not Right(Pfad, 1) = "\" Then
            wert = Split(Pfad, "\")(UBound(Split(Pfad, "\")))
            If Not wert = "" Then
                Pfad = Left(Pfad, Len(Pfad) - Len(wert) - 1)
            End If
        End If
        RegKey = RegHive(Pfad,, True)
        If RegKey Is Nothing Then
            Exit Function
        End If
        Err.Clear()
        ' A DWord holds 32 bits, so a Long outside the Int32 range makes SetValue raise and the
        ' result stays False.
        RegKey.SetValue(wert, value, Microsoft.Win32.RegistryValueKind.DWord)
        regwrite = (Err.Number = 0)
        Err.Clear()
    End Function

    ''' <summary>
    ''' Same as regwrite_dw but binds to the String overload, so the value is stored as a registry
    ''' string.
    ''' </summary>
    Public Function regwrite_sz(ByVal Pfad As String, ByVal value As String) As Boolean
        On Error Resume Next
        regwrite_sz = regwrite(Pfad, value)
        Err.Clear()
    End Function

    ''' <summary>
    ''' Mirrors the Long overload step for step; only the stored kind differs,
    ''' RegistryValueKind.String instead of DWord.
    ''' </summary>
    Public Function regwrite(ByVal Pfad As String, ByVal value As String) As Boolean
        On Error Resume Next
        Dim wert As String = ""
        Dim RegKey As Microsoft.Win32.RegistryKey = Nothing
        If Not Right(Pfad, 1) = "\" Then
            wert = Split(Pfad, "\")(UBound(Split(Pfad, "\")))
            If Not wert = "" Then
                Pfad = Left(Pfad, Len(Pfad) - Len(wert) - 1)
            End If
        End If
        RegKey = RegHive(Pfad,, True)
        If RegKey Is Nothing Then
            Exit Function
        End If
        Err.Clear()
        RegKey.SetValue(wert, value, Microsoft.Win32.RegistryValueKind.String)
        regwrite = (Err.Number = 0)
        Err.Clear()
    End Function

    ''' <summary>
    ''' The hive is passed separately and the last segment of SubKey is created under the rest:
    ''' CreateKey("HKLM", "SOFTWARE\App\pdf") opens or creates "SOFTWARE\App" and then creates
    ''' "pdf". Returns True whenever CreateSubKey hands back a key, including one that already
    ''' existed.
    ''' </summary>
    Public Function CreateKey(ByVal Hive As String, ByVal SubKey As String) As Boolean
        On Error Resume Next

        Dim RegKey As Microsoft.Win32.RegistryKey = Nothing

        Dim KeyName As String = Split(SubKey, "\")(UBound(Split(SubKey, "\")))
        SubKey = Left(SubKey, Len(SubKey) - Len(KeyName) - 1)

        ' RegHive already creates a missing parent, so only the last level is left for
        ' CreateSubKey.
        RegKey = RegHive(SubKey, Hive, True)
        If RegKey Is Nothing Then
            Return False
        End If

        RegKey = RegKey.CreateSubKey(KeyName)
        If RegKey Is Nothing Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Turns a path string into an open RegistryKey. With no HiveName the first segment names the
    ''' hive: "HKCU\SOFTWARE\App" gives hive "hkcu" and subkey "SOFTWARE\App". Short and long hive
    ''' names match case-insensitively. If the subkey does not open, the hive root is opened and the
    ''' subkey created with read-write subtree permission, so callers get a key even for new paths.
    ''' Returns Nothing when every step fails.
    ''' </summary>
    Private ReadOnly Property RegHive(ByVal Pfad As String, Optional ByVal HiveName As String = "", Optional ByVal Write_able As Boolean = True) As Microsoft.Win32.RegistryKey
        Get
            On Error Resume Next
            Dim RegKey As Microsoft.Win32.RegistryKey = Nothing

            HiveName = Trim(LCase(HiveName))
            If HiveName = "" Then
                ' Pfad loses the hive name and one separator here; Len(HiveName) is the lowercased
                ' name's length, which equals the original's.
                HiveName = LCase(Split(Pfad, "\")(0))
                Pfad = Right(Pfad, Len(Pfad) - Len(HiveName) - 1)
            End If

            ' Leading and trailing backslashes are stripped so OpenSubKey gets "SOFTWARE\App" from
            ' "\SOFTWARE\App\".
            Pfad = Trim(Pfad)
            If Left(Pfad, 1) = "\" Then
                Pfad = Right(Pfad, Len(Pfad) - 1)
            End If

            If Right(Pfad, 1) = "\" Then
                Pfad = Left(Pfad, Len(Pfad) - 1)
            End If
            ' Every branch uses the same open-then-create steps; only the Registry root field
            ' differs between them.
            Select Case HiveName
                Case LCase("HKCR")
                    RegKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(Pfad, Write_able)
                    If RegKey Is Nothing Then
                        RegKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey("", Write_able)
                        RegKey = RegKey.CreateSubKey(Pfad, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
                    End If
                Case LCase("HKEY_CLASSES_ROOT")
                    RegKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(Pfad, Write_able)
                    If RegKey Is Nothing Then
                        RegKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey("", Write_able)
                        RegKey = RegKey.CreateSubKey(Pfad, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
                    End If
                Case LCase("HKCU")
                    RegKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(Pfad, Write_able)
                    If RegKey Is Nothing Then
                        RegKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("", Write_able)
                        RegKey = RegKey.CreateSubKey(Pfad, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
                    End If
                Case LCase("HKEY_CURRENT_USER")
                    RegKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(Pfad, Write_able)
                    If RegKey Is Nothing Then
                        RegKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("", Write_able)
                        RegKey = RegKey.CreateSubKey(Pfad, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
                    End If
                Case LCase("HKLM")
                    RegKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(Pfad, Write_able)
                    If RegKey Is Nothing Then
                        RegKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("", Write_able)
                        RegKey = RegKey.CreateSubKey(Pfad, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
                    End If
                Case LCase("HKEY_LOCAL_MACHINE")
                    RegKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(Pfad, Write_able)
                    If RegKey Is Nothing Then
                        RegKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("", Write_able)
                        RegKey = RegKey.CreateSubKey(Pfad, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
                    End If
                Case LCase("HKU")
                    RegKey = Microsoft.Win32.Registry.Users.OpenSubKey(Pfad, Write_able)
                    If RegKey Is Nothing Then
                        RegKey = Microsoft.Win32.Registry.Users.OpenSubKey("", Write_able)
                        RegKey = RegKey.CreateSubKey(Pfad, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
                    End If
                Case LCase("HKEY_USERS")
                    RegKey = Microsoft.Win32.Registry.Users.OpenSubKey(Pfad, Write_able)
                    If RegKey Is Nothing Then
                        RegKey = Microsoft.Win32.Registry.Users.OpenSubKey("", Write_able)
                        RegKey = RegKey.CreateSubKey(Pfad, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
                    End If
                ' Both names of the current-config hive share this single branch.
                Case LCase("HKCC"), LCase("HKEY_CURRENT_CONFIG")
                    RegKey = Microsoft.Win32.Registry.CurrentConfig.OpenSubKey(Pfad, Write_able)
                    If RegKey Is Nothing Then
                        RegKey = Microsoft.Win32.Registry.CurrentConfig.OpenSubKey("", Write_able)
                        RegKey = RegKey.CreateSubKey(Pfad, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
                    End If
                Case LCase("HKEY_PERFORMANCE_DATA")
                    RegKey = Microsoft.Win32.Registry.PerformanceData.OpenSubKey(Pfad, Write_able)
                    If RegKey Is Nothing Then
                        RegKey = Microsoft.Win32.Registry.PerformanceData.OpenSubKey("", Write_able)
                        RegKey = RegKey.CreateSubKey(Pfad, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
                    End If
                ' Any first segment that is not a hive name lands here, so "SOFTWARE\App" without
                ' a hive prefix opens "App" under LocalMachine.
                Case Else
                    RegKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(Pfad, Write_able)
                    If RegKey Is Nothing Then
                        RegKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("", Write_able)
                        RegKey = RegKey.CreateSubKey(Pfad, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
                    End If
            End Select
            Return RegKey
        End Get
    End Property

    ''' <summary>
    ''' Both caches hold text; an empty string means the value has not been computed yet in this
    ''' process.
    ''' </summary>
    Private get_language_cache As String = ""
    Private get_languageID_cache As String = ""
    ''' <summary>
    ''' Returns a numeric language code: the DWORD stored under HKCU, else under HKLM, else a code
    ''' mapped from the user's LANGID, else one chosen from the install folder name. A code derived
    ''' here is written back to both hives so later runs read it directly. The hex text is cached
    ''' and returned as Val("&amp;H" &amp; code): "410" gives 1040, "0" gives 0.
    ''' </summary>
    Public Function get_language() As Long
        On Error Resume Next
        If get_language_cache = "" Then
            Err.Clear()
            ' RegRead returns the DWORD as decimal text and Hex turns it back into hex digits; a
            ' stored 0 gives "0", which counts as found, while a missing value makes the
            ' conversion raise and the string is reset to empty.
            Dim selravio_lang As String = Hex(RegRead("HKCU\SOFTWARE\Selravio\pdf\language"))
            If Err.Number <> 0 Then selravio_lang = ""
            If selravio_lang = "" Then
                Err.Clear()
                selravio_lang = Hex(RegRead("HKLM\SOFTWARE\Selravio\pdf\language"))
                If Err.Number <> 0 Then selravio_lang = ""
            End If
            Err.Clear()
            If selravio_lang = "" Then

                ' Hex prints no leading zeros, so a LANGID of &H407 arrives as "407" and is
                ' matched by the three-digit entries. The Ifs are independent rather than ElseIf,
                ' but each hex string appears in only one group, so at most one assignment fires.
                Dim tmp_c As String = Hex(get_languageID())
                If LCase(tmp_c) = "0c07" Then
                    selravio_lang = "0"
                End If
                If LCase(tmp_c) = "c07" Then
                    selravio_lang = "0"
                End If
                If LCase(tmp_c) = "0407" Then
                    selravio_lang = "0"
                End If
                If LCase(tmp_c) = "407" Then
                    selravio_lang = "0"
                End If
                If LCase(tmp_c) = "1407" Then
                    selravio_lang = "0"
                End If
                If LCase(tmp_c) = "1007" Then
                    selravio_lang = "0"
                End If
                If LCase(tmp_c) = "0807" Then
                    selravio_lang = "0"
                End If
                If LCase(tmp_c) = "807" Then
                    selravio_lang = "0"
                End If
                If LCase(tmp_c) = "082e" Then
                    selravio_lang = "0"
                End If
                If LCase(tmp_c) = "82e" Then
                    selravio_lang = "0"
                End If
                If LCase(tmp_c) = "042e" Then
                    selravio_lang = "0"
                End If
                If LCase(tmp_c) = "42e" Then
                    selravio_lang = "0"
                End If

                ' LANGIDs in this group map to code "410", which Val("&H410") turns into 1040.
                If LCase(tmp_c) = "0410" Then
                    selravio_lang = "410"
                End If
                If LCase(tmp_c) = "410" Then
                    selravio_lang = "410"
                End If
                If LCase(tmp_c) = "0810" Then
                    selravio_lang = "410"
                End If
                If LCase(tmp_c) = "810" Then
                    selravio_lang = "410"
                End If
                If LCase(tmp_c) = "3" Then
                    selravio_lang = "410"
                End If

                ' LANGIDs in this group map to code "2".
                If LCase(tmp_c) = "0416" Then
                    selravio_lang = "2"
                End If
                If LCase(tmp_c) = "416" Then
                    selravio_lang = "2"
                End If
                If LCase(tmp_c) = "0816" Then
                    selravio_lang = "2"
                End If
                If LCase(tmp_c) = "816" Then
                    selravio_lang = "2"
                End If

                ' LANGIDs in this group map to code "1".
                If LCase(tmp_c) = "0409" Then
                    selravio_lang = "1"
                End If
                If LCase(tmp_c) = "409" Then
                    selravio_lang = "1"
                End If
                If LCase(tmp_c) = "0809" Then
                    selravio_lang = "1"
                End If
                If LCase(tmp_c) = "809" Then
                    selravio_lang = "1"
                End If
                If LCase(tmp_c) = "0c09" Then
                    selravio_lang = "1"
                End If
                If LCase(tmp_c) = "2809" Then
                    selravio_lang = "1"
                End If
                If LCase(tmp_c) = "1009" Then
                    selravio_lang = "1"
                End If
                If LCase(tmp_c) = "2409" Then
                    selravio_lang = "1"
                End If
                If LCase(tmp_c) = "3c09" Then
                    selravio_lang = "1"
                End If
                If LCase(tmp_c) = "4009" Then
                    selravio_lang = "1"
                End If
                If LCase(tmp_c) = "3809" Then
                    selravio_lang = "1"
                End If
                If LCase(tmp_c) = "1809" Then
                    selravio_lang = "1"
                End If
                If LCase(tmp_c) = "2009" Then
                    selravio_lang = "1"
                End If
                If LCase(tmp_c) = "4409" Then
                    selravio_lang = "1"
                End If
                If LCase(tmp_c) = "1409" Then
                    selravio_lang = "1"
                End If
                If LCase(tmp_c) = "3409" Then
                    selravio_lang = "1"
                End If
                If LCase(tmp_c) = "4809" Then
                    selravio_lang = "1"
                End If
                If LCase(tmp_c) = "1c09" Then
                    selravio_lang = "1"
                End If
                If LCase(tmp_c) = "2c09" Then
                    selravio_lang = "1"
                End If
                If LCase(tmp_c) = "3009" Then
                    selravio_lang = "1"
                End If
                If LCase(tmp_c) = "c09" Then
                    selravio_lang = "1"
                End If

                ' These two LANGID forms map to code "413", stored as 1043.
                If LCase(tmp_c) = "813" Then
                    selravio_lang = "413"
                End If
                If LCase(tmp_c) = "0813" Then
                    selravio_lang = "413"
                End If

                ' Folder fallback for an unmatched LANGID: an app path containing "\programme\"
                ' gives "0", "\programmi\" gives "410", and "\program files\" or any other folder
                ' gives "1".
                If selravio_lang = "" Then
                    If InStr(LCase(GetAppPath), "\programme\") > 0 Then
                        selravio_lang = "0"
                    ElseIf InStr(LCase(GetAppPath), "\program files\") > 0 Then
                        selravio_lang = "1"
                    ElseIf InStr(LCase(GetAppPath), "\programmi\") > 0 Then
                        selravio_lang = "410"
                    Else
                        selravio_lang = "1"
                    End If
                End If
                ' The keys are created first so regwrite_dw finds them. HKCU is written before
                ' HKLM, and because errors are ignored, a failed HKLM write still leaves the HKCU
                ' value in place.
                CreateKey("HKLM", "SOFTWARE\Selravio\pdf")
                CreateKey("HKCU", "SOFTWARE\Selravio\pdf")
                regwrite_dw("HKCU\SOFTWARE\Selravio\pdf\language", Val("&H" & selravio_lang))
                regwrite_dw("HKLM\SOFTWARE\Selravio\pdf\language", Val("&H" & selravio_lang))
            End If
            Err.Clear()
            get_language = Val("&H" & selravio_lang)
            get_language_cache = selravio_lang
        Else
            ' Cache hit: the stored hex text is converted again, so the registry is read only on
            ' the first call.
            get_language = Val("&H" & get_language_cache)
        End If
        Err.Clear()
    End Function

    ''' <summary>
    ''' The LANGID is read once and cached as its decimal text; later calls convert that text back
    ''' to Long.
    ''' </summary>
    Public Function get_languageID() As Long
        On Error Resume Next
        Dim tmp As Long
        If get_languageID_cache = "" Then
            tmp = GetUserDefaultLangID()
            get_languageID = tmp
            get_languageID_cache = tmp
        Else
            get_languageID = get_languageID_cache
        End If
        Err.Clear()
    End Function

    Private comdircache As String = ""
    ''' <summary>
    ''' Returns the shared common folder with a trailing backslash. The "commondir" value under HKLM
    ''' comes first; if it contains one fixed old segment, that segment is replaced and the
    ''' corrected path written back. With no value, the folder is built from CommonProgramFiles plus
    ''' a fixed subfolder and stored in the registry.
    ''' </summary>
    Public Function get_commondir() As String
        On Error Resume Next

        Dim valu As String = ""
        Dim returnstring As String = ""
        If comdircache = "" Then
            valu = ""
            valu = RegRead("HKLM\Software\selravio\pdf\commondir")
            If Not valu = "" Then

                If Right(valu, 1) <> "\" Then
                    valu = valu & "\"
                End If

                If InStr(valu, "DORLERIO S.A.") > 0 Then
                    valu = Replace(valu, "DORLERIO S.A.", "selravio")
                    regwrite_sz("HKLM\Software\selravio\pdf\commondir", valu)
                End If

                returnstring = valu
                comdircache = valu
            Else
                valu = Environment.GetEnvironmentVariable("CommonProgramFiles")
                If Right(valu, 1) <> "\" Then
                    valu = valu & "\"
                End If
                valu = valu & "Selravio\"
                regwrite_sz("HKLM\Software\selravio\pdf\commondir", valu)
                comdircache = valu
            End If
        Else
            returnstring = comdircache
        End If

        ' Example: CommonProgramFiles "C:\Program Files\Common Files" gives "C:\Program
        ' Files\Common Files\" plus the fixed subfolder and a backslash. An unset variable leaves
        ' the result empty.
        If returnstring = "" Then
            valu = Environ("COMMONPROGRAMFILES")
            If Not valu = "" Then
                If Right(valu, 1) <> "\" Then
                    valu = valu & "\"
                End If
                valu = valu & "Selravio\"
                regwrite_sz("HKLM\Software\selravio\pdf\commondir", valu)
                returnstring = valu
            End If
        End If

        get_commondir = returnstring
        Err.Clear()
    End Function

    Private GetAppPathCache As String = ""
    ''' <summary>
    ''' Folder of the executing assembly with a trailing backslash, cached after the first call.
    ''' Example: "C:\App\reader.exe" loses its last segment "reader.exe" and gives "C:\App\".
    ''' </summary>
    Public Function GetAppPath() As String
        On Error Resume Next
        Dim wert As String = ""
        If GetAppPathCache <> "" Then
            GetAppPath = GetAppPathCache
            Err.Clear()
            Exit Function
        End If
        Dim tmp As String = System.Reflection.Assembly.GetExecutingAssembly().Location
        If Right(tmp, 1) <> "\" Then
            wert = Split(tmp, "\")(UBound(Split(tmp, "\")))
            tmp = Left(tmp, Len(tmp) - Len(wert))
        End If
        If Right(tmp, 1) <> "\" Then
            tmp = tmp & "\"
        End If
        GetAppPathCache = tmp
        GetAppPath = tmp
        Err.Clear()
    End Function

    ''' <summary>
    ''' Reads a value by "HIVE\key\value" path; a trailing backslash reads the key's default value.
    ''' An empty path, a key that will not open or a missing value leaves the result Nothing, which
    ''' VB compares equal to "". A numeric value comes back as its decimal text because the function
    ''' returns String.
    ''' </summary>
    Public Function RegRead(ByVal Pfad As String) As String
        On Error Resume Next
        Dim wert As String = ""
        Dim RegKey As Microsoft.Win32.RegistryKey = Nothing
        If Pfad <> "" Then
            If Not Right(Pfad, 1) = "\" Then
                wert = Split(Pfad, "\")(UBound(Split(Pfad, "\")))
                If Not wert = "" Then
                    Pfad = Left(Pfad, Len(Pfad) - Len(wert) - 1)
                End If
            End If
            ' The key is requested read-only, unlike the writers, which pass True for Write_able.
            RegKey = RegHive(Pfad,, False)
            If RegKey Is Nothing Then
                Exit Function
            End If
            RegRead = RegKey.GetValue(wert)
        End If
        Err.Clear()
    End Function

    ''' <summary>
    ''' Returns a late-bound COM object or Nothing, trying three ways in turn: CreateObject by
    ''' ProgID; when DoRegister is set and the DLL at Fullpath exists, registering it and retrying;
    ''' and, if the file exists, loading it through ComLoader.get_COMObject with a class name. No
    ''' return type is declared, so the result is an Object.
    ''' </summary>
    Public Function Create_COMObject(ByVal ObjectFullName As String, Optional ByVal DoRegister As Boolean = False, Optional ByVal Fullpath As String = "", Optional ByVal ClassName As String = "")
        On Error Resume Next
        Dim works As Boolean = False
        Dim ret
        ' An empty server name makes CreateObject create the object on the local machine.
        ret = CreateObject(ObjectFullName, "")
        If Err.Number = 0 Then

            ' Exit Function here returns the function's default, Nothing, the same as the final
            ' Else.
            If ret Is Nothing Then Exit Function

            works = True
        End If

        If Not works Then
            If DoRegister And Not Fullpath = "" Then
                If IO.File.Exists(Fullpath) Then
                    PrideVio.ComLoader.DllRegister(Fullpath)
                    Err.Clear()
                    ret = CreateObject(ObjectFullName, "")
                    If Err.Number = 0 Then

                        If ret Is Nothing Then Exit Function

                        works = True
                    End If
                End If
            End If
        End If

        If Not works Then
            If IO.File.Exists(Fullpath) Then
                If ClassName = "" Then
                    ' The class name defaults to the ProgID's last dotted part: "App.Licensing"
                    ' gives "Licensing".
                    If InStr(ObjectFullName, ".") > 0 Then
                        ClassName = Split(ObjectFullName, ".")(UBound(Split(ObjectFullName, ".")))
                    End If
                End If
                ret = PrideVio.ComLoader.get_COMObject(ObjectFullName, Fullpath, ClassName, True)
                ' Err is cleared just before the test, so at this step only a Nothing result keeps
                ' works False.
                Err.Clear()
                If Err.Number = 0 Then

                    If ret Is Nothing Then Exit Function

                    works = True
                End If
            End If
        End If

        If works Then
            Return ret
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Registers a DLL through ComLoader.DllRegister when the file exists and returns its result;
    ''' with blnRegister False or a missing file nothing is done and False is returned.
    ''' </summary>
    Public Function regsvr32(ByVal strFilePath As String, Optional ByVal blnRegister As Boolean = True) As Boolean
        On Error Resume Next
        regsvr32 = False

        If blnRegister Then
            If IO.File.Exists(strFilePath) Then
                regsvr32 = PrideVio.ComLoader.DllRegister(strFilePath)
            End If
        End If
        Err.Clear()
    End Function

    ''' <summary>
    ''' Cache_Key holds a count as text; LicensedHighestCount raises its result to that number when
    ''' it parses to a larger positive integer. LicensedHighestCountLock is "true" while that
    ''' property is computing.
    ''' </summary>
    Dim Cache_Key As String = ""
    Private LicensedHighestCountLock As String = ""
    ''' <summary>
    ''' Makes sure LicDLL is a working licensing object, judged by reading its late-bound info
    ''' member and needing a positive value with no error. Order: probe the current object; create
    ''' it through Create_COMObject with registration allowed, using the DLL in the common folder;
    ''' if that fails, register the same DLL directly; then create once more. The working directory
    ''' is set before each creation.
    ''' </summary>
    Private Function Load_LicDLL() As Boolean
        On Error Resume Next
        Dim works As Boolean = False

        Err.Clear()
        ' When LicDLL is Nothing the member access raises; Resume Next continues inside the If,
        ' and the Err check there keeps works False.
        If LicDLL.info > 0 Then
            If Err.Number = 0 Then
                works = True
            Else
                works = False
            End If
        End If
        If Not works Then
            Err.Clear()
            Set_CurrentDirectory()
            LicDLL = Create_COMObject("SelravioLic.Licensing", True, get_commondir() & "SelravioLic.dll", "Licensing")
            If LicDLL.info > 0 Then
                If Err.Number = 0 Then
                    works = True
                End If
            End If
        End If

        ' Runs only when both the probe and the first creation failed; it registers the DLL itself
        ' before the last creation attempt.
        If Not works Then
            Err.Clear()
            Dim tmp As String = get_commondir()
            If Not tmp = "" Then
                If Not Right(tmp, 1) = "\" Then
                    tmp = tmp & "\"
                End If
                Err.Clear()
                If IO.File.Exists(tmp & "SelravioLic.dll") Then
                    If Err.Number = 0 Then
                        regsvr32(tmp & "SelravioLic.dll")
                    End If
                End If
                Err.Clear()
            End If
        End If

        If Not works Then
            Err.Clear()
            Set_CurrentDirectory()
            LicDLL = Create_COMObject("SelravioLic.Licensing", True, get_commondir() & "SelravioLic.dll", "Licensing")
            If LicDLL.info > 0 Then
                If Err.Number = 0 Then
                    works = True
                End If
            End If
        End If

        Err.Clear()
        Return works
    End Function

    ''' <summary>
    ''' Process-wide count; once positive, LicensedHighestCount returns it straight away. Within
    ''' this module only the editor-name branch assigns it.
    ''' </summary>
    Public SelravioHighestLicenseCount As Integer = 0

    ''' <summary>
    ''' Returns the highest licence count. A positive SelravioHighestLicenseCount wins; a call made
    ''' while another is still running returns 0; four editor executable names get a fixed 1000,
    ''' which is cached. Otherwise the licensing object is loaded and HighestLicenseCount read, with
    ''' 0 on any failure, and Cache_Key can then raise the value. The lock is cleared on both paths
    ''' that set it.
    ''' </summary>
    Public ReadOnly Property LicensedHighestCount() As Integer
        Get
            On Error Resume Next

            ' File name of the running assembly, lowercased, so the editor-name test below is
            ' case-insensitive.
            Dim FilenameLic As String = LCase(ExtractFilename)

            If SelravioHighestLicenseCount > 0 Then
                LicensedHighestCount = SelravioHighestLicenseCount
            End If

            If SelravioHighestLicenseCount > 0 Then
                LicensedHighestCount = SelravioHighestLicenseCount
                Exit Property
            End If

            ' Re-entry guard: leaving here returns the property's default of 0.
            If LicensedHighestCountLock = "true" Then
                Exit Property
            End If
            If SelravioHighestLicenseCount > 0 Then
                Exit Property
            End If
            LicensedHighestCountLock = "true"
            If FilenameLic = "pdfedit.exe" Or FilenameLic = "pdfedit" Or FilenameLic = "aloahapdfedit" Or FilenameLic = "aloahapdfedit.exe" Then
                LicensedHighestCount = 1000
                SelravioHighestLicenseCount = 1000
                LicensedHighestCountLock = ""
                Exit Property
            End If

            Err.Clear()
            ' An object whose info probe is below 1 or raises is dropped, so Load_LicDLL builds a
            ' fresh one.
            If LicDLL.info < 1 Then
                LicDLL = Nothing
            Else
                If Err.Number <> 0 Then
                    LicDLL = Nothing
                    Err.Clear()
                End If
            End If
            Err.Clear()

            Err.Clear()

            If Load_LicDLL() Then
                LicDLL.AnaCalled = False
                Err.Clear()
                LicensedHighestCount = LicDLL.HighestLicenseCount
                If Err.Number <> 0 Then
                    LicensedHighestCount = 0
                    Err.Clear()
                End If
            Else
                LicensedHighestCount = 0
            End If

            If Err.Number <> 0 Then
                LicensedHighestCount = 0
            End If
            Err.Clear()

            ' Example: a licensed count of 5 with Cache_Key "10" returns 10, while "3" leaves 5. A
            ' non-numeric Cache_Key makes CInt raise; Resume Next enters the blocks, but the Err
            ' test stops the override.
            If Not Cache_Key = "" Then
                If CInt(Cache_Key) > 0 Then
                    If CInt(Cache_Key) > LicensedHighestCount Then
                        If Err.Number = 0 Then
                            LicensedHighestCount = CInt(Cache_Key)
                        End If
                    End If
                End If
            End If

            Err.Clear()
            LicensedHighestCountLock = ""
            Exit Property
        End Get
    End Property

    Private PDFASSODone As String = ""
    ''' <summary>
    ''' Registers the running executable with the shell, at most once per process. Adds an HKCU App
    ''' Paths entry when none has a Path value, sets the display name, then between ComLoader.MapHCR
    ''' and clearMapHCR writes a ProgID named after the exe file plus an Applications entry, each
    ''' with icon and open, edit and print verbs. Finally .pdf points at that ProgID when it has no
    ''' Content Type; otherwise the exe is only added to its OpenWithList.
    ''' </summary>
    Public Sub make_pdf_asso()
        On Error Resume Next

        Dim found_pdf As String = ""
        Dim found_pdf_path As String = ""

        If PDFASSODone = "true" Then
            Exit Sub
        End If
        ' The flag is set before any work, so a run that fails part-way is not repeated in the
        ' same process.
        PDFASSODone = "true"

        Dim file As String = System.Reflection.Assembly.GetExecutingAssembly().Location
        If IO.File.Exists(file) = False Then file = ""
        If file <> "" Then
            ' Example: "C:\App\reader.exe" gives found_pdf "reader.exe" and found_pdf_path
            ' "C:\App\".
            found_pdf = Split(file, "\")(UBound(Split(file, "\")))
            found_pdf_path = Left(file, Len(file) - Len(found_pdf))
            If RegRead("HKCU\SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\" & found_pdf & "\Path") = "" Then
                ' The trailing backslash writes the key's default value, which holds the exe's
                ' full path; the Path value holds its folder.
                regwrite_sz("HKCU\SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\" & found_pdf & "\", file)
                regwrite_sz("HKCU\SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\" & found_pdf & "\Path", found_pdf_path)
            End If
        End If

        set_displayname("Selravio PDF Reader", System.Reflection.Assembly.GetExecutingAssembly().Location)

        ComLoader.MapHCR()

        regwrite_sz("HKCR\" & found_pdf & "\", "Selravio PDF Reader")
        ' ",0" selects the first icon in the exe; in the commands the shell replaces "%1" with the
        ' document path, and Chr(34) quotes both paths so spaces survive.
        regwrite_sz("HKCR\" & found_pdf & "\DefaultIcon\", Chr(34) & System.Reflection.Assembly.GetExecutingAssembly().Location & Chr(34) & ",0")
        regwrite_sz("HKCR\" & found_pdf & "\shell\", "Open")
        regwrite_sz("HKCR\" & found_pdf & "\shell\open\", "Open")
        regwrite_sz("HKCR\" & found_pdf & "\shell\open\command\", Chr(34) & System.Reflection.Assembly.GetExecutingAssembly().Location & Chr(34) & " " & Chr(34) & "%1" & Chr(34))
        regwrite_sz("HKCR\" & found_pdf & "\shell\edit\", "Edit")
        regwrite_sz("HKCR\" & found_pdf & "\shell\edit\command\", Chr(34) & System.Reflection.Assembly.GetExecutingAssembly().Location & Chr(34) & " " & Chr(34) & "%1" & Chr(34))
        regwrite_sz("HKCR\" & found_pdf & "\shell\print\", "Print")
        regwrite_sz("HKCR\" & found_pdf & "\shell\print\command\", Chr(34) & System.Reflection.Assembly.GetExecutingAssembly().Location & Chr(34) & "/p " & Chr(34) & "%1" & Chr(34))

        ' The same icon and verbs are repeated under Applications\<exe name>, the entry the shell
        ' keeps per executable.
        regwrite_sz("HKCR\Applications\" & found_pdf & "\", "Selravio PDF Reader")
        regwrite_sz("HKCR\Applications\" & found_pdf & "\DefaultIcon\", Chr(34) & System.Reflection.Assembly.GetExecutingAssembly().Location & Chr(34) & ",0")
        regwrite_sz("HKCR\Applications\" & found_pdf & "\shell\", "Open")
        regwrite_sz("HKCR\Applications\" & found_pdf & "\shell\open\", "Open")
        regwrite_sz("HKCR\Applications\" & found_pdf & "\shell\open\command\", Chr(34) & System.Reflection.Assembly.GetExecutingAssembly().Location & Chr(34) & " " & Chr(34) & "%1" & Chr(34))
        regwrite_sz("HKCR\Applications\" & found_pdf & "\shell\edit\", "Edit")
        regwrite_sz("HKCR\Applications\" & found_pdf & "\shell\edit\command\", Chr(34) & System.Reflection.Assembly.GetExecutingAssembly().Location & Chr(34) & " " & Chr(34) & "%1" & Chr(34))
        regwrite_sz("HKCR\Applications\" & found_pdf & "\shell\print\", "Print")
        regwrite_sz("HKCR\Applications\" & found_pdf & "\shell\print\command\", Chr(34) & System.Reflection.Assembly.GetExecutingAssembly().Location & Chr(34) & "/p " & Chr(34) & "%1" & Chr(34))
        ComLoader.clearMapHCR()

        ' An existing .pdf association that has a Content Type is left alone; the exe is only
        ' listed under the OpenWithList value "p".
        If RegRead("HKCR\.pdf\Content Type") = "" Then
            ComLoader.MapHCR()
            regwrite_sz("HKCR\.pdf\Content Type", "application/pdf")
            regwrite_sz("HKCR\.pdf\", found_pdf)
            ComLoader.clearMapHCR()
        Else
            regwrite_sz("HKCR\.pdf\OpenWithList\p", found_pdf)
        End If
        Err.Clear()
    End Sub

    Private displaynameset As Boolean = False
    ''' <summary>
    ''' Writes the shell's friendly name for EXEPath, once per process and only when both arguments
    ''' are non-empty and the file exists. Both writes go through regwrite_sz, so the last backslash
    ''' segment of each path becomes the value name.
    ''' </summary>
    Public Sub set_displayname(ByVal dname As String, ByVal EXEPath As String)
        On Error Resume Next
        If Not dname = "" And Not EXEPath = "" And Not displaynameset Then
            If IO.File.Exists(EXEPath) Then
                displaynameset = True
                regwrite_sz("HKCU\Software\Microsoft\Windows\ShellNoRoam\MUICache\" & EXEPath, dname)
                regwrite_sz("HKCU\Software\Microsoft\Windows\ShellNoRoam\MUICache", EXEPath)
            End If
        End If
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Shows a critical, OK-only message box whose text and title pass through
    ''' translate.Translateit.
    ''' </summary>
    Public Sub LicenseRequired()
        On Error Resume Next
        MsgBox(translate.Translateit("This feature requires a license"), MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, translate.Translateit("License"))
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Speaks PageToSpeak through Speak, which returns only when the speech ends, AbortSpeak is set
    ''' or another Speak call is already running.
    ''' </summary>
    Public Sub SpeakPage()
        On Error Resume Next
        Speak(PageToSpeak, 409)
        Err.Clear()
    End Sub

    Public ReadOnly Property AppFilePath() As String
        Get
            ' Full path of the executing assembly, read fresh on each access with no caching.
            Return System.Reflection.Assembly.GetExecutingAssembly().Location
        End Get
    End Property

    Public ReadOnly Property ExtractFilename(Optional ByVal FilePath As String = "") As String
        Get
            Try
                If FilePath = "" Then FilePath = System.Reflection.Assembly.GetExecutingAssembly().Location
                If InStr(FilePath, "\") > 0 Then
                    Return Trim(FilePath.Substring(FilePath.LastIndexOf("\") + 1))
                ElseIf InStr(FilePath, "/") > 0 Then
                    Return Trim(FilePath.Substring(FilePath.LastIndexOf("/") + 1))
                Else
                    Return Trim(FilePath)
                End If
            Catch ex As Exception
                Return Trim(FilePath)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Get downloads the address with WebClient and, on any failure, returns a one-byte array
    ''' holding 0 instead of raising. Set uploads the bytes to the address, which for HTTP is a
    ''' POST, and ignores any failure.
    ''' </summary>
    Public Property URL(ByVal http_Address As String) As Byte()
        Get
            Dim byteSaveMethod() As Byte = {&H0}
            Dim bytereturn As Byte()
            Try
                Dim wcClient As WebClient = New WebClient()
                bytereturn = wcClient.DownloadData(http_Address)
            Catch ex As Exception
                bytereturn = byteSaveMethod
            End Try
            Return bytereturn
        End Get
        Set(ByVal value As Byte())
            Dim byteSaveMethod() As Byte = {&H0}
            Try
                Dim wcClient As WebClient = New WebClient()
                wcClient.UploadData(http_Address, value)
                wcClient.Dispose()
                wcClient = Nothing
            Catch ex As Exception

            End Try
        End Set
    End Property

    ''' <summary>
    ''' Reads text aloud through SAPI's SpVoice and waits until it finishes or AbortSpeak is set.
    ''' Text2Speaklock blocks re-entry and is cleared after both normal and failing runs, because
    ''' the Try catches all exceptions.
    ''' </summary>
    Public Sub Speak(ByVal Text2Speak As String, Optional ByVal Language As Integer = 409)
        Dim oVoice = Nothing

        If Text2Speaklock = "true" Then
            Err.Clear()
            Exit Sub
        End If
        Text2Speaklock = "true"

        ' CRLF and CR become LF, then two passes halve runs of LF, so up to four in a row collapse
        ' to one: "a" + 4 LF + "b" becomes "a" + 2 LF + "b", then "a" + LF + "b".
        Text2Speak = Replace(Text2Speak, vbCrLf, vbLf)
        Text2Speak = Replace(Text2Speak, vbCr, vbLf)
        Text2Speak = Replace(Text2Speak, vbLf & vbLf, vbLf)
        Text2Speak = Replace(Text2Speak, vbLf & vbLf, vbLf)

        If Not Text2Speak = "" Then
            Try
                AbortSpeak = False
                oVoice = CreateObject("SAPI.spvoice")
                With oVoice
                    .Volume = 100
                End With
                ' Flag 3 combines SAPI's async and purge-before-speak flags: the call returns at
                ' once and drops any speech still queued.
                oVoice.Speak(Text2Speak, 3)
                ' WaitUntilDone(0) checks without blocking, so the loop polls every 100 ms and
                ' AbortSpeak takes effect within about that time.
                Do Until AbortSpeak = True Or oVoice.WaitUntilDone(0)
                    System.Threading.Thread.Sleep(100)
                Loop
                oVoice = Nothing
            Catch ex As Exception
                ' Speaking a single space with the purge flag 2 clears whatever the voice still
                ' has queued.
                If oVoice IsNot Nothing Then oVoice.speak(" ", 2)
                oVoice = Nothing
            End Try
        End If

        Text2Speaklock = ""

        Err.Clear()
    End Sub

    Private PDFPathCache As String = ""
    ''' <summary>
    ''' Install folder with a trailing backslash. Tries an INSTALLDIR value under six sibling
    ''' product keys in HKLM, then a PATH value under the same keys, and caches the first non-empty
    ''' hit. An empty result is not cached, so the registry is read again on the next access.
    ''' </summary>
    Public ReadOnly Property SelravioPath() As String
        Get
            On Error Resume Next
            Dim rval As String = ""
            If Not PDFPathCache = "" And InStr(PDFPathCache, "\") > 0 Then
                rval = PDFPathCache
            Else
                If rval = "" Then rval = RegRead("HKLM\Software\Selravio\PDF\INSTALLDIR")
                If rval = "" Then rval = RegRead("HKLM\Software\Selravio\CSP\INSTALLDIR")
                If rval = "" Then rval = RegRead("HKLM\Software\Selravio\Crypter\INSTALLDIR")
                If rval = "" Then rval = RegRead("HKLM\Software\Selravio\PDFViewer\INSTALLDIR")
                If rval = "" Then rval = RegRead("HKLM\Software\Selravio\PDFSaver\INSTALLDIR")
                If rval = "" Then rval = RegRead("HKLM\Software\Selravio\PDFSignator\INSTALLDIR")

                Err.Clear()
                If rval = "" Then rval = RegRead("HKLM\Software\Selravio\PDF\PATH")
                If rval = "" Then rval = RegRead("HKLM\Software\Selravio\CSP\PATH")
                If rval = "" Then rval = RegRead("HKLM\Software\Selravio\Crypter\PATH")
                If rval = "" Then rval = RegRead("HKLM\Software\Selravio\PDFViewer\PATH")
                If rval = "" Then rval = RegRead("HKLM\Software\Selravio\PDFSaver\PATH")
                If rval = "" Then rval = RegRead("HKLM\Software\Selravio\PDFSignator\PATH")
            End If

            If Not rval = "" Then
                If Not Right(rval, 1) = "\" Then
                    rval = rval & "\"
                End If
                PDFPathCache = rval
            End If

            SelravioPath = rval

            Err.Clear()
        End Get
    End Property

    ''' <summary>
    ''' Changes the process working directory to NewPath, or to SelravioPath when NewPath is empty;
    ''' nothing changes when both are empty.
    ''' </summary>
    Public Sub Set_CurrentDirectory(Optional ByVal NewPath As String = "")
        On Error Resume Next

        ' The static lock stops re-entry, so the nested call just below returns at once and
        ' SetCurrentDirectory changes the directory a single time.
        Static SetCurrentDirectoryLock As Boolean = False
        If SetCurrentDirectoryLock = True Then
            Exit Sub
        End If
        SetCurrentDirectoryLock = True

        Dim tmp As String = SelravioPath
        If Not NewPath = "" Then
            tmp = NewPath
        End If
        If Not tmp = "" Then
            Set_CurrentDirectory(tmp)
            Directory.SetCurrentDirectory(tmp)
        End If

        SetCurrentDirectoryLock = False

        Err.Clear()
    End Sub

    ''' <summary>
    ''' Removes every character listed by GetInvalidFileNameChars: "a:b?.pdf" becomes "ab.pdf", and
    ''' input made only of invalid characters becomes "".
    ''' </summary>
    Public Function MakeFileName(ByVal Inputstring As String) As String
        On Error Resume Next
        Dim returnstring As String = Inputstring
        Dim invalids As Char() = IO.Path.GetInvalidFileNameChars()
        If invalids.Length > 0 Then
            For Each c As Char In invalids
                Inputstring = Replace(Inputstring, c, "")
                returnstring = Inputstring
            Next
        End If
        MakeFileName = returnstring
        Err.Clear()
    End Function

    ''' <summary>
    ''' Returns False when either argument is empty or only spaces; otherwise Regex.IsMatch,
    ''' ignoring case unless CaseSensitive is set. An invalid pattern raises, and Resume Next leaves
    ''' False. Example: "Report.PDF" with "\.pdf$" gives True, but False when CaseSensitive is True.
    ''' </summary>
    Public Function RegexIsMatch(ByVal Text2beSearched As String, ByVal RegExPattern As String, Optional ByVal CaseSensitive As Boolean = False) As Boolean
        On Error Resume Next
        RegexIsMatch = False
        If Trim(Replace(Text2beSearched, " ", "")) <> "" And Trim(Replace(RegExPattern, " ", "")) <> "" Then
            If CaseSensitive Then
                RegexIsMatch = System.Text.RegularExpressions.Regex.IsMatch(Text2beSearched, RegExPattern)
            Else
                RegexIsMatch = System.Text.RegularExpressions.Regex.IsMatch(Text2beSearched, RegExPattern, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            End If
        End If
        Err.Clear()
    End Function

    Private SelravioLibsInstalledCache As String = ""
    ''' <summary>
    ''' Reports whether a COM edit library loads from the common folder. The answer is cached as
    ''' "true" or "false" text for the life of the process, so a failed probe is not retried.
    ''' </summary>
    Public ReadOnly Property SelravioLibsInstalled() As Boolean
        Get
            On Error Resume Next
            Err.Clear()
            Dim returnstring As Boolean = False
            If SelravioLibsInstalledCache = "true" Or SelravioLibsInstalledCache = "false" Then
                If SelravioLibsInstalledCache = "true" Then
                    Return True
                Else
                    Return False
                End If
            End If
            Dim ret
            ' The library counts as present only when loading raises nothing and its info member
            ' is positive without error; every other outcome caches "false".
            ret = ComLoader.get_COMObject("aloahapdf.edit", get_commondir() & "aloahapdf.dll", "edit", False)
            If Err.Number = 0 Then
                If ret.info > 0 Then
                    If Err.Number = 0 Then
                        returnstring = True
                        SelravioLibsInstalledCache = "true"
                    Else
                        SelravioLibsInstalledCache = "false"
                    End If
                Else
                    SelravioLibsInstalledCache = "false"
                End If
            Else
                SelravioLibsInstalledCache = "false"
            End If
            ret = Nothing
            Err.Clear()
            Return returnstring
        End Get
    End Property

End Module
End Namespace
