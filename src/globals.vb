' Holds process-wide shared state as module members: the loaded parameters, the logger, the
' database connection providers and the executable's folder. Members are initialised when the
' module is first used, so Params exists before OnStart calls Loadparameters.
Option Strict Off
Option Explicit On 


Imports System.Reflection
Imports System.IO

Imports bms
Imports System.Data
Imports LORBEVIO.edokadb

Module Globals


#Region " Fields "
    Public args As String() = Environment.GetCommandLineArgs()
    Public Params As ClsParameter = New ClsParameter


    ''' <summary>
    ''' Stays Nothing until OnStart creates and assigns the logger.
    ''' </summary>
    Public m_log As bms.Logging

    Public conn_edoka As clsConnectionProvider = New clsConnectionProvider
    Public conn_journale As clsConnectionProvider = New clsConnectionProvider
    Public conn_tgdata As clsConnectionProvider = New clsConnectionProvider

    Public Fehler As Integer = 0
    Public Warning As Integer = 0

    Public Applikationsdaten As DataTable

    Public AppldataRow As Int32

    Public sConnectionString_edoka As String
    Public sConnectionString_journale As String
    Public sConnectionString_tgdata As String

    Public DokumentID As String
    Public ColdDokumentID As String

    Public KeyNr As Long

    Public oread As StreamReader

    '/// Pfad der ausgefuehrt wird
    Public appPath As String = System.IO.Path.GetDirectoryName([Assembly].GetEntryAssembly.Location) & "\"

#End Region

End Module
