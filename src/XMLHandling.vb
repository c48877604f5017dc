' Parses an XML string into a fresh Stammdaten kept in the public Stamm1 and checks that each
' section it reports as present carries its key number. A failed check clears that section's flag,
' logs the reason and makes Load return False. The two IsValid overloads read a file or a string
' to the end through a validating reader. On each validation event, ValidationCallback clears the
' module-wide _validationSuccess flag.
Option Strict On
Imports System.Xml
Imports System.Xml.Schema



Module XMLHandling

    ''' <summary>
    ''' Shared by both IsValid overloads and ValidationCallback, so validation runs must not overlap
    ''' or they overwrite each other's result.
    ''' </summary>
    Private _validationSuccess As Boolean
    ''' <summary>
    ''' Replaced only after LoadXml succeeds, so on malformed input the previous instance stays.
    ''' After a failed check it keeps the parsed data with that section's flag cleared.
    ''' </summary>
    Public Stamm1 As Stammdaten

    Public Function Load(ByVal strData As String) As Boolean
        ' Starts True and every later check tests it first, so the first failing section stops all
        ' further checks and only its flag is cleared.
        Load = True
        Try
            If Load Then
                Dim xmlStamm As New XmlDocument
                ' With no resolver, external DTDs or entities referenced by the document are not
                ' fetched during parsing.
                xmlStamm.XmlResolver = Nothing
                ' Malformed input throws here, and the Catch below turns it into a logged False.
                xmlStamm.LoadXml(strData)
                Stamm1 = New Stammdaten
                If Not Stamm1.fill(xmlStamm) Then
                    m_log.Log("LORBEVIO: Fehler beim Einlesen des XML", Common.Common.JournalEntryType.ErrorEntry)
                    Load = False
                End If
            End If
            If Load Then
                ' Unlike the section checks, a missing header does not clear any flag.
                If Not Stamm1.HasResultHeader Then
                    Load = False
                    m_log.Log("LORBEVIO: Kein ResultHeader in XML vorhanden", Common.Common.JournalEntryType.ErrorEntry)
                End If
                ' Example: PartnerNat present with an empty _partnerNummer sets HasPartnerNat
                ' False and Load False, and PartnerJur and every later section are then left
                ' unchecked.
                If Load And Stamm1.HasPartnerNat Then
                    If Stamm1._ResultContent._partnerNat._partnerNummer = "" Then
                        Stamm1.HasPartnerNat = False
                        Load = False
                        m_log.Log("LORBEVIO: Fehler in PartnerNat, keine Partnernummer", Common.Common.JournalEntryType.ErrorEntry)
                    End If
                End If
                If Load And Stamm1.HasPartnerJur Then
                    If Stamm1._ResultContent._partnerJur._partnerNummer = "" Then
                        Stamm1.HasPartnerJur = False
                        Load = False
                        m_log.Log("LORBEVIO: Fehler in PartnerJur, keine Partnernummer", Common.Common.JournalEntryType.ErrorEntry)
                    End If
                End If
                If Load And Stamm1.HasHauptadresse Then
                    If Stamm1._ResultContent._hauptAdresse._objektRefNr = "" Then
                        Stamm1.HasHauptadresse = False
                        Load = False
                        m_log.Log("LORBEVIO: Fehler in Hauptadresse, keine Partnernummer", Common.Common.JournalEntryType.ErrorEntry)
                    End If
                End If
                If Load And Stamm1.HasVersandadresse Then
                    If Stamm1._ResultContent._versandAdresse._objektRefNr = "" Then
                        Stamm1.HasVersandadresse = False
                        Load = False
                        m_log.Log("LORBEVIO: Fehler in VersandAdresse, keine Partnernummer", Common.Common.JournalEntryType.ErrorEntry)
                    End If
                    ' Versandadresse needs both _objektRefNr and _objektNr, and the second is
                    ' checked only if the first passed.
                    If Load And Stamm1._ResultContent._versandAdresse._objektNr = "" Then
                        Stamm1.HasVersandadresse = False
                        Load = False
                        m_log.Log("LORBEVIO: Fehler in VersandAdresse, keine objektNr (Bezug zu Partnernummer Versandadresse)", Common.Common.JournalEntryType.ErrorEntry)
                    End If
                End If
                If Load And Stamm1.HasVV Then
                    If Stamm1._ResultContent._vv._PartnerNummer = "" Then
                        Stamm1.HasVV = False
                        Load = False
                        m_log.Log("LORBEVIO: Fehler in VV, keine Partnernummer", Common.Common.JournalEntryType.ErrorEntry)
                    End If
                End If
                ' Success writes nothing to the log, so only a failed run gets the closing entry.
                If Load Then
                Else
                    m_log.Log("LORBEVIO: Validierung ENDE NOK", Common.Common.JournalEntryType.ErrorEntry)
                End If
            End If
        Catch ex As Exception
            m_log.Log("LORBEVIO: Error Load: " & ex.Message, Common.Common.JournalEntryType.ErrorEntry)
            Load = False
        End Try
    End Function

    ''' <summary>
    ''' Errors are reported through ValidationCallback rather than thrown, because a handler is
    ''' attached before reading.
    ''' </summary>
    Private Function IsValid(ByVal xmlImportFile As System.IO.FileInfo) As Boolean
        Dim ReadTextXML As XmlTextReader = Nothing
        Try
            ReadTextXML = New XmlTextReader(xmlImportFile.FullName)
            Dim eventReaderXML As New XmlValidatingReader(ReadTextXML)
            AddHandler eventReaderXML.ValidationEventHandler, AddressOf ValidationCallback
            ' Reset before reading so a failure from an earlier run does not carry over.
            _validationSuccess = True

            ' Reading to the end drives validation, and each problem found raises the callback.
            While eventReaderXML.Read()
            End While

            eventReaderXML.Close()
            ReadTextXML.Close()

            Return _validationSuccess

        Catch ex As Exception
            ' Any exception, such as unreadable or malformed input, counts as invalid and is not
            ' logged. The file is closed again.
            If Not (ReadTextXML Is Nothing) Then ReadTextXML.Close()
            _validationSuccess = False
            Return _validationSuccess
        End Try
    End Function

    Private Function IsValid(ByVal strData As String) As Boolean
        Try
            Dim ReadTextXML As New XmlTextReader(New System.IO.StringReader(strData))
            Dim eventReaderXML As New XmlValidatingReader(ReadTextXML)
            AddHandler eventReaderXML.ValidationEventHandler, AddressOf ValidationCallback
            _validationSuccess = True

            While eventReaderXML.Read()
            End While

            eventReaderXML.Close()
            ReadTextXML.Close()

            Return _validationSuccess

        Catch ex As Exception
            _validationSuccess = False
            Return _validationSuccess
        End Try
    End Function

    ''' <summary>
    ''' Every event counts as failure, because args.Severity is not checked.
    ''' </summary>
    Private Sub ValidationCallback(ByVal sender As Object, ByVal args As System.Xml.Schema.ValidationEventArgs)
        Try
            _validationSuccess = False
            m_log.Log("LORBEVIO: Validation error: " & args.Message & Environment.NewLine, Common.Common.JournalEntryType.ErrorEntry)
        Catch ex As Exception
            ' A logging failure propagates out of Read into the calling IsValid's Catch, which
            ' then returns False.
            Throw ex
        End Try
    End Sub


End Module
