Imports Microsoft.Win32
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes
Imports System.Reflection
Imports System.Reflection.Emit

Namespace Licensing
    ''' <summary>
    ''' Lets COM components be registered and created for the current user without admin rights.
    ''' HKEY_CLASSES_ROOT is redirected for this process to HKCU\Software\Classes, and per-user type
    ''' library registration is switched on. As a last resort an interop assembly is built in memory
    ''' from a file's type library.
    ''' </summary>
    Friend Class LoadCOM
        ''' <summary>
        ''' These are the predefined hive handles as 32-bit values. &amp;H80000000 as an Integer
        ''' literal is negative, but it has the same bit pattern the registry API expects.
        ''' </summary>
        Private Const HKEY_CLASSES_ROOT As Integer = &H80000000
        Private Const HKEY_CURRENT_USER As Integer = &H80000001
        Private Const HKEY_LOCAL_MACHINE As Integer = &H80000002
        Private Const KEY_QUERY_VALUE As Integer = &H1
        Private Const KEY_READ = &H19
        Private Const KEY_ALL_ACCESS = &H3F
        ''' <summary>
        ''' Zero is also used as a null key handle, both as the "restore default" argument to
        ''' RegOverridePredefKey and as the "no handle" test after RegOpenKeyEx.
        ''' </summary>
        Private Const ERROR_SUCCESS As Short = 0

        ''' <summary>
        ''' Holds the install folder with a trailing backslash once found. SelravioPath only uses it
        ''' when it contains a backslash, so an empty cache always triggers a registry lookup.
        ''' </summary>
        Private PDFPathCache As String = ""
        ''' <summary>
        ''' Set to True only around the in-memory fallback in Create_Object. It keeps COMAssembly
        ''' from writing the interop file even though RegKind_Register forces DoSave.
        ''' </summary>
        Private DoNotSaveAssembly As Boolean = False

        ''' <summary>
        ''' The override applies to the calling process only. It stays in effect until it is
        ''' replaced or restored with a zero handle.
        ''' </summary>
        <DllImport("advapi32.dll", SetLastError:=True)>
        Private Shared Function RegOverridePredefKey(ByVal hkey As Integer, ByVal hnewKey As Integer) As Integer
        End Function

        ''' <summary>
        ''' With PreserveSig False a failing HRESULT is raised as an exception instead of being
        ''' returned. Callers reached from Create_Object absorb it through On Error Resume Next.
        ''' </summary>
        <DllImport("oleaut32.dll", CharSet:=CharSet.Unicode, PreserveSig:=False)>
        Private Shared Function LoadTypeLibEx(ByVal strTypeLibName As String, ByVal regKind As RegKind, <MarshalAs(UnmanagedType.Interface)> ByRef typeLib As Object) As Integer
        End Function

        ''' <summary>
        ''' The A entry point takes the subkey as an ANSI string.
        ''' </summary>
        Private Declare Function RegOpenKeyEx Lib "advapi32.dll" Alias "RegOpenKeyExA" (ByVal hKey As Integer, ByVal lpSubKey As String, ByVal ulOptions As Integer, ByVal samDesired As Integer, ByRef phkResult As Integer) As Integer

        Private Declare Function RegCloseKey Lib "advapi32.dll" (ByVal hKey As Integer) As Integer

        ''' <summary>
        ''' Auto binds to the Unicode entry point on NT-based Windows.
        ''' </summary>
        Private Declare Auto Function LoadLibrary Lib "kernel32" (ByVal LibFilePath As String) As Integer

        Private Declare Function GetProcAddress Lib "kernel32" (ByVal ModuleHandle As Integer, ByVal ProcName As String) As Integer

        Private Declare Function FreeLibrary Lib "kernel32" (ByVal ModuleHandle As Integer) As Integer

        ''' <summary>
        ''' These return the HRESULT as an Integer, and 0 means success.
        ''' </summary>
        Private Declare Unicode Function LoadTypeLib Lib "oleaut32.dll" (ByVal szFile As String, ByRef TPpTypeLib As ITypeLib) As Integer
        Private Declare Unicode Function RegisterTypeLib Lib "oleaut32.dll" (ByVal ptlib As ITypeLib2, ByVal szFullPath As String, ByVal szHelpDir As String) As Integer
        Private Declare Unicode Function UnRegisterTypeLib Lib "oleaut32.dll" (ByRef LibID As System.Guid, ByVal nVerMajor As Short, ByVal nVerMinor As Short, ByVal lCID As Integer, ByVal tSysKind As System.Runtime.InteropServices.ComTypes.SYSKIND) As Integer

        ''' <summary>
        ''' Both native exports take no arguments and return an HRESULT. These delegate shapes let
        ''' them be called through GetDelegateForFunctionPointer.
        ''' </summary>
        Private Delegate Function DllSelfRegister() As Integer
        Private Delegate Function OaEnablePerUserTLibRegistration() As Integer

        ''' <summary>
        ''' The values match oleaut32's REGKIND and are passed straight to LoadTypeLibEx. Register
        ''' also writes the library's registry entries, while None only loads it.
        ''' </summary>
        Public Enum RegKind
            RegKind_Default = 0
            RegKind_Register = 1
            RegKind_None = 2
        End Enum

        ''' <summary>
        ''' Maps HKCR to the per-user classes key, stores a settings value and probes a library. No
        ''' result is ever assigned, so callers always receive Nothing.
        ''' </summary>
        Public Function CreateObjectByFile(ByVal ProgId As String, Optional ByVal ServerName As String = "") As Object

            ' Every failing statement below is skipped rather than raised, including calls on keys
            ' that could not be opened.
            On Error Resume Next

            Dim ReturningObject As Object = Nothing
            Dim o As Object = Nothing
            Dim hKey As Integer = 0
            Dim Ret As Integer = 0
            Dim VersionDetected = 0

            'Map HKCLASSES_ROOT to HKCU\Software\Classes
            'so if there is a non specified ProgId as tried to do here being registered in
            'current session or previously registered, it will be recognized
            If MapHKCLasses2HKCU("Software\Classes") = True Then
                ' Once the mapping succeeds, Registry.ClassesRoot in this process opens keys under
                ' HKCU\Software\Classes, so this write lands in the user's hive.
                Dim rk As RegistryKey = Registry.ClassesRoot.OpenSubKey("crypter", True)
                rk.CreateSubKey("MyApp")
                rk.Close()
            End If

            Dim rkValues As RegistryKey = Registry.ClassesRoot.OpenSubKey("Software\MyApp", True)

            rkValues.SetValue("AppName", "MyRegApp")

            ' The Decimal default makes a missing value compare as 0. For example, no value gives
            ' 0 < 1.1, so 1.1 is written; an existing 1.2 is kept.
            Dim GetVer As Object = rkValues.GetValue("Version", 0D)

            If GetVer < 1.1 Then
                rkValues.SetValue("Version", 1.1)
            End If
            rkValues.Close()
            'do a test in case user requested to use configuration in that folder with no registration present
            Dim i1 = ReturningObject.GetCOMObjectFromFile("C:\QuickPDFAX0816.dll", "PDFLibrary")

            ReturningObject = Nothing
            i1 = Nothing
            System.Runtime.InteropServices.Marshal.ReleaseComObject(i1)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(ReturningObject)

            Err.Clear()
        End Function

        ''' <summary>
        ''' Starts an exe with OAPERUSERTLIBREG=1 in its environment and HKCR mapped in this
        ''' process. The result is never assigned, so it always returns False.
        ''' </summary>
        Public Function StartVirtualAPP(ByVal FileNamePath As String, Optional ByVal CommandLineParameter As String = "", Optional ByVal StopRightAfter As Boolean = False) As Boolean
            On Error Resume Next
            Dim Ret As Integer = 0
            Dim s As String = ""
            Dim SD As System.Collections.Specialized.StringDictionary = Nothing
            Dim p As System.Diagnostics.Process
            If FileNamePath <> "" Then
                If File.Exists(FileNamePath) = True Then
                    If CommandLineParameter = "" Then
                        ' Only an argument containing "regserver" in any case, such as
                        ' "/RegServer", forces the value and also writes it at User scope.
                        setOAPERUSERTLIBREG(False, False)
                    ElseIf InStr(LCase(CommandLineParameter), "regserver") > 0 Then
                        setOAPERUSERTLIBREG(True, True)
                    Else
                        setOAPERUSERTLIBREG(False, False)
                    End If
                    MapHKCLasses2HKCU("Software\Classes")
                    p = New Process
                    ' The child environment starts as a copy of this process's block. Add is
                    ' skipped when the value is already "1", because adding an existing key to a
                    ' StringDictionary throws.
                    SD = p.StartInfo.EnvironmentVariables
                    s = ""
                    s = SD("OAPERUSERTLIBREG")
                    If s <> "1" Then
                        p.StartInfo.EnvironmentVariables.Add("OAPERUSERTLIBREG", "1")
                    End If
                    SD = p.StartInfo.EnvironmentVariables
                    ' EnvironmentVariables only reach the child when UseShellExecute is False.
                    p.StartInfo.UseShellExecute = False
                    If CommandLineParameter <> "" Then
                        p.StartInfo.Arguments = CommandLineParameter
                    End If
                    p.StartInfo.FileName = FileNamePath
                    p.Start()
                    If StopRightAfter Then
                        p.CloseMainWindow()
                        p.Close()
                        p.Kill()
                    End If
                End If
            End If
            Err.Clear()
        End Function


        ''' <summary>
        ''' Redirects HKEY_CLASSES_ROOT for this process to HKCU\&lt;HKCUSubKey&gt;. An empty
        ''' argument means Software\Classes, and "null" in any case restores the default mapping.
        ''' Returns True only when RegOverridePredefKey reports success.
        ''' </summary>
        Public Function MapHKCLasses2HKCU(Optional ByVal HKCUSubKey As String = "Software\Classes") As Boolean
            On Error Resume Next
            Dim hKey As Integer = 0
            Dim Ret As Integer = 0
            Dim ReturnValue As Boolean = False
            If HKCUSubKey = "" Then
                HKCUSubKey = "Software\Classes"
            End If
            If LCase(HKCUSubKey) = "null" Then
                ' Passing a zero handle as the new key restores HKCR to its normal meaning for
                ' this process.
                Ret = RegOverridePredefKey(HKEY_CLASSES_ROOT, ERROR_SUCCESS)
                RegCloseKey(hKey)
                If Ret = ERROR_SUCCESS Then
                    ReturnValue = True
                End If
            Else
                setOAPERUSERTLIBREG()
                ' Full access is requested because registrations later write through HKCR into
                ' this key, so read access alone would not let them land.
                Ret = RegOpenKeyEx(HKEY_CURRENT_USER, HKCUSubKey, 0, KEY_ALL_ACCESS, hKey)
                ' The key must have opened with a non-zero handle. The system keeps its own
                ' reference after the override, so the local handle is closed right away.
                If hKey <> ERROR_SUCCESS And Ret = ERROR_SUCCESS Then
                    Ret = RegOverridePredefKey(HKEY_CLASSES_ROOT, hKey)
                    RegCloseKey(hKey)
                    If Ret = ERROR_SUCCESS Then
                        ReturnValue = True
                    End If
                End If
            End If
            Err.Clear()
            Return ReturnValue
        End Function

        ''' <summary>
        ''' Sets OAPERUSERTLIBREG to "1" for this process, and for the user's environment when
        ''' ForAllProcesses is set. A value that is already "1" is left alone unless ForceIT is set.
        ''' Returns True when the process value reads back as "1".
        ''' </summary>
        Private Function setOAPERUSERTLIBREG(Optional ByVal ForAllProcesses As Boolean = False, Optional ByVal ForceIT As Boolean = False) As Boolean
            Dim CurrValue As String = ""
            Dim ReturnValue As Boolean = False
            CurrValue = System.Environment.GetEnvironmentVariable("OAPERUSERTLIBREG")
            If CurrValue <> "1" Or ForceIT = True Then
                System.Environment.SetEnvironmentVariable("OAPERUSERTLIBREG", "1", System.EnvironmentVariableTarget.Process)
                If ForAllProcesses = True Then
                    ' User scope is stored in the user's registry environment and only reaches
                    ' processes started later.
                    System.Environment.SetEnvironmentVariable("OAPERUSERTLIBREG", "1", System.EnvironmentVariableTarget.User)
                End If
                CurrValue = ""
                ' The read-back checks the process value only, so the result says nothing about
                ' the User-scope write.
                CurrValue = System.Environment.GetEnvironmentVariable("OAPERUSERTLIBREG")
                If CurrValue = "1" Then ReturnValue = True
            Else
                ReturnValue = True
            End If
            Return ReturnValue
        End Function

        ''' <summary>
        ''' Resolves a bare file name, optionally self-registers the DLL, loads its type library and
        ''' converts it to an interop assembly. Returns Nothing when the file is missing, the load
        ''' fails or the conversion throws.
        ''' </summary>
        Private ReadOnly Property COMAssembly(ByVal FileNamePath As String, Optional ByVal RegisterType As RegKind = RegKind.RegKind_None, Optional ByVal DoSave As Boolean = False) As Assembly
            Get
                Dim ret As Integer = 0
                Dim Asm As System.Reflection.Assembly = Nothing
                Dim tLib As Object = Nothing
                Dim Converter = New TypeLibConverter()
                Dim eventHandler = New ConversionEventHandler()
                Dim FullDOTNETPath As String = ""
                Dim CommonFolder As String = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFiles)
                Dim ExecutingFolder As String = System.Reflection.Assembly.GetExecutingAssembly().Location
                ' Keeps the folder including its trailing backslash, for example
                ' "C:\App\bin\x.dll" becomes "C:\App\bin\". This is the folder of this assembly,
                ' not of the host exe.
                ExecutingFolder = Left(ExecutingFolder, InStrRev(ExecutingFolder, Chr(92)))
                Dim AppFolder As String = Me.SelravioPath
                'Try to guess complete file name:
                If RegisterType = RegKind.RegKind_Register Then DoSave = True
                If CommonFolder <> "" Then
                    If Right(CommonFolder, 1) <> Chr(92) Then
                        CommonFolder = CommonFolder & Chr(92)
                    End If
                    CommonFolder = CommonFolder & "selravio\"
                End If
                If ExecutingFolder <> "" Then
                    If Right(ExecutingFolder, 1) <> Chr(92) Then
                        ExecutingFolder = ExecutingFolder & Chr(92)
                    End If
                End If
                ' A name without a backslash is tried under Common Files\selravio first, then
                ' beside this assembly. Once a match adds a backslash the later checks are
                ' skipped, so the first hit wins.
                If InStr(FileNamePath, Chr(92)) = 0 Then
                    If File.Exists(CommonFolder & FileNamePath) = True Then FileNamePath = CommonFolder & FileNamePath
                End If
                If InStr(FileNamePath, Chr(92)) = 0 Then
                    If File.Exists(ExecutingFolder & FileNamePath) = True Then FileNamePath = ExecutingFolder & FileNamePath

                End If
                If File.Exists(FileNamePath) Then
                    If RegisterType = RegKind.RegKind_Register Then
                        DllRegister(FileNamePath)
                    End If
                    ret = LoadTypeLibEx(FileNamePath, RegisterType, tLib)
                    If ret = 0 Then
                        ' The name is "interop." plus the file name without folders, for example
                        ' "C:\x\Lib.dll" gives "interop.Lib.dll". It serves as both the assembly
                        ' name and the save name.
                        FullDOTNETPath = "interop." & Split(FileNamePath, Chr(92))(UBound(Split(FileNamePath, Chr(92))))
                        Try
                            ' A conversion failure throws, and the Catch returns Nothing because
                            ' Asm is never assigned.
                            Dim assm = Converter.ConvertTypeLibToAssembly(tLib, FullDOTNETPath, TypeLibImporterFlags.None, eventHandler, Nothing, Nothing, Nothing, Nothing)
                            ' DoNotSaveAssembly overrides DoSave, so the in-memory fallback never
                            ' writes a file.
                            If DoSave = True And DoNotSaveAssembly = False Then
                                assm.Save(FullDOTNETPath)
                            End If
                            Return assm
                        Catch ex As System.Exception
                            Return Asm
                        End Try
                    Else
                        Return Asm
                    End If
                Else
                    Return Asm
                End If
            End Get
        End Property

        ''' <summary>
        ''' Makes sure the embedded helper exe is in the temp folder and creates its
        ''' CreateObject.com class through per-user registration.
        ''' </summary>
        Public ReadOnly Property ForcedFileObject(ByVal ProgId As String, Optional ByVal FileNamePath As String = "", Optional ByVal ClassName As String = "")
            Get
                'as name suggests always use its own com created object to create object
                On Error Resume Next
                Dim TempFolder As String = System.IO.Path.GetTempPath()
                If Right(TempFolder, 1) <> Chr(92) Then
                    TempFolder = TempFolder & Chr(92)
                End If
                Dim FileNameStaticOOPExe As String = TempFolder & "CreateObject.exe"
                If ClassName = "" Then ClassName = ProgId
                ' Only the text after the last dot is kept, for example "Lib.PDFLibrary" becomes
                ' "PDFLibrary".
                If InStr(ClassName, ".") > 0 Then
                    ClassName = Split(ClassName, ".")(UBound(Split(ClassName, ".")))
                End If
                If WriteStaticOOPExe(FileNameStaticOOPExe) Then
                    Dim TmpObj = Create_Object("CreateObject.com", FileNameStaticOOPExe)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Tries, in order: plain CreateObject by ProgId; then, for an existing non-exe file,
        ''' per-user registration when ForceCURegister is set; then the helper server's
        ''' GetCOMObjectFromFile; then Create_Object. An exe or missing file returns only what the
        ''' plain CreateObject gave.
        ''' </summary>
        Public ReadOnly Property ObjectFromFile(ByVal ProgId As String, Optional ByVal FileNamePath As String = "", Optional ByVal ClassName As String = "", Optional ByVal ForceCURegister As Boolean = False) As Object
            Get
                On Error Resume Next
                Dim ReturnValue As Object = Nothing
                Dim c As Object = Nothing
                Dim crObj As Object = Nothing
                Dim Type As String = ""
                Dim TmpFolder As String = System.IO.Path.GetTempPath()
                Dim OOPStaticFileNamePath = ""
                Dim RegisteredWithAssInVB As Boolean = False
                Dim ReturningObject As Object = ReturnValue
                ' A failing CreateObject leaves c as Nothing instead of throwing, and that drives
                ' the fallbacks below.
                c = CreateObject(ProgId)
                If FileNamePath <> "" Then 'file is specified
                    ' A path that does not exist is treated as if no file was given.
                    If File.Exists(FileNamePath) = False Then
                        FileNamePath = ""
                    End If
                End If
                If ClassName = "" Then ClassName = ProgId
                If InStr(ClassName, ".") > 0 Then
                    ClassName = Split(ClassName, ".")(UBound(Split(ClassName, ".")))
                End If
                If c Is Nothing And FileNamePath <> "" Then 'we need maybe more power here
                    ' The extension is the lower-cased text after the last dot. A path without a
                    ' dot yields the whole path, which is never "exe".
                    Type = LCase(Split(FileNamePath, ".")(UBound(Split(FileNamePath, "."))))
                    If Type <> "exe" Then 'create by file

                        If ForceCURegister Then
                            c = Create_Object(ProgId, FileNamePath)
                            If c Is Nothing Then
                                RegisteredWithAssInVB = False
                            Else
                                RegisteredWithAssInVB = True
                            End If
                        End If

                        If RegisteredWithAssInVB = True Then
                            ReturningObject = c
                        Else
                            ' Cleared so the Err.Number test below reflects only this CreateObject
                            ' call.
                            Err.Clear()
                            crObj = CreateObject("CreateObject.com")
                            ' The helper exe is only extracted and registered when its ProgId
                            ' cannot already be created.
                            If crObj Is Nothing Or Err.Number <> 0 Then
                                Err.Clear()
                                If Right(TmpFolder, 1) <> Chr(92) Then
                                    TmpFolder = TmpFolder & Chr(92)
                                End If
                                OOPStaticFileNamePath = TmpFolder & "CreateObject.exe"
                                If WriteStaticOOPExe(OOPStaticFileNamePath) Then
                                    crObj = Create_Object("CreateObject.com", OOPStaticFileNamePath)
                                End If
                            End If
                            If crObj Is Nothing Then
                                ' One more plain attempt after the helper's per-user registration.
                                crObj = CreateObject("CreateObject.com")
                            End If
                            If crObj Is Nothing Then 'just try to create object by file
                                c = Create_Object(ProgId, FileNamePath)
                                ReturningObject = c
                            Else
                                ' This is a late-bound call into the helper server, with ClassName
                                ' as the last ProgId segment.
                                c = crObj.GetCOMObjectFromFile(FileNamePath, ClassName)
                                If c Is Nothing Then
                                    c = Create_Object(ProgId, FileNamePath)
                                    ReturningObject = c
                                Else
                                    ReturningObject = c
                                End If
                            End If
                        End If
                    End If
                Else
                    ReturningObject = c
                End If
                If ReturnValue Is Nothing Then
                Else
                    ReturnValue = Nothing
                End If
                If c Is Nothing Then
                Else
                    c = Nothing
                End If
                If crObj Is Nothing Then
                Else
                    crObj = Nothing
                End If
                Return ReturningObject
            End Get
        End Property

        ''' <summary>
        ''' For an exe, registers it from a .vbr beside it (or the embedded one for the helper exe),
        ''' then from its .tlb, then by running it with /regserver. Any other file goes through
        ''' DllRegisterServer. Finally an interop assembly is built in memory and the class
        ''' instantiated. Errors are swallowed, and the result is Nothing if every step fails.
        ''' </summary>
        Public Function Create_Object(ByVal ProgId As String, Optional ByVal FileNamePath As String = "") As Object

            On Error Resume Next

            Dim ReturnValue As Object = Nothing  'our temporary object

            'step#1 prepare variables:
            Dim tlb As String = ""
            Dim FileType As String = ""
            Dim FileNameVBR As String = ""
            Dim VBRContent As String = ""
            Dim RegisterOOP As Boolean = True

            Dim ReturningObject As Object = Nothing 'this is our very own returning object
            ReturningObject = ReturnValue
            ReturnValue = CreateObject(ProgId)
            If ReturnValue Is Nothing And FileNamePath <> "" Then 'we need more power here...
                FileType = LCase(Split(FileNamePath, ".")(UBound(Split(FileNamePath, "."))))
                If FileType = "exe" Then
                    ' Swaps the extension, for example "C:\A\srv.exe" becomes "C:\A\srv.tlb". The
                    ' next line builds "C:\A\srv.vbr" the same way.
                    tlb = Left(FileNamePath, Len(FileNamePath) - Len(FileType)) & "tlb"
                    FileNameVBR = Left(FileNamePath, Len(FileNamePath) - Len(Split(FileNamePath, ".")(UBound(Split(FileNamePath, "."))))) & "vbr"

                    If File.Exists(FileNameVBR) = True Then
                        VBRContent = Me.GetFileContents(FileNameVBR)
                        ' An empty or unreadable .vbr falls back to the embedded copy only when
                        ' the path contains "createobject.exe" in any case.
                        If VBRContent = "" Then
                            If InStr(LCase(FileNamePath), "createobject.exe") > 0 Then
                                VBRContent = System.Text.Encoding.Default.GetString(My.Resources.CreateObjectvbr)
                            End If
                        End If
                    Else
                        If InStr(LCase(FileNamePath), "createobject.exe") > 0 Then
                            VBRContent = System.Text.Encoding.Default.GetString(My.Resources.CreateObjectvbr)
                        End If
                    End If
                    If VBRContent <> "" Then
                        ' RegisterOOP stays True unless the .vbr registration already made the
                        ' object creatable. It then gates the type library and /regserver steps
                        ' below.
                        If Me.RegisterOOP_Exe(FileNamePath, VBRContent) Then
                            ReturnValue = CreateObject(ProgId)
                            If ReturnValue Is Nothing Then
                                RegisterOOP = True
                            Else
                                RegisterOOP = False
                            End If
                        End If
                    End If


                    ' Type library registration is tried before launching the exe. /regserver runs
                    ' only when that registration fails or the object still cannot be created.
                    If File.Exists(tlb) = True And RegisterOOP = True Then
                        If RegisterTLib(tlb, True) = True Then
                            ReturnValue = CreateObject(ProgId)
                            If ReturnValue Is Nothing Then
                                ' StartVirtualAPP returns without waiting for the child, so the
                                ' retry below can run before the server has finished registering.
                                StartVirtualAPP(FileNamePath, "/regserver")
                            End If
                        Else
                            StartVirtualAPP(FileNamePath, "/regserver")
                        End If
                    Else
                        If RegisterOOP Then
                            StartVirtualAPP(FileNamePath, "/regserver")
                        End If
                    End If
                Else
                    ' Any non-exe file is treated as a self-registering DLL. The result is
                    ' ignored, and the retry below decides.
                    DllRegister(FileNamePath)
                End If
                If ReturnValue Is Nothing Then ReturnValue = CreateObject(ProgId)
                'as the last step , try to register the object in memory just to fulfill the task if it failed
                If ReturnValue Is Nothing And FileNamePath <> "" Then
                    ' Under On Error Resume Next the reset below still runs if COMObject raises,
                    ' so the flag never stays set.
                    DoNotSaveAssembly = True
                    ReturnValue = COMObject(FileNamePath, ProgId, RegKind.RegKind_Register)
                    DoNotSaveAssembly = False
                End If
            End If
            If ReturnValue Is Nothing Then
            Else
                ReturningObject = ReturnValue
                ReturnValue = Nothing
            End If
            Err.Clear()
            Return ReturningObject
        End Function

        ''' <summary>
        ''' Builds the interop assembly and returns an instance of the first type whose full name
        ''' contains "." plus the class name, in any case, and whose instance is a COM object. Bare
        ''' names are looked up under Common Files\selravio, the install folder, then this assembly's
        ''' folder.
        ''' </summary>
        Private ReadOnly Property COMObject(ByVal FileNamePath As String, ByVal ClassName As String, Optional ByVal RegisterType As RegKind = RegKind.RegKind_None) As Object
            Get
                Dim ReturrningObject As Object = Nothing
                'check for EXE or ActiveX.dll objects
                Dim CommonFolder As String = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFiles)
                Dim ExecutingFolder As String = System.Reflection.Assembly.GetExecutingAssembly().Location
                ExecutingFolder = Left(ExecutingFolder, InStrRev(ExecutingFolder, Chr(92)))
                Dim AppFolder As String = Me.SelravioPath

                If CommonFolder <> "" Then
                    If Right(CommonFolder, 1) <> Chr(92) Then
                        CommonFolder = CommonFolder & Chr(92)
                    End If
                    CommonFolder = CommonFolder & "selravio\"
                End If
                If ExecutingFolder <> "" Then
                    If Right(ExecutingFolder, 1) <> Chr(92) Then
                        ExecutingFolder = ExecutingFolder & Chr(92)
                    End If
                End If
                If InStr(FileNamePath, Chr(92)) = 0 Then
                    If File.Exists(CommonFolder & FileNamePath) = True Then FileNamePath = CommonFolder & FileNamePath
                End If
                If InStr(FileNamePath, Chr(92)) = 0 Then
                    If File.Exists(AppFolder & FileNamePath) = True Then FileNamePath = AppFolder & FileNamePath
                End If
                If InStr(FileNamePath, Chr(92)) = 0 Then
                    If File.Exists(ExecutingFolder & FileNamePath) = True Then FileNamePath = ExecutingFolder & FileNamePath
                End If

                If File.Exists(FileNamePath) Then
                    Dim O As Object = Nothing
                    Dim assem As System.Reflection.Assembly = COMAssembly(FileNamePath, RegisterType)
                    Dim tArr() As System.Type = assem.GetTypes()
                    Dim tArrNull As Integer = -1
                    If ClassName <> "" Then
                        ' Strips leading and trailing dots, then drops everything up to the first
                        ' dot. For example "Lib.PDFLibrary" becomes "PDFLibrary", and "A.B.C"
                        ' becomes "B.C".
                        If Left(ClassName, 1) = "." Then ClassName = Right(ClassName, Len(ClassName) - 1)
                        If Right(ClassName, 1) = "." Then ClassName = Left(ClassName, Len(ClassName) - 1)
                        If InStr(ClassName, ".") > 0 Then
                            ClassName = Right(ClassName, Len(ClassName) - 1 - Len(Split(ClassName, ".")(0)))
                        End If
                    End If
                    ' Becomes the type count when the first type has a name, otherwise -1 so no
                    ' type is tried.
                    tArrNull = UBound(tArr)
                    If tArr(0).Name <> "" Then
                        tArrNull = tArrNull + 1
                    Else
                        tArrNull = -1
                    End If
                    If tArrNull > -1 Then
                        For i As Integer = 0 To tArrNull - 1
                            Try
                                O = Nothing
                                Dim t2 As System.Type = tArr(i)
                                ' This is a substring match, so "PDFLibrary" also matches
                                ' "...PDFLibraryClass". Types that cannot be instantiated, such as
                                ' interfaces, throw and are skipped by the Catch.
                                If InStr(LCase(t2.FullName), "." & LCase(ClassName)) > 0 Then
                                    O = tArr(i).Assembly.CreateInstance(t2.FullName, True)
                                    If O Is Nothing Then
                                        O = Nothing
                                    Else
                                        If System.Runtime.InteropServices.Marshal.IsComObject(O) Then
                                            ' The wrapper exposes the object as t2, so members
                                            ' bind early instead of late.
                                            ReturrningObject = System.Runtime.InteropServices.Marshal.CreateWrapperOfType(O, t2) 'access the object the way you want with editor support
                                            O = Nothing
                                            Exit For
                                        Else
                                        End If
                                    End If
                                Else
                                End If
                            Catch ex As System.Exception

                            End Try
                        Next
                    End If
                    Return ReturrningObject
                Else
                    Return ReturrningObject
                End If
            End Get
        End Property

        ''' <summary>
        ''' Registers, or unregisters when bRegister is False, the type library in strFile. Per-user
        ''' mode and the HKCR mapping are set first so the entries go to the user's hive. Returns
        ''' True only when the oleaut32 call returns 0, and False for a missing file or a failed
        ''' load.
        ''' </summary>
        Private Function RegisterTLib(ByVal strFile As String, ByVal bRegister As Boolean) As Boolean
            Dim al As ITypeLib2 = Nothing
            On Error Resume Next
            setOAPERUSERTLIBREG()
            MapHKCLasses2HKCU()
            If (Not My.Computer.FileSystem.FileExists(strFile)) Then
                RegisterTLib = False
                Return False
            End If
            Dim nRetVal As Integer = Nothing
            nRetVal = LoadTypeLib(strFile, al)
            If (nRetVal = 0) Then
                If (bRegister) Then
                    nRetVal = RegisterTypeLib(al, strFile, Nothing)
                    If (nRetVal = 0) Then
                        RegisterTLib = True
                    Else
                        RegisterTLib = False
                    End If
                    Return RegisterTLib
                Else
                    Dim pa As IntPtr
                    ' The attribute block belongs to the type library. Its fields are copied into
                    ' a managed structure before ReleaseTLibAttr frees it.
                    al.GetLibAttr(pa)
                    Dim pas As Object = System.Runtime.InteropServices.Marshal.PtrToStructure(pa, GetType(System.Runtime.InteropServices.ComTypes.TYPELIBATTR))
                    Dim tlibatt As System.Runtime.InteropServices.ComTypes.TYPELIBATTR = If(pas Is Nothing, Nothing, CType(pas, System.Runtime.InteropServices.ComTypes.TYPELIBATTR))

                    nRetVal = UnRegisterTypeLib(tlibatt.guid, tlibatt.wMajorVerNum, tlibatt.wMinorVerNum, tlibatt.lcid, tlibatt.syskind)
                    tlibatt = Nothing
                    al.ReleaseTLibAttr(pa)
                    If (nRetVal = 0) Then
                        RegisterTLib = True
                    Else
                        RegisterTLib = False
                    End If
                    Return RegisterTLib
                End If
            Else
                RegisterTLib = False
                Return False
            End If

        End Function

        ''' <summary>
        ''' Resolved by name at run time. The documented export makes later RegisterTypeLib calls in
        ''' this process register under the current user. The result is True when the call's value
        ''' compares equal to 0.
        ''' </summary>
        Public Function OaEnablePerUserRegistration() As Boolean
            On Error Resume Next
            Dim BasicDll As String = "oleaut32.dll"
            OaEnablePerUserRegistration = (QuickInvoke(BasicDll, "OaEnablePerUserTLibRegistration", GetType(OaEnablePerUserTLibRegistration)) = 0)
        End Function

        ''' <summary>
        ''' Loads the module, calls one parameterless export and frees the module. Returns the
        ''' export's result, or Nothing when the module or export is not found, since a zero handle
        ''' or address skips the call.
        ''' </summary>
        Private Function QuickInvoke(ByVal FileName As String, ByVal MethodName As String, ByVal DelegateFunctionType As Type) As Object
            On Error Resume Next
            Dim Ret As Integer = Nothing
            Dim ModuleHandle As Integer = Nothing
            QuickInvoke = Nothing
            ModuleHandle = LoadLibrary(FileName)
            If (ModuleHandle) Then
                Ret = GetProcAddress(ModuleHandle, MethodName)
                If (Ret) Then
                    QuickInvoke = System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(Ret, DelegateFunctionType).DynamicInvoke()
                End If
                ' The module is freed right after the call, so the delegate must not be kept.
                FreeLibrary(ModuleHandle)
            End If
            Return QuickInvoke
        End Function

        ''' <summary>
        ''' Resolves bare names like ApiInvoke does, then calls DllRegisterServer with HKCR mapped
        ''' to the user and per-user type library registration on, so the DLL's HKCR writes land in
        ''' HKCU\Software\Classes. Returns True only for HRESULT 0, and False when the file is
        ''' missing.
        ''' </summary>
        Public Function DllRegister(ByVal FileNamePath As String) As Boolean

            Dim CommonFolder As String = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFiles)
            Dim ExecutingFolder As String = System.Reflection.Assembly.GetExecutingAssembly().Location
            ExecutingFolder = Left(ExecutingFolder, InStrRev(ExecutingFolder, Chr(92)))
            Dim AppFolder As String = Me.SelravioPath
            DllRegister = Nothing
            setOAPERUSERTLIBREG()
            If CommonFolder <> "" Then
                If Right(CommonFolder, 1) <> Chr(92) Then
                    CommonFolder = CommonFolder & Chr(92)
                End If
                CommonFolder = CommonFolder & "selravio\"
            End If
            If ExecutingFolder <> "" Then
                If Right(ExecutingFolder, 1) <> Chr(92) Then
                    ExecutingFolder = ExecutingFolder & Chr(92)
                End If
            End If
            If InStr(FileNamePath, Chr(92)) = 0 Then
                If File.Exists(CommonFolder & FileNamePath) = True Then FileNamePath = CommonFolder & FileNamePath
            End If
            If InStr(FileNamePath, Chr(92)) = 0 Then
                If File.Exists(AppFolder & FileNamePath) = True Then FileNamePath = AppFolder & FileNamePath
            End If
            If InStr(FileNamePath, Chr(92)) = 0 Then
                If File.Exists(ExecutingFolder & FileNamePath) = True Then FileNamePath = ExecutingFolder & FileNamePath
            End If

            If File.Exists(FileNamePath) Then
                MapHKCLasses2HKCU()
                OaEnablePerUserRegistration()
                Return (ApiInvoke(FileNamePath, "DllRegisterServer", GetType(DllSelfRegister)) = 0)
            Else
                Return DllRegister
            End If
        End Function

        ''' <summary>
        ''' Resolves bare names under Common Files\selravio, the install folder, then this assembly's
        ''' folder. It then loads the file, calls the export and frees the module. With no error
        ''' handler here, failures reach the caller.
        ''' </summary>
        Private Function ApiInvoke(ByVal FileNamePath As String, ByVal MethodName As String, ByVal DelegateFunctionType As Type) As Object

            Dim CommonFolder As String = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFiles)
            Dim ExecutingFolder As String = System.Reflection.Assembly.GetExecutingAssembly().Location
            ExecutingFolder = Left(ExecutingFolder, InStrRev(ExecutingFolder, Chr(92)))
            Dim AppFolder As String = Me.SelravioPath

            Dim Ret As Integer = Nothing
            Dim ModuleHandle As Integer = Nothing

            ApiInvoke = Nothing

            If CommonFolder <> "" Then
                If Right(CommonFolder, 1) <> Chr(92) Then
                    CommonFolder = CommonFolder & Chr(92)
                End If
                CommonFolder = CommonFolder & "selravio\"
            End If
            If ExecutingFolder <> "" Then
                If Right(ExecutingFolder, 1) <> Chr(92) Then
                    ExecutingFolder = ExecutingFolder & Chr(92)
                End If
            End If
            If InStr(FileNamePath, Chr(92)) = 0 Then
                If File.Exists(CommonFolder & FileNamePath) = True Then FileNamePath = CommonFolder & FileNamePath
            End If
            If InStr(FileNamePath, Chr(92)) = 0 Then
                If File.Exists(AppFolder & FileNamePath) = True Then FileNamePath = AppFolder & FileNamePath
            End If
            If InStr(FileNamePath, Chr(92)) = 0 Then
                If File.Exists(ExecutingFolder & FileNamePath) = True Then FileNamePath = ExecutingFolder & FileNamePath
            End If

            If File.Exists(FileNamePath) Then
                ModuleHandle = LoadLibrary(FileNamePath)
                Ret = GetProcAddress(ModuleHandle, MethodName)
                ApiInvoke = System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(Ret, DelegateFunctionType).DynamicInvoke()
                FreeLibrary(ModuleHandle)
                Return ApiInvoke
            Else
                Return ApiInvoke
            End If
        End Function

        ''' <summary>
        ''' Returns the install folder with a trailing backslash, taken from the first INSTALLDIR
        ''' found under the listed HKLM keys in this order. Only a found path is cached, so an empty
        ''' result repeats the lookup on every call.
        ''' </summary>
        Public ReadOnly Property SelravioPath() As String
            Get
                On Error Resume Next
                Dim PDFPath As String = ""
                If PDFPathCache <> "" And InStr(PDFPathCache, "\") > 0 Then
                    PDFPath = PDFPathCache
                    Return PDFPath
                End If
                ' The Integer constant converts to RegistryHive because the enum values equal the
                ' predefined handle values, here LocalMachine.
                If PDFPath = "" Then PDFPath = RegValue(HKEY_LOCAL_MACHINE, "Software\Selravio\PDF", "INSTALLDIR")
                If PDFPath = "" Then PDFPath = RegValue(HKEY_LOCAL_MACHINE, "Software\Selravio\CSP", "INSTALLDIR")
                If PDFPath = "" Then PDFPath = RegValue(HKEY_LOCAL_MACHINE, "Software\Selravio\Crypter", "INSTALLDIR")
                If PDFPath = "" Then PDFPath = RegValue(HKEY_LOCAL_MACHINE, "Software\Selravio\PDFViewer", "INSTALLDIR")
                If PDFPath = "" Then PDFPath = RegValue(HKEY_LOCAL_MACHINE, "Software\Selravio\PDFSaver", "INSTALLDIR")
                If PDFPath = "" Then PDFPath = RegValue(HKEY_LOCAL_MACHINE, "Software\Selravio\PDFSignator", "INSTALLDIR")
                If PDFPath <> "" Then
                    If Right(PDFPath, 1) <> Chr(92) Then
                        PDFPath = PDFPath & Chr(92)
                    End If
                    PDFPathCache = PDFPath
                End If
                Return PDFPath
            End Get
        End Property

        ''' <summary>
        ''' Returns the value as a string, or "" when the key or value is missing. An unknown hive
        ''' falls back to LocalMachine. A non-string value is converted implicitly, for example a
        ''' DWORD 5 becomes "5", and one that cannot convert lands in the Catch.
        ''' </summary>
        Public Function RegValue(ByVal Hive As Microsoft.Win32.RegistryHive, ByVal Key As String, ByVal ValueName As String, Optional ByRef ErrInfo As String = "") As String
            Dim Value As String = ""
            Dim Reg As RegistryKey
            Dim Hiv = CInt(Hive)
            Select Case Hiv
                Case RegistryHive.ClassesRoot
                    Reg = Registry.ClassesRoot
                Case RegistryHive.CurrentConfig
                    Reg = Registry.CurrentConfig
                Case RegistryHive.CurrentUser
                    Reg = Registry.CurrentUser
                Case RegistryHive.DynData
                    Reg = Registry.DynData
                Case RegistryHive.LocalMachine
                    Reg = Registry.LocalMachine
                Case RegistryHive.PerformanceData
                    Reg = Registry.PerformanceData
                Case RegistryHive.Users
                    Reg = Registry.Users
                Case Else
                    Reg = Registry.LocalMachine
            End Select
            Try
                Dim VReg As RegistryKey = Reg.OpenSubKey(Key)
                ' A missing key leaves Value empty without raising.
                If VReg Is Nothing = False Then Value = VReg.GetValue(ValueName)
            Catch ex As System.Exception
                ErrInfo = ex.Message
            Finally
                ' Runs on both paths. An empty value with no exception is reported through
                ' ErrInfo, so callers can tell "not found" from an error.
                If ErrInfo = "" And Value = "" Then
                    'error but no data 
                    ErrInfo = "No value found for requested registry key"
                End If
            End Try
            Return Value
        End Function

        ''' <summary>
        ''' Writes the helper server's per-user registration directly under HKCU\Software\Classes:
        ''' type library version keys, the class key with ProgID, LocalServer32, TypeLib and
        ''' VERSION, the ProgID key pointing back at the class id, and an interface key with its
        ''' proxy/stub ids.
        ''' </summary>
        Private Sub CreateOOPKeys()
            On Error Resume Next
            Dim Mainkey As RegistryKey
            Dim LowKey As RegistryKey
            Dim ExBrwsKey As RegistryKey
            setOAPERUSERTLIBREG()
            MapHKCLasses2HKCU()
            Mainkey = Registry.CurrentUser.OpenSubKey("Software", True)
            LowKey = Mainkey.CreateSubKey("Classes")
            ExBrwsKey = LowKey.CreateSubKey("TYPELIB")
            ExBrwsKey = LowKey.CreateSubKey("CLSID")
            ExBrwsKey = LowKey.CreateSubKey("CreateObject.COM")
            ExBrwsKey = LowKey.CreateSubKey("Interface")

            ' CreateSubKey first makes sure the key exists, so the writable OpenSubKey after it
            ' finds it.
            Mainkey = Registry.CurrentUser.CreateSubKey("Software\Classes\TYPELIB", RegistryKeyPermissionCheck.ReadWriteSubTree)
            Mainkey = Registry.CurrentUser.OpenSubKey("Software\Classes\TYPELIB", True)

            LowKey = Mainkey.CreateSubKey("{000204EF-0000-0000-C000-000000000046}", RegistryKeyPermissionCheck.ReadWriteSubTree)

            LowKey = Mainkey.OpenSubKey("{000204EF-0000-0000-C000-000000000046}", True)

            ExBrwsKey = LowKey.CreateSubKey("6.0", RegistryKeyPermissionCheck.ReadWriteSubTree)

            ExBrwsKey = LowKey.OpenSubKey("6.0", True)

            Dim o As RegistryKey = ExBrwsKey.CreateSubKey("9", RegistryKeyPermissionCheck.ReadWriteSubTree)
            o.Close()
            ExBrwsKey.Close()
            LowKey.Close()
            Mainkey.Close()

            Mainkey = Registry.CurrentUser.CreateSubKey("Software\Classes\TYPELIB", RegistryKeyPermissionCheck.ReadWriteSubTree)
            Mainkey = Registry.CurrentUser.OpenSubKey("Software\Classes\TYPELIB", True)

            LowKey = Mainkey.CreateSubKey("{EA544A21-C82D-11D1-A3E4-00A0C90AEA82}", RegistryKeyPermissionCheck.ReadWriteSubTree)

            LowKey = Mainkey.OpenSubKey("{EA544A21-C82D-11D1-A3E4-00A0C90AEA82}", True)

            ExBrwsKey = LowKey.CreateSubKey("6.0", RegistryKeyPermissionCheck.ReadWriteSubTree)

            ExBrwsKey = LowKey.OpenSubKey("6.0", True)

            o = ExBrwsKey.CreateSubKey("9", RegistryKeyPermissionCheck.ReadWriteSubTree)
            o.Close()
            ExBrwsKey.Close()
            LowKey.Close()
            Mainkey.Close()

            Mainkey = Registry.CurrentUser.CreateSubKey("Software\Classes\CLSID", RegistryKeyPermissionCheck.ReadWriteSubTree)
            Mainkey = Registry.CurrentUser.OpenSubKey("Software\Classes\CLSID", True)
            ' This class id and the CreateObject.COM\Clsid value below must be the same GUID, so
            ' that ProgID and class resolve to each other.
            LowKey = Mainkey.CreateSubKey("{2B1E35AB-4B85-4BD5-AA50-8F06D95817D0}", RegistryKeyPermissionCheck.ReadWriteSubTree)
            LowKey = Mainkey.OpenSubKey("{2B1E35AB-4B85-4BD5-AA50-8F06D95817D0}", True)
            LowKey.SetValue("", "CreateObject.COM")
            ExBrwsKey = LowKey.CreateSubKey("ProgID")
            ExBrwsKey = LowKey.OpenSubKey("ProgID")
            ExBrwsKey.SetValue("", "CreateObject.COM")
            ExBrwsKey.Close()
            ExBrwsKey = LowKey.CreateSubKey("LocalServer32")
            ExBrwsKey = LowKey.OpenSubKey("LocalServer32")
            ExBrwsKey.SetValue("", "C:\DOCUME~1\test\LOCALS~1\Temp\CreateObject.exe")
            ExBrwsKey.Close()

            ExBrwsKey = LowKey.CreateSubKey("TypeLib")
            ExBrwsKey = LowKey.OpenSubKey("TypeLib")
            ExBrwsKey.SetValue("", "{7F23D4D3-5EB9-4C93-A3DE-2EBA3EF72713}")
            ExBrwsKey.Close()

            ExBrwsKey = LowKey.CreateSubKey("VERSION")
            ExBrwsKey = LowKey.OpenSubKey("VERSION")
            ExBrwsKey.SetValue("", "1.0")
            ExBrwsKey.Close()

            ExBrwsKey.Close()
            LowKey.Close()
            Mainkey.Close()

            'PROGIDS for COM Objects:
            Mainkey = Registry.CurrentUser.CreateSubKey("Software\Classes", RegistryKeyPermissionCheck.ReadWriteSubTree)
            Mainkey = Registry.CurrentUser.OpenSubKey("Software\Classes", True)
            LowKey = Mainkey.CreateSubKey("CreateObject.COM", RegistryKeyPermissionCheck.ReadWriteSubTree)
            LowKey = Mainkey.OpenSubKey("CreateObject.COM", True)
            LowKey.SetValue("", "CreateObject.COM")
            ExBrwsKey = LowKey.CreateSubKey("Clsid")
            ExBrwsKey = LowKey.OpenSubKey("Clsid")
            ExBrwsKey.SetValue("", "{2B1E35AB-4B85-4BD5-AA50-8F06D95817D0}")
            ExBrwsKey.Close()
            LowKey.Close()
            Mainkey.Close()

            Mainkey = Registry.CurrentUser.CreateSubKey("Software\Classes", RegistryKeyPermissionCheck.ReadWriteSubTree)
            Mainkey = Registry.CurrentUser.OpenSubKey("Software\Classes", True)

            LowKey = Mainkey.CreateSubKey("Interface", RegistryKeyPermissionCheck.ReadWriteSubTree)

            LowKey = Mainkey.OpenSubKey("Interface", True)

            ExBrwsKey = LowKey.CreateSubKey("{DF81E824-F3A6-4B68-983F-CE4C80762751}")

            ExBrwsKey = LowKey.OpenSubKey("{DF81E824-F3A6-4B68-983F-CE4C80762751}")

            ExBrwsKey.SetValue("", "COM")

            o = ExBrwsKey.CreateSubKey("ProxyStubClsid")
            o = ExBrwsKey.OpenSubKey("ProxyStubClsid")
            o.SetValue("", "{00020424-0000-0000-C000-000000000046}")
            o.Close()

            o = ExBrwsKey.CreateSubKey("ProxyStubClsid32")
            o = ExBrwsKey.OpenSubKey("ProxyStubClsid32")
            o.SetValue("", "{00020424-0000-0000-C000-000000000046}")
            o.Close()

            ExBrwsKey.Close()
            LowKey.Close()
            Mainkey.Close()

        End Sub

        ''' <summary>
        ''' Returns the whole file as one string, or "" with the message in ErrInfo when it cannot
        ''' be read. An empty file and a read error therefore both give "". StreamReader detects a
        ''' byte order mark and otherwise reads UTF-8.
        ''' </summary>
        Public Function GetFileContents(ByVal FullPath As String, Optional ByRef ErrInfo As String = "") As String
            Dim strContents As String = ""
            Dim objReader As StreamReader
            Try
                objReader = New StreamReader(FullPath)
                Dim sLine As String = objReader.ReadToEnd()
                objReader.Close()
                strContents = sLine
            Catch Ex As Exception
                ErrInfo = Ex.Message
            End Try
            Return strContents
        End Function

        ''' <summary>
        ''' Overwrites the file with strData. Returns True only when the write and close both
        ''' finish.
        ''' </summary>
        Public Function SaveTextToFile(ByVal strData As String, ByVal FullPath As String, Optional ByVal ErrInfo As String = "") As Boolean
            Dim bAns As Boolean = False
            Dim objReader As StreamWriter
            Try
                objReader = New StreamWriter(FullPath)
                objReader.Write(strData)
                objReader.Close()
                bAns = True
            Catch Ex As Exception
                ErrInfo = Ex.Message
            End Try
            Return bAns
        End Function

        ''' <summary>
        ''' Extracts the helper exe to the temp folder and registers it under the user's classes key
        ''' from the embedded .vbr. Any value naming just the exe file is replaced by its temp path.
        ''' </summary>
        Public ReadOnly Property OOPHandler
            Get
                'should be used with caution . it may overwrite userdefined registry settings to get our exe to start
                On Error Resume Next
                ' Encoding.Default is the system ANSI code page, the same decoding Create_Object
                ' uses for the embedded .vbr.
                Dim StartKey As String = System.Text.Encoding.Default.GetString(My.Resources.CreateObjectvbr)
                Dim StartKeyB As Byte() = My.Resources.CreateObjectvbr
                Dim TempFolder As String = System.IO.Path.GetTempPath()
                If Right(TempFolder, 1) <> Chr(92) Then
                    TempFolder = TempFolder & Chr(92)
                End If
                Dim ExeReady As Boolean = WriteStaticOOPExe(TempFolder & "CreateObject.exe")

                If StartKey <> "" And ExeReady Then
                    Me.RegisterOOP_Exe(TempFolder & "CreateObject.exe", StartKey)
                End If

                Err.Clear()
            End Get

        End Property

        ''' <summary>
        ''' Writes the embedded exe only when the file is missing or differs byte for byte, then
        ''' re-reads it to confirm. A matching file that is running and locked is therefore not
        ''' rewritten. Returns True only when the file on disk equals the resource, and False on any
        ''' I/O failure.
        ''' </summary>
        Private Function WriteStaticOOPExe(ByVal FileNamePath As String) As Boolean
            Dim Expected As Byte() = My.Resources.CreateObjectexe
            Try
                If Not (File.Exists(FileNamePath) AndAlso System.Linq.Enumerable.SequenceEqual(File.ReadAllBytes(FileNamePath), Expected)) Then
                    File.WriteAllBytes(FileNamePath, Expected)
                End If
                Return System.Linq.Enumerable.SequenceEqual(File.ReadAllBytes(FileNamePath), Expected)
            Catch ex As System.Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Applies a .vbr file to HKCU. The first line must be non-empty, and the first two lines
        ''' are skipped. Each later line containing a backslash is read as "key = value" and written
        ''' as the key's default value. Returns True once any line reaches the write.
        ''' </summary>
        Private Function RegisterOOP_Exe(ByVal Path2exe As String, Optional ByVal VBRContent As String = "") As Boolean
            On Error Resume Next
            Dim i As Integer = 0
            Dim CachedLine As String = ""
            Dim CachedKey As String = ""
            Dim CachedValue As String = ""

            Dim RegKey As Microsoft.Win32.RegistryKey = Nothing
            setOAPERUSERTLIBREG()
            RegisterOOP_Exe = False

            If File.Exists(Path2exe) Then
                If VBRContent = "" Then
                    Dim FileNameVBR As String = Left(Path2exe, Len(Path2exe) - Len(Split(Path2exe, ".")(UBound(Split(Path2exe, "."))))) & "vbr"
                    If File.Exists(FileNameVBR) = True Then
                        VBRContent = Me.GetFileContents(FileNameVBR)
                    End If
                End If
                If VBRContent <> "" Then
                    Dim VBRLines() As String
                    ' CRLF is preferred, then LF, then CR. Stray CR or LF left in a line is
                    ' stripped again when the line is split.
                    If InStr(VBRContent, vbCrLf) > 0 Then
                        VBRLines = Split(VBRContent, vbCrLf)
                    ElseIf InStr(VBRContent, vbLf) > 0 Then
                        VBRLines = Split(VBRContent, vbLf)
                    Else
                        VBRLines = Split(VBRContent, vbCr)
                    End If
                    If VBRLines(0) <> "" Then
                        If Err.Number = 0 Then
                            ' Starting at index 2 skips the first two lines. A file with fewer
                            ' than three lines writes nothing.
                            For i = 2 To UBound(VBRLines)
                                If Err.Number = 0 Then
                                    CachedLine = ""
                                    CachedLine = VBRLines(i)
                                    If Err.Number = 0 Then
                                        If InStr(CachedLine, Chr(92)) > 0 Then
                                            ' A prefix is rewritten so all keys go under HKCU. For
                                            ' example "HKEY_CLASSES_ROOT\X.Y\Clsid = {...}"
                                            ' becomes key "Software\Classes\X.Y\Clsid".
                                            If Left(LCase(CachedLine), Len("HKEY_CLASSES_ROOT")) = LCase("HKEY_CLASSES_ROOT") Then
                                                CachedLine = "Software\Classes" & Right(CachedLine, Len(CachedLine) - (Len("HKEY_CLASSES_ROOT")))
                                            End If
                                            If Left(LCase(CachedLine), Len("HKEY_CURRENT_USER")) = LCase("HKEY_CURRENT_USER") Then
                                                CachedLine = Right(CachedLine, Len(CachedLine) - (Len("HKEY_CURRENT_USER")))
                                            End If
                                            CachedKey = ""
                                            CachedValue = ""

                                            ' Only the text before the first "=" is the key and
                                            ' the text up to the second "=" is the value. A line
                                            ' without "=" raises on index 1, the error is skipped,
                                            ' the value stays empty, and the line is ignored.
                                            CachedKey = Replace(Replace(Trim(Split(CachedLine, "=")(0)), vbLf, ""), vbCr, "")
                                            CachedValue = Replace(Replace(Trim(Split(CachedLine, "=")(1)), vbLf, ""), vbCr, "")
                                            ' Lines with an empty key or value are not written.
                                            If CachedKey <> "" And CachedValue <> "" Then
                                                RegKey = Registry.CurrentUser.CreateSubKey(CachedKey, RegistryKeyPermissionCheck.ReadWriteSubTree)
                                                RegKey.Flush()
                                                If CachedValue <> "" Then
                                                    If Not (Trim(LCase(CachedValue)) = Trim(LCase(Split(Path2exe, Chr(92))(UBound(Split(Path2exe, Chr(92))))))) Then GoTo NORealPath
                                                    'a value naming the exe alone is replaced by the full path of the exe
                                                    CachedValue = Trim(Path2exe)
NORealPath:
                                                    RegKey.SetValue("", CachedValue)
                                                    RegKey.Flush()
                                                    RegisterOOP_Exe = True
                                                End If
                                                RegKey.Flush()
                                                RegKey.Close()
                                            End If
                                        End If
                                    Else
                                        Exit For
                                    End If
                                    Err.Clear()
                                Else
                                    Exit For
                                End If


                            Next
                        End If
                    End If
                End If
            End If
            Err.Clear()
        End Function

    End Class
End Namespace
