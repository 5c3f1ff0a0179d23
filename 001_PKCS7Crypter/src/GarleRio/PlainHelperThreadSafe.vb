Option Explicit On
Option Strict Off

Imports System.Threading
Imports System.ComponentModel
Imports System.Security.Cryptography
Imports System.io
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports System.diagnostics


Namespace GarleRio
    ''' <summary>
    ''' Static wrappers over PlainHelper and StringModule for COM callers. Most members use On Error
    ''' Resume Next, so an exception inside the wrapped call makes the member return its type's
    ''' default (0, False, Nothing) instead of raising.
    ''' </summary>
    <ComVisible(True)>
    Public Class PlainHelperThreadSafe

        ''' <summary>
        ''' Calls PlainHelper.GenerateMD5_HEX(strSource).
        ''' </summary>
        ''' <param name="strSource"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GenerateMD5_HEX(ByVal strSource As String) As String
            ' There is no On Error here, so an exception from PlainHelper.GenerateMD5_HEX reaches
            ' the caller. Err.Clear only resets error state left by earlier calls.
            Err.Clear()
            Return PlainHelper.GenerateMD5_HEX(strSource)
        End Function

        ''' <summary>
        ''' Returns true if "0123456789.#," were found.
        ''' </summary>
        ''' <param name="ToCheck"></param>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared ReadOnly Property IsNumberChar(ByVal ToCheck As Char) As Boolean
            Get
                On Error Resume Next
                Return PlainHelper.IsNumberChar(ToCheck)
            End Get
        End Property

        ''' <summary>
        ''' True if admin is needed and allowed.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared ReadOnly Property IsElevated() As Boolean
            Get
                On Error Resume Next
                Return PlainHelper.IsElevated()
            End Get
        End Property

        ''' <summary>
        ''' Frontend for PlainHelper.WriteEventLog.
        ''' </summary>
        ''' <param name="Value"></param>
        ''' <param name="AModule"></param>
        ''' <param name="EType"></param>
        ''' <param name="EventID"></param>
        ''' <remarks></remarks>
        Shared Sub WriteEventLog(ByVal Value As String, Optional ByVal AModule As String = "Selravio", _
            Optional ByVal EType As System.Diagnostics.EventLogEntryType = EventLogEntryType.Information, _
            Optional ByVal EventID As Integer = 0)
            On Error Resume Next
            ' The managed thread id is prefixed so entries from parallel threads can be told
            ' apart. For example, thread 7 logs "7: text".
            PlainHelper.WriteEventLog(Thread.CurrentThread.ManagedThreadId & ": " & Value, AModule, EType, EventID)
            Err.Clear()
        End Sub

        ''' <summary>
        ''' PC App uses only these EventIDs to really write to ProgramData$\SolarEyes\log.txt
        ''' </summary>
        ''' <param name="Value">What to log.</param>
        ''' <param name="EventID">Which is checked.</param>
        ''' <remarks></remarks>
        Shared Sub WriteEventLog4Solar(ByVal Value As String, Optional ByVal EventID As Integer = 0)
            On Error Resume Next

            ' An empty or whitespace-only Value is never written, whatever the EventID.
            Dim HasToWrite As Boolean = False
            If Trim(Value) <> "" Then


                ' This also covers the default EventID 0 and any negative ID.
                If EventID < 1000 Then
                    HasToWrite = True
                End If

                If EventID = 5011 Then
                    ' READER_IS_INVALID
                    HasToWrite = True
                End If

                ' This matches the text anywhere in Value, case-insensitively and with this exact
                ' spelling, whatever the EventID.
                If InStr(LCase(Value), LCase("Procsessing took")) > 0 Then
                    HasToWrite = True
                End If

                If EventID = 9001 Then
                    ' TEMPVALUE_INVALID =9001
                    HasToWrite = True
                End If

                If EventID = 9002 Then
                    ' SMA_CONFIG_NOT_READ =9002
                    HasToWrite = True
                End If

                If EventID = 5050 Then
                    ' POWERFAILURE_DETECTED =5050
                    HasToWrite = True
                End If

                If HasToWrite Then
                    ' The prefix is process id, then thread id, e.g. "4200:7: text". Source and
                    ' entry type are fixed here.
                    PlainHelper.WriteEventLog(Diagnostics.Process.GetCurrentProcess.Id & ":" & Thread.CurrentThread.ManagedThreadId & ": " & Value, "Selravio", EventLogEntryType.Information, EventID)
                End If


            End If


            ' Errors from the event log write are dropped, and the caller never sees them.
            Err.Clear()
        End Sub


        ''' <summary>
        ''' Like VB6 Val(String).
        ''' </summary>
        ''' <param name="InputString"></param>
        ''' <returns>Double</returns>
        ''' <remarks></remarks>
        Shared Function Str2Double(ByVal InputString As String, Optional ByRef Trouble As Boolean = False) As Double
            On Error Resume Next
            Return PlainHelper.Str2Double(InputString, Trouble)
        End Function

        ''' <summary>
        ''' fAPI.Double2Str(Klammer/1000, 2) -> "-0,03"
        ''' </summary>
        ''' <param name="InputVal"></param>
        ''' <param name="AfterCommaDigits"></param>
        ''' <returns>Localized.</returns>
        ''' <remarks></remarks>
        Shared Function Double2Str(ByVal InputVal As Double, Optional ByVal AfterCommaDigits As Integer = 2) As String
            On Error Resume Next
            Return PlainHelper.Double2Str(InputVal, AfterCommaDigits)
        End Function

        ''' <summary>
        ''' {0267A632-FA40-4307-9E02-B449AE7D1571} included a : as the first character.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared ReadOnly Property GUIDstr() As String
            Get
                On Error Resume Next
                Return PlainHelper.GUIDstr()
            End Get
        End Property

        ''' <summary>
        ''' Set or get a registry key, in current users Software\Classes\Selravio\" + _
        ''' "SN_Alpha_Testumgebung\SNapshot\Value. If reading, we always force 64 bit, _
        ''' so we see only 64 bit regkeys. Defaults to false if content can not be converted.
        ''' </summary>
        ''' <param name="Hive"></param>
        ''' <param name="Force32Bit">False, if you do not want to store 64bit information.</param>
        ''' <param name="ForceAsDword"></param>
        ''' <remarks></remarks>
        Public Shared Property RegistryRW_STR(ByVal Hive As String, Optional ByVal Force32Bit As Boolean = False, _
            Optional ByVal ForceAsDword As Boolean = False) As String
            Get
                On Error Resume Next
                Return PlainHelper.RegistryRW_STR(Hive, Force32Bit, ForceAsDword)
            End Get
            Set(value As String)
                ' The setter has no On Error, so unlike the getter, a failing write raises to the
                ' caller.
                PlainHelper.RegistryRW_STR(Hive, Force32Bit, ForceAsDword) = value
            End Set
        End Property

        ''' <summary>
        ''' Reset to zero in midnight.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Shared ReadOnly Property SecondsFromMidnight() As Long
            Get
                On Error Resume Next
                Return PlainHelper.SecondsFromMidnight
            End Get
        End Property

        ''' <summary>
        ''' (thread_safe) Logs into c:\log\.
        ''' </summary>
        ''' <param name="was"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Shared Function Logge(ByVal was As String, Optional ByVal LogPath As String = "") As Boolean
            ' Each process and thread appends to its own file, so no two threads share a file and
            ' no lock is needed.
            On Error Resume Next
            Dim LogString As String = ""
            ' This is never set to False. Because errors are resumed and cleared, the result is
            ' True even when nothing was written.
            Logge = True
            Dim Target As String = ""
            ' A LogPath with neither "\" nor ":" is used as a file name suffix. Any other LogPath
            ' has no effect, because the folder is set to c:\log next (off Windows, to the log
            ' folder in the temporary folder).
            If LogPath <> "" Then
                If InStr(LogPath, "\") = 0 Then
                    ' LogPath is only a filename?
                    If InStr(LogPath, ":") = 0 Then
                        LogString = LogPath
                        LogPath = ""
                    End If
                End If
            End If
            LogPath = "c:\log"
            If Path.DirectorySeparatorChar <> "\"c Then LogPath = Path.Combine(Path.GetTempPath(), "log")

            If LogPath <> "" And Trim(was) <> "" Then
                ' All include seconds since midnight.
                was = SecondsFromMidnight & ": " & was
                If Right(LogPath, 1) <> Path.DirectorySeparatorChar Then
                    LogPath = LogPath + Path.DirectorySeparatorChar
                End If
                If Directory.Exists(LogPath) = False Then
                    Directory.CreateDirectory(LogPath)
                End If
                If Directory.Exists(LogPath) Then
                    If Right(LogPath, 1) <> Path.DirectorySeparatorChar Then
                        LogPath = LogPath + Path.DirectorySeparatorChar
                    End If
                    If Trim(LogString) = "" Then
                        ' For process 4200 and thread 7 this gives c:\log\4200_7.txt. With LogPath
                        ' "trace" it gives c:\log\4200_7_trace.txt.
                        Target = LogPath & Process.GetCurrentProcess.Id & "_" & Thread.CurrentThread.ManagedThreadId & ".txt"
                    Else
                        Target = LogPath & Process.GetCurrentProcess.Id & "_" & Thread.CurrentThread.ManagedThreadId & "_" & LogString & ".txt"
                    End If
                    ' A CRLF is added only if missing, so each call ends on its own line.
                    If Right(was, 2) <> vbCrLf Then
                        was = was & vbCrLf
                    End If
                    File.AppendAllText(Target, was)
                End If
            End If
            Err.Clear()
        End Function

        ''' <summary>
        ''' Frontend for PlainHelper.RandomNumberFromTo.
        ''' </summary>
        ''' <param name="toVal"></param>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared ReadOnly Property RandomNumberFromTo(ByVal toVal As Integer) As Integer
            Get
                On Error Resume Next
                Return PlainHelper.RandomNumberFromTo(toVal)
            End Get
        End Property

        ''' <summary>
        ''' Frontend for PlainHelper.CoreCount.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared ReadOnly Property CoreCount() As Integer
            Get
                On Error Resume Next
                Return PlainHelper.CoreCount
            End Get
        End Property

        ''' <summary>
        ''' Copy/pasted from PlainHelper.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared ReadOnly Property MinuteOfDay() As Integer
            Get
                On Error Resume Next
                Return PlainHelper.MinuteOfDay
            End Get
        End Property

        ''' <summary>
        ''' Copy/pasted from PlainHelper.
        ''' </summary>
        ''' <param name="Base64Number"></param>
        ''' <returns>A string or "" if something is wrong.</returns>
        ''' <remarks></remarks>
        Public Shared Function Base64ToHEX(ByVal Base64Number As String) As String
            On Error Resume Next
            Return StringModule.Base64ToHEX(Base64Number)
        End Function

        ''' <summary>
        ''' Copy/pasted from PlainHelper.
        ''' </summary>
        ''' <param name="Base64Number"></param>
        ''' <returns>An array of byte or "" if something is wrong.</returns>
        ''' <remarks></remarks>
        Public Shared Function Base64ToBA(Base64Number As String) As Byte()
            On Error Resume Next
            ' On an error the caller receives Nothing, not an empty string.
            Return StringModule.Base64ToBA(Base64Number)
        End Function

        ''' <summary>
        ''' Copy/pasted from PlainHelper, can only be used for very low values.
        ''' </summary>
        ''' <param name="Base64Number"></param>
        ''' <returns>A value that equals (255 * 255) + base64number or 0 on error.</returns>
        ''' <remarks></remarks>
        Public Shared Function Base64ToInteger(Base64Number As String) As Long
            On Error Resume Next
            Return StringModule.Base64ToInteger(Base64Number)
        End Function

    End Class
End Namespace
