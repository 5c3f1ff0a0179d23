' Registers and unregisters COM DLL servers and type libraries, either machine-wide or per user by
' redirecting HKEY_CLASSES_ROOT to a subkey of HKEY_CURRENT_USER with RegOverridePredefKey.
' MapHKCLasses2HKCU installs that redirection, or removes it when given "null". The redirection
' applies to the whole process until it is removed, so RegisterTLib and the per-user path of
' RegisterServer follow the order map, register, unmap. setOAPERUSERTLIBREG sets the
' OAPERUSERTLIBREG environment variable before a mapping is made. QuickInvoke and RegisterServer
' resolve native exports at run time with LoadLibrary and GetProcAddress and call them with no
' arguments.
Option Explicit On
Option Strict Off

Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices.ComTypes

Namespace Licensing
Public Class RegCOMServer
    'HKEY_CLASSES_ROOT = (HKEY_LOCAL_MACHINE\Software\Classes) OR
    'HKEY_CLASSES_ROOT = (HKEY_CURRENT_USER\Software\Classes))
    Private Const HKEY_CLASSES_ROOT As Int32 = -2147483648    ' HKEY_CLASSES_ROOT
    Private Const HKEY_CURRENT_USER = -2147483647 '&H80000001
    Private Const HKEY_LOCAL_MACHINE = -2147483646 '&H80000002
    Private Const KEY_QUERY_VALUE = &H1

    'Allows Read Access to Registry Branch
    Private Const KEY_READ = &H19

    'Allows All Access to Registry Branch
    ' Used when needed to edit a registry database
    Private Const KEY_ALL_ACCESS = &H3F

    'Returns Success when a Function Successfully executes
    Private Const ERROR_SUCCESS As Int16 = 0

    ''' <summary>
    ''' This is the signature of a parameterless native export that returns an Int32 status, for use
    ''' with GetDelegateForFunctionPointer.
    ''' </summary>
    Private Delegate Function DllSelfRegister() As Integer

    Private Delegate Function OaEnablePerUserTLibRegistration() As Integer

    'set the HKCU up, but after the specified key only!!!
    'HKCUSubKey could be: "Software\Classes\"
    'HKCUSubKey could be: "" -> same as above
    ''' <param name="HKCUSubKey">"Null" -> deactivates the pointing to HKCU AND sets back the original value for "COM on HKCU"...</param>
    Public Function MapHKCLasses2HKCU(Optional ByVal HKCUSubKey As String = "Software\Classes") As Boolean

        'override default HKEY_CLASSES_ROOT mapping

        On Error Resume Next
        ' Returns True only when RegOverridePredefKey reports success. Failures from the other
        ' calls are swallowed by On Error Resume Next.
        Dim hkResult As Int32
        Dim ReturnValue As Int32
        Dim bRetorno As Boolean = False

        If HKCUSubKey = "" Then HKCUSubKey = "Software\Classes"

        ' "null" is matched case-insensitively, and passing 0 as the new key removes the override
        ' so HKEY_CLASSES_ROOT returns to its default mapping.
        If LCase(HKCUSubKey) = "null" Then '//remove remapping to HKEY_CURRENT_USER

            ReturnValue = RegOverridePredefKey(HKEY_CLASSES_ROOT, 0)
            '*? will reset HKEY_...
            Call RegCloseKey(hkResult)
            If ReturnValue = ERROR_SUCCESS Then bRetorno = True

        Else

            ' The environment variable is set before the override, so type-library registration
            ' made during the mapping also targets the per-user location.
            Call setOAPERUSERTLIBREG(False, False)

            ' The key is opened with full access because it becomes the target for the
            ' registrations that follow. If the subkey does not exist, no override is made and the
            ' result stays False.
            ReturnValue = RegOpenKeyEx(HKEY_CURRENT_USER, HKCUSubKey, 0, KEY_ALL_ACCESS, hkResult)

            If hkResult <> 0 And ReturnValue = ERROR_SUCCESS Then
                'we got a valid (opened) key-handle(!) from code above; means we
                'found this subkey in HKEY_CURRENT_USER

                'remap the HKEY_CLASSES_ROOT to "HKEY_CURRENT_USER\<HKCUSubKey.." (- e.g. to use with a COM-registration)
                ReturnValue = RegOverridePredefKey(HKEY_CLASSES_ROOT, hkResult)
                '*? MUST BE UNDONE within the application to set them back to a NORMAL state
                Call RegCloseKey(hkResult)
                If ReturnValue = ERROR_SUCCESS Then bRetorno = True

            End If
        End If

        Err.Clear() '; ignore error (from RegOpenKeyEx...)

        Return bRetorno

    End Function

    ''' <summary>
    ''' Sets OAPERUSERTLIBREG to "1" for this process, and also at user scope when ForAllProcesses
    ''' is set. It is skipped when the value is already "1" unless ForceIT is set. The result is
    ''' True when the process value reads "1" afterwards.
    ''' </summary>
    Private Function setOAPERUSERTLIBREG(Optional ByVal ForAllProcesses As Boolean = False, Optional ByVal ForceIT As Boolean = False) As Boolean
        Dim strTLibVar As String = ""
        Dim bRetorno As Boolean = False

        strTLibVar = System.Environment.GetEnvironmentVariable("OAPERUSERTLIBREG")

        If strTLibVar <> "1" Or ForceIT Then
            System.Environment.SetEnvironmentVariable("OAPERUSERTLIBREG", "1", EnvironmentVariableTarget.Process)
            If ForAllProcesses Then System.Environment.SetEnvironmentVariable("OAPERUSERTLIBREG", "1", EnvironmentVariableTarget.User)

            strTLibVar = ""
            strTLibVar = System.Environment.GetEnvironmentVariable("OAPERUSERTLIBREG")

            If strTLibVar = "1" Then bRetorno = True
        Else
            bRetorno = True
        End If

        Return bRetorno

    End Function

    ''' <summary>
    ''' Loads the type library and either registers it or unregisters it by the identity read from
    ''' its attributes, all while HKEY_CLASSES_ROOT points to HKCU. Every exit path calls
    ''' MapHKCLasses2HKCU("null") to remove the override.
    ''' </summary>
    Private Function RegisterTLib(ByVal strFile As String, ByVal bRegister As Boolean) As Boolean

        Dim objTLib As System.Runtime.InteropServices.ComTypes.ITypeLib2 = Nothing
        Dim varResult As Integer
        Dim ptrLibraryAttr As IntPtr

        Dim objLibraryAttr As ComTypes.TYPELIBATTR

        On Error Resume Next
        ' Make sure OAPERUSERTLIBREG environment variable is set
        Call setOAPERUSERTLIBREG(False, False)

        Call MapHKCLasses2HKCU("Software\Classes")

        ' A missing file removes the override before the early exit, so the process is not left
        ' redirected.
        If Not My.Computer.FileSystem.FileExists(strFile) Then
            RegisterTLib = False
            Call MapHKCLasses2HKCU("null")
            Exit Function
        End If

        ' A nonzero HRESULT from LoadTypeLib skips both branches and gives False.
        varResult = LoadTypeLib(strFile, objTLib)

        If (varResult = 0) Then

            If (bRegister) Then

                varResult = RegisterTypeLib(objTLib, strFile, Nothing)

                If (varResult = 0) Then
                    RegisterTLib = True
                Else
                    RegisterTLib = False
                End If

            Else

                ' No UCOMITypeLib.UnRegisterTypeLib, but we can get the
                ' TLIBATTR, and call UnRegisterTypeLib

                ' UnRegisterTypeLib needs the GUID, VersionMajor, and VersionMinor
                ' AND, optionally the LCID and Platform

                objTLib.GetLibAttr(ptrLibraryAttr)

                ' The native TYPELIBATTR is copied into a managed structure first, because
                ' ReleaseTLibAttr frees the pointer once the GUID, version, LCID and SYSKIND have
                ' been read.
                objLibraryAttr = CType(PtrToStructure(ptrLibraryAttr, GetType(ComTypes.TYPELIBATTR)), ComTypes.TYPELIBATTR)

                varResult = UnRegisterTypeLib(objLibraryAttr.guid, objLibraryAttr.wMajorVerNum, _
                                              objLibraryAttr.wMinorVerNum, objLibraryAttr.lcid, objLibraryAttr.syskind)

                objLibraryAttr = Nothing

                objTLib.ReleaseTLibAttr(ptrLibraryAttr)

                If (varResult = 0) Then
                    RegisterTLib = True
                Else
                    RegisterTLib = False

                End If

            End If

        Else

            RegisterTLib = False

        End If
        Call MapHKCLasses2HKCU("null")

    End Function

    Public Function OaEnablePerUserRegistration() As Boolean

        On Error Resume Next
        Const ModuleName As String = "oleaut32.dll"

        ' Returns True only when the export returns 0. If the DLL or the export cannot be found,
        ' QuickInvoke returns Nothing, and Object.Equals(Nothing, 0) is False.
        Return Object.Equals(QuickInvoke(ModuleName, "OaEnablePerUserTLibRegistration", GetType(OaEnablePerUserTLibRegistration)), 0)

    End Function

    ''' <summary>
    ''' Loads the module, calls the named parameterless export through a delegate of the given type,
    ''' and frees the module again. Returns Nothing if either lookup fails.
    ''' </summary>
    Private Function QuickInvoke(ByVal FileName As String, ByVal MethodName As String, ByVal DelegateFunctionType As System.Type) As Object

        On Error Resume Next
        Dim FunctionPointer As IntPtr = IntPtr.Zero
        Dim DLLHandle As IntPtr = IntPtr.Zero
        Dim objReturnValue As Object = Nothing

        DLLHandle = LoadLibrary(FileName)

        ' With Option Strict Off, comparing the IntPtr with 0 tests for a failed load or a failed
        ' export lookup.
        If Not (DLLHandle = 0) Then

            FunctionPointer = GetProcAddress(DLLHandle, MethodName)

            If Not (FunctionPointer = 0) Then
                objReturnValue = GetDelegateForFunctionPointer(FunctionPointer, DelegateFunctionType).DynamicInvoke(New Object() {})
            End If

            FreeLibrary(DLLHandle)

        End If

        Return objReturnValue

    End Function

#Region "vb6 API_s"

    ''' <summary>
    ''' The RegKind values are passed to LoadTypeLibEx and choose whether loading also registers the
    ''' library.
    ''' </summary>
    Private Enum RegKind As Integer
        RegKind_Default = 0
        RegKind_Register = 1
        RegKind_None = 2
    End Enum

    <DllImport("oleaut32.dll", CharSet:=CharSet.Unicode, PreserveSig:=False)> _
    Private Shared Function LoadTypeLibEx(ByVal strTypeLibName As String, _
                                 ByVal regKind As RegKind, _
                                  <MarshalAs(UnmanagedType.Interface)> ByRef typeLib As Object) As Integer
    End Function
#End Region

#Region "vb6 API_s"

    'Redirect a predefined registry key
    <DllImport("advapi32.dll", SetLastError:=True)> _
    Private Shared Function RegOverridePredefKey(ByVal hkey As Int32, ByVal hnewKey As Int32) As Int32
    End Function

    ' http://msdn2.microsoft.com/en-us/library/ms724836.aspx
    'Open a Registry Key
    Private Declare Function RegOpenKeyEx Lib "advapi32.dll" Alias "RegOpenKeyExA" _
    (ByVal hKey As Int32, _
    ByVal lpSubKey As String, _
    ByVal ulOptions As Int32, _
    ByVal samDesired As Int32, _
    ByRef phkResult As Int32) As Int32

    'close registry
    Private Declare Function RegCloseKey Lib "advapi32.dll" (ByVal hKey As Int32) As Int32

    ''' <summary>
    ''' LoadTypeLib, RegisterTypeLib and UnRegisterTypeLib return an HRESULT, and the callers treat
    ''' 0 as success.
    ''' </summary>
    Private Declare Unicode Function LoadTypeLib Lib "oleaut32.dll" Alias "LoadTypeLib" (ByVal szFile As String, ByRef TPpTypeLib As ITypeLib) As Integer

    Private Declare Unicode Function RegisterTypeLib Lib "oleaut32.dll" _
        (ByVal ptlib As ITypeLib2, ByVal szFullPath As String, ByVal szHelpDir As String) As Integer

    'HRESULT OLEAPI UnRegisterTypeLib(
    ' REFGUID libID,
    ' WORD wVerMajor,
    ' WORD wVerMinor,
    ' LCID lcid,
    ' SYSKIND syskind
    ');
    Private Declare Unicode Function UnRegisterTypeLib Lib "oleaut32.dll" _
                    (ByRef LibID As System.Guid, ByVal nVerMajor As Short, _
                    ByVal nVerMinor As Short, ByVal lCID As Integer, _
                    ByVal tSysKind As ComTypes.SYSKIND) As Integer

    Private Declare Function FreeLibrary Lib "kernel32" (ByVal hLibModule As IntPtr) As Int32

    'LoadLibrary
    Private Declare Function LoadLibrary Lib "kernel32" Alias "LoadLibraryA" (ByVal lpLibFileName As String) As IntPtr

    'GetProcAddress Calls the same named function in the API
    Private Declare Function GetProcAddress Lib "kernel32" (ByVal hModule As IntPtr, ByVal lpProcName As String) As IntPtr

    Private Declare Function CallWindowProc Lib "user32" Alias "CallWindowProcA" (ByVal lpPrevWndFunc As IntPtr, ByVal hWnd As Int32, ByVal Msg As UInt32, ByVal wParam As UIntPtr, ByVal lParam As IntPtr) As Int32

#End Region

    ''' <summary>
    ''' Loads the DLL, finds DllRegisterServer or DllUnregisterServer, and calls it. Returns True
    ''' when the export returns 0. When RegisterGlobally is False, HKEY_CLASSES_ROOT is mapped to
    ''' HKCU first, and the Finally block removes the mapping on every path.
    ''' </summary>
    Public Function RegisterServer(ByRef DllServerPath As String, ByRef bRegister As Boolean, Optional ByVal RegisterGlobally As Boolean = True) As Boolean

        Dim lonLibHandle As IntPtr
        Dim lonProcAddress As IntPtr
        Dim MappedHKCU As Boolean = False

        If Not (RegisterGlobally) Then
            'local - so use the HKCU-
            MapHKCLasses2HKCU("Software\Classes")
            MappedHKCU = True
        End If

        Try

            lonLibHandle = LoadLibrary(DllServerPath)

            If bRegister Then
                lonProcAddress = GetProcAddress(lonLibHandle, "DllRegisterServer")
            Else
                lonProcAddress = GetProcAddress(lonLibHandle, "DllUnregisterServer")
            End If

            ' AndAlso skips the call when the export was not found. CallWindowProc runs the
            ' function pointer with all arguments zero and returns the export's result.
            If lonProcAddress <> IntPtr.Zero AndAlso CallWindowProc(lonProcAddress, 0, 0, 0, 0) = 0 Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            ' The flag is cleared before unmapping, so the Finally block does not remove the
            ' override a second time.
            If MappedHKCU = True Then
                MappedHKCU = False
                MapHKCLasses2HKCU("null")
            End If
        Finally
            Try
                ' A zero handle means LoadLibrary failed, so there is no module to free.
                If Not (lonLibHandle = 0) Then
                    FreeLibrary(lonLibHandle)
                End If
                If MappedHKCU = True Then
                    MappedHKCU = False
                    MapHKCLasses2HKCU("null")
                End If
            Catch ex As Exception
                If MappedHKCU = True Then
                    MappedHKCU = False
                    MapHKCLasses2HKCU("null")
                End If
            End Try
        End Try

        ' This point is reached only after the Catch; the function then returns False, the Boolean
        ' default.
        If MappedHKCU = True Then
            MappedHKCU = False
            MapHKCLasses2HKCU("null")
        End If

    End Function

End Class
End Namespace
