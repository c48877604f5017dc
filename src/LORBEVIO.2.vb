Imports System.ServiceProcess
Imports System.IO
Imports IBM.WMQ
Imports System.Configuration.Install
Imports Common.Common
Imports System.Xml
Imports Stamm
Imports Common

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class LORBEVIO
    Inherits System.ServiceProcess.ServiceBase

    ' tmrQueuePolling wird VB-Code-mäßig deklariert (WithEvents),
    ' um Pause/Continue des Service zu ermöglichen
    Private WithEvents tmrQueuePolling As New System.Timers.Timer(2000)

#Region " Windows Form Designer generated code "
    ''' <summary>
    ''' Created in OnStart before the watcher and the timer; DBImport and ReadfromMQ call insert, so
    ''' it must exist before the first file or message is handled.
    ''' </summary>
    Private myStopper As ErrorStopper
    ' OnFileEvent and ReadfromMQ run on their own threads and share Stamm1 and DBHandling's
    ' state, so only one of them reads and imports at a time.
    Private ReadOnly ImportLock As New Object


    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        ' 
        ' LORBEVIO
        ' 
        Me.ServiceName = "LORBEVIO"

    End Sub

    Public Sub New()
        MyBase.New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one user Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object. For example,
        '
        '   ServicesToRun = New System.ServiceProcess.ServiceBase () {New Service1, New MySecondUserService}
        '
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New LORBEVIO()}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  Do not modify it
    ' using the code editor.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

