' Exposes shared wrappers that mostly forward to PlainHelper or StringModule, with On Error Resume
' Next so that a failure in the callee gives the return type's default value (Nothing, 0 or False)
' instead of an exception. The event-log wrappers add the process and managed thread IDs to each
' message, and WriteEventLog4Solar filters messages by EventID before passing them on. Logge is a
' separate file logger that appends to one text file per process and thread.
' ConversionEventHandler is a type-library import sink that ignores every report and resolves no
' references.
Option Explicit On
Option Strict Off

Imports Licensing
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices
Imports System.IO

Namespace Licensing
Public Class PlainHelperThreadSafe


    ''' <summary>
    ''' Only Err.Clear runs before delegating, and there is no On Error handler, so an exception
    ''' from the hash reaches the caller.
    ''' </summary>
    Public Shared Function GenerateMD5_HEX(ByVal strSource As String) As String

        'BuildString2MD5_HEX

        Err.Clear()
        Return PlainHelper.GenerateMD5_HEX(strSource)

    End Function

    Public Shared ReadOnly Property IsNumberChar(ByVal ToCheck As Char) As Boolean
        Get
            'returns TRUE if IsNumeric (and NOT "." )
            'returns FALSE if IsNumeric (but a "." or "," )
            'returns FALSE if NOT IsNumeric (and NOT "." )

            On Error Resume Next
            ' If PlainHelper throws, On Error Resume Next steps past the Return and the property
            ' yields False.
            Return PlainHelper.IsNumberChar(ToCheck)

        End Get
    End Property

    Public Shared ReadOnly Property IsElevated() As Boolean

        Get
            'Based on Vista; UAC and admin process

            On Error Resume Next
            Return PlainHelper.IsElevated
        End Get

    End Property

    Public Shared Sub WriteEventLog(ByVal Value As String, Optional ByVal AModule As String = "Selravio", Optional ByVal EType As EventLogEntryType = EventLogEntryType.Information, Optional ByVal EventID As Integer = 0)
        'adds the managed thread id
        On Error Resume Next
        ' The text is prefixed with the thread ID, e.g. thread 12 and "done" give "12: done".
        PlainHelper.WriteEventLog(Threading.Thread.CurrentThread.ManagedThreadId & ": " & Value, AModule, EType, EventID)
        ' Clearing Err stops an error swallowed here from staying visible to a caller that checks
        ' Err.Number.
        Err.Clear()
    End Sub
    ''' <summary>
    ''' Writes only non-blank text, and only when EventID is below 1000 (negative IDs included), or
    ''' is 5011, 5050, 9001 or 9002, or when the text contains "procsessing took" in any case. That
    ''' spelling must match the callers' text exactly. Entries go to source "Selravio" as
    ''' Information, prefixed "processId:threadId: ", e.g. "4321:12: text".
    ''' </summary>
    Public Shared Sub WriteEventLog4Solar(ByVal Value As String, Optional ByVal EventID As Integer = 0)
        On Error Resume Next
        'event-log sub -> just some messages
        Dim HasToWrite As Boolean = False

        ' Whitespace-only text is trimmed to "" and writes nothing, whatever the EventID is.
        If Not Trim(Value) = "" Then
            ' errors are coming from anywhere and do mean have an Exeption/Error CODE > 0
            If EventID < 1000 Then HasToWrite = True

            If EventID = 5011 Then HasToWrite = True

            If InStr(LCase(Value), LCase("Procsessing took")) > 0 Then
                HasToWrite = True
            End If

            If EventID = 9001 Then HasToWrite = True
            If EventID = 9002 Then HasToWrite = True

            If EventID = 5050 Then HasToWrite = True

            ' The checks above are OR-ed, since each one can only set the flag and none resets it.
            If HasToWrite = True Then

                PlainHelper.WriteEventLog(Process.GetCurrentProcess.Id & ":" & Threading.Thread.CurrentThread.ManagedThreadId & ": " & Value, "Selravio", EventLogEntryType.Information, EventID)

            End If
        End If
        Err.Clear()

    End Sub

    Public Shared Function Str2Double(ByVal InputString As String, Optional ByRef Trouble As Boolean = False) As Double

        On Error Resume Next
        ' Trouble is passed on ByRef, so a flag set by PlainHelper reaches the caller; an
        ' exception returns 0 instead.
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

            'e.g. HKEY_LOCAL_MACHINE\SOFTWARE\Selravio\LicenseID

            On Error Resume Next
            ' Only the getter has a handler; a failing read returns Nothing, but a failing write
            ' in the setter propagates to the caller.
            Return PlainHelper.RegistryRW_STR(Hive, Force32Bit, ForceAsDword)

        End Get
        Set(ByVal value As String)
            PlainHelper.RegistryRW_STR(Hive, Force32Bit, ForceAsDword) = value
        End Set
    End Property


    Public Shared Function Base64ToHEX(ByVal Base64Number As String) As String

        On Error Resume Next
        ' The Base64 conversions use StringModule instead of PlainHelper; on failure they return
        ' Nothing or 0.
        Return StringModule.Base64ToHEX(Base64Number)

    End Function

    Public Shared Function Base64ToBA(ByVal Base64Number As String) As Byte()

        On Error Resume Next
        Return StringModule.Base64ToBA(Base64Number)

    End Function

    Public Shared Function Base64ToInteger(ByVal Base64Number As String) As Int64

        On Error Resume Next
        Return StringModule.Base64ToInteger(Base64Number)

    End Function

    Public Shared ReadOnly Property SecondsFromMidnight() As Int64
        Get
            On Error Resume Next
            Return PlainHelper.SecondsFromMidnight
        End Get
    End Property

    ''' <summary>
    ''' Appends one line to a per-process, per-thread text file. Every error is swallowed, so the
    ''' result is always True.
    ''' </summary>
    Public Shared Function Logge(ByVal was As String, Optional ByVal LogPath As String = "") As Boolean

        On Error Resume Next
        Dim FileName As String = ""
        Dim LogString As String = ""

        Dim result As Boolean = True

        LogString = ""

        ' A LogPath with no "\" and no ":" is treated as a file-name suffix, e.g. "sync" becomes
        ' "<pid>_<tid>_sync.txt".
        If LogPath <> "" Then
            If InStr(LogPath, "\") = 0 Then
                If InStr(LogPath, ":") = 0 Then
                    LogString = LogPath
                    LogPath = ""
                End If
            End If
        End If

        ' The directory is always c:\log, or "log" under the temp folder where the separator is
        ' not "\", so a path-like LogPath does not change where the file goes.
        LogPath = "c:\log"
        If Path.DirectorySeparatorChar <> "\"c Then LogPath = Path.Combine(Path.GetTempPath(), "log")

        If Not LogPath = "" And Not Trim(was) = "" Then
            ' Each entry starts with the seconds since midnight, e.g. "3600: started" at 01:00.
            was = SecondsFromMidnight & ": " & was

            If Not Right(LogPath, 1) = Path.DirectorySeparatorChar Then LogPath = LogPath & Path.DirectorySeparatorChar
            ' If CreateDirectory fails, the error is skipped; the Exists check below then skips
            ' the write.
            If Not Directory.Exists(LogPath) Then Directory.CreateDirectory(LogPath)
            If Directory.Exists(LogPath) Then
                If Not Right(LogPath, 1) = Path.DirectorySeparatorChar Then LogPath = LogPath & Path.DirectorySeparatorChar

                If Trim(LogString) = "" Then
                    ' The file is named after the process and thread, e.g. c:\log\4321_12.txt, so
                    ' different threads of one process write to different files.
                    FileName = LogPath & Process.GetCurrentProcess.Id & "_" & Threading.Thread.CurrentThread.ManagedThreadId & ".txt"
                Else
                    FileName = LogPath & Process.GetCurrentProcess.Id & "_" & Threading.Thread.CurrentThread.ManagedThreadId & "_" & LogString & ".txt"
                End If

                ' A CRLF is added only when it is missing, so each call adds exactly one line
                ' break.
                If Not Right(was, 2) = vbCrLf Then was = was & vbCrLf

                System.IO.File.AppendAllText(FileName, was)

            End If
        End If

        Err.Clear()
        Return result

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


''' <summary>
''' A type-library importer callback that discards every event and returns Nothing for each
''' referenced type library, so this sink resolves none.
''' </summary>
Friend Class ConversionEventHandler
    Implements ITypeLibImporterNotifySink

    Sub ReportEvent(ByVal eventKind As ImporterEventKind, ByVal eventCode As Integer, ByVal eventMsg As String) Implements ITypeLibImporterNotifySink.ReportEvent
    End Sub

    Function ResolveRef(ByVal typeLib As Object) As Assembly Implements ITypeLibImporterNotifySink.ResolveRef
        Return Nothing
    End Function
End Class
End Namespace
