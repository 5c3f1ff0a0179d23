Imports System.Globalization
Imports System.IO
Imports System.Security.Principal

Namespace PKC7KeyCrypto
''' <summary>
''' Shared helpers behind the PlainHelperThreadSafe wrappers, the Crypto modules and the forms.
''' Where the work already stands elsewhere in the program, the member hands on to it.
''' </summary>
Module PlainHelper

    Private ReadOnly RandomSource As New Random()

    ''' <summary>
    ''' Name of the log file the COM classes set when they start.
    ''' </summary>
    Public Property LogFileName As String = ""

    Public Function GenerateMD5_HEX(ByVal strSource As String) As String
        Return GarleRio.Crypto.GenerateMD5Hash(strSource, False)
    End Function

    Public Function Translate(ByVal Text As String) As String
        Return PrideVio.translate.translateit(Text)
    End Function

    Public ReadOnly Property LicensedHighestCount() As Integer
        Get
            Return PrideVio.regi.LicensedHighestCount
        End Get
    End Property

    ''' <summary>
    ''' Asks the licence component for the user count of one product bit; 0 when it can't be created.
    ''' </summary>
    Public ReadOnly Property LicensedBitMaskUser(ByVal BitPos As Integer) As Integer
        Get
            On Error Resume Next
            LicensedBitMaskUser = 0
            LicensedBitMaskUser = Licensing.EasyLicensing.LicenseModule.BitUser(BitPos)
            Err.Clear()
        End Get
    End Property

    ''' <summary>
    ''' True only when a drive whose volume label names Gemalto is present.
    ''' </summary>
    Public Function HasGemaltoDrive() As Boolean
        On Error Resume Next
        For Each Drive As DriveInfo In DriveInfo.GetDrives()
            If Drive.IsReady AndAlso InStr(LCase(Drive.VolumeLabel), "gemalto") > 0 Then Return True
        Next
        Err.Clear()
        Return False
    End Function

    ''' <summary>
    ''' Maps HKCR to the user's classes and switches on per-user type library registration, so that
    ''' components register without admin rights.
    ''' </summary>
    Public Sub PrepVirtual()
        On Error Resume Next
        Dim Server As New PKCS7Crypter.RegCOMServer
        Server.MapHKCLasses2HKCU("Software\Classes")
        Server.OaEnablePerUserRegistration()
        Err.Clear()
    End Sub

    Public Sub WriteEventLog(ByVal Value As String, Optional ByVal AModule As String = "Selravio",
                             Optional ByVal EType As EventLogEntryType = EventLogEntryType.Information,
                             Optional ByVal EventID As Integer = 0)
        On Error Resume Next
        If Not EventLog.SourceExists(AModule) Then EventLog.CreateEventSource(AModule, "Application")
        EventLog.WriteEntry(AModule, Value, EType, EventID)
        Err.Clear()
    End Sub

    Public Function IsNumberChar(ByVal ToCheck As Char) As Boolean
        Return InStr("0123456789.#,", ToCheck) > 0
    End Function

    Public Function IsElevated() As Boolean
        Return New WindowsPrincipal(WindowsIdentity.GetCurrent()).IsInRole(WindowsBuiltInRole.Administrator)
    End Function

    ''' <summary>
    ''' Reads a number written in the user's culture. Text that is no such number sets Trouble and
    ''' is read as Val reads it.
    ''' </summary>
    Public Function Str2Double(ByVal InputString As String, Optional ByRef Trouble As Boolean = False) As Double
        Dim Result As Double = 0
        Trouble = Not Double.TryParse(InputString, NumberStyles.Any, CultureInfo.CurrentCulture, Result)
        If Trouble Then Result = Val(InputString)
        Return Result
    End Function

    Public Function Double2Str(ByVal InputVal As Double, Optional ByVal AfterCommaDigits As Integer = 2) As String
        Return InputVal.ToString("F" & AfterCommaDigits, CultureInfo.CurrentCulture)
    End Function

    Public Function GUIDstr() As String
        Return Guid.NewGuid().ToString("B").ToUpper()
    End Function

    ''' <summary>
    ''' A registry value by its full path, e.g. HKEY_CURRENT_USER\Software\Selravio\Name.
    ''' </summary>
    Public Property RegistryRW_STR(ByVal Hive As String, Optional ByVal Force32Bit As Boolean = False,
                                   Optional ByVal ForceAsDword As Boolean = False) As String
        Get
            Return PrideVio.regi.RegRead(Hive)
        End Get
        Set(ByVal value As String)
            If ForceAsDword Then
                PrideVio.regi.regwrite(Hive, CLng(Val(value)))
            Else
                PrideVio.regi.regwrite(Hive, value)
            End If
        End Set
    End Property

    Public Function SecondsFromMidnight() As Long
        Return CLng(Math.Floor(Now.TimeOfDay.TotalSeconds))
    End Function

    Public Function MinuteOfDay() As Integer
        Return Now.Hour * 60 + Now.Minute
    End Function

    Public Function RandomNumberFromTo(ByVal toVal As Integer) As Integer
        SyncLock RandomSource
            Return RandomSource.Next(0, toVal + 1)
        End SyncLock
    End Function

    Public Function CoreCount() As Integer
        Return Environment.ProcessorCount
    End Function

End Module
End Namespace