#End Region

    ' Service startet
    Protected Overrides Sub OnStart(ByVal args() As String)
        ' Logging is set up first so later steps can report through m_log. Any exception is only
        ' logged, and the service still shows as started.
        Try
            Dim watcher As New FileSystemWatcher()

            'set up logging
            m_log = New bms.Logging(6, JobType.LORBEVIO)
            m_log.Start()
            m_log.Log("LORBEVIO: Start", JournalEntryType.Information)

            'read ini file
            Params.Loadparameters()

            'set up device for error storing, before the watcher and the timer that use it
            myStopper = New ErrorStopper
            ' Error entries are suppressed once nb_errors failures, the current one included, fall
            ' within nb_seconds.
            myStopper.init(Params.nb_errors, Params.nb_seconds)

            'set up the file watcher for accepting xml files
            watcher.Path = Params.Watchdir
            watcher.IncludeSubdirectories = False
            watcher.Filter = "*.xml"
            ' Only Created is handled. OnFileEvent scans the whole folder, so one event may
            ' process several files and a later event may find none.
            AddHandler watcher.Created, AddressOf OnFileEvent 'Add handler.
            watcher.EnableRaisingEvents = True

            'set up the connection to the DB
			Dim oDB As Object = New DB_Connection

            'read active queues
            If CInt(Params.TimerInterval) > 0 Then
                Me.tmrQueuePolling.Start()
            Else
                Me.tmrQueuePolling.Enabled = False
            End If

        Catch ex As Exception
            ' Error.txt beside the executable records start-up failures outside the job log.
            WriteLog("BMS-Connection / XML: " & ex.Message, appPath & "Error.txt")
            m_log.Log(ex.Message, JournalEntryType.Errormessage)
        End Try


    End Sub

    ' Service angehalten
    Protected Overrides Sub OnStop()
		m_log.Log("LORBEVIO Stop", JournalEntryType.Information)
		m_log.Ende()
    End Sub

    ''' <summary>
    ''' Appends one line per call and creates the file if needed; write errors are swallowed so
    ''' logging never raises.
    ''' </summary>
    Private Sub WriteLog(ByVal stext As String, ByVal sPfad As String)
        Try

            Dim ds As New FileStream(sPfad, FileMode.Append)
            Dim sw As New StreamWriter(ds)
            Dim decoratedText As String = "Fehler: " & Now() & " Text:" & stext
            sw.WriteLine(decoratedText)
            sw.Close()
        Catch ex As Exception

        End Try
    End Sub


    Public Sub OnTimedEvent(ByVal source As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles tmrQueuePolling.Elapsed
        ' ReadfromMQ stops the timer while it drains the queue and restarts it afterwards, so the
        ' 2000 ms interval counts from the end of each poll.
        ReadfromMQ()
    End Sub

    'Step 1 file watcher
    Private Sub OnFileEvent(ByVal source As Object, ByVal e As FileSystemEventArgs)

        Try
            Dim sXMLString As String
            Dim oread As StreamReader

            ' Created fires as soon as the file appears, often while it is still being written.
            System.Threading.Thread.Sleep(2000) 'wait for MQB04 to end

            SyncLock ImportLock
                Dim oDirXml As New DirectoryInfo(Params.Watchdir)

                ' Every xml file in the folder is handled. Outside debug mode each file is deleted
                ' whether or not it imported. An exception on any file ends this pass.
                For Each resFileXml As FileInfo In oDirXml.GetFiles("*.xml")

                    'read the xml file
                    oread = New StreamReader(resFileXml.FullName)
                    sXMLString = oread.ReadToEnd() 'get the string to the variable
                    oread.Close()

                    'default extension for bad execution
                    Dim resExtension As String = ".err"

                    'default continuation for renaming
                    Dim resfile As String = Format(Now(), "yyyyMMddHHmmssffff")

                    'if successful
                    If XMLtoObj(sXMLString) Then

                        'insert the record to journale and 
                        If DBImport() Then
                            ' Only a file that both parses and imports keeps .xml; a parse failure
                            ' leaves the .err default.
                            resExtension = ".xml"
                        Else
                            resExtension = ".err"
                        End If
                    End If

                    ''Close the file and Rename it with the extension.
                    If Params.DebugMode = True Then
                        'Rename and save the processed file when in debug mode
                        File.Move(resFileXml.FullName, Params.DebugDir & resfile & resExtension)
                    Else
                        'delete file if not in debugging mode
                        File.Delete(resFileXml.FullName)
                    End If

                Next
            End SyncLock

        Catch exp As Exception

            m_log.Log("LORBEVIO: FileWatcher Error: " & exp.Message, JournalEntryType.Errormessage)
        End Try

    End Sub

    'Step 2
    Private Function DBImport() As Boolean

        ' Init and Transform must succeed before any record step. The steps run in this fixed
        ' order, each only if all earlier ones succeeded and the data holds that part.
        DBImport = DBHandling.Init(XMLHandling.Stamm1)

		If DBImport Then
			DBImport = XMLHandling.Stamm1.Transform()
		End If

        'process the records

		'process Nat Kunde
		If DBImport And XMLHandling.Stamm1.HasPartnerNat Then DBImport = DBHandling.partnerNat()

		'process Jur Kunde
		If DBImport And XMLHandling.Stamm1.HasPartnerJur Then DBImport = DBHandling.partnerJur()

        'process Haupadresse
		If DBImport And XMLHandling.Stamm1.HasHauptadresse Then DBImport = DBHandling.partnerHauptadresse()

        'process Versandadresse
		If DBImport And XMLHandling.Stamm1.HasVersandadresse Then DBImport = DBHandling.partnerVersandadresse()

        'process Mitarbeiter
		If DBImport And XMLHandling.Stamm1.HasMitarbeiter Then DBImport = DBHandling.Mitarbeiter()

        'process VV
		If DBImport And XMLHandling.Stamm1.HasVV Then DBImport = DBHandling.VV()

		If DBImport Then
			m_log.Log("LORBEVIO: DB Abgleich ENDE", JournalEntryType.Information)
		Else
			' Success is always logged; failures only while the ErrorStopper allows.
			If myStopper.insert Then
				m_log.Log("LORBEVIO: DB Abgleich ERROR", JournalEntryType.Errormessage)
			End If
		End If
		Return DBImport

    End Function

	'Step 3
	Private Function XMLtoObj(ByVal strXMLContent As String) As Boolean
		Try
			XMLtoObj = XMLHandling.Load(strXMLContent)
		Catch ex As Exception
			m_log.Log("LORBEVIO: Error bei XML->Obj: " & ex.Message, JournalEntryType.Errormessage)
			Return False
		End Try
	End Function

	''' <summary>
	''' The timer is stopped first so no second poll starts while this one is still getting
	''' messages.
	''' </summary>
	Private Function ReadfromMQ() As Boolean

        Dim sRead As String
        Dim qMgr As MQQueueManager
        Dim qIn As MQQueue = Nothing
        tmrQueuePolling.Stop()

        Dim MQQueueOutName As String = Params.MQQueueName

        Try
            ' MQEnvironment holds process-wide client settings, read when the queue manager is
            ' created below.
            MQEnvironment.Hostname = Params.MQHostname
            MQEnvironment.Port = Params.MQPort
            MQEnvironment.Channel = Params.MQChannel

            Try
                ' If connecting fails, qIn stays Nothing; the Get below then throws and the outer
                ' handler reports it.
                qMgr = New MQQueueManager() 'fetch from configuration file MC85.config.xml
                qIn = qMgr.AccessQueue(MQQueueOutName, MQC.MQOO_INPUT_AS_Q_DEF + MQC.MQOO_FAIL_IF_QUIESCING)
            Catch exp As Exception
                m_log.Log("LORBEVIO: MQ Error: " & exp.Message, JournalEntryType.Errormessage)
            End Try

        Catch mqex As MQException
            m_log.Log("LORBEVIO: Error: " & mqex.Message, JournalEntryType.Errormessage)
            m_log.Log("LORBEVIO: Errorcode: " & CStr(mqex.CompletionCode), JournalEntryType.Errormessage)
            m_log.Log("LORBEVIO: Reasoncode: " & CStr(mqex.ReasonCode), JournalEntryType.Errormessage)
        End Try

        Try
            Dim bloop As Boolean = True
            While bloop
                Dim inputMsg As New MQMessage()
                Dim gmo As New MQGetMessageOptions()
                Try
                    ' WaitInterval is in milliseconds and reuses TimerInterval; a non-numeric or
                    ' non-positive value falls back to 15000.
                    If CInt(Params.TimerInterval) > 0 Then
                        gmo.WaitInterval = Params.TimerInterval 'we use the interval from ini file
                    Else
                        gmo.WaitInterval = 15000
                    End If
                Catch ex As Exception
                    gmo.WaitInterval = 15000
                End Try
                ' With MQGMO_WAIT, Get blocks up to WaitInterval before raising NO_MSG_AVAILABLE.
                ' Example: TimerInterval 5000 ends each poll about 5 seconds after the last
                ' message.
                gmo.Options = MQC.MQGMO_WAIT

                Try
                    qIn.Get(inputMsg, gmo)

                    ' Only string-format messages are parsed; other formats are passed over with a
                    ' rate-limited error entry.
                    If inputMsg.Format.CompareTo(MQC.MQFMT_STRING) = 0 Then

                        ' format a text message 
                        sRead = inputMsg.ReadString(inputMsg.MessageLength)
                        Dim iniMessage As String = sRead

                        'write debug file
                        If Params.DebugMode Then
                            writeDebug(sRead)
                        End If

                        'parse the content of the file
                        SyncLock ImportLock
                            If XMLtoObj(iniMessage) Then
                                ReadfromMQ = DBImport()
                            Else
                                ReadfromMQ = False
                            End If
                        End SyncLock
                    Else
                        If myStopper.insert Then
                            m_log.Log("LORBEVIO: Non-text message", JournalEntryType.Errormessage)
                        End If
                        ReadfromMQ = False
                    End If
                Catch ex As MQException
                    ' An empty queue is the normal end of a poll and is logged as information
                    ' every time; any other MQ error also ends it.
                    If ex.Reason = MQC.MQRC_NO_MSG_AVAILABLE Then
                        ' no more messages
                        m_log.Log("LORBEVIO: no more messages", JournalEntryType.Information)
                        bloop = False
                    Else
                        If myStopper.insert Then
                            m_log.Log("LORBEVIO: MQQueue::Get ended with {0}: " & ex.Message, JournalEntryType.Errormessage)
                        End If

                        bloop = False
                    End If
                    ReadfromMQ = False
                End Try

                'do not loop if the ini line is set to false
                If LCase(Params.LoopQueue) = "false" Then
                    bloop = False
                End If

            End While
        Catch e As Exception
            If myStopper.insert Then
                m_log.Log("LORBEVIO: Error bei GET: " & e.Message, JournalEntryType.Errormessage)
            End If

            ReadfromMQ = False
        Finally
            'reset timer to start
            If CInt(Params.TimerInterval) > 0 Then
                Me.tmrQueuePolling.Start()
            End If
            'each poll connects anew; disconnecting also closes the queue opened on the connection
            If Not (qMgr Is Nothing) Then qMgr.Disconnect()
        End Try
    End Function

    'for checking purposes
    Private Function writeDebug(ByVal xmlstring As String) As Boolean

        ' DebugDir is joined by plain concatenation, so it must end with a path separator. Two
        ' writes within the same ten-thousandth of a second append to one file.
        Dim bReturn As Boolean = True

        Try
            ' This text is added only once to the file.

            'File name
            Dim sDateName As String = Format(Now(), "yyyyMMddHHmmssffff")

            'Create a file to write to.
            Dim sw As StreamWriter = File.AppendText(Params.DebugDir & sDateName & ".xml")

            'Write field information
            sw.WriteLine(xmlstring)
            sw.Close()

        Catch ex As Exception
            m_log.Log("LORBEVIO: Error beim Abspeichern der Debug .xml Daten")
            bReturn = False
        End Try

        Return bReturn

    End Function


End Class
