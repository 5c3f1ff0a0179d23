Option Explicit On

Namespace PKCS7Crypter
''' <summary>
''' Registers COM servers and type libraries, either machine-wide or for the current user by
''' pointing HKEY_CLASSES_ROOT at a subkey of HKEY_CURRENT_USER for this process.
''' </summary>
Public Class RegCOMServer

#Region "Declarations"
	Private Const HKEY_CLASSES_ROOT As Integer = &H80000000
	Private Const HKEY_CURRENT_USER As Integer = &H80000001
	Private Const HKEY_LOCAL_MACHINE As Integer = &H80000002

	Private Declare Function RegOverridePredefKey Lib "advapi32.dll" _
		(ByVal hkey As Integer, ByVal hnewKey As Integer) As Integer

	Private Enum RegKind
		RegKind_Default = 0
		RegKind_Register = 1
		RegKind_None = 2
	End Enum

	<System.Runtime.InteropServices.DllImport("oleaut32.dll", EntryPoint:="LoadTypeLibEx", _
		CharSet:=System.Runtime.InteropServices.CharSet.Unicode, PreserveSig:=False)> _
	Private Shared Function LoadTypeLibEx(ByVal strTypeLibName As String, _
		ByVal regKind As RegKind, _
		<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface _
		)> ByRef typeLib As Object) As Integer
	End Function

	Private Const KEY_QUERY_VALUE As Integer = &H1, KEY_READ As Integer = &H19, KEY_ALL_ACCESS As Integer = &H3F
	Private Const ERROR_SUCCESS As Short = 0

	Private Declare Function RegOpenKeyEx Lib "advapi32.dll" _
		Alias "RegOpenKeyExA" _
		(ByVal hKey As Integer, _
		ByVal lpSubKey As String, _
		ByVal ulOptions As Integer, _
		ByVal samDesired As Integer, _
		ByRef phkResult As Integer) As Integer

	Private Declare Function RegCloseKey Lib "advapi32.dll" _
		(ByVal hKey As Integer) As Integer

	Private Declare Unicode Function LoadTypeLib Lib "oleaut32.dll" _
		(ByVal szFile As String, _
		ByRef TPpTypeLib As System.Runtime.InteropServices.ComTypes.ITypeLib) As Integer

	Private Declare Unicode Function RegisterTypeLib Lib "oleaut32.dll" _
		(ByVal ptlib As System.Runtime.InteropServices.ComTypes.ITypeLib2, _
		ByVal szFullPath As String, _
		ByVal szHelpDir As String) As Integer

	Private Declare Unicode Function UnRegisterTypeLib Lib "oleaut32.dll" _
		(ByRef LibID As System.Guid, _
		ByVal nVerMajor As Short, _
		ByVal nVerMinor As Short, _
		ByVal lCID As Integer, _
		ByVal tSysKind As System.Runtime.InteropServices.ComTypes.SYSKIND) As Integer

	Private Declare Function FreeLibrary Lib "kernel32" _
		Alias "FreeLibrary" _
		(ByVal hLibModule As IntPtr) As Integer

#End Region

#Region "Windows API"

	Private Declare Function LoadLibrary Lib "kernel32" _
		Alias "LoadLibraryA" _
		(ByVal lpLibFileName As String) As IntPtr
	Private Declare Function GetProcAddress Lib "kernel32" _
		Alias "GetProcAddress" _
		(ByVal hModule As IntPtr, _
		ByVal lpProcName As String) As IntPtr
	Private Declare Function CallWindowProc Lib "user32" _
		Alias "CallWindowProcA" _
		(ByVal lpPrevWndFunc As IntPtr, _
		ByVal hWnd As Integer, _
		ByVal Msg As UInteger, _
		ByVal wParam As UIntPtr, _
		ByVal lParam As IntPtr) As Integer

#End Region

#Region "Delegates"

	Private Delegate Function DllSelfRegister() As Integer
	Private Delegate Function OaEnablePerUserTLibRegistration() As Integer

