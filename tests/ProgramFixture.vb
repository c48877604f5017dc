' Brings up the SQL Server and queue manager processes under mono on free loopback ports, points
' the program's LORBEVIO.ini at them, and then runs the program's own setup inside the test
' domain. The constructor's order matters: the program is entered first, the work folders are
' made, the processes are started, the ini is rewritten, both ports are awaited, and only then
' does Connect read the settings. The ports, WorkFolder and ConnectionString are shared by the
' processes, the ini and the helper methods. Dispose stops the processes and removes WorkFolder.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' Starts the SQL Server and queue manager stand-ins on free ports with a fresh database, writes
''' LORBEVIO.ini beside the program for them, and enters the program as its start does.
''' </summary>
Public Class ProgramFixture
    Implements IDisposable

    Public ReadOnly Folder As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' The "N" format gives 32 hex digits without dashes, so each fixture gets its own folder.
    ''' </summary>
    Public ReadOnly WorkFolder As String = Path.Combine(Path.GetTempPath(), "lorbevio-tests-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly QueueFolder As String
    Public ReadOnly ConnectionString As String
    Public ReadOnly SqlPort As Integer = FreePort()
    Public ReadOnly MqPort As Integer = FreePort()
    Private ReadOnly _standIns As New List(Of Process)

    Public Sub New()
        ' Globals reads its folder from the entry assembly: the program's own Main makes
        ' LORBEVIO.exe the entry assembly of this domain (under Mono it only prints a hint and returns).
        AppDomain.CurrentDomain.ExecuteAssembly(Path.Combine(Folder, "LORBEVIO.exe"))
        ' The LORBEVIO.IN folder is made under the queues root before the queue process is given
        ' that root.
        QueueFolder = Path.Combine(WorkFolder, "queues", "LORBEVIO.IN")
        Directory.CreateDirectory(QueueFolder)
        Directory.CreateDirectory(Path.Combine(WorkFolder, "watch"))
        Directory.CreateDirectory(Path.Combine(WorkFolder, "debug"))
        ' The arguments are the port, the database file and the schema script; the paths are
        ' quoted so spaces survive.
        _standIns.Add(StartMono("SqlServer.exe", SqlPort & " """ & Path.Combine(WorkFolder, "edoka.db") & """ """ & Path.Combine(Folder, "edoka.sql") & """"))
        _standIns.Add(StartMono("IBM.WMQ.exe", MqPort & " """ & Path.Combine(WorkFolder, "queues") & """"))
        ConnectionString = "Data Source=127.0.0.1," & SqlPort & ";Initial Catalog=edoka;User ID=lorbevio;Password=lorbevio"
        Dim settings As String = File.ReadAllText(Path.Combine(Folder, "LORBEVIO.ini"))
        ' (?m) makes ^ and $ match at each line, so the whole Watchdir line is replaced whatever
        ' it held before.
        settings = Regex.Replace(settings, "(?m)^Watchdir=.*$", "Watchdir=" & Path.Combine(WorkFolder, "watch"))
        settings = Regex.Replace(settings, "(?m)^DebugDir=.*$", "DebugDir=" & Path.Combine(WorkFolder, "debug") & "/")
        settings = Regex.Replace(settings, "(?m)^MQPort=.*$", "MQPort=" & MqPort)
        settings = Regex.Replace(settings, "127\.0\.0\.1,\d+", "127.0.0.1," & SqlPort)
        File.WriteAllText(Path.Combine(Folder, "LORBEVIO.ini"), settings)
        ' Connect runs only once both ports accept connections.
        WaitForPort(SqlPort)
        WaitForPort(MqPort)
        Connect()
    End Sub

    ''' <summary>What OnStart and DBHandling.Init set up for the import code.</summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Sub Connect()
        ' Connect is NoInlining, so its program types are resolved only when it is first compiled,
        ' which is after ExecuteAssembly. Loadparameters then sees the rewritten ini.
        Globals.m_log = New bms.Logging(6, Common.Common.JobType.KONV)
        Globals.Params.Loadparameters()
        Dim connection As New DB_Connection()
    End Sub

    Public Function StartMono(ByVal program As String, ByVal arguments As String) As Process
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(Folder, program) & """ " & arguments) With {.UseShellExecute = False, .WorkingDirectory = Folder}
        Return Process.Start(info)
    End Function

    Private Shared Function FreePort() As Integer
        ' Port 0 lets the system pick an unused port, which is read back before the listener is
        ' released.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
    End Function

    Private Shared Sub WaitForPort(ByVal port As Integer)
        ' 100 tries with 100 ms between them give about 10 seconds before the TimeoutException.
        For attempt As Integer = 1 To 100
            Try
                Using client As New TcpClient("127.0.0.1", port)
                    Return
                End Using
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        Throw New TimeoutException("stand-in on port " & port & " did not start")
    End Sub

    ''' <summary>Reads rows back from the edoka database.</summary>
    Public Function Query(ByVal sql As String, ParamArray values As Object()) As DataTable
        Dim table As New DataTable
        Using adapter As New SqlDataAdapter(sql, ConnectionString)
            For i As Integer = 0 To values.Length - 1
                ' Values are bound by position as @p0, @p1 and so on; for example, Query("...
                ' WHERE id = @p0", 5) binds 5 to @p0.
                adapter.SelectCommand.Parameters.AddWithValue("@p" & i, values(i))
            Next
            adapter.Fill(table)
        End Using
        Return table
    End Function

    Public Sub Execute(ByVal sql As String)
        Using connection As New SqlConnection(ConnectionString), command As New SqlCommand(sql, connection)
            connection.Open()
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>The journal's length now, to read only what follows with JournalSince.</summary>
    Public Function JournalMark() As Long
        ' A missing journal counts as length 0, so JournalSince(0) returns everything written
        ' later.
        Return If(File.Exists(bms.Logging.JournalFile), New FileInfo(bms.Logging.JournalFile).Length, 0)
    End Function

    Public Function JournalSince(ByVal mark As Long) As String
        If Not File.Exists(bms.Logging.JournalFile) Then Return ""
        ' FileShare.ReadWrite allows reading while the logger still holds the file open for
        ' writing.
        Using stream As New FileStream(bms.Logging.JournalFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            stream.Position = mark
            Return New StreamReader(stream).ReadToEnd()
        End Using
    End Function

    ''' <summary>Connections of this machine to a stand-in's port that are still open.</summary>
    Public Shared Function OpenConnectionsTo(ByVal port As Integer) As Integer
        ' Established connections are counted by remote port alone, whatever the address.
        Return IPGlobalProperties.GetIPGlobalProperties().GetActiveTcpConnections().Count(Function(c) c.RemoteEndPoint.Port = port AndAlso c.State = TcpState.Established)
    End Function

    ''' <summary>Waits until condition holds, up to timeoutSeconds.</summary>
    Public Shared Function WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal timeoutSeconds As Integer = 30) As Boolean
        Dim deadline As Date = Now.AddSeconds(timeoutSeconds)
        While Now < deadline
            If condition() Then Return True
            Threading.Thread.Sleep(250)
        End While
        ' One last check after the deadline counts a condition that became true during the final
        ' sleep.
        Return condition()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each standIn As Process In _standIns
            If Not standIn.HasExited Then standIn.Kill()
        Next
        ' The recursive delete removes the database file, the queues, the watch folder and the
        ' debug output.
        Directory.Delete(WorkFolder, True)
    End Sub
End Class

''' <summary>
''' xUnit gives every test class in the "Program" collection one shared fixture, so the processes
''' start only once.
''' </summary>
<CollectionDefinition("Program")>
Public Class ProgramCollection
    Implements ICollectionFixture(Of ProgramFixture)
End Class
