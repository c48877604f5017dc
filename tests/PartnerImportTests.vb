Imports System.Reflection
Imports Xunit

''' <summary>partnerNat and partnerJur through XMLHandling.Load and DBImport, read back from the database.</summary>
<Collection("Program")>
Public Class PartnerImportTests
    Private ReadOnly _program As ProgramFixture

    Public Sub New(ByVal program As ProgramFixture)
        _program = program
    End Sub

    <Fact>
    Public Sub PartnerNat_is_written_with_derived_values_and_updated_when_sent_again()
        Assert.True(Import.Message(PartnerNat("5001", "<betreuerId>42</betreuerId><vipCode>J</vipCode><angestelltenArt>A</angestelltenArt><uid>CHE-100.200.300</uid>")))

        Dim partner As DataRow = _program.Query("SELECT * FROM partner WHERE nrpar00 = 5001").Rows(0)
        Assert.Equal("005001", partner("nrparad"))
        Assert.Equal(False, partner("saldiert"))
        Assert.Equal("0", partner("CDVIG00"))
        Dim etparn As DataRow = _program.Query("SELECT * FROM etparn WHERE nrpar00 = 5001").Rows(0)
        Assert.Equal("17.03.1985", etparn("DMGEB00"))
        Assert.Equal("1985", etparn("DMGEBJJ"))
        Assert.Equal(1, etparn("NRSEX00"))
        Assert.Equal(2, etparn("SAREC00"))
        Dim etpar0 As DataRow = _program.Query("SELECT * FROM edoka_EtPar0 WHERE nrpar00 = 5001").Rows(0)
        Assert.Equal(756, etpar0("NRNAT01"))
        Assert.Equal(276, etpar0("NRDOM00"))
        Assert.Equal("Hans Müller", etpar0("BKPARSQ"))
        Assert.Equal("HANS MÜLLER", etpar0("CDPARSQ"))
        Assert.Equal("42", etpar0("NRBEU01"))
        Assert.Equal("Müller", _program.Query("SELECT BENNMZ1 FROM partner_Hauptadresse WHERE nrpar00 = 5001").Rows(0)(0))
        Assert.Equal("42", _program.Query("SELECT NRBEU01 FROM edoka_etbez0 WHERE nrpar00 = 5001").Rows(0)(0))
        Assert.Equal(2, _program.Query("SELECT SAREC00 FROM edoka_etvip0_data WHERE nrpar00 = 5001").Rows(0)(0))
        Assert.Equal(2, _program.Query("SELECT SAREC00 FROM edoka_etmia0_data WHERE nrpar00 = 5001").Rows(0)(0))
        Assert.Equal(1, _program.Query("SELECT * FROM etmia0 WHERE nrpar00 = 5001").Rows.Count)
        Assert.Equal("CHE-100.200.300", _program.Query("SELECT uid FROM partner_uid WHERE nrpar00 = 5001").Rows(0)(0))

        ' Sent again as a non-employee without VIP code: updated, not doubled.
        Assert.True(Import.Message(PartnerNat("5001", "<betreuerId>43</betreuerId><beruf>Koch</beruf>")))
        Assert.Equal(1, _program.Query("SELECT * FROM partner WHERE nrpar00 = 5001").Rows.Count)
        Assert.Equal(1, _program.Query("SELECT * FROM edoka_etbez0 WHERE nrpar00 = 5001").Rows.Count)
        Assert.Equal("Koch", _program.Query("SELECT BEBERAL FROM etparn WHERE nrpar00 = 5001").Rows(0)(0))
        Assert.Equal("43", _program.Query("SELECT NRBEU01 FROM edoka_EtPar0 WHERE nrpar00 = 5001").Rows(0)(0))
        Assert.Equal(7, _program.Query("SELECT SAREC00 FROM edoka_etvip0_data WHERE nrpar00 = 5001").Rows(0)(0))
        Assert.Equal(7, _program.Query("SELECT SAREC00 FROM edoka_etmia0_data WHERE nrpar00 = 5001").Rows(0)(0))
        Assert.Equal(0, _program.Query("SELECT * FROM etmia0 WHERE nrpar00 = 5001").Rows.Count)

        ' A web customer's name is its first address line.
        Assert.True(Import.Message(PartnerNat("5006", "<kundenSegment>WEBP</kundenSegment>")))
        Assert.Equal("Hans Müller", _program.Query("SELECT TXADZ011 FROM partner WHERE nrpar00 = 5006").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub A_failing_uid_step_gives_its_connection_back()
        Dim helperUid As MethodInfo = GetType(Global.LORBEVIO.LORBEVIO).Assembly.GetType("LORBEVIO.DBHandling").GetMethod("Helper_UID", BindingFlags.NonPublic Or BindingFlags.Static)
        Dim before As Integer = ProgramFixture.OpenConnectionsTo(_program.SqlPort)
        Dim mark As Long = _program.JournalMark()
        _program.Execute("ALTER TABLE partner_uid RENAME TO partner_uid_away")
        Try
            For i As Integer = 1 To 10
                helperUid.Invoke(Nothing, New Object() {5007, "CHE-1"})
            Next
            Assert.Contains("Fehler in Helper_UID, PartnerNr: 5007", _program.JournalSince(mark))
            Assert.InRange(ProgramFixture.OpenConnectionsTo(_program.SqlPort), 0, before + 1)
        Finally
            _program.Execute("ALTER TABLE partner_uid_away RENAME TO partner_uid")
        End Try
    End Sub

    <Fact>
    Public Sub PartnerNat_without_betreuer_keeps_the_stored_one_or_gets_the_default()
        Assert.True(Import.Message(PartnerNat("5002")))
        Assert.Equal(Params.DefaultBetreuerID, _program.Query("SELECT NRBEU01 FROM edoka_etbez0 WHERE nrpar00 = 5002").Rows(0)(0))

        _program.Execute("UPDATE edoka_etbez0 SET NRBEU01 = '77' WHERE nrpar00 = 5002")
        Dim mark As Long = _program.JournalMark()
        Assert.True(Import.Message(PartnerNat("5002")))
        Assert.Equal("77", _program.Query("SELECT NRBEU01 FROM edoka_EtPar0 WHERE nrpar00 = 5002").Rows(0)(0))
        Assert.Contains("keine BetreuerID es wird der vorhandene Betreuer weiterverwendet, PartnerNr: 5002", _program.JournalSince(mark))
    End Sub

    <Fact>
    Public Sub A_closed_out_partner_runs_sp_saldierter_partner_only()
        Assert.True(Import.Message(PartnerNat("5003")))
        Assert.True(Import.Message(PartnerNat("5003", "<beruf>Pilot</beruf>", "SALDIERT")))

        Assert.Equal(True, _program.Query("SELECT saldiert FROM partner WHERE nrpar00 = 5003").Rows(0)(0))
        Dim etparn As DataRow = _program.Query("SELECT * FROM etparn WHERE nrpar00 = 5003").Rows(0)
        Assert.Equal(7, etparn("SAREC00"))
        Assert.Equal("", etparn("BEBERAL"))
        Assert.Equal(7, _program.Query("SELECT SAREC00 FROM edoka_EtPar0 WHERE nrpar00 = 5003").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub Closing_out_needs_status_7_and_no_expiry_date_in_the_future()
        ' Expired yesterday: closed out. Expiring next year: written as an active partner.
        Assert.True(Import.Message(PartnerNat("5004", "<ablaufDatum>" & Format(Now.AddDays(-1), "yyyyMMdd") & "</ablaufDatum>", "SALDIERT")))
        Assert.Equal(0, _program.Query("SELECT * FROM partner WHERE nrpar00 = 5004").Rows.Count)
        Assert.True(Import.Message(PartnerNat("5005", "<ablaufDatum>" & Format(Now.AddYears(1), "yyyyMMdd") & "</ablaufDatum>", "SALDIERT")))
        Dim partner As DataRow = _program.Query("SELECT * FROM partner WHERE nrpar00 = 5005").Rows(0)
        Assert.Equal(Format(Now.AddYears(1), "dd.MM.yyyy"), partner("validto"))
        Assert.Equal(True, partner("saldiert"))
    End Sub

    <Fact>
    Public Sub PartnerJur_is_written_to_its_tables()
        Assert.True(Import.Message(Header("<partnerJur><status>AKTIV</status><partnerNummer>6001</partnerNummer><name>Muster AG</name><kurzname>Muster</kurzname>" &
                                          "<nationalitaet>DE</nationalitaet><handelRegDatum>20010215</handelRegDatum><betreuerId>9</betreuerId><branche>6419001</branche>" &
                                          "<partnerAbwicklungsformCode>U</partnerAbwicklungsformCode><vipCode>J</vipCode></partnerJur>")))

        Assert.Equal("006001", _program.Query("SELECT nrparad FROM partner WHERE nrpar00 = 6001").Rows(0)(0))
        Dim etparu As DataRow = _program.Query("SELECT * FROM Etparu WHERE nrpar00 = 6001").Rows(0)
        Assert.Equal("15.02.2001", etparu("DMGRD00"))
        Assert.Equal("2001", etparu("DMGRDJJ"))
        Assert.Equal("641900", etparu("CDNOG01"))
        Dim etpar0 As DataRow = _program.Query("SELECT * FROM edoka_EtPar0 WHERE nrpar00 = 6001").Rows(0)
        Assert.Equal(276, etpar0("NRNAT01"))
        Assert.Equal("Muster", etpar0("BKPARSQ"))
        Assert.Equal("Muster AG", _program.Query("SELECT BENNMZ1 FROM partner_Hauptadresse WHERE nrpar00 = 6001").Rows(0)(0))
        Assert.Equal("9", _program.Query("SELECT NRBEU01 FROM edoka_etbez0 WHERE nrpar00 = 6001").Rows(0)(0))
        Assert.Equal(2, _program.Query("SELECT SAREC00 FROM edoka_etvip0_data WHERE nrpar00 = 6001").Rows(0)(0))
    End Sub
End Class
