' Parses an XML string into the shared Stammdaten instance and checks that each section the parsed
' data reports as present carries its key reference number, logging each failure and returning
' False. Two private IsValid overloads read a file or a string through an XmlValidatingReader.
' ValidationCallback clears a module-level flag, which the overloads reset to True before reading
' and return afterwards. Load itself does not call the IsValid overloads.
Option Explicit On 

Imports System.Xml
Imports System.Xml.Schema
Imports System.IO

Module XMLHandling
    ''' <summary>
    ''' Shared by both IsValid overloads and ValidationCallback, it holds only the outcome of the
    ''' latest validation run and is overwritten by each new run.
    ''' </summary>
    Private _validationSuccess As Boolean
    Public Stamm1 As Stammdaten

    Public Function Load(ByVal strData As String) As Boolean
        ' Each check runs only while retVal is still True, so the first failing check skips the
        ' later ones. The Catch turns any exception, such as malformed XML in LoadXml, into False.
        Dim retVal As Boolean = True
        Try


            If retVal Then
                Dim xmlObj As New Xml.XmlDocument
                ' With no resolver, LoadXml does not fetch external DTDs or entities that the
                ' document references.
                xmlObj.XmlResolver = Nothing
                xmlObj.LoadXml(strData)

                ' A fresh instance replaces any earlier Stamm1 before filling, so a failed load
                ' leaves Stamm1 holding the partial new data, not the previous result.
                Stamm1 = New Stammdaten

                If Not Stamm1.fill(xmlObj) Then
                    m_log.Log("LORBEVIO: Fehler beim Einlesen des XML", Common.JournalEntryType.ErrorMsg)
                    retVal = False
                End If
            End If

            If retVal Then
                'Content validieren

                'Validierung Header
                If Not Stamm1.HasResultHeader Then
                    retVal = False
                    m_log.Log("LORBEVIO: Kein ResultHeader in XML vorhanden", Common.JournalEntryType.ErrorMsg)
                End If

                If retVal And Stamm1.HasPartnerNat Then
                    If Stamm1._ResultContent._partnerNat._partnerNummer = "" Then
                        ' Clearing the flag as well as returning False lets code that still reads
                        ' Stamm1 treat this section as absent.
                        Stamm1.HasPartnerNat = False
                        retVal = False
                        m_log.Log("LORBEVIO: Fehler in PartnerNat, keine Partnernummer", Common.JournalEntryType.ErrorMsg)
                    End If
                End If

                If retVal And Stamm1.HasPartnerJur Then
                    If Stamm1._ResultContent._partnerJur._partnerNummer = "" Then
                        Stamm1.HasPartnerJur = False
                        retVal = False
                        m_log.Log("LORBEVIO: Fehler in PartnerJur, keine Partnernummer", Common.JournalEntryType.ErrorMsg)
                    End If
                End If

                If retVal And Stamm1.HasHauptadresse Then
                    If Stamm1._ResultContent._hauptAdresse._objektRefNr = "" Then
                        Stamm1.HasHauptadresse = False
                        retVal = False
                        m_log.Log("LORBEVIO: Fehler in Hauptadresse, keine Partnernummer", Common.JournalEntryType.ErrorMsg)
                    End If
                End If

                ' Versandadresse needs both objektRefNr and objektNr. If objektRefNr is empty,
                ' only that error is logged, because retVal is already False when the objektNr
                ' check runs.
                If retVal And Stamm1.HasVersandadresse Then
                    If Stamm1._ResultContent._versandAdresse._objektRefNr = "" Then
                        Stamm1.HasVersandadresse = False
                        retVal = False
                        m_log.Log("LORBEVIO: Fehler in VersandAdresse, keine Partnernummer", Common.JournalEntryType.ErrorMsg)
                    End If

                    If retVal And Stamm1._ResultContent._versandAdresse._objektNr = "" Then
                        Stamm1.HasVersandadresse = False
                        retVal = False
                        m_log.Log("LORBEVIO: Fehler in VersandAdresse, keine objektNr (Bezug zu Partnernummer Versandadresse)", Common.JournalEntryType.ErrorMsg)
                    End If
                End If

                If retVal And Stamm1.HasVV Then
                    If Stamm1._ResultContent._vv._PartnerNummer = "" Then
                        Stamm1.HasVV = False
                        retVal = False
                        m_log.Log("LORBEVIO: Fehler in VV, keine Partnernummer", Common.JournalEntryType.ErrorMsg)
                    End If
                End If

                ' Only the failure path writes a summary entry; a successful validation logs
                ' nothing here.
                If retVal Then
                Else
                    m_log.Log("LORBEVIO: Validierung ENDE NOK", Common.JournalEntryType.ErrorMsg)
                End If
            End If
        Catch ex As Exception
            m_log.Log("LORBEVIO: Error Load: " & ex.Message, Common.JournalEntryType.ErrorMsg)
            retVal = False
        End Try
        Return retVal
    End Function

    Private Function IsValid(ByVal xmlImportFile As FileInfo) As Boolean

        ' Declared outside the Try so the Catch can still close the file after a failure.
        Dim reader As XmlTextReader = Nothing
        Try
            reader = New XmlTextReader(xmlImportFile.FullName)
            Dim validator As New XmlValidatingReader(reader)
            AddHandler validator.ValidationEventHandler, AddressOf ValidationCallback
            _validationSuccess = True

            ' Reading to the end is what drives validation. Each schema error raises
            ' ValidationCallback and reading continues, so every error in the document is logged,
            ' not just the first.
            Do While validator.Read()
                'intentionally left blank
            Loop
            validator.Close()
            reader.Close()
            Return _validationSuccess
        Catch ex As Exception
            ' An unreadable file or malformed XML counts as invalid; the file is closed again.
            If Not (reader Is Nothing) Then reader.Close()
            _validationSuccess = False
            Return _validationSuccess
        End Try
    End Function

    Private Function IsValid(ByVal strData As String) As Boolean

        Try
            ' The string is read through a StringReader, so no file access is involved.
            Dim reader As New XmlTextReader(New StringReader(strData))
            Dim validator As New XmlValidatingReader(reader)
            AddHandler validator.ValidationEventHandler, AddressOf ValidationCallback
            _validationSuccess = True

            Do While validator.Read()
                'intentionally left blank
            Loop
            validator.Close()
            reader.Close()
            Return _validationSuccess
        Catch ex As Exception
            _validationSuccess = False
            Return _validationSuccess
        End Try
    End Function

    Private Sub ValidationCallback(ByVal sender As Object, ByVal args As ValidationEventArgs)
        Try
            _validationSuccess = False
            m_log.Log("LORBEVIO: Validation error: " & args.Message & Environment.NewLine, Common.JournalEntryType.ErrorMsg)
        Catch ex As Exception
            ' An exception from logging propagates out of validator.Read into the calling IsValid,
            ' whose Catch turns it into a False result.
            Throw ex
        End Try
    End Sub
End Module
