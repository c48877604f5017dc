Imports Xunit

''' <summary>hauptAdresse, versandAdresse and vv through XMLHandling.Load and DBImport, read back from the database.</summary>
<Collection("Program")>
Public Class AddressImportTests
    Private ReadOnly _program As ProgramFixture

    Public Sub New(ByVal program As ProgramFixture)
        _program = program
    End Sub

    Private Shared Function HauptAdresse(ByVal partnerNummer As String, ByVal adressId As String, Optional ByVal extra As String = "") As String
        Return Header("<hauptAdresse><status>AKTIV</status><objektRefNr>" & partnerNummer & "</objektRefNr><objektNr>" & adressId & "</objektNr>" &
                      "<nachname>Müller</nachname><vorname1>Hans</vorname1><titelVorgestellt>Dr.</titelVorgestellt><strasse>Bahnhofstrasse</strasse>" &
                      "<hausNr>12a</hausNr><plz>8001</plz><ort>Zürich</ort><laenderCode>CH</laenderCode><versandfaehig>Y</versandfaehig>" &
                      "<zeile1>Herr Dr. Hans Müller</zeile1><zeile2>Bahnhofstrasse 12a</zeile2><zeile3>8001 Zürich</zeile3>" & extra & "</hauptAdresse>")
    End Function

    Private Shared Function VersandAdresse(ByVal partnerNummer As String, ByVal adressId As String, ByVal banklagernd As String) As String
        Return Header("<versandAdresse><status>AKTIV</status><objektRefNr>" & partnerNummer & "</objektRefNr><objektNr>" & adressId & "</objektNr>" &
                      "<zeile1>Treuhand AG</zeile1><zeile2>Postfach</zeile2><zeile3>3000 Bern</zeile3><banklagernd>" & banklagernd & "</banklagernd>" &
                      "<kopien>2</kopien><versandfaehig>Y</versandfaehig><briefanrede2Zeile1>Sehr geehrte Damen und Herren</briefanrede2Zeile1></versandAdresse>")
    End Function

    <Fact>
    Public Sub HauptAdresse_updates_address_short_name_and_mapping_of_an_existing_partner()
        Assert.True(Import.Message(PartnerNat("8001")))
        Assert.True(Import.Message(HauptAdresse("8001", "A-8001", "<briefanrede2Zeile1>Sehr geehrter Herr Dr. Müller</briefanrede2Zeile1>")))

        Dim address As DataRow = _program.Query("SELECT * FROM partner_Hauptadresse WHERE nrpar00 = 8001").Rows(0)
        Assert.Equal("Müller", address("BENNM01"))
        Assert.Equal("", address("BENAM01"))
        Assert.Equal("Herr Dr. Müller", address("BEBAN01"))
        Assert.Equal(1, address("NRTTV00"))
        Assert.Equal(756, address("NRLND00"))
        Assert.Equal(2, address("SAREC00"))
        Assert.Equal("8001", address("CDPLZ00"))
        Dim partner As DataRow = _program.Query("SELECT * FROM partner WHERE nrpar00 = 8001").Rows(0)
        Assert.Equal("Herr Dr. Hans Müller", partner("TXADZ011"))
        Assert.Equal("8001 Zürich", partner("TXADZ031"))
        Assert.Equal("", partner("TXADZ012"))
        Assert.Equal("Hans Müller, Zürich", partner("BKPAR00"))
        Assert.Equal("Y", partner("SAVRS00"))
        Assert.Equal("Hans Müller, Zürich", _program.Query("SELECT BKPAR00 FROM edoka_EtPar0 WHERE nrpar00 = 8001").Rows(0)(0))
        Assert.Equal(8001, _program.Query("SELECT nrpar00 FROM AVQ_PnrMapping WHERE adressid = 'A-8001'").Rows(0)(0))

        ' The same address id for another partner is added and journaled as a duplicate.
        Assert.True(Import.Message(PartnerNat("8002")))
        Dim mark As Long = _program.JournalMark()
        Assert.True(Import.Message(HauptAdresse("8002", "A-8001")))
        Assert.Equal(2, _program.Query("SELECT * FROM AVQ_PnrMapping WHERE adressid = 'A-8001'").Rows.Count)
        Assert.Contains("Doppelte AdressID bei Partnern : 8002 und 8001", _program.JournalSince(mark))
    End Sub

    <Fact>
    Public Sub HauptAdresse_of_a_partner_not_yet_opened_writes_nothing()
        Dim mark As Long = _program.JournalMark()
        Assert.True(Import.Message(HauptAdresse("8099", "A-8099")))
        Assert.Contains("Partner 8099 wurde noch nicht eröffnet", _program.JournalSince(mark))
        Assert.Equal(0, _program.Query("SELECT * FROM AVQ_PnrMapping WHERE adressid = 'A-8099'").Rows.Count)
    End Sub

    <Fact>
    Public Sub HauptAdresse_of_a_company_splits_a_long_name_at_spaces()
        Assert.True(Import.Message(Header("<partnerJur><status>AKTIV</status><partnerNummer>8010</partnerNummer><name>Firma</name><partnerAbwicklungsformCode>U</partnerAbwicklungsformCode></partnerJur>")))
        Dim firma As String = New String("a"c, 250) & " " & New String("b"c, 250) & " " & New String("c"c, 10)
        Assert.True(Import.Message(HauptAdresse("8010", "A-8010", "<firma>" & firma & "</firma>")))

        Dim address As DataRow = _program.Query("SELECT * FROM partner_Hauptadresse WHERE nrpar00 = 8010").Rows(0)
        Assert.Equal(New String("a"c, 250), address("BENAM01"))
        Assert.Equal(New String("b"c, 250), address("BENAM02"))
        Assert.Equal(New String("c"c, 10), address("BENAM03"))
        Assert.Equal("Müller", address("BENNM01"))
        Assert.Equal(Left(firma & ", Zürich", 255), _program.Query("SELECT BKPAR00 FROM partner WHERE nrpar00 = 8010").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub VersandAdresse_moves_the_address_to_slot_2_and_takes_the_branch_address_when_held_at_the_bank()
        Assert.True(Import.Message(PartnerNat("8020")))
        Assert.True(Import.Message(PartnerNat("8021")))
        Assert.True(Import.Message(HauptAdresse("8021", "A-8021")))
        _program.Execute("INSERT INTO edex_bl_blpartner (nrpar00, nradr00) VALUES (8021, 555)")

        ' Both slots empty: the instruction goes into slot 1.
        Assert.True(Import.Message(VersandAdresse("8020", "A-8021", "N")))
        Dim partner As DataRow = _program.Query("SELECT * FROM partner WHERE nrpar00 = 8020").Rows(0)
        Assert.Equal("Treuhand AG", partner("TXADZ011"))
        Assert.Equal("", partner("TXADZ012"))
        Assert.Equal("008021", partner("NRPARAD"))
        Assert.Equal("Damen und Herren", partner("BEBAN011"))
        Assert.Equal(2, partner("AZEPL00"))

        ' Slot 1 filled, slot 2 empty: slot 1 moves to slot 2, the new one goes into slot 1.
        Assert.True(Import.Message(VersandAdresse("8020", "A-8021", "Y").Replace("Treuhand AG", "Bank Filiale")))
        partner = _program.Query("SELECT * FROM partner WHERE nrpar00 = 8020").Rows(0)
        Assert.Equal("Bank Filiale", partner("TXADZ011"))
        Assert.Equal("Treuhand AG", partner("TXADZ012"))
        Assert.Equal("Postfach", partner("TXADZ022"))
        Assert.Equal("Y", partner("CDBAL00"))
        Assert.Equal(555, partner("NRADR00"))
    End Sub

    <Fact>
    Public Sub VersandAdresse_for_a_missing_partner_is_journaled_as_an_error()
        Dim mark As Long = _program.JournalMark()
        Assert.False(Import.Message(VersandAdresse("8098", "A-8098", "N")))
        Assert.Contains("VersandAdresse partner: Fehler, Partner: 8098 - übergeordneter Partner existiert nicht", _program.JournalSince(mark))
    End Sub

    <Fact>
    Public Sub Vv_is_inserted_with_the_next_key_updated_when_sent_again_and_sets_the_partner_CDVIG00()
        Assert.True(Import.Message(PartnerNat("8030")))
        Dim vv As String = Header("<vv><status>AKTIV</status><partnerNummer>8030</partnerNummer><formatierteNr>12-345.678</formatierteNr>" &
                                  "<produkt>501</produkt><produktBezeichnung>Privatkonto</produktBezeichnung><text>Lohnkonto</text><ausnahmeVI>AUSNAHME</ausnahmeVI></vv>")
        Dim before As Integer = _program.Query("SELECT * FROM vv").Rows.Count
        Dim lastKey As Object = _program.Query("SELECT MAX(NRVVG00) FROM vv").Rows(0)(0)
        Assert.True(Import.Message(vv))
        Dim account As DataRow = _program.Query("SELECT * FROM vv WHERE NEVVG00 = '000012345678'").Rows(0)
        Assert.Equal(If(IsDBNull(lastKey), 0, CInt(lastKey) + 1), account("NRVVG00"))
        Assert.Equal("12-345.678", account("NAVVG00"))
        Assert.Equal("Privatkonto", account("BEPRDLG"))
        Assert.Equal(501, account("NRPRD00"))
        Assert.Equal(8030, account("NRPAR00"))
        Assert.Equal("1", _program.Query("SELECT CDVIG00 FROM partner WHERE nrpar00 = 8030").Rows(0)(0))

        Assert.True(Import.Message(vv.Replace("Lohnkonto", "Sparkonto").Replace("<produkt>501</produkt>", "")))
        Assert.Equal(before + 1, _program.Query("SELECT * FROM vv").Rows.Count)
        account = _program.Query("SELECT * FROM vv WHERE NEVVG00 = '000012345678'").Rows(0)
        Assert.Equal("Sparkonto", account("TXRBK00"))
        Assert.Equal(0, account("NRPRD00"))
    End Sub

    <Fact>
    Public Sub Vv_of_a_partner_not_yet_opened_is_kept_and_an_EBanking_document_is_stored_as_vv()
        Dim mark As Long = _program.JournalMark()
        Assert.True(Import.Message(Header("<document><status>AKTIV</status><partnerNummer>8097</partnerNummer><formatierteNr>EBANKING 4711</formatierteNr>" &
                                          "<externeNr>EBANK.4711</externeNr></document>")))
        Dim account As DataRow = _program.Query("SELECT * FROM vv WHERE NRPAR00 = 8097").Rows(0)
        Assert.Equal("EBanking", account("BEPRDLG"))
        Assert.Equal("EBANKING 4711", account("NAVVG00"))
        Assert.Contains("VV partner: 8097 existiert noch nicht, die Kontodaten wurden trotzdem gespeichert", _program.JournalSince(mark))
    End Sub
End Class
