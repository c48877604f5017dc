' Shares process-wide state through module-level fields: the parameters loaded in OnStart,
' counters, the executable's folder, three database connection providers with their strings,
' document keys, and the logger that OnStart creates.
Imports System.IO
Imports bms
Imports Common.Common

Module Globals

	Public args As String() = System.Environment.GetCommandLineArgs()

    'XML file operation
    Public Params As ClsParameter = New ClsParameter
    Public Fehler As Integer = 0
    Public Warning As Integer = 0

    ''' <summary>
    ''' Ends in a backslash so callers can append a bare file name, as OnStart does for Error.txt.
    ''' </summary>
    Public appPath As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetEntryAssembly.Location) & "\"


	Public conn_edoka As New edokadb.clsConnectionProvider
	Public sConnectionString_edoka As String
    Public conn_journale As New edokadb.clsConnectionProvider
    Public sConnectionString_journale As String
    Public conn_tgdata As New edokadb.clsConnectionProvider
    Public sConnectionString_tgdata As String

    Public DokumentID As String
    Public ColdDokumentID As String
    Public KeyNr As Long
	Public oread As StreamReader

    Public Applikationsdaten As System.Data.DataTable
    Public AppldataRow As Integer

    'Logging
    Public m_log As bms.Logging

End Module
