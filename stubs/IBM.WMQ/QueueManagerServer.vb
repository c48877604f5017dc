' Stand-in for an IBM MQ queue manager, which cannot be had here: a console program that serves
' each queue from a folder of its own, <queues folder>/<queue name>, one file a message, oldest
' first. A message is taken off when it is read; a message is put by copying a file into the
' queue's folder. Every message is a string message (MQFMT_STRING).
' Start: mono IBM.WMQ.exe <port> <queues folder>
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Namespace IBM.WMQ

    Public Module QueueManagerServer
        Private _root As String
        Private ReadOnly _lock As New Object

        Public Sub Main(ByVal args As String())
            _root = args(1)
            Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
            listener.Start()
            Console.WriteLine("Queue manager stand-in on 127.0.0.1:" & args(0) & ", queues in " & Path.GetFullPath(_root))
            Do
                Dim client As TcpClient = listener.AcceptTcpClient()
                Dim worker As New Thread(Sub() Serve(client))
                worker.IsBackground = True
                worker.Start()
            Loop
        End Sub

        Private Sub Serve(ByVal client As TcpClient)
            Using client
                Dim reader As New StreamReader(client.GetStream(), New UTF8Encoding(False))
                Dim writer As New StreamWriter(client.GetStream(), New UTF8Encoding(False)) With {.AutoFlush = True, .NewLine = vbLf}
                Dim queueFolder As String = Nothing
                Try
                    Do
                        Dim line As String = reader.ReadLine()
                        If line Is Nothing Then Exit Do
                        If line.StartsWith("OPEN ") Then
                            queueFolder = Path.Combine(_root, line.Substring(5))
                            writer.WriteLine(If(Directory.Exists(queueFolder), "OK", "ERR " & MQC.MQRC_UNKNOWN_OBJECT_NAME))
                        ElseIf line.StartsWith("GET ") And queueFolder IsNot Nothing Then
                            Dim text As String = TakeOldest(queueFolder, CInt(line.Substring(4)))
                            If text Is Nothing Then
                                writer.WriteLine("ERR " & MQC.MQRC_NO_MSG_AVAILABLE)
                            Else
                                writer.WriteLine("MSG " & MQC.MQFMT_STRING)
                                writer.WriteLine(text.Length)
                                writer.Write(text)
                            End If
                        Else
                            writer.WriteLine("ERR " & MQC.MQRC_UNKNOWN_OBJECT_NAME)
                        End If
                    Loop
                Catch ex As IOException
                End Try
            End Using
        End Sub

        ''' <summary>Reads and deletes the oldest file of the folder; Nothing when none arrives within waitMs.</summary>
        Private Function TakeOldest(ByVal folder As String, ByVal waitMs As Integer) As String
            Dim deadline As Date = Now.AddMilliseconds(waitMs)
            Do
                SyncLock _lock
                    Dim oldest As FileInfo = New DirectoryInfo(folder).GetFiles().OrderBy(Function(f) f.LastWriteTimeUtc).ThenBy(Function(f) f.Name).FirstOrDefault()
                    If oldest IsNot Nothing Then
                        Dim text As String = File.ReadAllText(oldest.FullName, Encoding.UTF8)
                        oldest.Delete()
                        Return text
                    End If
                End SyncLock
                If Now >= deadline Then Return Nothing
                Thread.Sleep(100)
            Loop
        End Function
    End Module

End Namespace
