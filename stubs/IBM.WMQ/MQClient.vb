' Stand-in for the IBM MQ .NET client classes (IBM.WMQ), which cannot be had here. The classes
' talk over TCP to the stand-in queue manager in QueueManagerServer.vb (same assembly), one text
' line per request: "OPEN <queue>" and "GET <wait ms>"; answers are "OK", "ERR <reason>" or
' "MSG <format>" followed by "<length>" and the message text.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text

Namespace IBM.WMQ

    Public Class MQC
        Public Const MQOO_INPUT_AS_Q_DEF As Integer = 1
        Public Const MQOO_FAIL_IF_QUIESCING As Integer = 8192
        Public Const MQGMO_WAIT As Integer = 1
        Public Const MQFMT_STRING As String = "MQSTR   "
        Public Const MQCC_FAILED As Integer = 2
        Public Const MQRC_NO_MSG_AVAILABLE As Integer = 2033
        Public Const MQRC_UNKNOWN_OBJECT_NAME As Integer = 2085
        Public Const MQRC_HOST_NOT_AVAILABLE As Integer = 2538
    End Class

    Public Class MQEnvironment
        Public Shared Hostname As String
        Public Shared Port As Integer
        Public Shared Channel As String
    End Class

    Public Class MQException
        Inherits Exception

        Public ReadOnly CompletionCode As Integer
        Public ReadOnly ReasonCode As Integer

        Public Sub New(ByVal completionCode As Integer, ByVal reasonCode As Integer)
            MyBase.New("MQRC " & reasonCode)
            Me.CompletionCode = completionCode
            Me.ReasonCode = reasonCode
        End Sub

        Public ReadOnly Property Reason As Integer
            Get
                Return ReasonCode
            End Get
        End Property
    End Class

    Public Class MQGetMessageOptions
        Public Options As Integer
        Public WaitInterval As Integer
    End Class

    Public Class MQMessage
        Public Format As String = ""
        Private _text As String = ""
        Private _position As Integer

        Public ReadOnly Property MessageLength As Integer
            Get
                Return _text.Length
            End Get
        End Property

        Public Function ReadString(ByVal length As Integer) As String
            If _position + length > _text.Length Then Throw New EndOfStreamException()
            ReadString = _text.Substring(_position, length)
            _position += length
        End Function

        Friend Sub SetContent(ByVal format As String, ByVal text As String)
            Me.Format = format
            _text = text
            _position = 0
        End Sub
    End Class

    ''' <summary>One connection to the queue manager at MQEnvironment.Hostname and Port.</summary>
    Public Class MQQueueManager
        Friend ReadOnly Reader As StreamReader
        Friend ReadOnly Writer As StreamWriter
        Private ReadOnly _client As TcpClient

        Public Sub New()
            Try
                _client = New TcpClient(MQEnvironment.Hostname, MQEnvironment.Port)
                Reader = New StreamReader(_client.GetStream(), New UTF8Encoding(False))
                Writer = New StreamWriter(_client.GetStream(), New UTF8Encoding(False)) With {.AutoFlush = True, .NewLine = vbLf}
            Catch ex As SocketException
                Throw New MQException(MQC.MQCC_FAILED, MQC.MQRC_HOST_NOT_AVAILABLE)
            End Try
        End Sub

        Public Function AccessQueue(ByVal queueName As String, ByVal openOptions As Integer) As MQQueue
            Request("OPEN " & queueName)
            Return New MQQueue(Me)
        End Function

        ''' <summary>Ends the connection; the queue manager forgets the queue opened on it.</summary>
        Public Sub Disconnect()
            _client.Close()
        End Sub

        ''' <summary>Sends one request line; an "ERR" answer becomes an MQException.</summary>
        Friend Function Request(ByVal line As String) As String
            Writer.WriteLine(line)
            Dim answer As String = Reader.ReadLine()
            If answer Is Nothing Then Throw New MQException(MQC.MQCC_FAILED, MQC.MQRC_HOST_NOT_AVAILABLE)
            If answer.StartsWith("ERR ") Then Throw New MQException(MQC.MQCC_FAILED, CInt(answer.Substring(4)))
            Return answer
        End Function
    End Class

    Public Class MQQueue
        Private ReadOnly _manager As MQQueueManager

        Friend Sub New(ByVal manager As MQQueueManager)
            _manager = manager
        End Sub

        ''' <summary>Takes the oldest message off the queue, waiting up to WaitInterval with MQGMO_WAIT.</summary>
        Public Sub [Get](ByVal message As MQMessage, ByVal options As MQGetMessageOptions)
            Dim wait As Integer = If((options.Options And MQC.MQGMO_WAIT) <> 0, options.WaitInterval, 0)
            Dim answer As String = _manager.Request("GET " & wait)
            Dim length As Integer = CInt(_manager.Reader.ReadLine())
            Dim buffer(length - 1) As Char
            Dim read As Integer = 0
            While read < length
                read += _manager.Reader.Read(buffer, read, length - read)
            End While
            message.SetContent(answer.Substring(4), New String(buffer))
        End Sub
    End Class

End Namespace
