' Reads one XML result document into nested public field holders, then turns selected fields into
' target codes and bounded lengths. The caller runs fill first. It keeps the document in _doc,
' reads the header and state, and copies at most one content section into _ResultContent, choosing
' by a fixed priority and raising the matching Has flag. Transform then uses those flags to run
' that section's Transform_ step and afterwards its len_ step. Those steps call helpers that query
' mapping tables and a stored procedure through the shared connection settings. Lookup failures
' are logged and replaced by fallback values such as "", "0", "9" or "756", so callers read
' results straight from the public fields.
Option Strict Off
Option Explicit On

''' <summary>
''' All state lives in public fields that fill writes and Transform rewrites in place. An instance
''' therefore holds one document's data, and callers read the transformed values directly from the
''' nested objects.
''' </summary>
Public Class Stammdaten

    ''' <summary>
    ''' Set by fill from result/resultName. It is "" when that element is missing, because
    ''' ReadSingleNode swallows the lookup failure.
    ''' </summary>
    Public _ResultName As String
    ''' <summary>
    ''' The header, content and state holders are created with the instance, so their nested objects
    ''' exist even when fill finds no matching section.
    ''' </summary>
    Public _ResultHeader As New resultHeader
    Public _ResultContent As New resultContent
    Public _ResultState As New resultState

    ''' <summary>
    ''' fill only ever sets these flags to True and never clears them, so a second fill on the same
    ''' instance keeps the flags raised by the first call. Transform reads the content flags to
    ''' decide which sections to convert.
    ''' </summary>
    Public HasResultHeader As Boolean = False
    Public HasResultContent As Boolean = False
    Public HasPartnerNat As Boolean = False
    Public HasPartnerJur As Boolean = False
    Public HasHauptadresse As Boolean = False
    Public HasVersandadresse As Boolean = False
    Public HasMitarbeiter As Boolean = False
    Public HasVV As Boolean = False
    Public HasResultState As Boolean = False
    Public XmlOk As Boolean = False

    ''' <summary>
    ''' Set by fill before any read. ReadSingleNode and ExistsNode both query it, so calling them
    ''' before fill leaves it Nothing; the resulting exceptions are caught inside those helpers.
    ''' </summary>
    Private _doc As System.Xml.XmlDocument
    ''' <summary>
    ''' Paths are built as "result/..." and are relative to the document node, so they match only
    ''' when the document element itself is named result.
    ''' </summary>
    Const ROOTNODE As String = "result"

    ''' <summary>
    ''' Unlike the content classes, these fields have no initializer. They stay Nothing when fill
    ''' finds no resultHeader element.
    ''' </summary>
    Public Class resultHeader
        Public _mandant As String
        Public _userID As String
        Public _Sprache As String
    End Class

    ''' <summary>
    ''' Holds one instance of every content section. fill populates at most one of them per
    ''' document, and the rest keep their "" defaults.
    ''' </summary>
    Public Class resultContent
        Public _partnerNat As New partnerNat
        Public _partnerJur As New partnerJur
        Public _hauptAdresse As New hauptAdresse
        Public _versandAdresse As New versandAdresse
        Public _vv As New vv
        Public _mitarbeiter As New mitarbeiter
    End Class

    ''' <summary>
    ''' Single-underscore fields are copied from resultContent/partnerNat by fill.
    ''' Transform_partnerNAT then rewrites several of them in place, for example _sex, _domizilCode,
    ''' _ablaufDatum and _sprache.
    ''' </summary>
    Public Class partnerNat
        Public _status As String = ""
        Public _partnerNummer As String = ""
        Public _name As String = ""
        Public _vorname As String = ""
        Public _kurzname As String = ""
        Public _geburtsDatum As String = ""
        Public _nationalitaet As String = ""
        Public _auslaenderstatus As String = ""
        Public _sprache As String = ""
        Public _sex As String = ""
        Public _betreuerId As String = ""
        Public _beruf As String = ""
        Public _kundenSegment As String = ""
        Public _versandInstruktion As String = ""
        Public _partnerAbwicklungsformCode As String = ""
        Public _domizilCode As String = ""
        Public _vipCode As String = ""
        Public _ablaufDatum As String = ""
        Public _AngestelltenArt As String = ""
        ''' <summary>
        ''' These double-underscore fields are not read from XML. Transform_partnerNAT derives each
        ''' of them, from __CDVIG00 through __saldiert, from the copied fields.
        ''' </summary>
        Public __CDVIG00 As String = ""
        Public __SAREC00 As String = ""
        Public __DMGEBJJ As String = ""
        Public __DMGEB00 As String = ""
        Public __NRNAT01 As String = ""
        Public __saldiert As String = ""

        'edoka
        Public _uid As String = ""
    End Class

    ''' <summary>
    ''' Filled from resultContent/partnerJur only when no partnerNat element was found first.
    ''' Transform_partnerJUR rewrites _ablaufDatum, _domizilCode and _sprache in place.
    ''' </summary>
    Public Class partnerJur
        Public _status As String = ""
        Public _partnerNummer As String = ""
        Public _name As String = ""
        Public _kurzname As String = ""
        Public _nationalitaet As String = ""
        Public _sprache As String = ""
        Public _handelRegOrt As String = ""
        Public _handelRegDatum As String = ""
        Public _betreuerId As String = ""
        Public _branche As String = ""
        Public _kundenSegment As String = ""
        Public _versandInstruktion As String = ""
        Public _partnerAbwicklungsformCode As String = ""
        Public _domizilCode As String = ""
        Public _ablaufDatum As String = ""
        Public _vipCode As String = ""

        ''' <summary>
        ''' Derived by Transform_partnerJUR: __DMGRD00 and __DMGRDJJ come from _handelRegDatum,
        ''' __NRNAT01 from _nationalitaet, and the rest come from mapping-table lookups.
        ''' </summary>
        Public __DMGRD00 As String = ""
        Public __DMGRDJJ As String = ""
        Public __CDVIG00 As String = ""
        Public __SAREC00 As String = ""
        Public __NRNAT01 As String = ""
        Public __saldiert As String = ""

        'edoka
        Public _uid As String = ""
    End Class

    ''' <summary>
    ''' Filled from resultContent/hauptAdresse only when neither partner element was present.
    ''' Transform_Hauptadresse and len_Hauptadresse then rework it.
    ''' </summary>
    Public Class hauptAdresse
        Public _status As String = ""
        Public _objektRefNr As String = ""
        ''' <summary>
        ''' fill maps the XML elements zeile1 to zeile7 onto these underscore-numbered fields.
        ''' </summary>
        Public _zeile_1 As String = ""
        Public _zeile_2 As String = ""
        Public _zeile_3 As String = ""
        Public _zeile_4 As String = ""
        Public _zeile_5 As String = ""
        Public _zeile_6 As String = ""
        Public _zeile_7 As String = ""
        Public _titelVorgestellt As String = ""
        Public _vorname1 As String = ""
        Public _vorname2 As String = ""
        Public _vorname3 As String = ""
        Public _vorname4 As String = ""
        Public _titelZwischengestellt As String = ""
        Public _nachname As String = ""
        Public _namenZusatz As String = ""
        Public _titelNachgestellt As String = ""
        Public _firma As String = ""
        Public _ortZusatz As String = ""
        Public _weiler As String = ""
        Public _strasse As String = ""
        Public _hausNr As String = ""
        Public _briefanrede1Code As String = ""
        Public _briefanrede1 As String = ""
        Public _briefanrede2Zeile1 As String = ""
        Public _briefanrede2Zeile2 As String = ""
        Public _plz As String = ""
        Public _ort As String = ""
        Public _land As String = ""
        Public _laenderCode As String = ""
        Public _kopien As String = ""
        Public _banklagernd As String = ""
        Public _versandfaehig As String = ""
        Public _ablaufDatumAdresse As String = ""
        ''' <summary>
        ''' Not read from XML. Transform_Hauptadresse copies __nrpar00 from _objektRefNr and derives
        ''' __SAREC00, and len_Hauptadresse stores the unshortened _nachname in
        ''' __NachnameUngekuerzt.
        ''' </summary>
        Public __nrpar00 As String = ""
        Public __SAREC00 As String = ""
        Public __NachnameUngekuerzt = ""

        Public _objektNr As String = ""
        Public _BENAM01 As String = ""
        Public _BENAM02 As String = ""
        Public _BENAM03 As String = ""
        Public _BENNM01 As String = ""
        Public _BENNM02 As String = ""
    End Class

    ''' <summary>
    ''' Filled from resultContent/versandAdresse when no earlier section matched. _objektNr is the
    ''' key that Transform_Versandadresse passes to the partner-number mapping.
    ''' </summary>
    Public Class versandAdresse
        Public _status As String = ""
        Public _objektRefTyp As String = ""
        Public _objektRefNr As String = ""
        Public _objektNr As String = ""
        Public _zeile1 As String = ""
        Public _zeile2 As String = ""
        Public _zeile3 As String = ""
        Public _zeile4 As String = ""
        Public _zeile5 As String = ""
        Public _zeile6 As String = ""
        Public _zeile7 As String = ""
        Public _adressatzeile1 As String = ""
        Public _adressatzeile2 As String = ""
        Public _adressatzeile3 As String = ""
        Public _plz As String = ""
        Public _ort As String = ""
        Public _land As String = ""
        Public _kopien As String = ""
        Public _banklagernd As String = ""
        Public _versandfaehig As String = ""
        Public _ablaufDatumAdresse As String = ""
        Public _briefanrede2Zeile1 As String = ""
        Public _briefanrede2Zeile2 As String = ""

        ''' <summary>
        ''' Derived by Transform_Versandadresse. __NRPARAD comes from the partner-number mapping,
        ''' and __NRADR00 is filled only when the mapped _banklagernd equals "Y"; otherwise it stays
        ''' "".
        ''' </summary>
        Public __SAVRS00 As String = ""
        Public __saldiert As String = ""
        Public __NRPARAD As String = ""
        Public __NRADR00 As String = ""
    End Class

    Public Class mitarbeiter
        Public _status As String = ""
        Public _nameMitarbeiter As String = ""
        Public _vornameMitarbeiter As String = ""
        Public _idMitarbeiter As String = ""
        Public _telMitarbeiter As String = ""
        Public _faxMitarbeiter As String = ""
        Public _emailMitarbeiter As String = ""
        Public _partnerNummerMitarbeiter As String = ""
        Public _partnerNummerBankEinheit As String = ""
        Public _ablaufDatumMitarbeiter As String = ""
    End Class

    ''' <summary>
    ''' Filled either from resultContent/vv or, when the formatted number contains EBANKING, from a
    ''' subset of resultContent/document. In that second case the fields fill does not touch keep
    ''' "".
    ''' </summary>
    Public Class vv
        Public _status As String = ""
        Public _objektRef As String = ""
        Public _nummer As String = ""
        Public _text As String = ""
        Public _bankEinheitId As String = ""
        Public _waehrung As String = ""
        Public _produkt As String = ""
        Public _kontoGruppe As String = ""
        Public _kontoTyp As String = ""
        Public _externeNr As String = ""
        Public _formatierteNr As String = ""
        Public _rubrik As String = ""
        Public _produktBezeichnung As String = ""
        Public _ausnahmeVI As String = ""
        Public _ablaufDatum As String = ""
        Public _PartnerNummer As String = ""
        Public _kopien As String = ""

        ''' <summary>
        ''' Derived by Transform_VV from _status and _ausnahmeVI through the generic mapping table.
        ''' </summary>
        Public __SAREC00 As String = ""
        Public __CDVIG00 As String = ""
    End Class

    ''' <summary>
    ''' _status is read from the XML element named state, not status.
    ''' </summary>
    Public Class resultState
        Public _status As String
        Public _error As String
    End Class

    ''' <summary>
    ''' Walks the document top-down. It reads the optional header and state, then, under
    ''' resultContent, takes only the first section present in the order partnerNat, partnerJur,
    ''' hauptAdresse, versandAdresse, vv, document. Each child value goes through ReadSingleNode, so
    ''' a missing child yields "" instead of an error.
    ''' </summary>
    Public Function fill(ByRef doc As System.Xml.XmlDocument) As Boolean

        Dim is_ok As Boolean = True
        ' Must come before every ReadSingleNode and ExistsNode call below, since both query _doc.
        _doc = doc

        _ResultName = ReadSingleNode(ROOTNODE & "/resultName")

        ' The header is read only when its element exists. Without it the header fields stay
        ' Nothing and HasResultHeader stays False.
        If Me.ExistsNode(ROOTNODE & "/resultHeader") Then
            HasResultHeader = True
            With _ResultHeader
                ._mandant = ReadSingleNode(ROOTNODE & "/resultHeader/mandant")
                ._Sprache = ReadSingleNode(ROOTNODE & "/resultHeader/sprache")
                ._userID = ReadSingleNode(ROOTNODE & "/resultHeader/userId")
            End With
        End If

        ' Same pattern for the state block. The error text is copied as is and does not affect the
        ' return value.
        If Me.ExistsNode(ROOTNODE & "/resultState") Then
            HasResultState = True
            With _ResultState
                ._status = ReadSingleNode(ROOTNODE & "/resultState/state")
                ._error = ReadSingleNode(ROOTNODE & "/resultState/error")
            End With
        End If

        ' Without a resultContent element no content flag is raised, and Transform then has
        ' nothing to convert.
        If Me.ExistsNode(ROOTNODE & "/resultContent") Then
            HasResultContent = True

            ' Guards the priority chain. Once a section sets it, every later section is skipped.
            ' For example, a document holding both hauptAdresse and vv fills only _hauptAdresse
            ' and raises only HasHauptadresse.
            Dim node_found As Boolean = False
            ' Prüfen: Kommt Element partnerNat vor ?
            If Me.ExistsNode(ROOTNODE & "/resultContent/partnerNat") Then
                HasPartnerNat = True
                node_found = True
                With _ResultContent._partnerNat
                    ' Each read is independent, so a partnerNat element with only some children
                    ' present gives "" for the missing ones.
                    ._ablaufDatum = ReadSingleNode(ROOTNODE & "/resultContent/partnerNat/ablaufDatum")
                    ._auslaenderstatus = ReadSingleNode(ROOTNODE & "/resultContent/partnerNat/auslaenderstatus")
                    ._beruf = ReadSingleNode(ROOTNODE & "/resultContent/partnerNat/beruf")
                    ._betreuerId = ReadSingleNode(ROOTNODE & "/resultContent/partnerNat/betreuerId")
                    ._domizilCode = ReadSingleNode(ROOTNODE & "/resultContent/partnerNat/domizilCode")
                    ._geburtsDatum = ReadSingleNode(ROOTNODE & "/resultContent/partnerNat/geburtsDatum")
                    ._kundenSegment = ReadSingleNode(ROOTNODE & "/resultContent/partnerNat/kundenSegment")
                    ._kurzname = ReadSingleNode(ROOTNODE & "/resultContent/partnerNat/kurzname")
                    ._name = ReadSingleNode(ROOTNODE & "/resultContent/partnerNat/name")
                    ._nationalitaet = ReadSingleNode(ROOTNODE & "/resultContent/partnerNat/nationalitaet")
                    ._partnerAbwicklungsformCode = ReadSingleNode(ROOTNODE & "/resultContent/partnerNat/partnerAbwicklungsformCode")
                    ._partnerNummer = ReadSingleNode(ROOTNODE & "/resultContent/partnerNat/partnerNummer")
                    ._sex = ReadSingleNode(ROOTNODE & "/resultContent/partnerNat/sex")
                    ._sprache = ReadSingleNode(ROOTNODE & "/resultContent/partnerNat/sprache")
                    ._status = ReadSingleNode(ROOTNODE & "/resultContent/partnerNat/status")
                    ._versandInstruktion = ReadSingleNode(ROOTNODE & "/resultContent/partnerNat/versandInstruktion")
                    ._vipCode = ReadSingleNode(ROOTNODE & "/resultContent/partnerNat/vipCode")
                    ._vorname = ReadSingleNode(ROOTNODE & "/resultContent/partnerNat/vorname")
                    ' The XML element is spelled angestelltenArt with a lowercase a.
                    ._AngestelltenArt = ReadSingleNode(ROOTNODE & "/resultContent/partnerNat/angestelltenArt")
                    'uid
                    If ExistsNode(ROOTNODE & "/resultContent/partnerNat/uid") Then
                        ._uid = ReadSingleNode(ROOTNODE & "/resultContent/partnerNat/uid")
                    End If
                End With
            End If

            'Prüfen: Kommt element partnerJur vor ?
            If Not node_found And Me.ExistsNode(ROOTNODE & "/resultContent/partnerJur") Then
                HasPartnerJur = True
                node_found = True
                With _ResultContent._partnerJur
                    ._ablaufDatum = ReadSingleNode(ROOTNODE & "/resultContent/partnerJur/ablaufDatum")
                    ._betreuerId = ReadSingleNode(ROOTNODE & "/resultContent/partnerJur/betreuerId")
                    ._branche = ReadSingleNode(ROOTNODE & "/resultContent/partnerJur/branche")
                    ._domizilCode = ReadSingleNode(ROOTNODE & "/resultContent/partnerJur/domizilCode")
                    ._handelRegDatum = ReadSingleNode(ROOTNODE & "/resultContent/partnerJur/handelRegDatum")
                    ._handelRegOrt = ReadSingleNode(ROOTNODE & "/resultContent/partnerJur/handelRegOrt")
                    ._kundenSegment = ReadSingleNode(ROOTNODE & "/resultContent/partnerJur/kundenSegment")
                    ._kurzname = ReadSingleNode(ROOTNODE & "/resultContent/partnerJur/kurzname")
                    ._name = ReadSingleNode(ROOTNODE & "/resultContent/partnerJur/name")
                    ._nationalitaet = ReadSingleNode(ROOTNODE & "/resultContent/partnerJur/nationalitaet")
                    ._partnerAbwicklungsformCode = ReadSingleNode(ROOTNODE & "/resultContent/partnerJur/partnerAbwicklungsformCode")
                    ._partnerNummer = ReadSingleNode(ROOTNODE & "/resultContent/partnerJur/partnerNummer")
                    ._sprache = ReadSingleNode(ROOTNODE & "/resultContent/partnerJur/sprache")
                    ._status = ReadSingleNode(ROOTNODE & "/resultContent/partnerJur/status")
                    ._versandInstruktion = ReadSingleNode(ROOTNODE & "/resultContent/partnerJur/versandInstruktion")
                    ._vipCode = ReadSingleNode(ROOTNODE & "/resultContent/partnerJur/vipCode")
                    'uid
                    If ExistsNode(ROOTNODE & "/resultContent/partnerJur/uid") Then
                        ._uid = ReadSingleNode(ROOTNODE & "/resultContent/partnerJur/uid")
                    End If
                End With
            End If

            'Prüfen: Kommt element hauptAdresse vor ?
            If Not node_found And Me.ExistsNode(ROOTNODE & "/resultContent/hauptAdresse") Then
                HasHauptadresse = True
                node_found = True
                With _ResultContent._hauptAdresse
                    ._ablaufDatumAdresse = ReadSingleNode(ROOTNODE & "/resultContent/hauptAdresse/ablaufDatumAdresse")
                    ._banklagernd = ReadSingleNode(ROOTNODE & "/resultContent/hauptAdresse/banklagernd")
                    ._briefanrede1 = ReadSingleNode(ROOTNODE & "/resultContent/hauptAdresse/briefanrede1")
                    ._briefanrede1Code = ReadSingleNode(ROOTNODE & "/resultContent/hauptAdresse/briefanrede1Code")
                    ._briefanrede2Zeile1 = ReadSingleNode(ROOTNODE & "/resultContent/hauptAdresse/briefanrede2Zeile1")
                    ._briefanrede2Zeile2 = ReadSingleNode(ROOTNODE & "/resultContent/hauptAdresse/briefanrede2Zeile2")
                    ._firma = ReadSingleNode(ROOTNODE & "/resultContent/hauptAdresse/firma")
                    ._hausNr = ReadSingleNode(ROOTNODE & "/resultContent/hauptAdresse/hausNr")
                    ._kopien = ReadSingleNode(ROOTNODE & "/resultContent/hauptAdresse/kopien")
                    ._laenderCode = ReadSingleNode(ROOTNODE & "/resultContent/hauptAdresse/laenderCode")
                    ._land = ReadSingleNode(ROOTNODE & "/resultContent/hauptAdresse/land")
                    ._nachname = ReadSingleNode(ROOTNODE & "/resultContent/hauptAdresse/nachname")
                    ._namenZusatz = ReadSingleNode(ROOTNODE & "/resultContent/hauptAdresse/namenZusatz")
                    ._objektNr = ReadSingleNode(ROOTNODE & "/resultContent/hauptAdresse/objektNr")
                    ._objektRefNr = ReadSingleNode(ROOTNODE & "/resultContent/hauptAdresse/objektRefNr")
                    ._ort = ReadSingleNode(ROOTNODE & "/resultContent/hauptAdresse/ort")
                    ._ortZusatz = ReadSingleNode(ROOTNODE & "/resultContent/hauptAdresse/ortZusatz")
                    ._plz = ReadSingleNode(ROOTNODE & "/resultContent/hauptAdresse/plz")
                    ._status = ReadSingleNode(ROOTNODE & "/resultContent/hauptAdresse/status")
                    ._strasse = ReadSingleNode(ROOTNODE & "/resultContent/hauptAdresse/strasse")
                    ._titelNachgestellt = ReadSingleNode(ROOTNODE & "/resultContent/hauptAdresse/titelNachgestellt")
                    ._titelVorgestellt = ReadSingleNode(ROOTNODE & "/resultContent/hauptAdresse/titelVorgestellt")
                    ._titelZwischengestellt = ReadSingleNode(ROOTNODE & "/resultContent/hauptAdresse/titelZwischengestellt")
                    ._versandfaehig = ReadSingleNode(ROOTNODE & "/resultContent/hauptAdresse/versandfaehig")
                    ._vorname1 = ReadSingleNode(ROOTNODE & "/resultContent/hauptAdresse/vorname1")
                    ._vorname2 = ReadSingleNode(ROOTNODE & "/resultContent/hauptAdresse/vorname2")
                    ._vorname3 = ReadSingleNode(ROOTNODE & "/resultContent/hauptAdresse/vorname3")
                    ._vorname4 = ReadSingleNode(ROOTNODE & "/resultContent/hauptAdresse/vorname4")
                    ._weiler = ReadSingleNode(ROOTNODE & "/resultContent/hauptAdresse/weiler")
                    ' The source elements are named zeile1 to zeile7 without the underscore.
                    ._zeile_1 = ReadSingleNode(ROOTNODE & "/resultContent/hauptAdresse/zeile1")
                    ._zeile_2 = ReadSingleNode(ROOTNODE & "/resultContent/hauptAdresse/zeile2")
                    ._zeile_3 = ReadSingleNode(ROOTNODE & "/resultContent/hauptAdresse/zeile3")
                    ._zeile_4 = ReadSingleNode(ROOTNODE & "/resultContent/hauptAdresse/zeile4")
                    ._zeile_5 = ReadSingleNode(ROOTNODE & "/resultContent/hauptAdresse/zeile5")
                    ._zeile_6 = ReadSingleNode(ROOTNODE & "/resultContent/hauptAdresse/zeile6")
                    ._zeile_7 = ReadSingleNode(ROOTNODE & "/resultContent/hauptAdresse/zeile7")
                End With
            End If

            'Prüfen: Kommt element versandAdresse vor ?
            If Not node_found And Me.ExistsNode(ROOTNODE & "/resultContent/versandAdresse") Then
                HasVersandadresse = True
                node_found = True
                With _ResultContent._versandAdresse
                    ._ablaufDatumAdresse = ReadSingleNode(ROOTNODE & "/resultContent/versandAdresse/ablaufDatumAdresse")
                    ' The XML elements are adressatZeile1 to adressatZeile3 with a capital Z.
                    ._adressatzeile1 = ReadSingleNode(ROOTNODE & "/resultContent/versandAdresse/adressatZeile1")
                    ._adressatzeile2 = ReadSingleNode(ROOTNODE & "/resultContent/versandAdresse/adressatZeile2")
                    ._adressatzeile3 = ReadSingleNode(ROOTNODE & "/resultContent/versandAdresse/adressatZeile3")
                    ._banklagernd = ReadSingleNode(ROOTNODE & "/resultContent/versandAdresse/banklagernd")
                    ._kopien = ReadSingleNode(ROOTNODE & "/resultContent/versandAdresse/kopien")
                    ._land = ReadSingleNode(ROOTNODE & "/resultContent/versandAdresse/land")
                    ._objektNr = ReadSingleNode(ROOTNODE & "/resultContent/versandAdresse/objektNr")
                    ._objektRefNr = ReadSingleNode(ROOTNODE & "/resultContent/versandAdresse/objektRefNr")
                    ._objektRefTyp = ReadSingleNode(ROOTNODE & "/resultContent/versandAdresse/objektRefTyp")
                    ._ort = ReadSingleNode(ROOTNODE & "/resultContent/versandAdresse/ort")
                    ._plz = ReadSingleNode(ROOTNODE & "/resultContent/versandAdresse/plz")
                    ._status = ReadSingleNode(ROOTNODE & "/resultContent/versandAdresse/status")
                    ._versandfaehig = ReadSingleNode(ROOTNODE & "/resultContent/versandAdresse/versandfaehig")
                    ._zeile1 = ReadSingleNode(ROOTNODE & "/resultContent/versandAdresse/zeile1")
                    ._zeile2 = ReadSingleNode(ROOTNODE & "/resultContent/versandAdresse/zeile2")
                    ._zeile3 = ReadSingleNode(ROOTNODE & "/resultContent/versandAdresse/zeile3")
                    ._zeile4 = ReadSingleNode(ROOTNODE & "/resultContent/versandAdresse/zeile4")
                    ._zeile5 = ReadSingleNode(ROOTNODE & "/resultContent/versandAdresse/zeile5")
                    ._zeile6 = ReadSingleNode(ROOTNODE & "/resultContent/versandAdresse/zeile6")
                    ._zeile7 = ReadSingleNode(ROOTNODE & "/resultContent/versandAdresse/zeile7")
                    ._briefanrede2Zeile1 = ReadSingleNode(ROOTNODE & "/resultContent/versandAdresse/briefanrede2Zeile1")
                    ._briefanrede2Zeile2 = ReadSingleNode(ROOTNODE & "/resultContent/versandAdresse/briefanrede2Zeile2")
                End With
            End If

            'Prüfen: Kommt element VV vor ?
            If Not node_found And Me.ExistsNode(ROOTNODE & "/resultContent/vv") Then
                HasVV = True
                node_found = True
                With _ResultContent._vv
                    ._ablaufDatum = ReadSingleNode(ROOTNODE & "/resultContent/vv/ablaufDatum")
                    ._ausnahmeVI = ReadSingleNode(ROOTNODE & "/resultContent/vv/ausnahmeVI")
                    ._bankEinheitId = ReadSingleNode(ROOTNODE & "/resultContent/vv/bankEinheitId")
                    ._externeNr = ReadSingleNode(ROOTNODE & "/resultContent/vv/externeNr")
                    ._formatierteNr = ReadSingleNode(ROOTNODE & "/resultContent/vv/formatierteNr")
                    ._kontoGruppe = ReadSingleNode(ROOTNODE & "/resultContent/vv/kontoGruppe")
                    ._kontoTyp = ReadSingleNode(ROOTNODE & "/resultContent/vv/kontoTyp")
                    ._nummer = ReadSingleNode(ROOTNODE & "/resultContent/vv/nummer")
                    ._objektRef = ReadSingleNode(ROOTNODE & "/resultContent/vv/objektRef")
                    ._produkt = ReadSingleNode(ROOTNODE & "/resultContent/vv/produkt")
                    ._produktBezeichnung = ReadSingleNode(ROOTNODE & "/resultContent/vv/produktBezeichnung")
                    ._rubrik = ReadSingleNode(ROOTNODE & "/resultContent/vv/rubrik")
                    ._status = ReadSingleNode(ROOTNODE & "/resultContent/vv/status")
                    ._text = ReadSingleNode(ROOTNODE & "/resultContent/vv/text")
                    ._waehrung = ReadSingleNode(ROOTNODE & "/resultContent/vv/waehrung")
                    ' The lowercase partnerNummer element goes into _PartnerNummer.
                    ._PartnerNummer = ReadSingleNode(ROOTNODE & "/resultContent/vv/partnerNummer")
                    'kopien
                    ._kopien = ReadSingleNode(ROOTNODE & "/resultContent/vv/kopien")
                End With
            End If

            'Prüfen: Kommt element document vor ? Dann könnte es sich um EBAnking VV handeln
            If Not node_found And Me.ExistsNode(ROOTNODE & "/resultContent/document") Then
                ' InStr with CompareMethod.Text matches case-insensitively and returns 0 when the
                ' text is absent or formatierteNr is "". A document element without EBANKING
                ' therefore leaves node_found False and falls through to the log entry.
                If InStr(ReadSingleNode(ROOTNODE & "/resultContent/document/formatierteNr"), "EBANKING", CompareMethod.Text) <> 0 Then
                    'es handelt sich um EBANKING
                    HasVV = True
                    node_found = True
                    ' Only these seven fields are set. _ablaufDatum, _produkt, _text and the
                    ' others keep "", and Transform_VV later turns the empty _produkt into "0".
                    With _ResultContent._vv
                        ._externeNr = ReadSingleNode(ROOTNODE & "/resultContent/document/externeNr")
                        ._formatierteNr = ReadSingleNode(ROOTNODE & "/resultContent/document/formatierteNr")
                        ' A fixed type marks this path. Because _kontoTyp is then non-empty,
                        ' Transform_VV will not overwrite it with _produktBezeichnung.
                        ._kontoTyp = "EBanking"
                        ._produktBezeichnung = ReadSingleNode(ROOTNODE & "/resultContent/document/produktBezeichnung")
                        ._rubrik = ReadSingleNode(ROOTNODE & "/resultContent/document/rubrik")
                        ._status = ReadSingleNode(ROOTNODE & "/resultContent/document/status")
                        ._PartnerNummer = ReadSingleNode(ROOTNODE & "/resultContent/document/partnerNummer")
                    End With
                End If
            End If

            ' Reached when resultContent has none of the six known children, or only a document
            ' without EBANKING. All content flags stay False, so Transform changes nothing.
            If Not node_found Then
                m_log.Log("LORBEVIO: Es wurde kein gültiges Element gefunden, keine Verarbeitung", Common.JournalEntryType.Information)

            End If

        End If

        ' is_ok is never changed above, so fill returns True in every path shown. Callers learn
        ' what was found from the Has flags.
        Return is_ok

    End Function

    ''' <summary>
    ''' When the path matches nothing, SelectSingleNode returns Nothing and reading InnerText
    ''' throws. The catch turns that into "". A return of "" can therefore mean either a missing
    ''' node or an empty one.
    ''' </summary>
    Private Function ReadSingleNode(ByVal NodeNameXML As String) As String
        Dim rest As String = ""
        Try
            rest = _doc.SelectSingleNode(NodeNameXML).InnerText
        Catch ex As Exception

        End Try
        Return rest
    End Function

    ''' <summary>
    ''' Returns True only when the path matches a node. An exception, such as one from an invalid
    ''' path or from _doc not yet being set, is logged, and the function then ends without a Return,
    ''' which in VB yields False.
    ''' </summary>
    Private Function ExistsNode(ByVal NodeNameXML As String) As Boolean
        ' gibt true zurück, wenn der Knoten vorhanden ist.
        Try
            Dim node As System.Xml.XmlNode = _doc.SelectSingleNode(NodeNameXML)
            If node Is Nothing Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            m_log.Log(ex.Message, Common.JournalEntryType.Error)
        End Try
    End Function

    ''' <summary>
    ''' Maps a title text to its code through one of three tables, chosen by TitelArt. The returned
    ''' code replaces the title text in the caller's field.
    ''' </summary>
    Private Function Transform_title(ByVal s_av_code As String, ByVal TitelArt As String) As String

        Dim Sqlda As New SqlClient.SqlDataAdapter
        Dim ds As New DataSet
        Dim i As Integer

        Dim s_title As String = ""

        Select Case TitelArt

            Case "Vorgestellt"
                ' Fill runs outside the Try below. A database error here therefore leaves this
                ' method and is caught by the handler in Transform.
                Sqlda = New SqlClient.SqlDataAdapter("Select NRTTV00 AS titleCode from  etxttv where BETTV00 = @code AND SAREC00 = 2", sConnectionString_edoka)
                ' If() turns a Nothing code into "" so the parameter always carries a string.
                Sqlda.SelectCommand.Parameters.AddWithValue("@code", If(s_av_code, ""))
                Sqlda.Fill(ds, "etxttv")

            Case "Zwischengestellt"
                Sqlda = New SqlClient.SqlDataAdapter("Select NRTTZ00 AS titleCode from  etxttz where BETTZ00 = @code AND SAREC00 = 2", sConnectionString_edoka)
                Sqlda.SelectCommand.Parameters.AddWithValue("@code", If(s_av_code, ""))
                Sqlda.Fill(ds, "etxtt")

            Case "Nachgestellt"
                Sqlda = New SqlClient.SqlDataAdapter("Select NRTTN00 AS titleCode from  etxttn where BETTN00 = @code AND SAREC00 = 2", sConnectionString_edoka)
                Sqlda.SelectCommand.Parameters.AddWithValue("@code", If(s_av_code, ""))
                Sqlda.Fill(ds, "etxtt")


        End Select

        ' The loop does not exit early, so with several matching rows the last non-null titleCode
        ' wins, and with no rows the result is "". An unrecognised TitelArt fills no table, so
        ' Tables(0) throws, and the catch returns "9".
        Try
            For i = 0 To ds.Tables(0).Rows.Count - 1
                If Not ds.Tables(0).Rows(i)("titleCode") Is DBNull.Value Then
                    s_title = CStr(ds.Tables(0).Rows(i)("titleCode"))
                End If
            Next
            Return s_title
        Catch ex As Exception
            m_log.Log("LORBEVIO: Fehler Transform_title " & ex.Message & " - Code: " & s_av_code & " Titel Art: " & TitelArt, Common.JournalEntryType.Error)
            Return "9"
        Finally
            ds.Dispose()
            Sqlda.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Looks the incoming code up in etxsex and returns nrsex00. It starts at "9", so an unknown
    ''' code or all-null rows also yield "9". As in Transform_title, the last non-null row wins, and
    ''' any error, including one from Fill, is logged and returns "9".
    ''' </summary>
    Private Function Transform_sex(ByVal s_av_code As String) As String
        Dim Sqlda As SqlClient.SqlDataAdapter
        Dim ds As New DataSet
        Dim i As Integer

        Dim s_sex As String = "9"

        Sqlda = New SqlClient.SqlDataAdapter("Select * from  etxsex where avcode = @code", sConnectionString_edoka)
        Sqlda.SelectCommand.Parameters.AddWithValue("@code", If(s_av_code, ""))

        Try
            Sqlda.Fill(ds, "etxsex")
            For i = 0 To ds.Tables(0).Rows.Count - 1
                If Not ds.Tables(0).Rows(i)("nrsex00") Is DBNull.Value Then
                    s_sex = CStr(ds.Tables(0).Rows(i)("nrsex00"))
                End If
            Next
            Return s_sex
        Catch ex As Exception
            m_log.Log("LORBEVIO: Fehler Transform_sex " & ex.Message & " - Code: " & s_av_code, Common.JournalEntryType.Error)
            Return "9"
        Finally
            ds.Dispose()
            Sqlda.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Generic code translation. It selects Wert2 where Element equals the given field key and
    ''' Wert1 equals the incoming code. Callers pass keys such as "cardone2SAREC00" to share one
    ''' table across many fields.
    ''' </summary>
    Private Function Transform_generic(ByVal field As String, ByVal s_av_code As String) As String
        Dim Sqlda As SqlClient.SqlDataAdapter
        Dim ds As New DataSet
        Dim i As Integer

        Dim s_sex As String = ""

        Sqlda = New SqlClient.SqlDataAdapter("Select Wert2 from av_Partner_Mapping where Element = @element and Wert1 = @code", sConnectionString_edoka)
        Sqlda.SelectCommand.Parameters.AddWithValue("@element", If(field, ""))
        Sqlda.SelectCommand.Parameters.AddWithValue("@code", If(s_av_code, ""))

        Try
            Sqlda.Fill(ds, "av_Partner_Mapping")
            ' Unlike the title and sex lookups, Exit For makes the first non-null Wert2 win. No
            ' match, or only null values, yields "", and an error yields "" after logging.
            For i = 0 To ds.Tables(0).Rows.Count - 1
                If Not ds.Tables(0).Rows(i)("wert2") Is DBNull.Value Then
                    s_sex = CStr(ds.Tables(0).Rows(i)("wert2"))
                    Exit For
                End If
            Next
            Return s_sex
        Catch ex As Exception
            m_log.Log("LORBEVIO: Fehler Transform_Generic " & ex.Message & " - Code: " & s_av_code & " - Field: " & field, Common.JournalEntryType.Error)
            Return ""
        Finally
            ds.Dispose()
            Sqlda.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Converts an eight-character YYYYMMDD string into DD.MM.YYYY by taking the last two, the
    ''' middle two and the first four characters. For example, "YYYYMMDD" becomes "DD.MM.YYYY". The
    ''' all-zero placeholder "00000000" and "" are both replaced by DefaultValue first, and every
    ''' caller shown passes "", so such input yields "".
    ''' </summary>
    Private Function TransformDate(ByVal indate As String, ByVal DefaultValue As String) As String
        Dim rest As String = ""
        If indate = "00000000" Or indate = "" Then
            indate = DefaultValue
        End If
        Try
            If indate <> "" Then
                rest = Right(indate, 2) & "." & Mid(indate, 5, 2) & "." & Left(indate, 4)
            End If
        Catch ex As Exception
            rest = ""
        End Try

        Return rest
    End Function

    ''' <summary>
    ''' Extracts a year. Under Option Strict Off, a nonzero InStr position counts as True, so any
    ''' input containing "." is parsed with CDate using the current culture, and its year is
    ''' returned. Otherwise the first four characters are returned, for example "YYYY" from
    ''' "YYYYMMDD". Empty input gives "0000", and an unparseable dotted value throws into the catch,
    ''' which returns "".
    ''' </summary>
    Public Function TransformDatetoYear(ByVal indate As String) As String
        'Transform Date
        Try
            If InStr(indate, ".", CompareMethod.Text) Then
                Return CStr(Year(CDate(indate)))
            Else
                Dim myJohi As String = Left(indate, 4)
                If myJohi = "" Then
                    Return "0000"
                Else
                    Return Left(indate, 4)
                End If
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Function TransformLand(ByVal inland As String) As String
        ' Aufruf User Defined Function "nationalitaet" des old Edoka
        ' Parameter
        '   Land in Klartext -> Country code (SN)
        '   default 756

        Dim s_land As String = "756"
        Dim sqlcmd As New SqlClient.SqlCommand
        Dim SqlDA As New SqlClient.SqlDataAdapter(sqlcmd)

        sqlcmd.CommandText = "dbo.sp_lorbevio_get_nationalitaet"
        sqlcmd.CommandType = System.Data.CommandType.StoredProcedure
        sqlcmd.Connection = conn_edoka.scoDBConnection
        ' Both parameters are VarChar of size 16. The output parameter starts at 0 and is
        ' overwritten by the procedure.
        sqlcmd.Parameters.Add(New SqlClient.SqlParameter("@code", SqlDbType.VarChar, 16, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, inland))
        sqlcmd.Parameters.Add(New SqlClient.SqlParameter("@land", SqlDbType.VarChar, 16, ParameterDirection.Output, True, 10, 0, "", DataRowVersion.Proposed, 0))

        Try
            conn_edoka.OpenConnection()
            sqlcmd.ExecuteNonQuery()
            ' Under Option Strict Off the output value is converted to String on assignment. A
            ' DBNull output makes that conversion throw, and the catch then returns "756".
            s_land = sqlcmd.Parameters.Item("@land").Value
            Return s_land
        Catch e As Exception
            m_log.Log("LORBEVIO: Fehler TransformLand " & e.Message & " - Code: " & inland, Common.JournalEntryType.Error)
            Return "756"
        Finally
            conn_edoka.CloseConnection(True)
            sqlcmd.Dispose()
            SqlDA.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Maps an address id to a partner number with a parameterised TOP 1 query on AVQ_PnrMapping.
    ''' When no row matches, it logs a warning and returns "0". Any exception, including a null
    ''' nrpar00 failing CStr, is logged as an error and also returns "0".
    ''' </summary>
    Private Function Transform_PnrMapping(ByVal adressid As String) As String


        Dim SqlConnection As SqlClient.SqlConnection
        Dim SqlDA As SqlClient.SqlDataAdapter
        Dim SqlDS As DataSet
        Dim rest As String = ""
        Dim strSQL As String = "SELECT TOP 1 nrpar00 FROM AVQ_PnrMapping WHERE adressid = @adressid"

        SqlConnection = New SqlClient.SqlConnection
        SqlDA = New SqlClient.SqlDataAdapter(strSQL, SqlConnection)
        SqlDA.SelectCommand.Parameters.AddWithValue("@adressid", If(adressid, ""))
        SqlDS = New DataSet

        Try
            ' The connection string is set after the adapter was built around this connection
            ' object. The explicit Open means Fill uses an already open connection, and Finally
            ' closes it.
            SqlConnection.ConnectionString = sConnectionString_edoka
            SqlConnection.Open()
            SqlDA.Fill(SqlDS)
            If SqlDS.Tables(0).Rows.Count > 0 Then
                rest = CStr(SqlDS.Tables(0).Rows(0).Item(0))
            Else

                m_log.Log("LORBEVIO: Stammdaten.Transform_PnrMapping() : Partnermapping nicht möglich, keine Angaben gefunden, AdressID = " & adressid, Common.JournalEntryType.Warning)
                rest = "0"
            End If
        Catch ex As Exception
            rest = "0"
            m_log.Log("LORBEVIO: Stammdaten.Transform_PnrMapping() : " & ex.Message, Common.JournalEntryType.Error)
        Finally
            SqlDS = Nothing
            SqlDA = Nothing
            SqlConnection.Close()
            SqlConnection = Nothing
        End Try
        Return rest
    End Function


    ''' <summary>
    ''' Strips the salutation prefixes "Sehr geehrte " and "Sehr geehrter " anywhere in the text,
    ''' ignoring case. For example, "Sehr geehrte Frau" becomes "Frau". The first pattern ends in a
    ''' space, so it cannot eat the start of "Sehr geehrter ", and the order of the two calls does
    ''' not matter.
    ''' </summary>
    Private Function Transform_Briefanrede(ByVal AnrAVQ As String) As String
        Dim rest As String = ""
        rest = Replace(AnrAVQ, "Sehr geehrte ", "", 1, , CompareMethod.Text)
        rest = Replace(rest, "Sehr geehrter ", "", 1, , CompareMethod.Text)
        Return rest
    End Function

    ''' <summary>
    ''' Looks up the first nradr00 in edex_bl_blpartner for a partner number. It follows the same
    ''' contract as Transform_PnrMapping: "0" with a warning when no row matches, and "0" with an
    ''' error log on any exception.
    ''' </summary>
    Private Function Get_BL_Adresse(ByVal nrpar00 As String) As String

        Dim SqlConnection As SqlClient.SqlConnection
        Dim SqlDA As SqlClient.SqlDataAdapter
        Dim SqlDS As DataSet
        Dim rest As String = ""
        Dim strSQL As String = "SELECT TOP 1 nradr00 FROM edex_bl_blpartner WHERE nrpar00 = @nrpar00"

        SqlConnection = New SqlClient.SqlConnection
        SqlDA = New SqlClient.SqlDataAdapter(strSQL, SqlConnection)
        SqlDA.SelectCommand.Parameters.AddWithValue("@nrpar00", If(nrpar00, ""))
        SqlDS = New DataSet

        Try
            SqlConnection.ConnectionString = sConnectionString_edoka
            SqlConnection.Open()
            SqlDA.Fill(SqlDS)
            If SqlDS.Tables(0).Rows.Count > 0 Then
                rest = CStr(SqlDS.Tables(0).Rows(0).Item(0))
            Else

                m_log.Log("LORBEVIO: Stammdaten.Get_BL_Adresse() : Banklagernd nicht möglich, keine Angaben zu Niederlassung gefunden, PartnerNr der Niederlassung = " & nrpar00, Common.JournalEntryType.Warning)
                rest = "0"
            End If
        Catch ex As Exception
            rest = "0"
            m_log.Log("LORBEVIO: Stammdaten.Get_BL_Adresse() : " & ex.Message, Common.JournalEntryType.Error)
        Finally
            SqlDS = Nothing
            SqlDA = Nothing
            SqlConnection.Close()
            SqlConnection = Nothing
        End Try
        Return rest
    End Function

    ''' <summary>
    ''' Keeps only the digit characters of the input, in order. For example, "12.345.6-7" becomes
    ''' "1234567". Under Option Strict Off, the one-character string from Mid is converted to a Char
    ''' for IsDigit, and an empty input returns "".
    ''' </summary>
    Private Function TransformVVExtern(ByVal instr As String) As String

        Dim i As Integer
        Dim s_anz As String = ""

        For i = 1 To Len(instr)
            If Char.IsDigit(Mid(instr, i, 1)) Then
                s_anz = s_anz & Mid(instr, i, 1)
            End If
        Next

        Return s_anz

    End Function

    ''' <summary>
    ''' Converts the natural-person section in place. Several fields swap their incoming codes for
    ''' target codes, and the derived double-underscore fields are filled from the copied values. It
    ''' runs before len_partnerNAT, so truncation sees the converted values.
    ''' </summary>
    Private Sub Transform_partnerNAT()

        ' Runs before any other step, so the short name is built from the raw names. For example,
        ' vorname "X" and name "Y" give "X Y", and two empty names give a single space.
        If _ResultContent._partnerNat._kurzname = "" Then
            _ResultContent._partnerNat._kurzname = _ResultContent._partnerNat._vorname & " " & _ResultContent._partnerNat._name
        End If

        'Transform Date
        _ResultContent._partnerNat._ablaufDatum = TransformDate(_ResultContent._partnerNat._ablaufDatum, "")

        'Transform cardone values
        _ResultContent._partnerNat.__CDVIG00 = Transform_generic("cardone2CDVIG00", _ResultContent._partnerNat._versandInstruktion)

        ' Overwrites whatever fill read, so the incoming auslaenderstatus value is discarded.
        _ResultContent._partnerNat._auslaenderstatus = "0"

        'Transform Sex
        _ResultContent._partnerNat._sex = Transform_sex(_ResultContent._partnerNat._sex)

        'Sarec18
        _ResultContent._partnerNat.__SAREC00 = Transform_generic("cardone2SAREC00", _ResultContent._partnerNat._status)

        'Saldiert für wir2Veredelungsanteil
        _ResultContent._partnerNat.__saldiert = Transform_generic("cardone2saldiert", _ResultContent._partnerNat._status)

        'Geburtsjahr transformieren von YYYYMMDD to YYYY
        _ResultContent._partnerNat.__DMGEBJJ = TransformDatetoYear(_ResultContent._partnerNat._geburtsDatum)

        'Geburtsdatum transformieren von YYYYMMDD to DD.MM.YYYY
        _ResultContent._partnerNat.__DMGEB00 = TransformDate(_ResultContent._partnerNat._geburtsDatum, "")

        'Transform Land (Nationalitaet) 
        'Domiziliescode
        If _ResultContent._partnerNat._domizilCode = "" Then
            ' An empty domicile code skips the stored-procedure call and becomes "0". Otherwise
            ' the lookup result replaces the code in place.
            _ResultContent._partnerNat._domizilCode = "0"
        Else
            _ResultContent._partnerNat._domizilCode = TransformLand(_ResultContent._partnerNat._domizilCode)
        End If

        ' The nationality lookup writes to __NRNAT01 and leaves _nationalitaet as read. An empty
        ' nationality gives "0" without a database call.
        If _ResultContent._partnerNat._nationalitaet = "" Then
            _ResultContent._partnerNat.__NRNAT01 = "0"
        Else
            _ResultContent._partnerNat.__NRNAT01 = TransformLand(_ResultContent._partnerNat._nationalitaet)
        End If

        'Fixed value
        _ResultContent._partnerNat._sprache = "1"
        'Rest soll durchgereicht werden

    End Sub

    ''' <summary>
    ''' Converts the legal-entity section in place. It reformats the expiry and trade-register
    ''' dates, maps status and dispatch codes through the generic table, resolves domicile and
    ''' nationality through TransformLand with "0" for empty input, and forces _sprache to "1".
    ''' __DMGRD00 and __DMGRDJJ both read the raw _handelRegDatum, so their order relative to each
    ''' other does not matter.
    ''' </summary>
    Private Sub Transform_partnerJUR()
        'Transform Date
        _ResultContent._partnerJur._ablaufDatum = TransformDate(_ResultContent._partnerJur._ablaufDatum, "")

        'Transform cardone values
        _ResultContent._partnerJur.__CDVIG00 = Transform_generic("cardone2CDVIG00", _ResultContent._partnerJur._versandInstruktion)

        'Transform Date
        _ResultContent._partnerJur.__DMGRD00 = TransformDate(_ResultContent._partnerJur._handelRegDatum, "")

        'GRDJJ extrahieren aus DMGRD00
        _ResultContent._partnerJur.__DMGRDJJ = TransformDatetoYear(_ResultContent._partnerJur._handelRegDatum)

        'Sarec18
        _ResultContent._partnerJur.__SAREC00 = Transform_generic("cardone2SAREC00", _ResultContent._partnerJur._status)

        'Transform Land (Nationalitaet)
        'Domiziliescode
        If _ResultContent._partnerJur._domizilCode = "" Then
            ' Same empty-to-"0" rule as for natural persons, with no database call for an empty
            ' code.
            _ResultContent._partnerJur._domizilCode = "0"
        Else
            _ResultContent._partnerJur._domizilCode = TransformLand(_ResultContent._partnerJur._domizilCode)
        End If


        ' As with natural persons, the result goes to __NRNAT01 while _nationalitaet keeps the
        ' incoming text.
        If _ResultContent._partnerJur._nationalitaet = "" Then
            _ResultContent._partnerJur.__NRNAT01 = "0"
        Else
            _ResultContent._partnerJur.__NRNAT01 = TransformLand(_ResultContent._partnerJur._nationalitaet)
        End If

        'Fixed value
        _ResultContent._partnerJur._sprache = "1"
        'Rest durchgereicht

        'Sarec18
        _ResultContent._partnerJur.__SAREC00 = Transform_generic("cardone2SAREC00", _ResultContent._partnerJur._status)

        'Saldiert für wir2Veredelungsanteil
        _ResultContent._partnerJur.__saldiert = Transform_generic("cardone2saldiert", _ResultContent._partnerJur._status)

    End Sub

    ''' <summary>
    ''' Converts the main address in place: the status and dispatch-ability codes, the country code,
    ''' three title codes, the partner number, the salutation lines and the copy count. The defaults
    ''' "Y", "756" and "1" cover fields that come out empty.
    ''' </summary>
    Private Sub Transform_Hauptadresse()

        'Sarec18
        _ResultContent._hauptAdresse.__SAREC00 = Transform_generic("cardone2sarec00", _ResultContent._hauptAdresse._status)

        'SAVRS00
        _ResultContent._hauptAdresse._versandfaehig = Transform_generic("cardone2SAVRS00", _ResultContent._hauptAdresse._versandfaehig)
        ' The generic mapping returns "" for an unmapped or empty input, so in both cases the
        ' address is treated as dispatchable, "Y".
        If _ResultContent._hauptAdresse._versandfaehig = "" Then
            _ResultContent._hauptAdresse._versandfaehig = "Y"
        End If


        'Transform Land (Nationalitaet)
        'Domiziliescode
        _ResultContent._hauptAdresse._laenderCode = TransformLand(_ResultContent._hauptAdresse._laenderCode)

        'Transform Titles
        _ResultContent._hauptAdresse._titelVorgestellt = Transform_title(_ResultContent._hauptAdresse._titelVorgestellt, "Vorgestellt")
        ' Each title is replaced by its code from the table that matches its position. The result
        ' is "" when the title has no match and "9" when the lookup fails after Fill.
        _ResultContent._hauptAdresse._titelZwischengestellt = Transform_title(_ResultContent._hauptAdresse._titelZwischengestellt, "Zwischengestellt")
        _ResultContent._hauptAdresse._titelNachgestellt = Transform_title(_ResultContent._hauptAdresse._titelNachgestellt, "Nachgestellt")

        'Land
        If _ResultContent._hauptAdresse._laenderCode = "" Then
            ' TransformLand has already run on _laenderCode above, so this catches an empty result
            ' from the procedure. The Integer 756 is stored as the string "756" under Option
            ' Strict Off.
            _ResultContent._hauptAdresse._laenderCode = 756
        End If

        'NRPAR00
        _ResultContent._hauptAdresse.__nrpar00 = _ResultContent._hauptAdresse._objektRefNr

        'Briefanrede2
        _ResultContent._hauptAdresse._briefanrede2Zeile1 = Transform_Briefanrede(_ResultContent._hauptAdresse._briefanrede2Zeile1)
        ' Both salutation lines lose their prefix here, before len_Hauptadresse cuts them to 150
        ' characters.
        _ResultContent._hauptAdresse._briefanrede2Zeile2 = Transform_Briefanrede(_ResultContent._hauptAdresse._briefanrede2Zeile2)

        'Anzahl Kopien
        If _ResultContent._hauptAdresse._kopien = "" Then
            ' A missing copy count defaults to "1". A present value is kept as read, without
            ' checking that it is numeric.
            _ResultContent._hauptAdresse._kopien = "1"
        End If
    End Sub

    ''' <summary>
    ''' Converts the dispatch address in place. The order matters: __NRPARAD must be computed before
    ''' the bank-held lookup at the end, and _banklagernd is overwritten by its mapped code before
    ''' the "Y" test reads it.
    ''' </summary>
    Private Sub Transform_Versandadresse()

        'NRPARAD
        _ResultContent._versandAdresse.__NRPARAD = Transform_PnrMapping(_ResultContent._versandAdresse._objektNr)

        'Ablaufdatum Format transformieren
        _ResultContent._versandAdresse._ablaufDatumAdresse = TransformDate(_ResultContent._versandAdresse._ablaufDatumAdresse, "")

        'Banklagernd bestimmen 
        _ResultContent._versandAdresse._banklagernd = Transform_generic("cardone2CDBAL00", _ResultContent._versandAdresse._banklagernd)

        'saldiert für wir2Bestaeben
        _ResultContent._versandAdresse.__saldiert = Transform_generic("cardone2saldiert", _ResultContent._versandAdresse._status)

        'SAVRS00
        _ResultContent._versandAdresse.__SAVRS00 = Transform_generic("cardone2SAVRS00", _ResultContent._versandAdresse._versandfaehig)

        'Briefanrede2
        _ResultContent._versandAdresse._briefanrede2Zeile1 = Transform_Briefanrede(_ResultContent._versandAdresse._briefanrede2Zeile1)
        ' Both lines are stripped of the salutation prefix before len_versandAdresse limits them
        ' to 150 characters.
        _ResultContent._versandAdresse._briefanrede2Zeile2 = Transform_Briefanrede(_ResultContent._versandAdresse._briefanrede2Zeile2)

        'Banklagernd
        If _ResultContent._versandAdresse._banklagernd = "Y" Then
            ' Runs only when the mapped bank-held code is "Y". It uses the partner number found in
            ' the first step, so a failed mapping passes "0" into this lookup. For any other code,
            ' __NRADR00 keeps "".
            _ResultContent._versandAdresse.__NRADR00 = Get_BL_Adresse(_ResultContent._versandAdresse.__NRPARAD)
        End If

    End Sub
    ''' <summary>
    ''' Converts the contract section in place: the expiry date format, two mapped codes, a
    ''' digit-only external number when none was supplied, an account type taken from the product
    ''' description when empty, and a numeric check on _produkt.
    ''' </summary>
    Private Sub Transform_VV()

        'Transform Date
        _ResultContent._vv._ablaufDatum = TransformDate(_ResultContent._vv._ablaufDatum, "")

        'Sarec
        _ResultContent._vv.__SAREC00 = Transform_generic("cardone2sarec00", _ResultContent._vv._status)

        'Transform ausnahmeVI
        _ResultContent._vv.__CDVIG00 = Transform_generic("cardone2CDVIG00", _ResultContent._vv._ausnahmeVI)

        'externe Nummer
        If _ResultContent._vv._externeNr = "" Then
            ' Only an empty external number is derived. For example, formatierteNr "12.345.6"
            ' gives "123456", which len_vv then left-pads with zeros to 12 characters.
            _ResultContent._vv._externeNr = TransformVVExtern(_ResultContent._vv._formatierteNr)
        End If

        ' A non-empty _kontoTyp, such as "EBanking" from the document path, is left unchanged.
        If _ResultContent._vv._kontoTyp = "" And _ResultContent._vv._produktBezeichnung <> "" Then
            _ResultContent._vv._kontoTyp = _ResultContent._vv._produktBezeichnung
        End If

        'Ab und zu ist Produkt leer -> auf 0 setzen
        Try
            ' The assignment to an Integer is used only as a check. Under Option Strict Off, "" or
            ' non-numeric text throws an invalid-cast error, and a number outside the Integer
            ' range throws an overflow error. In both cases _produkt becomes "0", and a valid
            ' value such as "12" stays as read.
            Dim i As Integer = _ResultContent._vv._produkt
        Catch ex As Exception
            _ResultContent._vv._produkt = 0
            m_log.Log("LORBEVIO: Warnung: VV, <Produkt> ist nicht numerisch order leer, es wurde 0 verwendet", Common.JournalEntryType.Warning)
        End Try

    End Sub
    ''' <summary>
    ''' Must run after fill, since it reads the flags fill sets. For each raised flag it converts
    ''' that section and then truncates it, so lengths are checked on converted values. fill raises
    ''' at most one content flag, so at most one branch runs per document.
    ''' </summary>
    Public Function Transform()
        Dim bOK As Boolean = True

        Try
            ' Without resultContent no section is converted, and the result stays True.
            If HasResultContent Then
                If HasPartnerNat Then
                    'Transformieren - educated guessing wegen reduziertem Umfang
                    Me.Transform_partnerNAT()
                    'Laenge überprüfen
                    Me.len_partnerNAT()
                End If

                ' Each branch pairs a Transform_ step with its len_ step; the other branches have
                ' the same shape.
                If HasPartnerJur Then
                    Me.Transform_partnerJUR()
                    Me.len_partnerJUR()
                End If

                If HasHauptadresse Then
                    Me.Transform_Hauptadresse()
                    Me.len_Hauptadresse()
                End If

                If HasVersandadresse Then
                    Me.Transform_Versandadresse()
                    Me.len_versandAdresse()
                End If

                If HasVV Then
                    Me.Transform_VV()
                    Me.len_vv()
                End If
            End If
        Catch ex As Exception
            ' Any exception not caught inside a helper ends the whole run here, for example from a
            ' Fill call in Transform_title, which sits outside that method's Try. Steps after the
            ' throwing line are skipped, and False is returned.
            m_log.Log("LORBEVIO: Fehler bei Transformation: " & ex.Message, Common.JournalEntryType.Error)
            bOK = False
        End Try

        Return bOK
    End Function

    ' ###################################################################
    ' Längen prüfen und ggf. anpassen
    ' ###################################################################
    Public Function len_partnerNAT() As Boolean
        ' Truncates the natural-person fields to fixed maximum lengths. Left keeps strings that
        ' are already shorter unchanged, so only overlong values are cut.
        Try
            _ResultContent._partnerNat._beruf = Left(_ResultContent._partnerNat._beruf, 255)
            _ResultContent._partnerNat._name = Left(_ResultContent._partnerNat._name, 255)
            ' Keeps only the first character of the processing-form code, for example "AB" becomes
            ' "A".
            _ResultContent._partnerNat._partnerAbwicklungsformCode = Left(_ResultContent._partnerNat._partnerAbwicklungsformCode, 1)
            _ResultContent._partnerNat._vorname = Left(_ResultContent._partnerNat._vorname, 255)
        Catch ex As Exception
            m_log.Log("LORBEVIO: Warning partnerNat, Länge aufbereiten: " & ex.Message, Common.JournalEntryType.Warning)
        End Try
    End Function


    Public Function len_partnerJUR() As Boolean
        ' Same truncation rule for the legal-entity section. The industry code is limited to 6
        ' characters and the name to 255.
        Try
            _ResultContent._partnerJur._name = Left(_ResultContent._partnerJur._name, 255)
            _ResultContent._partnerJur._partnerAbwicklungsformCode = Left(_ResultContent._partnerJur._partnerAbwicklungsformCode, 1)
            _ResultContent._partnerJur._branche = Left(_ResultContent._partnerJur._branche, 6)
        Catch ex As Exception
            m_log.Log("LORBEVIO: Warning partnerJur, Länge aufbereiten: " & ex.Message, Common.JournalEntryType.Warning)
        End Try
    End Function

    Public Function len_Hauptadresse() As Boolean
        Dim bOK As Boolean = True

        ' Truncates the main-address fields. The salutation lines are cut to 150 characters, the
        ' house number to 6, the postcode to 10 and most name and place fields to 255.
        Try
            _ResultContent._hauptAdresse._briefanrede1 = Left(_ResultContent._hauptAdresse._briefanrede1, 150)
            _ResultContent._hauptAdresse._briefanrede2Zeile1 = Left(_ResultContent._hauptAdresse._briefanrede2Zeile1, 150)
            _ResultContent._hauptAdresse._briefanrede2Zeile2 = Left(_ResultContent._hauptAdresse._briefanrede2Zeile2, 150)

            _ResultContent._hauptAdresse._hausNr = Left(_ResultContent._hauptAdresse._hausNr, 6)

            ' _nachname is not shortened anywhere in this method, so after this line both fields
            ' hold the same full text.
            _ResultContent._hauptAdresse.__NachnameUngekuerzt = _ResultContent._hauptAdresse._nachname

            _ResultContent._hauptAdresse._namenZusatz = Left(_ResultContent._hauptAdresse._namenZusatz, 255)
            _ResultContent._hauptAdresse._objektNr = Left(_ResultContent._hauptAdresse._objektNr, 255)
            _ResultContent._hauptAdresse._ort = Left(_ResultContent._hauptAdresse._ort, 255)
            _ResultContent._hauptAdresse._ortZusatz = Left(_ResultContent._hauptAdresse._ortZusatz, 255)
            _ResultContent._hauptAdresse._plz = Left(_ResultContent._hauptAdresse._plz, 10)

            _ResultContent._hauptAdresse._strasse = Left(_ResultContent._hauptAdresse._strasse, 255)

            _ResultContent._hauptAdresse._vorname1 = Left(_ResultContent._hauptAdresse._vorname1, 255)
            _ResultContent._hauptAdresse._vorname2 = Left(_ResultContent._hauptAdresse._vorname2, 255)
            _ResultContent._hauptAdresse._vorname3 = Left(_ResultContent._hauptAdresse._vorname3, 255)
            _ResultContent._hauptAdresse._vorname4 = Left(_ResultContent._hauptAdresse._vorname4, 255)


            _ResultContent._hauptAdresse._weiler = Left(_ResultContent._hauptAdresse._weiler, 255)


            ' The address lines use the shared limit Params.len_TXADZ instead of a literal, so
            ' changing that value changes all seven lines here and in len_versandAdresse.
            _ResultContent._hauptAdresse._zeile_1 = Left(_ResultContent._hauptAdresse._zeile_1, Params.len_TXADZ)
            _ResultContent._hauptAdresse._zeile_2 = Left(_ResultContent._hauptAdresse._zeile_2, Params.len_TXADZ)
            _ResultContent._hauptAdresse._zeile_3 = Left(_ResultContent._hauptAdresse._zeile_3, Params.len_TXADZ)
            _ResultContent._hauptAdresse._zeile_4 = Left(_ResultContent._hauptAdresse._zeile_4, Params.len_TXADZ)
            _ResultContent._hauptAdresse._zeile_5 = Left(_ResultContent._hauptAdresse._zeile_5, Params.len_TXADZ)
            _ResultContent._hauptAdresse._zeile_6 = Left(_ResultContent._hauptAdresse._zeile_6, Params.len_TXADZ)
            _ResultContent._hauptAdresse._zeile_7 = Left(_ResultContent._hauptAdresse._zeile_7, Params.len_TXADZ)
        Catch ex As Exception
            m_log.Log("LORBEVIO: Warning Hauptadresse, Länge aufbereiten: " & ex.Message, Common.JournalEntryType.Warning)
        End Try

        Return bOK
    End Function
    Public Function len_versandAdresse() As Boolean
        Try

            ' Limits the dispatch-address salutation lines to 150 characters, then the seven
            ' address lines to Params.len_TXADZ. Adressat lines, postcode and place are not
            ' shortened.
            _ResultContent._versandAdresse._briefanrede2Zeile1 = Left(_ResultContent._versandAdresse._briefanrede2Zeile1, 150)
            _ResultContent._versandAdresse._briefanrede2Zeile2 = Left(_ResultContent._versandAdresse._briefanrede2Zeile2, 150)

            _ResultContent._versandAdresse._zeile1 = Left(_ResultContent._versandAdresse._zeile1, Params.len_TXADZ)
            _ResultContent._versandAdresse._zeile2 = Left(_ResultContent._versandAdresse._zeile2, Params.len_TXADZ)
            _ResultContent._versandAdresse._zeile3 = Left(_ResultContent._versandAdresse._zeile3, Params.len_TXADZ)
            _ResultContent._versandAdresse._zeile4 = Left(_ResultContent._versandAdresse._zeile4, Params.len_TXADZ)
            _ResultContent._versandAdresse._zeile5 = Left(_ResultContent._versandAdresse._zeile5, Params.len_TXADZ)
            _ResultContent._versandAdresse._zeile6 = Left(_ResultContent._versandAdresse._zeile6, Params.len_TXADZ)
            _ResultContent._versandAdresse._zeile7 = Left(_ResultContent._versandAdresse._zeile7, Params.len_TXADZ)
        Catch ex As Exception
            m_log.Log("LORBEVIO: Warning Versandadresse, Länge aufbereiten: " & ex.Message, Common.JournalEntryType.Warning)
        End Try
    End Function


    Public Function len_vv() As Boolean
        Dim bOK As Boolean = True
        Try
            ' This cut to 16 characters runs before the zero-padding below, so padding always
            ' starts from at most 16 characters. A number derived by TransformVVExtern is cut and
            ' padded in the same way.
            _ResultContent._vv._externeNr = Left(_ResultContent._vv._externeNr, 16)
            _ResultContent._vv._formatierteNr = Left(_ResultContent._vv._formatierteNr, 16)
            ' Account type and text are both limited to 35 characters, so a long product
            ' description copied into _kontoTyp by Transform_VV is shortened here.
            _ResultContent._vv._kontoTyp = Left(_ResultContent._vv._kontoTyp, 35)
            _ResultContent._vv._text = Left(_ResultContent._vv._text, 35)

            'Für EBANKINg externe Nummer auf 12 mit führende Nullen auffüllen
            If InStr(_ResultContent._vv._externeNr, "EBANK.", CompareMethod.Text) = 0 Then
                ' Left-pads with zeros to 12 characters. For example, "12345678" becomes
                ' "000012345678". The 16-character cut above runs first, so a value already 12 to
                ' 16 long is left unchanged. A number holding "EBANK." is not padded.
                While Len(_ResultContent._vv._externeNr) < 12
                    _ResultContent._vv._externeNr = "0" & _ResultContent._vv._externeNr
                End While
            End If
        Catch ex As Exception
            m_log.Log("LORBEVIO: Warning VV, Länge aufbereiten: " & ex.Message, Common.JournalEntryType.Warning)
        End Try

        Return bOK
    End Function

End Class
