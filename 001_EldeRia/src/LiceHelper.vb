Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' What LicKey asks of its surroundings: the calling program, the host name, name lookups, the
''' announcement of a licence in use, bit strings, and the results it keeps for the whole process.
''' </summary>
<Serializable()>
Friend Module LiceHelper

    ''' <summary>
    ''' UDP port on 127.0.0.1 that DoBroadcast announces to.
    ''' </summary>
    Private Const BroadcastPort As Integer = 20514

    ''' <summary>
    ''' The licence key LicKey last looked up in the block list, and whether it was blocked.
    ''' </summary>
    Public LastDNSKeyTested As String = ""
    Public LastDNSKeyResult As Boolean = False

    ''' <summary>
    ''' The licence key CSV LicKey last counted (upper case), and its licensed users.
    ''' </summary>
    Public LastLicenseKeysCSV As String = ""
    Public LastLicenseKyesCSVCount As Integer = 0

    ''' <summary>
    ''' The file name of the program that runs this library, e.g. "Selravio_ZUGFeRD_GUI.exe"; ""
    ''' when it cannot be found.
    ''' </summary>
    Public ReadOnly Property CallingExeName() As String
        Get
            Try
                Dim Entry As System.Reflection.Assembly = System.Reflection.Assembly.GetEntryAssembly
                If Entry IsNot Nothing Then Return Path.GetFileName(Entry.Location)
                Return Path.GetFileName(Process.GetCurrentProcess.MainModule.FileName)
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The fully qualified name of this machine (host name plus its DNS domain), from its own
    ''' settings.
    ''' </summary>
    Public ReadOnly Property HostNameDNS() As String
        Get
            Try
                Dim Props As NetworkInformation.IPGlobalProperties = NetworkInformation.IPGlobalProperties.GetIPGlobalProperties
                ' Without a domain, Unix reports "(none)".
                If Trim(Props.DomainName) = "" Or Props.DomainName = "(none)" Then Return Props.HostName
                Return Props.HostName & "." & Props.DomainName
            Catch ex As Exception
                Return Environment.MachineName
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Announces the text as one UTF-8 UDP datagram to BroadcastPort on 127.0.0.1 (this machine
    ''' only). Failures are ignored.
    ''' </summary>
    Public Sub DoBroadcast(ByVal Text As String)
        Try
            Using Client As New UdpClient
                Dim Datagram() As Byte = System.Text.Encoding.UTF8.GetBytes(Text)
                Client.Send(Datagram, Datagram.Length, New IPEndPoint(IPAddress.Loopback, BroadcastPort))
            End Using
        Catch ex As Exception
            ' Nobody listening is no error.
        End Try
    End Sub

    ''' <summary>
    ''' The first IPv4 address of the host name in dotted form, e.g. "127.0.0.2"; "" when the name
    ''' does not resolve.
    ''' </summary>
    Public Function DNSLookup(ByVal HostName As String) As String
        Try
            For Each Address As IPAddress In Dns.GetHostAddresses(HostName)
                If Address.AddressFamily = AddressFamily.InterNetwork Then Return Address.ToString
            Next
        Catch ex As Exception
            ' Unknown names and lookup failures give "".
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' The number in binary digits, e.g. 11 gives "1011".
    ''' </summary>
    Public Function Integer2BinString(ByVal InputNumber As Integer) As String
        Return Convert.ToString(InputNumber, 2)
    End Function

    ''' <summary>
    ''' The number that binary digits stand for, e.g. "1011" gives 11; throws a FormatException
    ''' for anything else.
    ''' </summary>
    Public Function Binary2Integer(ByVal BinString As String) As Integer
        Return Convert.ToInt32(BinString, 2)
    End Function

End Module