#End Region

	''' <summary>
	''' Redirects HKEY_CLASSES_ROOT in this process to the given HKCU subkey. An empty subkey falls
	''' back to "Software\Classes", and "null" in any letter case restores the default mapping.
	''' Returns True only if RegOverridePredefKey succeeded.
	''' </summary>
	Public Function MapHKCLasses2HKCU(Optional ByVal HKCUSubKey As String = "Software\Classes") As Boolean
		On Error Resume Next
		Dim lReturn As Integer = (0)
		Dim hKey As Integer = 0
		Dim bReturn As Boolean = False

		If HKCUSubKey = "" Then
			HKCUSubKey = "Software\Classes"
		End If
		If LCase(HKCUSubKey) = "null" Then
			' Passing 0 as the new key removes the override.
			lReturn = RegOverridePredefKey(HKEY_CLASSES_ROOT, (0))
			Call RegCloseKey(hKey)
			If lReturn = ERROR_SUCCESS Then
				bReturn = True
			End If
		Else
			' The OAPERUSERTLIBREG variable is set for this process before the redirection.
			Call setOAPERUSERTLIBREG()
			lReturn = RegOpenKeyEx(HKEY_CURRENT_USER, HKCUSubKey, (0), KEY_ALL_ACCESS, hKey)
			' The override is applied only when the key opened and a handle came back.
			If (hKey <> 0) And (lReturn = ERROR_SUCCESS) Then
				lReturn = RegOverridePredefKey(HKEY_CLASSES_ROOT, hKey)
				Call RegCloseKey(hKey)
				If lReturn = ERROR_SUCCESS Then
					bReturn = True
				End If
			End If
		End If
		Err.Clear()
		Return bReturn
	End Function

	''' <summary>
	''' Writes "1" only when the variable is not already "1", or when ForceIT is set.
	''' ForAllProcesses also stores it in the user environment. Returns True if the process variable
	''' reads back as "1".
	''' </summary>
	Private Function setOAPERUSERTLIBREG(Optional ByVal ForAllProcesses As Boolean = False, _
	  Optional ByVal ForceIT As Boolean = False) As Boolean
		Dim ret As Boolean = False
		Dim temp As String = ""

		temp = Environment.GetEnvironmentVariable("OAPERUSERTLIBREG")
		If temp <> "1" Or ForceIT Then
			Environment.SetEnvironmentVariable("OAPERUSERTLIBREG", "1", EnvironmentVariableTarget.Process)
			If (ForAllProcesses) Then
				Environment.SetEnvironmentVariable("OAPERUSERTLIBREG", "1", EnvironmentVariableTarget.User)
			End If

			temp = ""
			temp = Environment.GetEnvironmentVariable("OAPERUSERTLIBREG")
			If temp = "1" Then
				ret = (True)
			End If
		Else
			ret = (True)
		End If
		Return ret
	End Function

	''' <summary>
	''' Returns False if the file is missing, the library cannot be loaded, or the registry call
	''' fails. HKEY_CLASSES_ROOT is redirected to the current user before loading and restored before
	''' returning.
	''' </summary>
	Private Function RegisterTLib(ByVal strFile As String, _
	  ByVal bRegister As Boolean) As Boolean
		Dim TPLib As System.Runtime.InteropServices.ComTypes.ITypeLib2 = Nothing
		On Error Resume Next
		setOAPERUSERTLIBREG(False, False)
		MapHKCLasses2HKCU()
		If My.Computer.FileSystem.FileExists(strFile) = False Then
			MapHKCLasses2HKCU("null")
			Return False
		End If

		Dim lResult As Integer = LoadTypeLib(strFile, TPLib)
		Select Case True
			Case lResult = 0
				Dim lRegResult As Integer = 0
				If bRegister Then
					lRegResult = RegisterTypeLib(TPLib, strFile, Nothing)
					MapHKCLasses2HKCU("null")
					If lRegResult = 0 Then
						Return True
					Else
						Return False
					End If
				Else
					Dim plibattr As System.IntPtr
					Call TPLib.GetLibAttr(plibattr)
					'assign the address to the TYPELIBATTR structure
					Dim TLibAttr As System.Runtime.InteropServices.ComTypes.TYPELIBATTR = _
					 CType(System.Runtime.InteropServices.Marshal.PtrToStructure(plibattr, _
					 GetType(System.Runtime.InteropServices.ComTypes.TYPELIBATTR)),  _
					 System.Runtime.InteropServices.ComTypes.TYPELIBATTR)

					' GUID, version, LCID and SYSKIND come from the library itself, so the file
					' must be present to unregister it.
					lRegResult = UnRegisterTypeLib(TLibAttr.guid, TLibAttr.wMajorVerNum, _
					 TLibAttr.wMinorVerNum, TLibAttr.lcid, TLibAttr.syskind)
					MapHKCLasses2HKCU("null")
					TLibAttr = Nothing

					' The attribute block belongs to the type library and has to be handed back
					' once it has been read.
					Call TPLib.ReleaseTLibAttr(plibattr)
					If lRegResult = 0 Then
						Return True
					Else
						Return False
					End If
				End If
			Case Else
				MapHKCLasses2HKCU("null")
				Return False
		End Select
	End Function

	Public Function OaEnablePerUserRegistration() As Boolean
		On Error Resume Next
		Dim [lib] As String = "oleaut32.dll"
		Return Object.Equals(QuickInvoke([lib], "OaEnablePerUserTLibRegistration", _
		  GetType(OaEnablePerUserTLibRegistration)), 0)
	End Function

	''' <summary>
	''' Returns Nothing if the library cannot be loaded or the export is not found. The module is
	''' freed right after the call, so nothing returned may point into it.
	''' </summary>
	Private Function QuickInvoke(ByVal FileName As String, _
	  ByVal MethodName As String, _
	  ByVal DelegateFunctionType As System.Type) As Object
		On Error Resume Next
		Dim iFuncAddr As IntPtr = IntPtr.Zero
		Dim iLibAddr As IntPtr = IntPtr.Zero
		Dim oReturn As Object = Nothing

		iLibAddr = LoadLibrary(FileName)
		If iLibAddr = 0 Then
			Return oReturn
		End If

		iFuncAddr = GetProcAddress(iLibAddr, MethodName)
		If (iFuncAddr <> 0) Then
			oReturn = System.Runtime.InteropServices.Marshal.  _
			GetDelegateForFunctionPointer(iFuncAddr, DelegateFunctionType).  _
			DynamicInvoke(New Object() {})
		End If

		FreeLibrary(iLibAddr)
		Return oReturn
	End Function

	''' <summary>
	''' Calls DllRegisterServer or DllUnregisterServer of the given DLL. Returns True when the
	''' export returns 0. When RegisterGlobally is False, the classes root is redirected to HKCU for
	''' the call and restored afterwards.
	''' </summary>
	Public Function RegisterServer(ByRef DllServerPath As String, _
	  ByRef bRegister As Boolean, _
	  Optional ByVal RegisterGlobally As Boolean = True _
	  ) As Boolean
		Dim DllHandle As IntPtr
		Dim regfunction As IntPtr
		Dim regfuncname As String
		Dim ret As Integer

		' Tracks the pending restore. Each restore clears it first, so "null" is applied only
		' once.
		Dim MappedHKCU As Boolean = False
		If RegisterGlobally = False Then
			MapHKCLasses2HKCU()
			MappedHKCU = True
		End If

		Try
			DllHandle = LoadLibrary(DllServerPath)
			If bRegister Then
				regfuncname = "DllRegisterServer"
			Else
				regfuncname = "DllUnregisterServer"
			End If

			regfunction = GetProcAddress(DllHandle, regfuncname)
			' The export's address goes through CallWindowProc. The entry points take no
			' arguments, and 0 means success.
			ret = CallWindowProc(regfunction, 0, 0, 0, 0) 'here Di Dll is registriert oder entfernt
			If ret = 0 And regfunction <> IntPtr.Zero Then
				RegisterServer = True
			Else
				RegisterServer = False
			End If
		Catch ex As Exception
			If MappedHKCU Then
				MappedHKCU = False
				MapHKCLasses2HKCU("null")
			End If
		Finally
			Try
				' A handle of 0 means LoadLibrary failed, so there is nothing to free.
				If DllHandle <> IntPtr.Zero Then
					FreeLibrary(DllHandle)
				End If

				If MappedHKCU Then
					MappedHKCU = False
					MapHKCLasses2HKCU("null")
				End If
			Catch ex As Exception
				If MappedHKCU Then
					MappedHKCU = False
					MapHKCLasses2HKCU("null")
				End If
			End Try
		End Try

		If MappedHKCU Then
			MappedHKCU = False
			MapHKCLasses2HKCU("null")
		End If

	End Function


End Class
End Namespace
