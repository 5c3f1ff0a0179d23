Option Explicit On
Option Strict On

Imports System.Collections.Specialized, System.Drawing, System.Net, System.Security.Cryptography, System.Security.Cryptography.Pkcs, System.Security.Cryptography.X509Certificates, System.Text, System.Threading

Namespace PKCS7Crypter
''' <summary>
''' Wrappers around PlainHelper and StringModule. Errors are swallowed, and a failing call yields
''' the type's default: Nothing, 0 or False.
''' </summary>
Public Class PlainHelperThreadSafe
	Public Shared Function GenerateMD5_HEX(ByVal strSource As String) As String
		Err.Clear()
		Return PlainHelper.GenerateMD5_HEX(strSource)
	End Function

	Public Shared ReadOnly Property IsNumberChar(ByVal ToCheck As Char) As Boolean
		Get
			On Error Resume Next
			Return PlainHelper.IsNumberChar(ToCheck)
		End Get
	End Property

	Public Shared ReadOnly Property IsElevated() As Boolean
		Get
			On Error Resume Next
			Return PlainHelper.IsElevated
		End Get
	End Property

	Public Shared Sub WriteEventLog(ByVal Value As String, Optional ByVal AModule As String = "Selravio", Optional ByVal EType As System.Diagnostics.EventLogEntryType = EventLogEntryType.Information, Optional ByVal EventID As Integer = 0)
		On Error Resume Next
		' The managed thread id is prefixed so that entries from different threads can be told
		' apart.
		PlainHelper.WriteEventLog(CStr(Thread.CurrentThread.ManagedThreadId) & ": " & Value, AModule, EType, EventID)
		Err.Clear()
	End Sub

	''' <summary>
	''' Blank text is never written. Other text is written only for EventID below 1000, for 5011,
	''' 5050, 9001 or 9002, or when it contains "Procsessing took" in any case. Entries are prefixed
	''' with process id and thread id under source "Selravio".
	''' </summary>
	Public Shared Sub WriteEventLog4Solar(ByVal Value As String, Optional ByVal EventID As Integer = 0)
		On Error Resume Next
		Dim HasToWrite As Boolean = False
		If Trim(Value) = "" Then
		Else
			If EventID < 1000 Then
				HasToWrite = True
			End If
			If EventID = 5011 Then
				HasToWrite = True
			End If
			If InStr(LCase(Value), LCase("Procsessing took")) > 0 Then
				HasToWrite = True
			End If
			If EventID = 9001 Then
				HasToWrite = True
			End If
			If EventID = 9002 Then
				HasToWrite = True
			End If
			If EventID = 5050 Then
				HasToWrite = True
			End If
			If HasToWrite Then
				PlainHelper.WriteEventLog(CStr(Process.GetCurrentProcess.Id) & ":" & CStr(Thread.CurrentThread.ManagedThreadId) & ": " & Value, "Selravio", EventLogEntryType.Information, EventID)
			End If
		End If
		Err.Clear()
	End Sub

	Public Shared Function Str2Double(ByVal InputString As String, Optional ByRef Trouble As Boolean = False) As Double
		On Error Resume Next
		Return PlainHelper.Str2Double(InputString, Trouble)
	End Function

	Public Shared Function Double2Str(ByVal InputVal As Double, Optional ByVal AfterCommaDigits As Integer = 2) As String
		On Error Resume Next
		Return PlainHelper.Double2Str(InputVal, AfterCommaDigits)
	End Function

	Public Shared ReadOnly Property GUIDstr() As String
		Get
			On Error Resume Next
			Return PlainHelper.GUIDstr
		End Get
	End Property

	Public Shared Property RegistryRW_STR(ByVal Hive As String, Optional ByVal Force32Bit As Boolean = False, Optional ByVal ForceAsDword As Boolean = False) As String
		Get
			On Error Resume Next
			Return PlainHelper.RegistryRW_STR(Hive, Force32Bit, ForceAsDword)
		End Get
		Set(ByVal value As String)
			' The setter has no error trap, so its exceptions reach the caller.
			PlainHelper.RegistryRW_STR(Hive, Force32Bit, ForceAsDword) = value
		End Set
	End Property

	Public Shared Function Base64ToHEX(ByVal Base64Number As String) As String
		On Error Resume Next
		Return StringModule.Base64ToHEX(Base64Number)
	End Function

	Public Shared Function Base64ToBA(ByVal Base64Number As String) As Byte()
		On Error Resume Next
		Return StringModule.Base64ToBA(Base64Number)
	End Function

	Public Shared Function Base64ToInteger(ByVal Base64Number As String) As Long
		On Error Resume Next
		Return StringModule.Base64ToInteger(Base64Number)
	End Function

	Public Shared ReadOnly Property SecondsFromMidnight() As Long
		Get
			On Error Resume Next
			Return PlainHelper.SecondsFromMidnight
		End Get
	End Property

	''' <summary>
	''' Appends a line to c:\log\&lt;pid&gt;_&lt;tid&gt;[_&lt;tag&gt;].txt, for example
	''' 1234_7_job.txt. A LogPath with no "\" and no ":" becomes the tag. Blank text writes nothing,
	''' and the result is always True.
	''' </summary>
	Public Shared Function Logge(ByVal was As String, Optional ByVal LogPath As String = "") As Boolean
		On Error Resume Next
		Dim LogString As String = ""
		Dim ret As Boolean = True
		Dim LogFileName As String = ""
		If LogPath <> "" Then
			If InStr(LogPath, "\") = 0 Then
				If InStr(LogPath, ":") = 0 Then
					LogString = LogPath
					LogPath = ""
				End If
			End If
		End If

		' Any folder passed in is replaced here, so every log goes under c:\log (off Windows, under
		' the log folder in the temporary folder).
		LogPath = "c:\log"
		If System.IO.Path.DirectorySeparatorChar <> "\"c Then LogPath = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "log")

		If LogPath <> "" And Trim(was) <> "" Then
			' Each line starts with seconds since midnight and gets a CRLF if it lacks one.
			was = CStr(SecondsFromMidnight) & ": " & was
			If Right(LogPath, 1) <> System.IO.Path.DirectorySeparatorChar Then
				LogPath = LogPath & System.IO.Path.DirectorySeparatorChar
			End If
			If System.IO.Directory.Exists(LogPath) = False Then
				Call System.IO.Directory.CreateDirectory(LogPath)
			End If
			If System.IO.Directory.Exists(LogPath) Then
				If Right(LogPath, 1) <> System.IO.Path.DirectorySeparatorChar Then
					LogPath = LogPath & System.IO.Path.DirectorySeparatorChar
				End If
				If Trim(LogString) = "" Then
					LogFileName = LogPath & CStr(Process.GetCurrentProcess.Id) & "_" & CStr(Thread.CurrentThread.ManagedThreadId) & ".txt"
				Else
					LogFileName = LogPath & CStr(Process.GetCurrentProcess.Id) & "_" & CStr(Thread.CurrentThread.ManagedThreadId) & "_" & LogString & ".txt"
				End If
				If Right(was, 2) <> vbCrLf Then
					was = was & vbCrLf
				End If
				System.IO.File.AppendAllText(LogFileName, was)
			End If
		End If
		Err.Clear()
		Return (ret)
	End Function

	Public Shared ReadOnly Property RandomNumberFromTo(ByVal toVal As Integer) As Integer
		Get
			On Error Resume Next
			Return PlainHelper.RandomNumberFromTo(toVal)
		End Get
	End Property

	Public Shared ReadOnly Property CoreCount() As Integer
		Get
			On Error Resume Next
			Return PlainHelper.CoreCount
		End Get
	End Property

	Public Shared ReadOnly Property MinuteOfDay() As Integer
		Get
			On Error Resume Next
			Return PlainHelper.MinuteOfDay
		End Get
	End Property

End Class
End Namespace
