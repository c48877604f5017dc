Imports System.IO
Imports System.Threading
Imports System.ServiceProcess
Imports System.Timers

Imports bms  '(bms.dll)

Imports IBM.WMQ


''' <summary>
''' Windows service with two inputs that both end in XMLtoObj and DBImport: XML files created in
''' Watchdir, and string messages read from an MQ queue on each timer tick.
''' </summary>
Public Class LORBEVIO

    Inherits System.ServiceProcess.ServiceBase
#Region " Component Designer generated code "

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'Clean up any resources being used.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  Do not modify it
    ' using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        '
        'LORBEVIO
        '
        Me.ServiceName = "LORBEVIO"

    End Sub

#End Region

    Public Sub New()
        MyBase.New()
        ' This call is required by the Component Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one NT Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object. For example,
        '
        '   ServicesToRun = New System.ServiceProcess.ServiceBase () {New Service1, New MySecondUserService}
        '
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New LORBEVIO()}
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)

        Try

            ''Init des Loggings
            Dim m_log As New bms.Logging(6, Common.Common.JobType.KONV)

            Globals.m_log = m_log
            Globals.m_log.Start()
            Call Globals.m_log.Log("LORBEVIO: Start", Common.Common.JournalEntryType.Journal)

            ' Parameters must be loaded before the watcher path, the timer switch and the error
            ' limiter read them.
            Call Globals.Params.Loadparameters()

            ' Repeated import and queue errors are logged only while fewer than nb_errors occurred
            ' within the last nb_seconds. Set up before the watcher and the timer, whose handlers
            ' use it, so that a later failing start step leaves it in place.
            myStopper = New ErrorStopper
            myStopper.init(Globals.Params.nb_errors, Globals.Params.nb_seconds)

            '  ''Alle Files im Watchdir
            Watcher.Path = Globals.Params.Watchdir
            Watcher.IncludeSubdirectories = False
            ''Nur Files mit der Extension
            Watcher.Filter = "*.xml"
            AddHandler Watcher.Created, AddressOf OnFileEvent

            ''Damit "on the fly" funktioniert.
            Watcher.EnableRaisingEvents = True

            Dim objDBConnection As Object = New DB_Connection()

            ' TimerInterval only switches polling on or off here; the tick stays at 2000 ms, and
            ' the same value is used as the MQ wait time in ReadfromMQ.
            If CInt(Globals.Params.TimerInterval) > 0 Then

                tmrQueuePolling.Start()
            Else
                tmrQueuePolling.Enabled = False
            End If


        Catch ex As Exception
            WriteLog("BMS-Connection / XML: " & ex.Message, Globals.appPath & "Error.txt")
            Globals.m_log.Log(ex.Message, Common.Common.JournalEntryType.[Error])
        End Try

    End Sub


    Protected Overrides Sub OnStop()
        Call Globals.m_log.Log("LORBEVIO Stop", Common.Common.JournalEntryType.Journal)
        Call Globals.m_log.Ende()
    End Sub

    ''' <summary>
    ''' Appends one line per call; any failure is swallowed so that writing the error file can never
    ''' throw out of OnStart.
    ''' </summary>
    Private Sub WriteLog(ByVal stext As String, ByVal sPfad As String)


        Try

            Dim sdatei As New FileStream(sPfad, FileMode.Append)

            Dim fehlerwriter As New StreamWriter(sdatei)

            fehlerwriter.WriteLine("Fehler: " & Now & " Text:" & stext)

            fehlerwriter.Close()


        Catch ex As Exception


        End Try

    End Sub

    ''' <summary>
    ''' ReadfromMQ stops this timer on entry and restarts it in Finally, so a long drain of the
    ''' queue does not start a second reader.
    ''' </summary>
    Private WithEvents tmrQueuePolling As New System.Timers.Timer(2000)
    Private myStopper As ErrorStopper
    ' Held by the service so that the watcher stays alive after OnStart returns.
    Private Watcher As New System.IO.FileSystemWatcher
    ' OnFileEvent and ReadfromMQ run on their own threads and share Stamm1 and DBHandling's
    ' state, so only one of them reads and imports at a time.
    Private ReadOnly ImportLock As New Object

#Region " Create Timer "

    Public Sub OnTimedEvent(ByVal source As Object, ByVal e As ElapsedEventArgs) Handles tmrQueuePolling.Elapsed
        ReadfromMQ()
    End Sub

#End Region

