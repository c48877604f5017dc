
''' <summary>
''' The service's settings, read by Loadparameters from LORBEVIO.ini beside the program: one
''' key=value per line; blank lines and lines starting with ";" or "#" are passed over.
''' </summary>
Public Class ClsParameter
    ''' <summary>
    ''' The String fields keep the trimmed text as written; only DebugMode, nb_errors, nb_seconds,
    ''' SqlTimeout and len_TXADZ are converted, and a key absent from the file leaves its field at
    ''' Nothing, False or 0.
    ''' </summary>
    Public Watchdir As String
    Public DebugMode As Boolean
    Public DebugDir As String
    Public TimerInterval As String
    Public LoopQueue As String
    Public MQHostname As String
    Public MQPort As String
    Public MQChannel As String
    Public MQQueueName As String
    Public nb_errors As Integer
    Public nb_seconds As Integer
    Public SqlTimeout As Integer
    Public CDMuter As String
    Public DefaultBetreuerID As String
    Public len_TXADZ As Integer
    Public ConnectionString_edoka As String
    Public ConnectionString_journale As String
    Public ConnectionString_tgdata As String

    Public Sub Loadparameters()
        ' appPath is joined to the file name with no separator, so it must end with one; a missing
        ' file makes ReadAllLines throw.
        For Each sLine As String In IO.File.ReadAllLines(appPath & "LORBEVIO.ini")
            Dim iPos As Integer = InStr(sLine, "=")
            ' iPos > 1 needs a non-empty key, so lines without "=" (iPos 0) or starting with it
            ' are skipped; a repeated key keeps its last value.
            If iPos > 1 And Not sLine.StartsWith(";") And Not sLine.StartsWith("#") Then
                ' Only the first "=" splits the line, so values may contain more of them, as
                ' connection strings do: "MQPort = 1414" gives iPos 8, key "mqport" and value
                ' "1414".
                Dim sValue As String = Trim(Mid(sLine, iPos + 1))
                Select Case LCase(Trim(Left(sLine, iPos - 1)))
                    Case "watchdir" : Watchdir = sValue
                    ' CBool and CInt throw on text they cannot convert, which ends the load at
                    ' that line.
                    Case "debugmode" : DebugMode = CBool(sValue)
                    Case "debugdir" : DebugDir = sValue
                    Case "timerinterval" : TimerInterval = sValue
                    Case "loopqueue" : LoopQueue = sValue
                    Case "mqhostname" : MQHostname = sValue
                    Case "mqport" : MQPort = sValue
                    Case "mqchannel" : MQChannel = sValue
                    Case "mqqueuename" : MQQueueName = sValue
                    Case "nb_errors" : nb_errors = CInt(sValue)
                    Case "nb_seconds" : nb_seconds = CInt(sValue)
                    Case "sqltimeout" : SqlTimeout = CInt(sValue)
                    Case "cdmuter" : CDMuter = sValue
                    Case "defaultbetreuerid" : DefaultBetreuerID = sValue
                    Case "len_txadz" : len_TXADZ = CInt(sValue)
                    Case "connectionstring_edoka" : ConnectionString_edoka = sValue
                    Case "connectionstring_journale" : ConnectionString_journale = sValue
                    Case "connectionstring_tgdata" : ConnectionString_tgdata = sValue
                End Select
            End If
        Next
    End Sub
End Class
