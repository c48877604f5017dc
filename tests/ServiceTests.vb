Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>The service under mono-service, as it runs: start, queue and file imports, rejects, stop.</summary>
<Collection("Program")>
Public Class ServiceTests
    Private ReadOnly _program As ProgramFixture

    Public Sub New(ByVal program As ProgramFixture)
        _program = program
    End Sub

    Private Function StartService() As Process
        ' --no-daemon keeps the service in the foreground, so the returned Process is the service
        ' itself and can be killed and waited on. The lock file goes in the work folder, and -d
        ' makes the program folder the working directory.
        Dim info As New ProcessStartInfo("mono-service", "--no-daemon -l:" & Path.Combine(_program.WorkFolder, "lorbevio.lock") & " -d:" & _program.Folder & " LORBEVIO.exe") With {.UseShellExecute = False}
        Return Process.Start(info)
    End Function

    Private Shared Sub StopService(ByVal service As Process)
        ' SIGTERM lets the service run its own stop path. If it has not exited within 20000 ms,
        ' the assertion fails the test.
        Process.Start("kill", "-TERM " & service.Id).WaitForExit()
        Assert.True(service.WaitForExit(20000))
    End Sub

    <Fact>
    Public Sub Service_starts_imports_from_the_queue_and_the_watch_folder_and_stops()
        Dim mark As Long = _program.JournalMark()
        Dim service As Process = StartService()
        Try
            ' The test waits for "no more messages" so that the first poll has drained the queue
            ' before any new message is written.
            Assert.True(ProgramFixture.WaitFor(Function() _program.JournalSince(mark).Contains("LORBEVIO: no more messages")))
            Assert.Contains("LORBEVIO: Start", _program.JournalSince(mark))

            ' This message goes through the queue path, and "DB Abgleich ENDE" marks the end of
            ' its database sync.
            File.WriteAllText(Path.Combine(_program.QueueFolder, "m1.xml"), Import.PartnerNat("7001"))
            Assert.True(ProgramFixture.WaitFor(Function() _program.JournalSince(mark).Contains("LORBEVIO: DB Abgleich ENDE")))
            Assert.Equal(1, _program.Query("SELECT * FROM partner WHERE nrpar00 = 7001").Rows.Count)
            ' The queue folder must be empty again, which shows the message was taken off the
            ' queue after import. A copy of the message must also appear in debug.
            Assert.Empty(Directory.GetFiles(_program.QueueFolder))
            Assert.Contains(Directory.GetFiles(Path.Combine(_program.WorkFolder, "debug"), "*.xml"), Function(f) File.ReadAllText(f).Contains("<partnerNummer>7001<"))
            ' Each poll gives its connection back; at most the one of a running poll is open.
            Assert.InRange(ProgramFixture.OpenConnectionsTo(_program.MqPort), 0, 1)

            Dim watch As String = Path.Combine(_program.WorkFolder, "watch")
            ' The watch folder is the second input. The file is gone from watch once it has been
            ' handled, whether it was imported or rejected.
            File.WriteAllText(Path.Combine(watch, "p.xml"), Import.PartnerNat("7002"))
            Assert.True(ProgramFixture.WaitFor(Function() Directory.GetFiles(watch).Length = 0))
            Assert.Equal(1, _program.Query("SELECT * FROM etparn WHERE nrpar00 = 7002").Rows.Count)
            Assert.Contains(Directory.GetFiles(Path.Combine(_program.WorkFolder, "debug"), "*.xml"), Function(f) File.ReadAllText(f).Contains("<partnerNummer>7002<"))

            ' Rejects: no header, and a partnerNat without its number, end as .err.
            File.WriteAllText(Path.Combine(watch, "r.xml"), "<result><resultContent><partnerNat><partnerNummer>7003</partnerNummer></partnerNat></resultContent></result>")
            ' This reject has no resultHeader. The test waits for the file to leave watch before
            ' writing the next file under the same name.
            Assert.True(ProgramFixture.WaitFor(Function() Directory.GetFiles(watch).Length = 0))
            File.WriteAllText(Path.Combine(watch, "r.xml"), Import.Header("<partnerNat><name>Ohne Nummer</name></partnerNat>"))
            Assert.True(ProgramFixture.WaitFor(Function() Directory.GetFiles(watch).Length = 0))
            ' Both rejects leave a .err file in debug, and neither one reaches the partner table.
            Assert.Equal(2, Directory.GetFiles(Path.Combine(_program.WorkFolder, "debug"), "*.err").Length)
            Assert.Equal(0, _program.Query("SELECT * FROM partner WHERE nrpar00 = 7003").Rows.Count)
            Assert.Contains("LORBEVIO: Kein ResultHeader in XML vorhanden", _program.JournalSince(mark))
            Assert.Contains("LORBEVIO: Fehler in PartnerNat, keine Partnernummer", _program.JournalSince(mark))
        Finally
            StopService(service)
        End Try
        ' The stop message is written without the colon that follows "LORBEVIO" in the other
        ' journal lines.
        Assert.Contains("LORBEVIO Stop", _program.JournalSince(mark))
    End Sub

    <Fact>
    Public Sub Files_and_queue_messages_arriving_together_are_each_imported_whole()
        Dim mark As Long = _program.JournalMark()
        Dim service As Process = StartService()
        Try
            Assert.True(ProgramFixture.WaitFor(Function() _program.JournalSince(mark).Contains("LORBEVIO: no more messages")))
            ' Eight files arrive at almost the same moment: four in the queue folder with numbers
            ' 7101 to 7104, and four in watch with 7201 to 7204.
            For i As Integer = 1 To 4
                File.WriteAllText(Path.Combine(_program.QueueFolder, "c" & i & ".xml"), Import.PartnerNat("710" & i))
                File.WriteAllText(Path.Combine(_program.WorkFolder, "watch", "c" & i & ".xml"), Import.PartnerNat("720" & i))
            Next
            ' The test waits until exactly eight sync ends have been logged, with a longer limit
            ' of 60.
            Assert.True(ProgramFixture.WaitFor(Function() Regex.Matches(_program.JournalSince(mark), "DB Abgleich ENDE").Count = 8, 60))
            ' The BETWEEN range covers all eight numbers, and no other test writes a number inside
            ' it. A count of 8 therefore means each message was imported once and in full.
            Assert.Equal(8, _program.Query("SELECT * FROM edoka_EtPar0 WHERE nrpar00 BETWEEN 7101 AND 7204").Rows.Count)
        Finally
            StopService(service)
        End Try
    End Sub

    <Fact>
    Public Sub Installer_runs_to_the_end()
        Dim info As New ProcessStartInfo("mono", "/usr/lib/mono/4.5/installutil.exe LORBEVIO.exe") With {.UseShellExecute = False, .WorkingDirectory = _program.Folder, .RedirectStandardOutput = True}
        Using installer As Process = Process.Start(info)
            ' Standard output is read to its end before WaitForExit, because the installer could
            ' block on a full pipe if nothing were reading from it.
            Dim output As String = installer.StandardOutput.ReadToEnd()
            installer.WaitForExit()
            Assert.Equal(0, installer.ExitCode)
            ' "OnCommitted" in the output shows the install got through to its commit step, not
            ' only that the process exited with code 0.
            Assert.Contains("OnCommitted", output)
        End Using
    End Sub
End Class