#Region " Private Methods "

    ''' <summary>
    ''' Any created event processes every *.xml file in Watchdir, not only e.FullPath, so files that
    ''' arrived together are handled in one pass.
    ''' </summary>
    Private Sub OnFileEvent(ByVal source As Object, ByVal e As FileSystemEventArgs)

        Dim MSXMLContent As String

        Try

            ''Da das File bereits angefangen wird zu schreiben, es aber noch nicht fertig ist
            ''ein Sleep. Die Datei muss Fertig geschrieben sein, damit das + Symbol mit der weiteren
            ''Verarbeitung fortgesetzt werden kann.
            Thread.Sleep(2000)

            SyncLock ImportLock
                Dim WatchFolder As New DirectoryInfo(Globals.Params.Watchdir)

                Dim xmlFile As FileInfo


                Dim sfiles As FileInfo() = WatchFolder.GetFiles("*.xml")
                For Each xmlFile In sfiles
                    Dim stream As New StreamReader(xmlFile.FullName)

                    MSXMLContent = stream.ReadToEnd()
                    stream.Close()

                    Dim sXTND As String
                    Dim sName As String
                    ' Stays ".err" when parsing or the DB import fails, so such files are kept apart
                    ' from good ones in the debug folder.
                    sXTND = ".err"

                    ''Zeitstempel/Neuer Filename
                    sName = Format(Now(), "yyyyMMddHHmmssffff")

                    If XMLtoObj(MSXMLContent) Then

                        If DBImport() Then

                            sXTND = ".xml"
                        Else
                            sXTND = ".err"
                        End If

                    End If

                    ' In both branches the file leaves Watchdir, so a later event does not import it
                    ' again; DebugDir must end with a path separator.
                    If Globals.Params.DebugMode Then
                        File.Move(xmlFile.FullName, Globals.Params.DebugDir & sName & sXTND)
                    Else
                        File.Delete(xmlFile.FullName)
                    End If

                Next 'For Each xmlFile
            End SyncLock


        Catch ex As Exception
            Call Globals.m_log.Log("LORBEVIO: FileWatcher Error: " & ex.Message, Common.Common.JournalEntryType.[Error])


        End Try

    End Sub
    ''' <summary>
    ''' Steps run in this fixed order and each only if all earlier ones succeeded; sections not
    ''' present in the data are skipped and do not change the result.
    ''' </summary>
    Private Function DBImport() As Boolean
        Dim boImportOK As Boolean

        boImportOK = DBHandling.Init(XMLHandling.Stamm1)


        If boImportOK Then
            boImportOK = CBool(XMLHandling.Stamm1.Transform())
        End If

        If boImportOK And XMLHandling.Stamm1.HasPartnerNat Then
            boImportOK = DBHandling.partnerNat()
        End If

        If boImportOK And XMLHandling.Stamm1.HasPartnerJur Then
            boImportOK = DBHandling.partnerJur()
        End If

        If boImportOK And XMLHandling.Stamm1.HasHauptadresse Then
            boImportOK = DBHandling.partnerHauptadresse()
        End If

        If boImportOK And XMLHandling.Stamm1.HasVersandadresse Then
            boImportOK = DBHandling.partnerVersandadresse()
        End If

        If boImportOK And XMLHandling.Stamm1.HasMitarbeiter Then
            boImportOK = DBHandling.Mitarbeiter()
        End If

        If boImportOK And XMLHandling.Stamm1.HasVV Then
            boImportOK = DBHandling.VV()
        End If

        If boImportOK Then
            Call Globals.m_log.Log("LORBEVIO: DB Abgleich ENDE", Common.Common.JournalEntryType.Journal)
        Else
            ' Only the failure is logged through the limiter; a success is always journaled.
            If myStopper.insert Then
                Call Globals.m_log.Log("LORBEVIO: DB Abgleich ERROR", Common.Common.JournalEntryType.[Error])
            End If
        End If


        Return boImportOK

    End Function
    ''' <summary>
    ''' Parse exceptions are logged every time, bypassing the limiter, and reported as False.
    ''' </summary>
    Private Function XMLtoObj(ByVal strXMLContent As String) As Boolean
        Dim boXmlImportOK As Boolean

        Try
            boXmlImportOK = XMLHandling.Load(strXMLContent)
        Catch ex As Exception
            Call Globals.m_log.Log("LORBEVIO: Error bei XML->Obj: " & ex.Message, Common.Common.JournalEntryType.[Error])
            boXmlImportOK = False
        End Try

        Return boXmlImportOK

    End Function

    ''' <summary>
    ''' The MQEnvironment settings are process-wide and are set again on every call, so parameter
    ''' changes apply to the next connection.
    ''' </summary>
    Private Function ReadfromMQ() As Boolean

        Dim qMgr As MQQueueManager
        Dim rQueue As MQQueue = Nothing

        tmrQueuePolling.Stop()

        Dim qname As String
        qname = Globals.Params.MQQueueName

        Try
            MQEnvironment.Hostname = Globals.Params.MQHostname
            MQEnvironment.Port = CInt(Globals.Params.MQPort)
            MQEnvironment.Channel = Globals.Params.MQChannel
            '1st Try....
            Try
                ' If connecting fails, rQueue stays Nothing; the Get below then throws and is
                ' handled by the outer Catch, which ends this tick.
                qMgr = New MQQueueManager()

                rQueue = qMgr.AccessQueue(qname, _
                                          MQC.MQOO_FAIL_IF_QUIESCING + _
                                          MQC.MQOO_INPUT_AS_Q_DEF)

            Catch ex As Exception
                Call Globals.m_log.Log("LORBEVIO: MQ Error: " & ex.Message, Common.Common.JournalEntryType.[Error])
            End Try
        Catch ex As MQException
            'End of the 1. Try
            Call Globals.m_log.Log("LORBEVIO: Error: " & ex.Message, Common.Common.JournalEntryType.[Error])
            Call Globals.m_log.Log("LORBEVIO: Errorcode: " & ex.CompletionCode, Common.Common.JournalEntryType.[Error])
            Call Globals.m_log.Log("LORBEVIO: Reasoncode: " & ex.ReasonCode, Common.Common.JournalEntryType.[Error])

        End Try

        Dim [resume] As Boolean
        Dim MQMSXMLContent As String
        Try
            [resume] = True

            'Create a message
            '----------------------------------------------------
            While ([resume])
                Dim gmo As MQGetMessageOptions
                Dim msg As MQMessage = New MQMessage
                gmo = New MQGetMessageOptions
                Try


                    ' The wait is in milliseconds; a non-numeric or non-positive TimerInterval
                    ' falls back to 15 seconds.
                    If CInt(Globals.Params.TimerInterval) > 0 Then
                        gmo.WaitInterval = CInt(Globals.Params.TimerInterval)
                    Else
                        gmo.WaitInterval = 15000 ' 15 seconds
                    End If
                Catch ex As Exception
                    gmo.WaitInterval = 15000 ' 15 seconds
                End Try
                ' Get blocks for up to WaitInterval before reporting that no message is available.
                gmo.Options = MQC.MQGMO_WAIT

                Try

                    rQueue.[Get](msg, gmo)


                    ' Only string-format messages are parsed; other formats are not retried here.
                    If msg.Format.CompareTo(MQC.MQFMT_STRING) = 0 Then
                        MQMSXMLContent = msg.ReadString(msg.MessageLength)

                        If Globals.Params.DebugMode Then
                            Call writeDebug(MQMSXMLContent)
                        End If

                        SyncLock ImportLock
                            If XMLtoObj(MQMSXMLContent) Then

                                ReadfromMQ = DBImport()
                            Else
                                ReadfromMQ = False
                            End If
                        End SyncLock

                    Else
                        If myStopper.insert Then
                            Call Globals.m_log.Log("LORBEVIO: Non-text message", Common.Common.JournalEntryType.[Error])
                        End If
                        ReadfromMQ = False
                    End If
                Catch ex As MQException
                    ' An empty queue ends the loop normally; any other MQ error also ends it,
                    ' logged through the limiter.
                    If ex.Reason = MQC.MQRC_NO_MSG_AVAILABLE Then
                        Call Globals.m_log.Log("LORBEVIO: no more messages", Common.Common.JournalEntryType.Journal)
                        [resume] = False
                    Else
                        If myStopper.insert Then
                            Call Globals.m_log.Log("LORBEVIO: MQQueue::Get ended with {0}: " & ex.Message, Common.Common.JournalEntryType.[Error])
                        End If
                        [resume] = False
                    End If

                    ReadfromMQ = False
                End Try

                ' With LoopQueue "false" (any case) at most one message is read per tick;
                ' otherwise the queue is drained until empty.
                If LCase(Globals.Params.LoopQueue) = "false" Then
                    [resume] = False
                End If

            End While

        Catch ex As Exception
            If myStopper.insert Then
                Call Globals.m_log.Log("LORBEVIO: Error bei GET: " & ex.Message, Common.Common.JournalEntryType.[Error])
            End If

            ReadfromMQ = False
        Finally
            ' The timer is restarted only when polling is enabled, matching the check in OnStart.
            If CInt(Globals.Params.TimerInterval) > 0 Then
                tmrQueuePolling.Start()
            End If
            ' Each tick connects anew; disconnecting also closes the queue opened on the connection.
            If Not (qMgr Is Nothing) Then qMgr.Disconnect()
        End Try

    End Function

    ''' <summary>
    ''' Returns True unless writing the copy fails.
    ''' </summary>
    Private Function writeDebug(ByVal xmlstring As String) As Boolean

        writeDebug = True


        Try
            Dim SName As String

            ''Zeitstempel/Neuer Filename
            SName = Format(Now(), "yyyyMMddHHmmssffff")

            Dim objWriter As System.IO.StreamWriter = System.IO.File.AppendText(Globals.Params.DebugDir & SName & ".xml")
            objWriter.WriteLine(xmlstring)
            objWriter.Close()
        Catch ex As Exception
            Call Globals.m_log.Log("LORBEVIO: Error beim Abspeichern der Debug .xml Daten")
            Return False
        End Try

    End Function
#End Region

End Class
