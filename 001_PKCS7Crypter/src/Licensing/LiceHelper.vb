Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Namespace Licensing
''' <summary>
''' Look-ups and caches shared by the three LicKey classes.
''' </summary>
Module LiceHelper

    Public LastDNSKeyTested As String = ""
    Public LastDNSKeyResult As Boolean = False
    Public LastLicenseKeysCSV As String = ""
    Public LastLicenseKyesCSVCount As Integer = 0

    ''' <summary>
    ''' File name of the program that runs this code, e.g. "App.exe".
    ''' </summary>
    Public ReadOnly Property CallingExeName() As String
        Get
            Dim Entry As Reflection.Assembly = Reflection.Assembly.GetEntryAssembly()
            If Entry Is Nothing Then Return IO.Path.GetFileName(Process.GetCurrentProcess().MainModule.FileName)
            Return IO.Path.GetFileName(Entry.Location)
        End Get
    End Property

    Public ReadOnly Property HostNameDNS() As String
        Get
            Return Dns.GetHostName()
        End Get
    End Property

    ''' <summary>
    ''' The first IPv4 address of the host, or "" when it has none or the look-up fails.
    ''' </summary>
    Public Function DNSLookup(ByVal HostName As String) As String
        Try
            For Each Address As IPAddress In Dns.GetHostAddresses(HostName)
                If Address.AddressFamily = AddressFamily.InterNetwork Then Return Address.ToString()
            Next
        Catch ex As SocketException
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Sends the text as one UDP datagram to the address and port kept in the settings.
    ''' </summary>
    Public Sub DoBroadcast(ByVal Info As String)
        Dim Datagram As Byte() = Encoding.ASCII.GetBytes(Info)
        Using Sender As New UdpClient()
            Sender.Send(Datagram, Datagram.Length, My.Settings.BroadcastAddress, My.Settings.BroadcastPort)
        End Using
    End Sub

    ''' <summary>
    ''' 180 gives "10110100".
    ''' </summary>
    Public Function Integer2BinString(ByVal InputNumber As Integer) As String
        Return Convert.ToString(InputNumber, 2)
    End Function

    Public Function Binary2Integer(ByVal BinString As String) As Integer
        Return Convert.ToInt32(BinString, 2)
    End Function

End Module
End Namespace
