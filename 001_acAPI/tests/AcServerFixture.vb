Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' Starts the Spread stand-in daemon on a free port and the access-control server stand-in as a
''' member of it, and gives the tests an API pointed at both. The lines the server prints (one per
''' command received) are queued for the tests to read.
''' </summary>
Public Class AcServerFixture
    Implements IDisposable

    Public Const ServerGroup As String = "ACTEST"
    Public ReadOnly Api As acAPI.API
    Private ReadOnly daemon As Process
    Private ReadOnly server As Process
    Private ReadOnly lines As New BlockingCollection(Of String)

    Public Sub New()
        Dim stubs = FindStubs()
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim config = CType(probe.LocalEndpoint, IPEndPoint).Port & "@localhost"
        probe.Stop()

        daemon = StartPython(Path.Combine(stubs, "spread", "spreadd.py"), config)
        Try
            daemon.StandardOutput.ReadLine() ' the daemon listens once it says so
            server = StartPython(Path.Combine(stubs, "acserver", "acserver.py"), ServerGroup & " " & config)
            Dim joined = server.StandardOutput.ReadLine()
            If joined Is Nothing OrElse Not joined.StartsWith("acserver joined") Then
                Throw New InvalidOperationException("acserver did not start: " & server.StandardError.ReadToEnd())
            End If
        Catch
            Dispose()
            Throw
        End Try
        Dim reader As New Thread(Sub()
                                     Dim line = server.StandardOutput.ReadLine()
                                     While line IsNot Nothing
                                         lines.Add(line)
                                         line = server.StandardOutput.ReadLine()
                                     End While
                                 End Sub)
        reader.IsBackground = True
        reader.Start()
        ' The server reports each event it sends on standard error: read and dropped, so that it
        ' never waits on a full pipe.
        server.BeginErrorReadLine()

        Api = New acAPI.API
        Api.SpreadConfiguration = config
        Api.DestinationPCName = ServerGroup
    End Sub

    Private Shared Function FindStubs() As String
        Dim dir = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Do Until File.Exists(Path.Combine(dir.FullName, "stubs", "spread", "spreadd.py"))
            dir = dir.Parent
        Loop
        Return Path.Combine(dir.FullName, "stubs")
    End Function

    Private Shared Function StartPython(ByVal script As String, ByVal args As String) As Process
        Dim info As New ProcessStartInfo("python3", """" & script & """ " & args)
        info.UseShellExecute = False
        info.RedirectStandardInput = True
        info.RedirectStandardOutput = True
        info.RedirectStandardError = True
        Return Process.Start(info)
    End Function

    ''' <summary>
    ''' Forgets the lines printed so far.
    ''' </summary>
    Public Sub Clear()
        Dim line As String = Nothing
        While lines.TryTake(line)
        End While
    End Sub

    ''' <summary>
    ''' The next line the server prints, or Nothing after 10 seconds.
    ''' </summary>
    Public Function NextLine() As String
        Dim line As String = Nothing
        lines.TryTake(line, 10000)
        Return line
    End Function

    ''' <summary>
    ''' Types a line into the server, which sends it to the gui group as an event.
    ''' </summary>
    Public Sub Type(ByVal line As String)
        server.StandardInput.WriteLine(line)
        server.StandardInput.Flush()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each p In {server, daemon}
            Try
                If p IsNot Nothing AndAlso Not p.HasExited Then p.Kill()
            Catch ex As InvalidOperationException
            End Try
        Next
    End Sub
End Class
