Imports Xunit

''' <summary>The rules that the imports rest on: validation in Load, Transform's cuts, the error limiter.</summary>
<Collection("Program")>
Public Class RulesTests
    ''' <summary>
    ''' The fixture is shared by every class in the "Program" collection, and xUnit runs tests in
    ''' one collection one after another, so these tests never touch the journal or database at the
    ''' same time as the service tests.
    ''' </summary>
    Private ReadOnly _program As ProgramFixture

    Public Sub New(ByVal program As ProgramFixture)
        _program = program
    End Sub

    <Theory>
    <InlineData("<result><resultContent><vv><partnerNummer>1</partnerNummer></vv></resultContent></result>", "Kein ResultHeader in XML vorhanden")>
    <InlineData("<partnerJur><name>X</name></partnerJur>", "Fehler in PartnerJur, keine Partnernummer")>
    <InlineData("<hauptAdresse><nachname>X</nachname></hauptAdresse>", "Fehler in Hauptadresse, keine Partnernummer")>
    <InlineData("<versandAdresse><objektRefNr>1</objektRefNr></versandAdresse>", "Fehler in VersandAdresse, keine objektNr (Bezug zu Partnernummer Versandadresse)")>
    <InlineData("<vv><formatierteNr>1</formatierteNr></vv>", "Fehler in VV, keine Partnernummer")>
    <InlineData("<result><resultHeader>", "Error Load")>
    Public Sub Load_rejects_a_message_without_its_key(ByVal content As String, ByVal journaled As String)
        ' The mark is taken before Load runs, so the check below only sees journal lines written
        ' by this case, not lines left by earlier tests.
        Dim mark As Long = _program.JournalMark()
        ' Only the first case is already a complete result document, so it goes in as it stands;
        ' every other fragment is passed through Header first. The last case is cut off after an
        ' open tag, so it is not well-formed XML.
        Assert.False(XMLHandling.Load(If(content.StartsWith("<result>"), content, Header(content))))
        Assert.Contains("LORBEVIO: " & journaled, _program.JournalSince(mark))
    End Sub

    <Fact>
    Public Sub Transform_cuts_address_lines_to_len_TXADZ_and_fields_to_their_widths()
        ' Each field is longer than its target width: 40 "z" characters, a 12-digit postcode, a
        ' 7-digit house number, and a greeting that still has its opening words.
        Assert.True(XMLHandling.Load(Header("<hauptAdresse><objektRefNr>1</objektRefNr><zeile1>" & New String("z"c, 40) & "</zeile1>" &
                                            "<plz>123456789012</plz><hausNr>1234567</hausNr><briefanrede2Zeile2>Sehr geehrte Frau Muster</briefanrede2Zeile2></hauptAdresse>")))
        Assert.True(XMLHandling.Stamm1.Transform())
        With XMLHandling.Stamm1._ResultContent._hauptAdresse
            ' The address line is cut to whatever Params.len_TXADZ holds at run time rather than
            ' to a fixed number.
            Assert.Equal(New String("z"c, Params.len_TXADZ), ._zeile_1)
            ' The postcode keeps its first 10 characters, so "123456789012" becomes "1234567890".
            Assert.Equal("1234567890", ._plz)
            Assert.Equal("123456", ._hausNr)
            ' The leading "Sehr geehrte " is dropped and only "Frau Muster" remains.
            Assert.Equal("Frau Muster", ._briefanrede2Zeile2)
            ' Neither kopien nor laenderCode was in the input, so Transform must fill these values
            ' itself.
            Assert.Equal("1", ._kopien)
            Assert.Equal("756", ._laenderCode)
        End With
    End Sub

    <Fact>
    Public Sub Error_limiter_lets_fewer_than_nb_events_through_within_the_period()
        Dim stopper As New ErrorStopper()
        ' With init(3, 1), the first two inserts inside the period return True and the third
        ' returns False.
        stopper.init(3, 1)
        Assert.True(stopper.insert())
        Assert.True(stopper.insert())
        Assert.False(stopper.insert())
        Assert.False(stopper.insert())
        ' Sleeping 1.5 s lets the 1-unit period from init run out, so the next insert is allowed
        ' again.
        Threading.Thread.Sleep(1500)
        Assert.True(stopper.insert())
    End Sub
End Class
