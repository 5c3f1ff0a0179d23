'Visual Basic .NET
Imports System
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Diagnostics

Namespace GarleRio

    ' Purpose : Registers or unregisters a DCOM server stored in dll files
    '           like activex dll servers and activex exe servers

    <ComVisible(True)>
    Public Class RegCOMServer
        ''' <summary>
        ''' These are signatures for parameterless exports, called through QuickInvoke by name.
        ''' </summary>
        Private Delegate Function DllSelfRegister() As Integer
        Private Delegate Function OaEnablePerUserTLibRegistration() As Integer

        Private Const HKEY_CLASSES_ROOT As Integer = &H80000000
        Private Const HKEY_CURRENT_USER As Int32 = &H80000001
        Private Const HKEY_LOCAL_MACHINE As Integer = &H80000002
        Const KEY_QUERY_VALUE As Integer = 1
        Const KEY_READ As Integer = &H19
        Const KEY_ALL_ACCESS As Integer = &H3F
        Private Const ERROR_SUCCESS As Short = 0

        ''' <summary>
        ''' These values are passed as REGKIND to LoadTypeLibEx: default, register, or load without
        ''' registering.
        ''' </summary>
        Private Enum RegKind As Integer
            RegKind_Default = 0
            RegKind_Register = 1
            RegKind_None = 2
        End Enum

        Private Declare Function RegOverridePredefKey Lib "advapi32.dll" ( _
                    ByVal hkey As Integer, ByVal hnewKey As Integer) As Integer

        <DllImport("oleaut32.dll", CharSet:=CharSet.Unicode, PreserveSig:=False)>
        Private Shared Function LoadTypeLibEx(
                        ByVal strTypeLibName As String, ByVal regKind As RegKind,
                        <MarshalAs(UnmanagedType.Interface)> ByRef typeLib As Object) As Integer
        End Function

        Private Declare Ansi Function RegOpenKeyEx Lib "advapi32.dll" Alias "RegOpenKeyExA" ( _
            ByVal hKey As Integer,
            <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpSubKey As String,
            ByVal ulOptions As Integer,
            ByVal samDesired As Integer,
            ByRef phkResult As Integer) As Integer
        Private Declare Ansi Function RegCloseKey Lib "advapi32.dll" ( _
                ByVal hKey As Integer) As Integer

        Private Declare Unicode Function LoadTypeLib Lib "oleaut32.dll" ( _
                                ByVal szFile As String, _
                                ByRef TPpTypeLib As System.Runtime.InteropServices.ComTypes.ITypeLib _
                                                                ) As Integer
        Private Declare Unicode Function RegisterTypeLib Lib "oleaut32.dll" ( _
                        ByVal ptlib As System.Runtime.InteropServices.ComTypes.ITypeLib2, _
                        <MarshalAs(UnmanagedType.VBByRefStr)> ByRef szFullPath As String, _
                        <MarshalAs(UnmanagedType.VBByRefStr)> ByRef szHelpDir As String _
                                                        ) As Integer

        Private Declare Unicode Function UnRegisterTypeLib Lib "oleaut32.dll" ( _
                                ByRef LibID As Guid, _
                                ByVal nVerMajor As Short, _
                                ByVal nVerMinor As Short, _
                                ByVal lCID As Integer, _
            ByVal tSysKind As System.Runtime.InteropServices.ComTypes.SYSKIND) As Integer

        Private Declare Function FreeLibrary Lib "kernel32" ( _
                            ByVal hLibModule As IntPtr) As Integer


        Private Declare Function LoadLibrary Lib "kernel32" Alias "LoadLibraryA" ( _
        <MarshalAs(UnmanagedType.VBByRefStr)> ByVal lpLibFileName As String) As IntPtr

        Private Declare Function GetProcAddress Lib "kernel32" ( _
                        ByVal hModule As IntPtr, _
        <MarshalAs(UnmanagedType.VBByRefStr)> _
                        ByVal lpProcName As String) As IntPtr

        Private Declare Function CallWindowProc Lib "user32" Alias "CallWindowProcA" ( _
                            ByVal lpPrevWndFunc As IntPtr, _
                            ByVal hWnd As Integer, _
                            ByVal Msg As UInt32, _
                            ByVal wParam As System.UIntPtr, _
                            ByVal lParam As IntPtr) As Integer

        ' see http://www.aw-bc.com/samplechapter/0201379260.html
        ' f.e. Software\Classes
        Function MapHKCLasses2HKCU(Optional ByVal HKCUSubKey As String = "Software\Classes") As Boolean

            ' Redirects HKEY_CLASSES_ROOT for this process to HKCU\HKCUSubKey, so later COM
            ' registration writes land per user. The literal "null" (any case) removes the
            ' override instead, and an empty subkey means Software\Classes. Returns True only if
            ' RegOverridePredefKey returned 0.
            On Error Resume Next

            Dim hKey As Integer = 0
            Dim hOverride As Integer = 0
            Dim blnReturn As Boolean = False

            If HKCUSubKey = "" Then HKCUSubKey = "Software\Classes"

            If LCase(HKCUSubKey) = "null" Then
                ' un-override
                hOverride = RegOverridePredefKey(HKEY_CLASSES_ROOT, 0)
                RegCloseKey(hKey)
                If hOverride = 0 Then
                    ' success un-overriding HKEY_CLASSES_ROOT
                    blnReturn = True
                End If

            Else
                ' The environment flag is set before the override, so type library registration in
                ' this process follows the redirected classes root too.
                setOAPERUSERTLIBREG(False, False)
                ' override
                hOverride = RegOpenKeyEx(HKEY_CURRENT_USER,
                                             HKCUSubKey, 0,
                                             KEY_ALL_ACCESS, hKey)
                ' The override is attempted only when the open returned 0 and produced a handle.
                If Not hKey = 0 And hOverride = 0 Then
                    hOverride = RegOverridePredefKey(HKEY_CLASSES_ROOT, hKey)
                    ' The handle is closed whether or not the override succeeded. The override's
                    ' return code alone decides the result.
                    RegCloseKey(hKey)
                    If hOverride = 0 Then
                        ' success overriding HKEY_CLASSES_ROOT
                        blnReturn = True
                    End If
                End If
            End If

            Err.Clear()
            Return blnReturn


        End Function

        ''' <summary>
        ''' Sets OAPERUSERTLIBREG=1 for this process, and with ForAllProcesses also in the user's
        ''' environment. ForceIT rewrites it even when it is already "1". Returns True when the
        ''' process value reads back as "1".
        ''' </summary>
        Private Function setOAPERUSERTLIBREG(Optional ByVal ForAllProcesses As Boolean = False, Optional ForceIT As Boolean = False) As Boolean

            Dim CurrentValue As String = ""
            Dim OurValue As Boolean = False

            CurrentValue = Environment.GetEnvironmentVariable("OAPERUSERTLIBREG")


            If CurrentValue <> "1" Or ForceIT Then
                Environment.SetEnvironmentVariable("OAPERUSERTLIBREG", "1", EnvironmentVariableTarget.Process)
                If ForAllProcesses Then
                    Environment.SetEnvironmentVariable("OAPERUSERTLIBREG", "1", EnvironmentVariableTarget.User)
                End If
                CurrentValue = ""
                CurrentValue = Environment.GetEnvironmentVariable("OAPERUSERTLIBREG")
                If CurrentValue = "1" Then
                    OurValue = True
                End If
            Else
                OurValue = True
            End If

            Return OurValue

        End Function

        ''' <summary>
        ''' Registers or unregisters the type library in strFile after redirecting HKEY_CLASSES_ROOT
        ''' to HKCU\Software\Classes, and restores it before returning. Returns False when the file is
        ''' missing or a call returns nonzero.
        ''' </summary>
        Private Function RegisterTLib(ByVal strFile As String, ByVal bRegister As Boolean) As Boolean
            'Note: This will work for type libraries with no
            ' embedded path info, and will attempt to register
            ' in the PUBLIC. When used as private and NOT registered,
            ' in their default location, you will need to pass/append
            ' the PATH to these type libraries to your application
            ' the same way you would pass a connection string

            Dim nError As Integer
            Dim pszHelpPath As String
            Dim pLIBATTR As IntPtr
            Dim tLIBATTR As System.Runtime.InteropServices.ComTypes.TYPELIBATTR
            Dim pTypeLib As ITypeLib = Nothing
            Dim pTypeLib2 As ITypeLib2 = Nothing

            Dim bSuccess As Boolean = False
            On Error Resume Next

            setOAPERUSERTLIBREG(False, False)
            MapHKCLasses2HKCU("Software\Classes")

            If Not My.Computer.FileSystem.FileExists(strFile) Then
                ' Handle error
                bSuccess = False
                MapHKCLasses2HKCU("null")
                Return bSuccess
            End If


            'Load Type Library
            nError = LoadTypeLib(strFile, pTypeLib)
            pTypeLib2 = DirectCast(pTypeLib, ITypeLib2)
            'Check for success
            If (nError = 0) Then
                If bRegister Then
                    'Register TypeLibrary
                    pszHelpPath = Nothing
                    ' No help directory is registered along with the library.
                    nError = RegisterTypeLib(pTypeLib2, strFile, pszHelpPath)
                    If (nError = 0) Then
                        bSuccess = True
                    Else
                        bSuccess = False
                    End If
                Else
                    'UnRegister TypeLibrary
                    pTypeLib2.GetLibAttr(pLIBATTR)
                    ' PtrToStructure copies the attributes, so the values used below stay valid
                    ' after ReleaseTLibAttr.
                    tLIBATTR = CType(Marshal.PtrToStructure(
                          pLIBATTR, GetType(System.Runtime.InteropServices.ComTypes.TYPELIBATTR)), System.Runtime.InteropServices.ComTypes.TYPELIBATTR)
                    With tLIBATTR
                        ' Unregistering needs the exact libid, version, locale and platform. These
                        ' are read from the loaded library rather than taken from the caller.
                        nError = UnRegisterTypeLib(.guid, .wMajorVerNum, .wMinorVerNum, .lcid, .syskind)
                    End With
                    tLIBATTR = Nothing
                    ' Every GetLibAttr must be paired with ReleaseTLibAttr on the same pointer.
                    pTypeLib2.ReleaseTLibAttr(pLIBATTR)
                    If (nError = 0) Then
                        bSuccess = True
                    Else
                        bSuccess = False
                    End If
                End If
            Else
                bSuccess = False
            End If
            MapHKCLasses2HKCU("null")
            Return bSuccess
        End Function

        ''' <summary>
        ''' Calls oleaut32's OaEnablePerUserTLibRegistration by name at run time, so nothing is
        ''' bound to that export at load. The result is compared to 0 (S_OK).
        ''' </summary>
        Public Function OaEnablePerUserRegistration() As Boolean

            On Error Resume Next

            Dim ModuleName As String = "oleaut32.dll"
            Dim MethodName As String = "OaEnablePerUserTLibRegistration"
            Dim DelegateType As Type = GetType(OaEnablePerUserTLibRegistration)

            OaEnablePerUserRegistration = _
                Object.Equals(QuickInvoke(ModuleName, MethodName, DelegateType), 0)

        End Function


        ''' <summary>
        ''' Loads FileName, looks up MethodName and calls it with no arguments through a delegate of
        ''' DelegateFunctionType. Returns Nothing if the library or export is not found. The library
        ''' is freed right after the call.
        ''' </summary>
        Private Function QuickInvoke(ByVal FileName As String, ByVal MethodName As String, ByVal DelegateFunctionType As Type) As Object

            On Error Resume Next

            Dim FunctionPointer As IntPtr = IntPtr.Zero
            Dim DLLHandle As IntPtr = IntPtr.Zero

            DLLHandle = LoadLibrary(FileName)

            If Not DLLHandle = 0 Then
                FunctionPointer = GetProcAddress(DLLHandle, MethodName)
                If Not FunctionPointer = 0 Then
                    QuickInvoke = Marshal.GetDelegateForFunctionPointer(
                                            FunctionPointer,
                                            DelegateFunctionType
                                            ).DynamicInvoke()
                End If
                FreeLibrary(DLLHandle)
            End If

        End Function

        ''
        ' Purpose : Registers or unregister dll and activeX exe servers
        ' Inputs : - dllserverpath - the full path&filename to the activeX dll or exe server
        '            ex. "C:\Program Files\vb.net\MyDomCom.dll" or activex exe stored in sysystem32 folder
        '          - blnregister - TRUE to register or FALSE to unregister
        '          - RegisterGlobally - if TRUE will register to HKEY_CLASSES_ROOT registry or
        '                         if FALSE will override default registration and registers into HKEY_CURRENT_USER/software/classes
        ' Outputs : Boolean - TRUE - success
        '          - FALSE - failure
        Public Function RegisterServer(ByRef DllServerPath As String, ByRef bRegister As Boolean, Optional ByVal RegisterGlobally As Boolean = True) As Boolean

            Dim hModule As IntPtr
            Dim nError As Integer
            Dim bSuccess As Boolean
            Dim pCall As IntPtr
            ' Overriden tracks whether HKEY_CLASSES_ROOT was redirected. Every path that undoes
            ' the override also clears the flag, so it is undone only once.
            Dim Overriden As Boolean = False

            ' With RegisterGlobally False, the server's self-registration writes go to
            ' HKCU\Software\Classes instead of the machine-wide classes root.
            If RegisterGlobally = False Then
                MapHKCLasses2HKCU("Software\Classes")
                Overriden = True
            End If

            Try
                'Load DLL library
                hModule = LoadLibrary(DllServerPath)
                'Register or unregister dll?
                If bRegister Then
                    pCall = GetProcAddress(hModule, "DllRegisterServer")
                Else
                    pCall = GetProcAddress(hModule, "DllUnregisterServer")
                End If
                ' CallWindowProc is used to call the export pointer. Its return value is the
                ' server's HRESULT, and only 0 counts as success.
                nError = CallWindowProc(pCall, 0, 0, 0, 0)
                'Check for success
                If (nError = 0 And pCall <> IntPtr.Zero) Then
                    bSuccess = True 'success
                Else
                    bSuccess = False    'failure
                End If
                'exit funcion
                Return bSuccess
            Catch ex As Exception
                If Overriden Then
                    Overriden = False
                    MapHKCLasses2HKCU("null")
                End If
                Exit Try
            Finally
                ' Finally also runs after the Return inside Try, so the module is freed and the
                ' override undone before the caller gets the result.
                Try
                    ' Free the library
                    If Not hModule = 0 Then
                        FreeLibrary(hModule)
                    End If
                    If Overriden Then
                        Overriden = False
                        MapHKCLasses2HKCU("null")
                    End If
                Catch exFinallySubTry As Exception
                    If Overriden Then
                        Overriden = False
                        MapHKCLasses2HKCU("null")
                    End If
                    Exit Try
                End Try
            End Try
            ' This is reached only after the Catch path. By then the flag is already cleared, so
            ' the override is not undone twice.
            If Overriden Then
                Overriden = False
                MapHKCLasses2HKCU("null")
            End If
            Return bSuccess
        End Function

    End Class
End Namespace
