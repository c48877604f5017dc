' Stand-in for the maker's logging library bms.dll (bms.Logging and the Common.Common enums),
' which cannot be had here. Each call appends one journal line (time, entry type, text) to
' journal.log beside the running program.
Imports System.IO

Namespace Common
    Public Module Common
        Public Enum JobType
            KONV
        End Enum

        Public Enum JournalEntryType
            Journal
            Information
            Warning
            [Error]
            ErrorEntry
            ErrorMsg
            SuccessAudit
            FailureAudit
        End Enum
    End Module
End Namespace

Namespace bms
    Public Class Logging
        Private ReadOnly _application As Integer
        Private ReadOnly _job As Common.JobType
        Private Shared ReadOnly _lock As New Object

        ''' <summary>Path of the journal file: journal.log beside the running program.</summary>
        Public Shared ReadOnly Property JournalFile As String
            Get
                Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "journal.log")
            End Get
        End Property

        Public Sub New(ByVal application As Integer, ByVal job As Common.JobType)
            _application = application
            _job = job
        End Sub

        Public Sub Start()
            Log("Job start: application " & _application & ", " & _job.ToString(), Common.JournalEntryType.Journal)
        End Sub

        Public Sub Log(ByVal text As String)
            Log(text, Common.JournalEntryType.Information)
        End Sub

        Public Sub Log(ByVal text As String, ByVal entryType As Common.JournalEntryType)
            SyncLock _lock
                File.AppendAllText(JournalFile, Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & vbTab & entryType.ToString() & vbTab & text & Environment.NewLine)
            End SyncLock
        End Sub

        Public Sub Ende()
            Log("Job end: application " & _application & ", " & _job.ToString(), Common.JournalEntryType.Journal)
        End Sub
    End Class
End Namespace
