''' <summary>
''' Writes one incoming Stammdaten record at a time into partner, account and address tables of a
''' SQL Server database. Init stores the record in _rs and keeps the one before it in _old.
''' partnerNat, partnerJur, partnerHauptadresse, partnerVersandadresse and VV then read their values
''' from _rs, so Init has to run first. Most table steps follow one pattern: load the rows for the
''' key with a SqlDataAdapter, add a default-filled row when none exists or overwrite fields of the
''' first row otherwise, and let a SqlCommandBuilder generate the INSERT or UPDATE. A failing step
''' is logged and turns the Boolean result to False, but the later steps still run. The address
''' methods coordinate through two groups of address slots on the partner row and through _old,
''' while the private hlp_ helpers supply keys, timestamps, salutations and short names.
''' </summary>
Module DBHandling
    ''' <summary>
    ''' Record being written. partnerNat, partnerJur, partnerHauptadresse, partnerVersandadresse and
    ''' VV read from it. Several steps also write back into it: the Betreuer fallback, the truncated
    ''' _nachname and _firma, and the Cutter outputs. Helpers that run later, such as
    ''' hlp_GetDefaultAnrede and hlp_GetKurzname, therefore see the changed values.
    ''' </summary>
    Private _rs As Stammdaten
    ''' <summary>
    ''' Record passed to the Init call before the current one. isVorherigVI reads it to tell whether
    ''' that earlier record was a Versandadresse for the same partner. Before the second Init call
    ''' it holds whatever _rs held at first.
    ''' </summary>
    Private _old As Stammdaten
    ''' <summary>
    ''' Moves the current record into _old and stores the new one. The order of Init calls therefore
    ''' matters: partnerHauptadresse chooses between address slots by looking at the record from the
    ''' call before. The result is always True.
    ''' </summary>
    Function Init(ByRef rs As Stammdaten) As Boolean
        Dim bRet As Boolean = True
        Dim _DB_Connection As DB_Connection

        Try
            _old = _rs
        Catch ex As Exception
        End Try

        _rs = rs                                                    'Incomingdaten ablegen

        _DB_Connection = New DB_Connection()
        Return bRet
    End Function
    ''' <summary>
    ''' Writes a natural partner from _rs._ResultContent._partnerNat. When hlp_Check_Saldierung
    ''' reports the partner as due, only sp_saldierter_partner runs. Otherwise the partner, etparn,
    ''' edoka_EtPar0, partner_Hauptadresse, edoka_etbez0, employee and VIP steps run in that order,
    ''' each in its own Try, so one failure sets the result to False without stopping the rest.
    ''' Helper_UID runs after either branch.
    ''' </summary>
    Function partnerNat() As Boolean
        Dim bRet As Boolean = True
        Dim mystring As String = ""
        Dim dar As SqlClient.SqlDataAdapter
        Dim dsData2 As DataSet
        Dim Zeile As DataRow

        'Fallback für fehlenden Betreuer:
        If _rs._ResultContent._partnerNat._betreuerId = "" Then
            ' An empty Betreuer id is replaced before any table is touched, and the replacement is
            ' written into _rs itself. The edoka_EtPar0 and edoka_etbez0 inserts below therefore
            ' get the stored NRBEU01 from edoka_etbez0, or Params.DefaultBetreuerID when that is
            ' missing or "0".
            _rs._ResultContent._partnerNat._betreuerId = hlp_GetBetreuerID_Substitute(_rs._ResultContent._partnerNat._partnerNummer)
        End If

        '-- Tabelle Partner
        dsData2 = New DataSet
        ' This adapter is built before the branch but filled only in the Else branch. Its SELECT *
        ' on the key is what the SqlCommandBuilder further down turns into INSERT and UPDATE
        ' statements. For that to work, the result has to include a primary key or unique column.
        dar = New SqlClient.SqlDataAdapter("select * from partner where nrpar00 = @nrpar00", sConnectionString_edoka)
        dar.SelectCommand.Parameters.AddWithValue("@nrpar00", _rs._ResultContent._partnerNat._partnerNummer)
        dar.SelectCommand.CommandTimeout = Params.SqlTimeout

        ' Kriterien zum saldieren eines Partners. -> und sp_saldierter_partner @nrpar00
        If hlp_Check_Saldierung(_rs._ResultContent._partnerNat._ablaufDatum, _rs._ResultContent._partnerNat.__SAREC00) Then
            ' This branch runs when hlp_Check_Saldierung finds status "7" with no expiry date, or
            ' with one already reached. Only the stored procedure sp_saldierter_partner runs, and
            ' none of the table upserts in the Else branch touch this record. CInt raises on
            ' non-numeric partner-number text; the Catch handles it and the result becomes False.
            Dim sqlcmd As New SqlClient.SqlCommand
            Dim conn As SqlClient.SqlConnection
            Try
                conn = New SqlClient.SqlConnection
                sqlcmd.CommandText = "dbo.sp_saldierter_partner"
                sqlcmd.CommandTimeout = Params.SqlTimeout
                sqlcmd.Parameters.Add(New SqlClient.SqlParameter("@nrpar00", SqlDbType.Int, 36, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, CInt(_rs._ResultContent._partnerNat._partnerNummer)))
                sqlcmd.CommandType = CommandType.StoredProcedure
                conn.ConnectionString = sConnectionString_edoka
                conn.Open()
                sqlcmd.Connection = conn
                sqlcmd.ExecuteNonQuery()
                conn.Close()
                sqlcmd.Dispose()
                conn.Dispose()
                mystring = " saldierung"
                m_log.Log("LORBEVIO: PartnerNat : " & _rs._ResultContent._partnerNat._partnerNummer & mystring & " erfolgreich", Common.Common.JournalEntryType.SuccessAudit)
            Catch ex As Exception
                ' Inside a Visual Basic Catch, Err.Description carries the message of the caught
                ' exception, so this line logs the same text ex.Message would.
                m_log.Log("LORBEVIO: PartnerNat saldierung error (sp_saldierter_partner): PNR=" & _rs._ResultContent._partnerNat._partnerNummer & ", Msg:" & Err.Description, Common.Common.JournalEntryType.ErrorMsg)
                conn.Close()
                bRet = False
            End Try
        Else
            ' Partner table upsert. A missing row is created with blank address slots and fixed
            ' defaults. On an existing row only selected fields are overwritten, and only when the
            ' incoming value is not empty, so an empty field in the record never clears stored
            ' data here.
            Try
                dar.Fill(dsData2, "partner")
                If dsData2.Tables(0).Rows.Count < 1 Then
                    With dsData2.Tables(0)
                        Zeile = .NewRow
                        Zeile.Item("TXADZ011") = ""
                        ' Only for customer segment "WEBP" are IDMSG00, BKPAR00 and TXADZ011
                        ' filled, with first name and name joined by a space. For example,
                        ' _vorname "A" and _name "B" give "A B". Other segments keep TXADZ011 ""
                        ' and leave the other two unset.
                        If _rs._ResultContent._partnerNat._kundenSegment = "WEBP" Then
                            Zeile.Item("IDMSG00") = _rs._ResultContent._partnerNat._kundenSegment
                            Zeile.Item("BKPAR00") = _rs._ResultContent._partnerNat._vorname & " " & _rs._ResultContent._partnerNat._name
                            Zeile.Item("TXADZ011") = _rs._ResultContent._partnerNat._vorname & " " & _rs._ResultContent._partnerNat._name
                        End If
                        Zeile.Item("nrpar00") = _rs._ResultContent._partnerNat._partnerNummer
                        ' With no expiry date delivered, validto stays unset on insert and keeps
                        ' its stored value on update.
                        If Not _rs._ResultContent._partnerNat._ablaufDatum = "" Then
                            Zeile.Item("validto") = _rs._ResultContent._partnerNat._ablaufDatum
                        End If
                        Zeile.Item("CDVIG00") = _rs._ResultContent._partnerNat.__CDVIG00
                        ' CBool accepts "True", "False" or numeric text, where 0 is False. Any
                        ' other text raises, and the Catch below abandons the whole partner step.
                        Zeile.Item("saldiert") = CBool(_rs._ResultContent._partnerNat.__saldiert)
                        Zeile.Item("cdvsa00") = 0
                        Zeile.Item("azepl00") = 1
                        ' nrparad is the partner number with "00" in front, so "123" becomes
                        ' "00123". partnerHauptadresse builds NRPARAD the same way when it resets
                        ' the slots in its case 3.
                        Zeile.Item("nrparad") = "00" & _rs._ResultContent._partnerNat._partnerNummer
                        ' The address slots are stored as "" rather than NULL because
                        ' partnerVersandadresse compares TXADZ011 and TXADZ012 with "" directly.
                        ' TXADZ011 is set above, before a WEBP partner's name goes into it.
                        Zeile.Item("TXADZ012") = ""
                        Zeile.Item("TXADZ022") = ""
                        Zeile.Item("TXADZ032") = ""
                        Zeile.Item("TXADZ042") = ""
                        Zeile.Item("TXADZ052") = ""
                        Zeile.Item("TXADZ062") = ""
                        Zeile.Item("TXADZ072") = ""
                        Zeile.Item("TXADZ021") = ""
                        Zeile.Item("TXADZ031") = ""
                        Zeile.Item("TXADZ041") = ""
                        Zeile.Item("TXADZ051") = ""
                        Zeile.Item("TXADZ061") = ""
                        Zeile.Item("TXADZ071") = ""
                        ' The partner table takes the timestamp in format "1"
                        ' (year-month-day-hour.minute.second.000000) and the modifier in VDMUTER.
                        ' The other tables use format "2" and CDMUTER.
                        Zeile.Item("TSMUT00") = hlp_MutDatum("1")
                        Zeile.Item("VDMUTER") = Params.CDMuter
                        ' Adding the row marks it as Added, which is what makes Update issue an
                        ' INSERT for it.
                        .Rows.Add(Zeile)
                    End With
                    mystring = " insert"
                Else
                    ' Update branch: only the first returned row is changed. For WEBP the three
                    ' name fields are refreshed just as on insert.
                    If _rs._ResultContent._partnerNat._kundenSegment = "WEBP" Then
                        dsData2.Tables(0).Rows(0).Item("IDMSG00") = _rs._ResultContent._partnerNat._kundenSegment
                        dsData2.Tables(0).Rows(0).Item("BKPAR00") = _rs._ResultContent._partnerNat._vorname & " " & _rs._ResultContent._partnerNat._name
                        dsData2.Tables(0).Rows(0).Item("TXADZ011") = _rs._ResultContent._partnerNat._vorname & " " & _rs._ResultContent._partnerNat._name
                    End If
                    If Not _rs._ResultContent._partnerNat._ablaufDatum = "" Then
                        dsData2.Tables(0).Rows(0).Item("validto") = _rs._ResultContent._partnerNat._ablaufDatum
                    End If
                    ' CDVIG00 is replaced only when a _versandInstruktion text is present, but the
                    ' value written is __CDVIG00. On insert, __CDVIG00 is written without this
                    ' test.
                    If Not (_rs._ResultContent._partnerNat._versandInstruktion = "") Then
                        dsData2.Tables(0).Rows(0).Item("CDVIG00") = _rs._ResultContent._partnerNat.__CDVIG00
                    End If
                    ' Saldierung mit _cdvsa00 kann ignoriert werden
                    If Not hlp_Check_Saldierung(_rs._ResultContent._partnerNat._ablaufDatum, _rs._ResultContent._partnerNat.__SAREC00) = True Then
                        ' The stored saldiert flag is only ever cleared here, from True to False
                        ' when the incoming __saldiert is False; an update never sets it to True.
                        ' The surrounding If repeats the check that led into this Else branch.
                        If dsData2.Tables(0).Rows(0).Item("saldiert") = True And _rs._ResultContent._partnerNat.__saldiert = False Then
                            dsData2.Tables(0).Rows(0).Item("saldiert") = False
                        End If
                    End If
                    dsData2.Tables(0).Rows(0).Item("TSMUT00") = hlp_MutDatum("1")
                    dsData2.Tables(0).Rows(0).Item("VDMUTER") = Params.CDMuter
                    mystring = " update"
                End If
                ' The builder is never referenced again, but constructing it attaches it to the
                ' adapter. Update relies on that to generate INSERT or UPDATE statements from the
                ' SELECT, so without this line Update cannot write added or modified rows.
                Dim cb As New SqlClient.SqlCommandBuilder(dar)
                ' Update picks the statement from the row state: Added gives INSERT, Modified
                ' gives UPDATE, and an unchanged row sends nothing. Disposing and clearing
                ' afterwards only releases this step's objects before they are replaced for the
                ' next table.
                dar.Update(dsData2, "partner")
                dar.Dispose()
                dsData2.Clear()
                m_log.Log("LORBEVIO: PartnerNat partner: " & _rs._ResultContent._partnerNat._partnerNummer & mystring & " erfolgreich", Common.Common.JournalEntryType.SuccessAudit)
            Catch ex As Exception
                ' A failure here does not stop the later tables. They still run for the same
                ' partner number even when the partner row was not written.
                m_log.Log("LORBEVIO: DBHandling.partnerNat, Tabelle partner: " & ex.Message, Common.Common.JournalEntryType.ErrorMsg)
                bRet = False
            End Try

            '-- Tabelle etparn
            dsData2 = New DataSet
            ' etparn step: _beruf, the birth date fields, _sex and __SAREC00 are stored with the
            ' same insert-or-patch pattern.
            dar = New SqlClient.SqlDataAdapter("select * from etparn where nrpar00 = @nrpar00", sConnectionString_edoka)
            dar.SelectCommand.Parameters.AddWithValue("@nrpar00", _rs._ResultContent._partnerNat._partnerNummer)
            dar.SelectCommand.CommandTimeout = Params.SqlTimeout
            Try
                ' Fill opens and closes its own connection from the connection string, because no
                ' connection object is passed in.
                dar.Fill(dsData2, "etparn")
                If dsData2.Tables(0).Rows.Count < 1 Then
                    With dsData2.Tables(0)
                        Zeile = .NewRow
                        Zeile.Item("nrpar00") = _rs._ResultContent._partnerNat._partnerNummer
                        Zeile.Item("BEBERAL") = _rs._ResultContent._partnerNat._beruf
                        ' A birth date of "" or the placeholder "00.00.0000" leaves DMGEB00 unset
                        ' on insert and untouched on update. Both comparisons are evaluated,
                        ' because And does not short-circuit, but both are plain string tests.
                        If Not _rs._ResultContent._partnerNat.__DMGEB00 = "" And Not _rs._ResultContent._partnerNat.__DMGEB00 = "00.00.0000" Then
                            Zeile.Item("DMGEB00") = _rs._ResultContent._partnerNat.__DMGEB00
                        End If
                        Zeile.Item("NRSEX00") = _rs._ResultContent._partnerNat._sex
                        Zeile.Item("SAREC00") = _rs._ResultContent._partnerNat.__SAREC00
                        ' The remaining columns of a new etparn row get fixed values; only
                        ' CDMUTER, TSMUT00 and DMERF00 depend on the run.
                        Zeile.Item("NRABE00") = 0
                        Zeile.Item("NRVRN00") = 9999
                        Zeile.Item("DMGEBJJ") = _rs._ResultContent._partnerNat.__DMGEBJJ
                        Zeile.Item("DMTODJJ") = 0
                        Zeile.Item("BEGEB00") = ""
                        Zeile.Item("BEBGO00") = ""
                        Zeile.Item("NRZVS00") = 0
                        Zeile.Item("NRGST00") = 0
                        Zeile.Item("NRABD00") = 0
                        Zeile.Item("NRBER01") = 0
                        Zeile.Item("NRBER02") = 0
                        Zeile.Item("NRERW00") = 99
                        Zeile.Item("CDAHV00") = ""
                        Zeile.Item("NRBVG00") = 0
                        Zeile.Item("CDIPA00") = ""
                        Zeile.Item("CDMUTER") = Params.CDMuter
                        Zeile.Item("TSMUT00") = hlp_MutDatum("2")
                        ' DMERF00 holds the creation day in format "3" (day.month.year) and is set
                        ' only on insert; updates touch TSMUT00 and CDMUTER instead.
                        Zeile.Item("DMERF00") = hlp_MutDatum("3")
                        .Rows.Add(Zeile)
                    End With
                    mystring = " insert"
                Else
                    ' On update each field is patched only when its incoming value is non-empty,
                    ' so an empty field keeps the stored value.
                    If Not _rs._ResultContent._partnerNat._beruf = "" Then
                        dsData2.Tables(0).Rows(0).Item("BEBERAL") = _rs._ResultContent._partnerNat._beruf
                    End If
                    If Not _rs._ResultContent._partnerNat.__DMGEB00 = "" And Not _rs._ResultContent._partnerNat.__DMGEB00 = "00.00.0000" Then
                        dsData2.Tables(0).Rows(0).Item("DMGEB00") = _rs._ResultContent._partnerNat.__DMGEB00
                    End If
                    If Not _rs._ResultContent._partnerNat._sex = "" Then
                        dsData2.Tables(0).Rows(0).Item("NRSEX00") = _rs._ResultContent._partnerNat._sex
                    End If
                    If Not _rs._ResultContent._partnerNat.__SAREC00 = "" Then
                        dsData2.Tables(0).Rows(0).Item("SAREC00") = _rs._ResultContent._partnerNat.__SAREC00
                    End If
                    dsData2.Tables(0).Rows(0).Item("CDMUTER") = Params.CDMuter
                    dsData2.Tables(0).Rows(0).Item("TSMUT00") = hlp_MutDatum("2")
                    mystring = " update"
                End If
                Dim cb As New SqlClient.SqlCommandBuilder(dar)
                dar.Update(dsData2, "etparn")
                dar.Dispose()
                dsData2.Clear()
                m_log.Log("LORBEVIO: PartnerNat etparn: " & _rs._ResultContent._partnerNat._partnerNummer & mystring & " erfolgreich", Common.Common.JournalEntryType.SuccessAudit)
            Catch ex As Exception
                m_log.Log("LORBEVIO: DBHandling.partnerNat, Tabelle etparn: " & ex.Message, Common.Common.JournalEntryType.ErrorMsg)
                bRet = False
            End Try

            '-- Tabelle EtPar0
            Dim dsDataEtPar0 As New DataSet
            ' edoka_EtPar0 step: Betreuer, domicile, nationality, form code, language and status,
            ' plus two search names derived from _kurzname.
            Dim darEtPar0 As New SqlClient.SqlDataAdapter("select * from edoka_EtPar0 where nrpar00 = @nrpar00", sConnectionString_edoka)
            darEtPar0.SelectCommand.Parameters.AddWithValue("@nrpar00", _rs._ResultContent._partnerNat._partnerNummer)
            darEtPar0.SelectCommand.CommandTimeout = Params.SqlTimeout
            Try
                darEtPar0.Fill(dsDataEtPar0, "edoka_EtPar0")
                If dsDataEtPar0.Tables(0).Rows.Count < 1 Then
                    With dsDataEtPar0.Tables(0)
                        Zeile = .NewRow
                        Zeile.Item("nrpar00") = _rs._ResultContent._partnerNat._partnerNummer
                        ' _betreuerId was already replaced at the top of the method when empty, so
                        ' a new row gets either the stored Betreuer or the default one.
                        Zeile.Item("NRBEU01") = _rs._ResultContent._partnerNat._betreuerId
                        Zeile.Item("NRDOM00") = _rs._ResultContent._partnerNat._domizilCode
                        Zeile.Item("NRNAT01") = _rs._ResultContent._partnerNat.__NRNAT01
                        Zeile.Item("CDPAW00") = _rs._ResultContent._partnerNat._partnerAbwicklungsformCode
                        Zeile.Item("NRSPA00") = _rs._ResultContent._partnerNat._sprache
                        Zeile.Item("SAREC00") = _rs._ResultContent._partnerNat.__SAREC00
                        Zeile.Item("BKPAR00") = ""
                        Zeile.Item("NRVRN00") = 9999
                        ' DMPAREO receives Now converted by CStr, so its text follows the current
                        ' culture settings of the process.
                        Zeile.Item("DMPAREO") = CStr(Now)
                        Zeile.Item("NRERF00") = 1
                        Zeile.Item("NRAFG00") = 0
                        Zeile.Item("NRRST00") = 1
                        Zeile.Item("NRGSR00") = 1
                        Zeile.Item("NRBON00") = 0
                        Zeile.Item("NRBBG00") = 0
                        Zeile.Item("CDDOMKT") = ""
                        Zeile.Item("NRDOMRI") = 0
                        Zeile.Item("NRDOMGE") = 0
                        Zeile.Item("NRNAT02") = 0
                        Zeile.Item("SAWBG00") = ""
                        Zeile.Item("NRBEE00") = 0
                        Zeile.Item("SAINT00") = ""
                        ' The search names are _kurzname cut to 255 characters, with CDPARSQ in
                        ' upper case. Left returns "" for Nothing. For example, kurzname "ab"
                        ' gives "ab" and "AB".
                        Zeile.Item("BKPARSQ") = "" & Left(_rs._ResultContent._partnerNat._kurzname, 255)
                        Zeile.Item("CDPARSQ") = "" & Left(UCase(_rs._ResultContent._partnerNat._kurzname), 255)
                        Zeile.Item("SAKTRNA") = 5
                        Zeile.Item("CDMUTER") = Params.CDMuter
                        Zeile.Item("TSMUT00") = hlp_MutDatum("2")
                        Zeile.Item("DMERF00") = hlp_MutDatum("3")
                        .Rows.Add(Zeile)
                    End With
                    mystring = " insert"
                Else
                    If Not _rs._ResultContent._partnerNat._betreuerId = "" Then
                        dsDataEtPar0.Tables(0).Rows(0).Item("NRBEU01") = _rs._ResultContent._partnerNat._betreuerId
                    End If
                    If Not _rs._ResultContent._partnerNat._domizilCode = "" Then
                        dsDataEtPar0.Tables(0).Rows(0).Item("NRDOM00") = _rs._ResultContent._partnerNat._domizilCode
                    End If
                    ' The update tests _nationalitaet but writes __NRNAT01, while the insert
                    ' writes __NRNAT01 with no test at all. partnerJur tests __NRNAT01 itself.
                    If Not _rs._ResultContent._partnerNat._nationalitaet = "" Then
                        dsDataEtPar0.Tables(0).Rows(0).Item("NRNAT01") = _rs._ResultContent._partnerNat.__NRNAT01
                    End If
                    If Not _rs._ResultContent._partnerNat._partnerAbwicklungsformCode = "" Then
                        dsDataEtPar0.Tables(0).Rows(0).Item("CDPAW00") = _rs._ResultContent._partnerNat._partnerAbwicklungsformCode
                    End If
                    If Not _rs._ResultContent._partnerNat._sprache = "" Then
                        dsDataEtPar0.Tables(0).Rows(0).Item("NRSPA00") = _rs._ResultContent._partnerNat._sprache
                    End If
                    If Not _rs._ResultContent._partnerNat.__SAREC00 = "" Then
                        dsDataEtPar0.Tables(0).Rows(0).Item("SAREC00") = _rs._ResultContent._partnerNat.__SAREC00
                    End If
                    dsDataEtPar0.Tables(0).Rows(0).Item("TSMUT00") = hlp_MutDatum("2")
                    dsDataEtPar0.Tables(0).Rows(0).Item("CDMUTER") = Params.CDMuter
                    mystring = " update"
                End If

                Dim cb As New SqlClient.SqlCommandBuilder(darEtPar0)
                darEtPar0.Update(dsDataEtPar0, "edoka_EtPar0")
                darEtPar0.Dispose()
                dsDataEtPar0.Clear()
                m_log.Log("LORBEVIO: PartnerNat EtPar0: " & _rs._ResultContent._partnerNat._partnerNummer & mystring & " erfolgreich", Common.Common.JournalEntryType.SuccessAudit)
            Catch ex As Exception
                m_log.Log("LORBEVIO: DBHandling.partnerNat, Tabelle EtPar0: " & ex.Message, Common.Common.JournalEntryType.ErrorMsg)
                bRet = False
            End Try

            '-- Tabelle partner_Hauptadresse
            Dim dsDataPH As New DataSet
            ' Seeds the partner_Hauptadresse row with name, first name and form code.
            ' partnerHauptadresse skips every one of its writes when this row is missing, so it
            ' depends on this step having succeeded.
            Dim darPH As New SqlClient.SqlDataAdapter("select * from partner_Hauptadresse where nrpar00 = @nrpar00", sConnectionString_edoka)
            darPH.SelectCommand.Parameters.AddWithValue("@nrpar00", _rs._ResultContent._partnerNat._partnerNummer)
            darPH.SelectCommand.CommandTimeout = Params.SqlTimeout
            Try
                darPH.Fill(dsDataPH, "partner_Hauptadresse")
                If dsDataPH.Tables(0).Rows.Count < 1 Then
                    With dsDataPH.Tables(0)
                        Zeile = .NewRow
                        Zeile.Item("nrpar00") = _rs._ResultContent._partnerNat._partnerNummer
                        Zeile.Item("BENNMZ1") = _rs._ResultContent._partnerNat._name
                        Zeile.Item("BEVNM01") = _rs._ResultContent._partnerNat._vorname
                        ' partnerHauptadresse reads this stored CDPAW00 back to choose how to
                        ' split names: "U", "N" or any other code.
                        Zeile.Item("CDPAW00") = _rs._ResultContent._partnerNat._partnerAbwicklungsformCode
                        Zeile.Item("CDMUTER") = Params.CDMuter
                        Zeile.Item("TSMUT00") = hlp_MutDatum("2")
                        Zeile.Item("DMERF00") = hlp_MutDatum("3")
                        .Rows.Add(Zeile)
                    End With
                    mystring = " insert"
                Else
                    If Not _rs._ResultContent._partnerNat._name = "" Then
                        dsDataPH.Tables(0).Rows(0).Item("BENNMZ1") = _rs._ResultContent._partnerNat._name
                    End If
                    If Not _rs._ResultContent._partnerNat._vorname = "" Then
                        dsDataPH.Tables(0).Rows(0).Item("BEVNM01") = _rs._ResultContent._partnerNat._vorname
                    End If
                    If Not _rs._ResultContent._partnerNat._partnerAbwicklungsformCode = "" Then
                        dsDataPH.Tables(0).Rows(0).Item("CDPAW00") = _rs._ResultContent._partnerNat._partnerAbwicklungsformCode
                    End If
                    dsDataPH.Tables(0).Rows(0).Item("TSMUT00") = hlp_MutDatum("2")
                    dsDataPH.Tables(0).Rows(0).Item("CDMUTER") = Params.CDMuter
                    mystring = " update"
                End If
                Dim cb As New SqlClient.SqlCommandBuilder(darPH)
                darPH.Update(dsDataPH, "partner_Hauptadresse")
                darPH.Dispose()
                dsDataPH.Clear()
                m_log.Log("LORBEVIO: PartnerNat partner_Hauptadresse: " & _rs._ResultContent._partnerNat._partnerNummer & mystring & " erfolgreich", Common.Common.JournalEntryType.SuccessAudit)
            Catch ex As Exception
                m_log.Log("LORBEVIO: DBHandling.partnerNat, Tabelle partner_Hauptadresse: " & ex.Message, Common.Common.JournalEntryType.ErrorMsg)
                bRet = False
            End Try

            '-- Tabelle edoka_etbez0
            Dim dsDataEtBez0 As New DataSet
            ' edoka_etbez0 step: one row links the partner to its Betreuer.
            Dim darEtBez0 As New SqlClient.SqlDataAdapter("select * from edoka_etbez0 where nrpar00 = @nrpar00", sConnectionString_edoka)
            darEtBez0.SelectCommand.Parameters.AddWithValue("@nrpar00", _rs._ResultContent._partnerNat._partnerNummer)
            darEtBez0.SelectCommand.CommandTimeout = Params.SqlTimeout
            Try
                darEtBez0.Fill(dsDataEtBez0, "edoka_etbez0")
                If dsDataEtBez0.Tables(0).Rows.Count < 1 Then
                    With dsDataEtBez0.Tables(0)
                        Zeile = .NewRow
                        ' NRBEZ00 comes from a separate maximum-plus-one query, so a highest key
                        ' of 41 gives 42. When that query fails or the table is empty, the key is
                        ' 0.
                        Zeile.Item("NRBEZ00") = hlp_GetNewKey_etbez0()
                        Zeile.Item("NRBEU01") = _rs._ResultContent._partnerNat._betreuerId
                        Zeile.Item("NRVRN00") = 9999
                        Zeile.Item("NRBEO00") = 200
                        Zeile.Item("NRPAR00") = _rs._ResultContent._partnerNat._partnerNummer
                        Zeile.Item("SAREC00") = _rs._ResultContent._partnerNat.__SAREC00
                        Zeile.Item("CDMUTER") = Params.CDMuter
                        Zeile.Item("TSMUT00") = hlp_MutDatum("2")
                        Zeile.Item("DMERF00") = hlp_MutDatum("3")
                        .Rows.Add(Zeile)
                    End With
                    mystring = " insert"
                Else
                    ' On an existing row only the Betreuer is refreshed; status and the other
                    ' fields stay as stored.
                    If Not _rs._ResultContent._partnerNat._betreuerId = "" Then
                        dsDataEtBez0.Tables(0).Rows(0).Item("NRBEU01") = _rs._ResultContent._partnerNat._betreuerId
                    End If
                    dsDataEtBez0.Tables(0).Rows(0).Item("TSMUT00") = hlp_MutDatum("2")
                    dsDataEtBez0.Tables(0).Rows(0).Item("CDMUTER") = Params.CDMuter
                    mystring = " update"
                End If
                Dim cb As New SqlClient.SqlCommandBuilder(darEtBez0)
                darEtBez0.Update(dsDataEtBez0, "edoka_etbez0")
                darEtBez0.Dispose()
                dsDataEtBez0.Clear()
                m_log.Log("LORBEVIO: PartnerNat edoka_etbez0: " & _rs._ResultContent._partnerNat._partnerNummer & mystring & " erfolgreich", Common.Common.JournalEntryType.SuccessAudit)
            Catch ex As Exception
                m_log.Log("LORBEVIO: DBHandling.partnerNat, Tabelle edoka_etbez0: " & ex.Message, Common.Common.JournalEntryType.ErrorMsg)
                bRet = False
            End Try

            '-- Tabelle edoka_etmia0_data
            Dim dsDataEtMia0Data As New DataSet
            ' Chooses between the two employee paths. With a non-empty _AngestelltenArt, both
            ' employee tables are ensured and edoka_etmia0_data gets sarec00 2. With an empty one,
            ' the etmia0 rows are deleted and edoka_etmia0_data gets sarec00 7.
            If Not _rs._ResultContent._partnerNat._AngestelltenArt = "" Then                                        'Es ist ein Angestellter
                Dim darEtMia0Data As New SqlClient.SqlDataAdapter("select * from edoka_etmia0_data where nrpar00 = @nrpar00", sConnectionString_edoka)
                darEtMia0Data.SelectCommand.Parameters.AddWithValue("@nrpar00", _rs._ResultContent._partnerNat._partnerNummer)
                darEtMia0Data.SelectCommand.CommandTimeout = Params.SqlTimeout
                ' conn is declared before the Try so the Catch can close it. It stays Nothing when
                ' the failure happens on the insert path, which is why the Catch tests Is Nothing.
                Dim conn As SqlClient.SqlConnection
                Try
                    ' Only the first returned row decides between insert and update.
                    darEtMia0Data.Fill(dsDataEtMia0Data, "edoka_etmia0_data")
                    If dsDataEtMia0Data.Tables(0).Rows.Count < 1 Then
                        With dsDataEtMia0Data.Tables(0)
                            Zeile = .NewRow
                            Zeile.Item("NRPAR00") = _rs._ResultContent._partnerNat._partnerNummer
                            Zeile.Item("NRVRN00") = 9999
                            Zeile.Item("CDIDF00") = "LORBEVIO"
                            Zeile.Item("NRSPA00") = 1
                            Zeile.Item("BKMIA00") = "LORBEVIO"
                            Zeile.Item("NRBTI00") = 0
                            Zeile.Item("NRTEL00") = ""
                            Zeile.Item("NRTFX00") = ""
                            Zeile.Item("SABEU00") = "N"
                            Zeile.Item("BEEML00") = ""
                            Zeile.Item("CDMUTER") = Params.CDMuter
                            Zeile.Item("TSMUT00") = hlp_MutDatum("2")
                            Zeile.Item("DMERF00") = hlp_MutDatum("3")
                            Zeile.Item("SAREC00") = "2"
                            .Rows.Add(Zeile)
                            ' The insert path writes straight away inside the With block. It then
                            ' jumps to the label at the end of the Else branch, which skips the
                            ' direct UPDATE and continues at the success log with mystring "
                            ' insert".
                            Dim cb As New SqlClient.SqlCommandBuilder(darEtMia0Data)
                            darEtMia0Data.Update(dsDataEtMia0Data, "edoka_etmia0_data")
                            darEtMia0Data.Dispose()
                            dsDataEtMia0Data.Clear()
                            mystring = " insert"
                            GoTo myweiter_etmia0_insert
                        End With
                    Else
                        '===22.10.2009 wegen Admin Angestellte
                        Dim sqlcmd As New SqlClient.SqlCommand
                        conn = New SqlClient.SqlConnection
                        ' An existing row is not patched field by field. A direct UPDATE sets only
                        ' sarec00 to 2, on every row with this partner number.
                        sqlcmd.CommandText = "UPDATE edoka_etmia0_data SET sarec00 = 2 WHERE nrpar00 = @nrpar00"
                        sqlcmd.Parameters.AddWithValue("@nrpar00", _rs._ResultContent._partnerNat._partnerNummer)
                        sqlcmd.CommandTimeout = Params.SqlTimeout
                        conn.ConnectionString = sConnectionString_edoka
                        conn.Open()
                        sqlcmd.Connection = conn
                        sqlcmd.ExecuteNonQuery()
                        conn.Close()
                        sqlcmd.Dispose()
                        conn.Dispose()
                        '=======================================
                        mystring = " update"
myweiter_etmia0_insert:
                    End If
                    m_log.Log("LORBEVIO: PartnerNat edoka_etmia0_data: " & _rs._ResultContent._partnerNat._partnerNummer & mystring & " erfolgreich", Common.Common.JournalEntryType.SuccessAudit)
                Catch ex As Exception
                    m_log.Log("LORBEVIO: DBHandling.partnerNat, Tabelle edoka_etmia0_data: " & ex.Message, Common.Common.JournalEntryType.ErrorMsg)
                    If Not (conn Is Nothing) Then conn.Close()
                    bRet = False
                End Try
                'Tabelle etmia00
                Dim dsDataEtMia0 As New DataSet
                ' etmia0 only has to exist. A missing row is inserted with just NRPAR00; an
                ' existing one is left untouched and logged as " Überprüfung".
                Dim darEtMia0 As New SqlClient.SqlDataAdapter("select * from etmia0 where nrpar00 = @nrpar00", sConnectionString_edoka)
                darEtMia0.SelectCommand.Parameters.AddWithValue("@nrpar00", _rs._ResultContent._partnerNat._partnerNummer)
                darEtMia0.SelectCommand.CommandTimeout = Params.SqlTimeout
                Try
                    darEtMia0.Fill(dsDataEtMia0, "etmia0")
                    If dsDataEtMia0.Tables(0).Rows.Count < 1 Then
                        With dsDataEtMia0.Tables(0)
                            Zeile = .NewRow
                            Zeile.Item("NRPAR00") = _rs._ResultContent._partnerNat._partnerNummer
                            .Rows.Add(Zeile)
                            Dim cb As New SqlClient.SqlCommandBuilder(darEtMia0)
                            darEtMia0.Update(dsDataEtMia0, "etmia0")
                            darEtMia0.Dispose()
                            dsDataEtMia0.Clear()
                            mystring = " insert"
                            ' Same jump as for edoka_etmia0_data: after the insert, execution
                            ' continues past the Else branch with mystring " insert".
                            GoTo myweiter_etmia0_insert_etmia0
                        End With
                    Else
                        mystring = " Überprüfung"
myweiter_etmia0_insert_etmia0:
                    End If
                Catch ex As Exception
                    m_log.Log("LORBEVIO: DBHandling.partnerNat, Tabelle etmia0: " & ex.Message, Common.Common.JournalEntryType.ErrorMsg)
                    bRet = False
                End Try
                m_log.Log("LORBEVIO: PartnerNat etmia0: " & _rs._ResultContent._partnerNat._partnerNummer & mystring & " erfolgreich", Common.Common.JournalEntryType.SuccessAudit)
            Else
                'delete
                Dim sqlcmd As New SqlClient.SqlCommand
                Dim conn As SqlClient.SqlConnection
                Try
                    conn = New SqlClient.SqlConnection
                    ' Path for an empty _AngestelltenArt. The DELETE and the following status
                    ' UPDATE run on separate connections in separate Try blocks, so the UPDATE is
                    ' still attempted when the DELETE failed. Both do nothing when no row matches.
                    sqlcmd.CommandText = "DELETE FROM etmia0 WHERE nrpar00 = @nrpar00"
                    sqlcmd.Parameters.AddWithValue("@nrpar00", _rs._ResultContent._partnerNat._partnerNummer)
                    sqlcmd.CommandTimeout = Params.SqlTimeout
                    conn.ConnectionString = sConnectionString_edoka
                    conn.Open()
                    sqlcmd.Connection = conn
                    sqlcmd.ExecuteNonQuery()
                    conn.Close()
                    sqlcmd.Dispose()
                    conn.Dispose()
                    mystring = " delete"
                Catch ex As Exception
                    m_log.Log("LORBEVIO: DBHandling.partnerNat, Tabelle etmia0: " & ex.Message, Common.Common.JournalEntryType.ErrorMsg)
                    conn.Close()
                    bRet = False
                End Try
                m_log.Log("LORBEVIO: PartnerNat etmia0: " & _rs._ResultContent._partnerNat._partnerNummer & mystring & " erfolgreich", Common.Common.JournalEntryType.SuccessAudit)
                Try
                    sqlcmd = New SqlClient.SqlCommand
                    conn = New SqlClient.SqlConnection
                    ' Sets 7, the same status value that hlp_Check_Saldierung tests for in
                    ' __SAREC00.
                    sqlcmd.CommandText = "UPDATE edoka_etmia0_data SET sarec00 = 7 WHERE nrpar00 = @nrpar00"
                    sqlcmd.Parameters.AddWithValue("@nrpar00", _rs._ResultContent._partnerNat._partnerNummer)
                    sqlcmd.CommandTimeout = Params.SqlTimeout
                    conn.ConnectionString = sConnectionString_edoka
                    conn.Open()
                    sqlcmd.Connection = conn
                    sqlcmd.ExecuteNonQuery()
                    conn.Close()
                    sqlcmd.Dispose()
                    conn.Dispose()
                    mystring = " update"
                    m_log.Log("LORBEVIO: PartnerNat edoka_etmia0_data: " & _rs._ResultContent._partnerNat._partnerNummer & mystring & " erfolgreich", Common.Common.JournalEntryType.SuccessAudit)
                Catch ex As Exception
                    m_log.Log("LORBEVIO: DBHandling.partnerNat, Tabelle edoka_etmia0_data: " & ex.Message, Common.Common.JournalEntryType.ErrorMsg)
                    conn.Close()
                    bRet = False
                End Try
            End If

            'Tabelle Kundenkartennummer
            Dim dsDataEtVip0Data As New DataSet
            ' Any _vipCode other than "" and "N" ensures that an edoka_etvip0_data row exists; the
            ' code is compared upper-cased, so "n" counts as "N". With "" or "N", SAREC00 is set
            ' to 7 on existing rows, which changes nothing when the partner has none. Both sides
            ' of And are evaluated.
            If Not _rs._ResultContent._partnerNat._vipCode = "" And Not UCase(_rs._ResultContent._partnerNat._vipCode) = "N" Then
                'Eintrag in Tabelle edoka_etvip0_data wenn vipcode ungleich 'n' oder '' ist
                Dim darEtVip0Data As New SqlClient.SqlDataAdapter("select * from edoka_etvip0_data where nrpar00 = @nrpar00", sConnectionString_edoka)
                darEtVip0Data.SelectCommand.Parameters.AddWithValue("@nrpar00", _rs._ResultContent._partnerNat._partnerNummer)
                darEtVip0Data.SelectCommand.CommandTimeout = Params.SqlTimeout
                Try
                    darEtVip0Data.Fill(dsDataEtVip0Data, "edoka_etvip0_data")
                    If dsDataEtVip0Data.Tables(0).Rows.Count < 1 Then
                        ' mystring is set before the write so that the jump to myVip_insert logs "
                        ' insert".
                        mystring = " insert"

                        With dsDataEtVip0Data.Tables(0)
                            Zeile = .NewRow
                            Zeile.Item("NRPAR00") = _rs._ResultContent._partnerNat._partnerNummer
                            Zeile.Item("NRVRN00") = 9999
                            Zeile.Item("NRVIP00") = 1
                            Zeile.Item("SAREC00") = 2
                            Zeile.Item("CDMUTER") = Params.CDMuter
                            Zeile.Item("TSMUT00") = hlp_MutDatum("2")
                            Zeile.Item("DSMUT00") = hlp_MutDatum("2")
                            .Rows.Add(Zeile)
                            Dim cb As New SqlClient.SqlCommandBuilder(darEtVip0Data)
                            darEtVip0Data.Update(dsDataEtVip0Data, "edoka_etvip0_data")
                            darEtVip0Data.Dispose()
                            dsDataEtVip0Data.Clear()
                            ' Leaves the Try and the If to reach the shared log line, the same
                            ' line the other paths reach by falling through.
                            GoTo myVip_insert
                        End With
                    Else
                        ' An existing row is left as stored, even when an earlier run set its
                        ' SAREC00 to 7. Only a missing row is created with status 2.
                        mystring = " Überprüfung"
                    End If
                Catch ex As Exception
                    m_log.Log("LORBEVIO: DBHandling.partnerNat, Tabelle edoka_etvip0_data: " & ex.Message, Common.Common.JournalEntryType.ErrorMsg)
                    bRet = False
                End Try
            Else
                Dim sqlcmd As New SqlClient.SqlCommand
                Dim conn As SqlClient.SqlConnection
                Try
                    conn = New SqlClient.SqlConnection
                    ' Marks every VIP row of this partner with SAREC00 7; no row is deleted.
                    sqlcmd.CommandText = "UPDATE edoka_etvip0_data SET SAREC00 = 7 WHERE nrpar00 = @nrpar00"
                    sqlcmd.Parameters.AddWithValue("@nrpar00", _rs._ResultContent._partnerNat._partnerNummer)
                    sqlcmd.CommandTimeout = Params.SqlTimeout
                    conn.ConnectionString = sConnectionString_edoka
                    conn.Open()
                    sqlcmd.Connection = conn
                    sqlcmd.ExecuteNonQuery()
                    conn.Close()
                    sqlcmd.Dispose()
                    conn.Dispose()
                    mystring = " inaktiv oder nicht vorhanden"
                Catch ex As Exception
                    m_log.Log("LORBEVIO: DBHandling.partnerNat, Tabelle edoka_etvip0_data: " & ex.Message, Common.Common.JournalEntryType.ErrorMsg)
                    conn.Close()
                    bRet = False
                End Try
            End If
myVip_insert:
            m_log.Log("LORBEVIO: PartnerNat edoka_etvip0: " & _rs._ResultContent._partnerNat._partnerNummer & mystring & " erfolgreich", Common.Common.JournalEntryType.SuccessAudit)
        End If
        ' Runs after both branches, including for a partner that was saldiert. CInt sits outside
        ' any Try, so a non-numeric partner number raises to the caller here. Errors inside
        ' Helper_UID are only logged and never change bRet.
        Helper_UID(CInt(_rs._ResultContent._partnerNat._partnerNummer), _rs._ResultContent._partnerNat._uid)
        Return bRet
    End Function
    ''' <summary>
    ''' Counterpart of partnerNat that reads _partnerJur. It has the same Betreuer fallback,
    ''' Saldierung switch and partner, edoka_EtPar0, partner_Hauptadresse, edoka_etbez0 and VIP
    ''' steps. Etparu takes the place of etparn, and there are no employee tables and no WEBP
    ''' handling. Helper_UID runs after either branch.
    ''' </summary>
    Function partnerJur() As Boolean
        Dim bRet As Boolean = True
        Dim mystring As String = ""
        Dim dar As SqlClient.SqlDataAdapter
        Dim dsData2 As DataSet
        Dim Zeile As DataRow

        'Fallback für fehlenden Betreuer:
        If _rs._ResultContent._partnerJur._betreuerId = "" Then
            _rs._ResultContent._partnerJur._betreuerId = hlp_GetBetreuerID_Substitute(_rs._ResultContent._partnerJur._partnerNummer)
        End If

        dsData2 = New DataSet
        dar = New SqlClient.SqlDataAdapter("select * from partner where nrpar00 = @nrpar00", sConnectionString_edoka)
        dar.SelectCommand.Parameters.AddWithValue("@nrpar00", _rs._ResultContent._partnerJur._partnerNummer)
        dar.SelectCommand.CommandTimeout = Params.SqlTimeout

        ' Kriterien zum saldieren eines Partners. -> und sp_saldierter_partner @nrpar00
        If hlp_Check_Saldierung(_rs._ResultContent._partnerJur._ablaufDatum, _rs._ResultContent._partnerJur.__SAREC00) Then
            ' Same Saldierung path as in partnerNat: only sp_saldierter_partner runs and all table
            ' steps are skipped.
            Dim sqlcmd As New SqlClient.SqlCommand
            Dim conn As SqlClient.SqlConnection
            Try
                conn = New SqlClient.SqlConnection
                sqlcmd.CommandText = "dbo.sp_saldierter_partner"
                sqlcmd.CommandTimeout = Params.SqlTimeout
                sqlcmd.Parameters.Add(New SqlClient.SqlParameter("@nrpar00", SqlDbType.Int, 36, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, CInt(_rs._ResultContent._partnerJur._partnerNummer)))
                sqlcmd.CommandType = CommandType.StoredProcedure
                conn.ConnectionString = sConnectionString_edoka
                conn.Open()
                sqlcmd.Connection = conn
                sqlcmd.ExecuteNonQuery()
                conn.Close()
                sqlcmd.Dispose()
                conn.Dispose()
                mystring = " saldierung"
                m_log.Log("LORBEVIO: PartnerJur : " & _rs._ResultContent._partnerJur._partnerNummer & mystring & " erfolgreich", Common.Common.JournalEntryType.SuccessAudit)
            Catch ex As Exception
                m_log.Log("LORBEVIO: PartnerJur saldierung error (sp_saldierter_partner): PNR=" & _rs._ResultContent._partnerJur._partnerNummer & ", Msg:" & Err.Description, Common.Common.JournalEntryType.ErrorMsg)
                conn.Close()
                bRet = False
            End Try
        Else
            Try
                ' Only the first returned row is used when the key matches more than one row.
                dar.Fill(dsData2, "partner")
                If dsData2.Tables(0).Rows.Count < 1 Then
                    With dsData2.Tables(0)
                        Zeile = .NewRow

                        ' Unlike the partnerNat insert, TXADZ011 always stays "" and BKPAR00 and
                        ' IDMSG00 are not set.
                        Zeile.Item("nrpar00") = _rs._ResultContent._partnerJur._partnerNummer
                        If Not _rs._ResultContent._partnerJur._ablaufDatum = "" Then
                            Zeile.Item("validto") = _rs._ResultContent._partnerJur._ablaufDatum
                        End If
                        Zeile.Item("saldiert") = CBool(_rs._ResultContent._partnerJur.__saldiert)
                        Zeile.Item("CDVIG00") = _rs._ResultContent._partnerJur.__CDVIG00
                        Zeile.Item("cdvsa00") = 0
                        Zeile.Item("azepl00") = 1
                        Zeile.Item("nrparad") = "00" & _rs._ResultContent._partnerJur._partnerNummer
                        Zeile.Item("TXADZ012") = ""
                        Zeile.Item("TXADZ022") = ""
                        Zeile.Item("TXADZ032") = ""
                        Zeile.Item("TXADZ042") = ""
                        Zeile.Item("TXADZ052") = ""
                        Zeile.Item("TXADZ062") = ""
                        Zeile.Item("TXADZ072") = ""
                        Zeile.Item("TXADZ011") = ""
                        Zeile.Item("TXADZ021") = ""
                        Zeile.Item("TXADZ031") = ""
                        Zeile.Item("TXADZ041") = ""
                        Zeile.Item("TXADZ051") = ""
                        Zeile.Item("TXADZ061") = ""
                        Zeile.Item("TXADZ071") = ""
                        Zeile.Item("TSMUT00") = hlp_MutDatum("1")
                        Zeile.Item("VDMUTER") = Params.CDMuter
                        .Rows.Add(Zeile)
                    End With
                    mystring = " insert"
                Else
                    If Not _rs._ResultContent._partnerJur._ablaufDatum = "" Then
                        dsData2.Tables(0).Rows(0).Item("validto") = _rs._ResultContent._partnerJur._ablaufDatum
                    End If
                    If Not (_rs._ResultContent._partnerJur._versandInstruktion = "") Then
                        dsData2.Tables(0).Rows(0).Item("CDVIG00") = _rs._ResultContent._partnerJur.__CDVIG00
                    End If
                    ' Saldierung mit _cdvsa00 kann ignoriert werden
                    If Not hlp_Check_Saldierung(_rs._ResultContent._partnerJur._ablaufDatum, _rs._ResultContent._partnerJur.__SAREC00) = True Then
                        ' As in partnerNat, the saldiert flag can only be cleared here, never set.
                        If dsData2.Tables(0).Rows(0).Item("saldiert") = True And _rs._ResultContent._partnerJur.__saldiert = False Then
                            dsData2.Tables(0).Rows(0).Item("saldiert") = False
                        End If
                    End If
                    dsData2.Tables(0).Rows(0).Item("TSMUT00") = hlp_MutDatum("1")
                    dsData2.Tables(0).Rows(0).Item("VDMUTER") = Params.CDMuter
                    mystring = " update"
                End If
                Dim cb As New SqlClient.SqlCommandBuilder(dar)
                dar.Update(dsData2, "partner")
                dar.Dispose()
                dsData2.Clear()
                m_log.Log("LORBEVIO: PartnerJur partner: " & _rs._ResultContent._partnerJur._partnerNummer & mystring & " erfolgreich", Common.Common.JournalEntryType.SuccessAudit)
            Catch ex As Exception
                m_log.Log("LORBEVIO: DBHandling.partnerJur, Tabelle partner: " & ex.Message, Common.Common.JournalEntryType.ErrorMsg)
                bRet = False
            End Try
            'Tabelle Etparu
            dsData2 = New DataSet
            ' Etparu step. DMGRD00, DMGRDJJ and _branche are written only when non-empty, even on
            ' insert. The fixed values are given as strings such as "9999" and "0", plus runs of
            ' spaces.
            dar = New SqlClient.SqlDataAdapter("select * from Etparu where nrpar00 = @nrpar00", sConnectionString_edoka)
            dar.SelectCommand.Parameters.AddWithValue("@nrpar00", _rs._ResultContent._partnerJur._partnerNummer)
            dar.SelectCommand.CommandTimeout = Params.SqlTimeout
            Try
                dar.Fill(dsData2, "Etparu")
                If dsData2.Tables(0).Rows.Count < 1 Then
                    With dsData2.Tables(0)
                        Zeile = .NewRow
                        Zeile.Item("nrpar00") = _rs._ResultContent._partnerJur._partnerNummer
                        If Not _rs._ResultContent._partnerJur.__DMGRD00 = "" Then
                            Zeile.Item("DMGRD00") = _rs._ResultContent._partnerJur.__DMGRD00
                        End If
                        If Not _rs._ResultContent._partnerJur.__DMGRDJJ = "" Then
                            Zeile.Item("DMGRDJJ") = _rs._ResultContent._partnerJur.__DMGRDJJ
                        End If
                        If Not _rs._ResultContent._partnerJur._branche = "" Then
                            Zeile.Item("CDNOG01") = _rs._ResultContent._partnerJur._branche
                        End If
                        Zeile.Item("SAREC00") = _rs._ResultContent._partnerJur.__SAREC00
                        Zeile.Item("NRVRN00") = "9999"
                        Zeile.Item("DMAFLJJ") = "0"
                        Zeile.Item("CDIPA00") = " "
                        Zeile.Item("CDSWI00") = "           "
                        Zeile.Item("NRSIC00") = "0"
                        Zeile.Item("CDMUTER") = Params.CDMuter
                        ' Format "2" timestamp and format "3" creation day, as for the other
                        ' tables besides partner.
                        Zeile.Item("TSMUT00") = hlp_MutDatum("2")
                        Zeile.Item("DMERF00") = hlp_MutDatum("3")
                        .Rows.Add(Zeile)
                    End With
                    mystring = " insert"
                Else
                    If Not _rs._ResultContent._partnerJur.__DMGRD00 = "" Then
                        dsData2.Tables(0).Rows(0).Item("DMGRD00") = _rs._ResultContent._partnerJur.__DMGRD00
                    End If
                    If Not _rs._ResultContent._partnerJur.__DMGRDJJ = "" Then
                        dsData2.Tables(0).Rows(0).Item("DMGRDJJ") = _rs._ResultContent._partnerJur.__DMGRDJJ
                    End If
                    If Not _rs._ResultContent._partnerJur.__SAREC00 = "" Then
                        dsData2.Tables(0).Rows(0).Item("SAREC00") = _rs._ResultContent._partnerJur.__SAREC00
                    End If
                    If Not _rs._ResultContent._partnerJur._branche = "" Then
                        dsData2.Tables(0).Rows(0).Item("CDNOG01") = _rs._ResultContent._partnerJur._branche
                    End If
                    dsData2.Tables(0).Rows(0).Item("TSMUT00") = hlp_MutDatum("2")
                    dsData2.Tables(0).Rows(0).Item("CDMUTER") = Params.CDMuter
                    mystring = " update"
                End If
                Dim cb As New SqlClient.SqlCommandBuilder(dar)
                dar.Update(dsData2, "Etparu")
                dar.Dispose()
                dsData2.Clear()
                m_log.Log("LORBEVIO: PartnerJur Etparu: " & _rs._ResultContent._partnerJur._partnerNummer & mystring & " erfolgreich", Common.Common.JournalEntryType.SuccessAudit)
            Catch ex As Exception
                m_log.Log("LORBEVIO: DBHandling.partnerJur, Tabelle Etparu: " & ex.Message, Common.Common.JournalEntryType.ErrorMsg)
                bRet = False
            End Try

            '-- Tabelle EtPar0
            Dim dsDataEtPar0 As New DataSet
            Dim darEtPar0 As New SqlClient.SqlDataAdapter("select * from edoka_EtPar0 where nrpar00 = @nrpar00", sConnectionString_edoka)
            darEtPar0.SelectCommand.Parameters.AddWithValue("@nrpar00", _rs._ResultContent._partnerJur._partnerNummer)
            darEtPar0.SelectCommand.CommandTimeout = Params.SqlTimeout
            Try
                ' Same insert-or-patch logic as the partnerNat step for this table.
                darEtPar0.Fill(dsDataEtPar0, "edoka_EtPar0")
                If dsDataEtPar0.Tables(0).Rows.Count < 1 Then
                    With dsDataEtPar0.Tables(0)
                        Zeile = .NewRow
                        Zeile.Item("nrpar00") = _rs._ResultContent._partnerJur._partnerNummer
                        Zeile.Item("NRBEU01") = _rs._ResultContent._partnerJur._betreuerId
                        Zeile.Item("NRDOM00") = _rs._ResultContent._partnerJur._domizilCode
                        Zeile.Item("NRNAT01") = _rs._ResultContent._partnerJur.__NRNAT01
                        Zeile.Item("CDPAW00") = _rs._ResultContent._partnerJur._partnerAbwicklungsformCode
                        Zeile.Item("NRSPA00") = _rs._ResultContent._partnerJur._sprache
                        Zeile.Item("SAREC00") = _rs._ResultContent._partnerJur.__SAREC00
                        Zeile.Item("BKPAR00") = ""
                        Zeile.Item("NRVRN00") = 9999
                        Zeile.Item("DMPAREO") = CStr(Now)
                        Zeile.Item("NRERF00") = 1
                        Zeile.Item("NRAFG00") = 0
                        Zeile.Item("NRRST00") = 1
                        Zeile.Item("NRGSR00") = 1
                        Zeile.Item("NRBON00") = 0
                        Zeile.Item("NRBBG00") = 0
                        Zeile.Item("CDDOMKT") = ""
                        Zeile.Item("NRDOMRI") = 0
                        Zeile.Item("NRDOMGE") = 0
                        Zeile.Item("NRNAT02") = 0
                        Zeile.Item("SAWBG00") = ""
                        Zeile.Item("NRBEE00") = 0
                        Zeile.Item("SAINT00") = ""
                        Zeile.Item("BKPARSQ") = "" & Left(_rs._ResultContent._partnerJur._kurzname, 255)
                        Zeile.Item("CDPARSQ") = "" & Left(UCase(_rs._ResultContent._partnerJur._kurzname), 255)
                        Zeile.Item("SAKTRNA") = 5
                        Zeile.Item("CDMUTER") = Params.CDMuter
                        Zeile.Item("TSMUT00") = hlp_MutDatum("2")
                        Zeile.Item("DMERF00") = hlp_MutDatum("3")
                        .Rows.Add(Zeile)
                    End With
                    mystring = " insert"
                Else
                    If Not _rs._ResultContent._partnerJur._betreuerId = "" Then
                        dsDataEtPar0.Tables(0).Rows(0).Item("NRBEU01") = _rs._ResultContent._partnerJur._betreuerId
                    End If
                    If Not _rs._ResultContent._partnerJur._domizilCode = "" Then
                        dsDataEtPar0.Tables(0).Rows(0).Item("NRDOM00") = _rs._ResultContent._partnerJur._domizilCode
                    End If
                    ' Unlike partnerNat, the update tests __NRNAT01 itself before writing it.
                    If Not _rs._ResultContent._partnerJur.__NRNAT01 = "" Then
                        dsDataEtPar0.Tables(0).Rows(0).Item("NRNAT01") = _rs._ResultContent._partnerJur.__NRNAT01
                    End If
                    If Not _rs._ResultContent._partnerJur._partnerAbwicklungsformCode = "" Then
                        dsDataEtPar0.Tables(0).Rows(0).Item("CDPAW00") = _rs._ResultContent._partnerJur._partnerAbwicklungsformCode
                    End If
                    If Not _rs._ResultContent._partnerJur._sprache = "" Then
                        dsDataEtPar0.Tables(0).Rows(0).Item("NRSPA00") = _rs._ResultContent._partnerJur._sprache
                    End If
                    If Not _rs._ResultContent._partnerJur.__SAREC00 = "" Then
                        dsDataEtPar0.Tables(0).Rows(0).Item("SAREC00") = _rs._ResultContent._partnerJur.__SAREC00
                    End If
                    dsDataEtPar0.Tables(0).Rows(0).Item("TSMUT00") = hlp_MutDatum("2")
                    dsDataEtPar0.Tables(0).Rows(0).Item("CDMUTER") = Params.CDMuter
                    mystring = " update"
                End If
                Dim cb As New SqlClient.SqlCommandBuilder(darEtPar0)
                darEtPar0.Update(dsDataEtPar0, "edoka_EtPar0")
                darEtPar0.Dispose()
                dsDataEtPar0.Clear()
                m_log.Log("LORBEVIO: PartnerJur EtPar0: " & _rs._ResultContent._partnerJur._partnerNummer & mystring & " erfolgreich", Common.Common.JournalEntryType.SuccessAudit)
            Catch ex As Exception
                m_log.Log("LORBEVIO: DBHandling.partnerJur, Tabelle EtPar0: " & ex.Message, Common.Common.JournalEntryType.ErrorMsg)
                bRet = False
            End Try

            '-- Tabelle partner_Hauptadresse
            Dim dsDataPH As New DataSet
            Dim darPH As New SqlClient.SqlDataAdapter("select * from partner_Hauptadresse where nrpar00 = @nrpar00", sConnectionString_edoka)
            darPH.SelectCommand.Parameters.AddWithValue("@nrpar00", _rs._ResultContent._partnerJur._partnerNummer)
            darPH.SelectCommand.CommandTimeout = Params.SqlTimeout
            Try
                ' Same partner_Hauptadresse seeding as in partnerNat, without a first name.
                darPH.Fill(dsDataPH, "partner_Hauptadresse")
                If dsDataPH.Tables(0).Rows.Count < 1 Then
                    With dsDataPH.Tables(0)
                        Zeile = .NewRow
                        Zeile.Item("nrpar00") = _rs._ResultContent._partnerJur._partnerNummer
                        ' Only BENNMZ1 and the form code are seeded here; no first-name column is
                        ' written.
                        Zeile.Item("BENNMZ1") = _rs._ResultContent._partnerJur._name
                        Zeile.Item("CDPAW00") = _rs._ResultContent._partnerJur._partnerAbwicklungsformCode
                        Zeile.Item("CDMUTER") = Params.CDMuter
                        Zeile.Item("TSMUT00") = hlp_MutDatum("2")
                        Zeile.Item("DMERF00") = hlp_MutDatum("3")
                        .Rows.Add(Zeile)
                    End With
                    mystring = " insert"
                Else
                    If Not _rs._ResultContent._partnerJur._name = "" Then
                        dsDataPH.Tables(0).Rows(0).Item("BENNMZ1") = _rs._ResultContent._partnerJur._name
                    End If
                    If Not _rs._ResultContent._partnerJur._partnerAbwicklungsformCode = "" Then
                        dsDataPH.Tables(0).Rows(0).Item("CDPAW00") = _rs._ResultContent._partnerJur._partnerAbwicklungsformCode
                    End If
                    dsDataPH.Tables(0).Rows(0).Item("TSMUT00") = hlp_MutDatum("2")
                    dsDataPH.Tables(0).Rows(0).Item("CDMUTER") = Params.CDMuter
                    mystring = " update"
                End If
                Dim cb As New SqlClient.SqlCommandBuilder(darPH)
                darPH.Update(dsDataPH, "partner_Hauptadresse")
                darPH.Dispose()
                dsDataPH.Clear()
                m_log.Log("LORBEVIO: PartnerJur partner_Hauptadresse: " & _rs._ResultContent._partnerJur._partnerNummer & mystring & " erfolgreich", Common.Common.JournalEntryType.SuccessAudit)
            Catch ex As Exception
                m_log.Log("LORBEVIO: DBHandling.partnerJur, Tabelle partner_Hauptadresse: " & ex.Message, Common.Common.JournalEntryType.ErrorMsg)
                bRet = False
            End Try

            '-- Tabelle edoka_etbez0
            Dim dsDataEtBez0 As New DataSet
            Dim darEtBez0 As New SqlClient.SqlDataAdapter("select * from edoka_etbez0 where nrpar00 = @nrpar00", sConnectionString_edoka)
            darEtBez0.SelectCommand.Parameters.AddWithValue("@nrpar00", _rs._ResultContent._partnerJur._partnerNummer)
            darEtBez0.SelectCommand.CommandTimeout = Params.SqlTimeout
            Try
                ' Only the first row per partner is read or patched, the same as in partnerNat.
                darEtBez0.Fill(dsDataEtBez0, "edoka_etbez0")
                If dsDataEtBez0.Tables(0).Rows.Count < 1 Then
                    With dsDataEtBez0.Tables(0)
                        Zeile = .NewRow
                        Zeile.Item("NRBEZ00") = hlp_GetNewKey_etbez0()
                        Zeile.Item("NRBEU01") = _rs._ResultContent._partnerJur._betreuerId
                        Zeile.Item("NRVRN00") = 9999
                        Zeile.Item("NRBEO00") = 200
                        Zeile.Item("NRPAR00") = _rs._ResultContent._partnerJur._partnerNummer
                        Zeile.Item("SAREC00") = _rs._ResultContent._partnerJur.__SAREC00
                        Zeile.Item("CDMUTER") = Params.CDMuter
                        Zeile.Item("TSMUT00") = hlp_MutDatum("2")
                        Zeile.Item("DMERF00") = hlp_MutDatum("3")
                        .Rows.Add(Zeile)
                    End With
                    mystring = " insert"
                Else
                    If Not _rs._ResultContent._partnerJur._betreuerId = "" Then
                        dsDataEtBez0.Tables(0).Rows(0).Item("NRBEU01") = _rs._ResultContent._partnerJur._betreuerId
                    End If
                    dsDataEtBez0.Tables(0).Rows(0).Item("TSMUT00") = hlp_MutDatum("2")
                    dsDataEtBez0.Tables(0).Rows(0).Item("CDMUTER") = Params.CDMuter
                    mystring = " update"
                End If
                Dim cb As New SqlClient.SqlCommandBuilder(darEtBez0)
                darEtBez0.Update(dsDataEtBez0, "edoka_etbez0")
                darEtBez0.Dispose()
                dsDataEtBez0.Clear()
                m_log.Log("LORBEVIO: PartnerJUR edoka_etbez0: " & _rs._ResultContent._partnerJur._partnerNummer & mystring & " erfolgreich", Common.Common.JournalEntryType.SuccessAudit)
            Catch ex As Exception
                m_log.Log("LORBEVIO: DBHandling.partnerJUR, Tabelle edoka_etbez0: " & ex.Message, Common.Common.JournalEntryType.ErrorMsg)
                bRet = False
            End Try

            Dim dsDataEtVip0Data As New DataSet
            ' Same VIP rule as in partnerNat: anything other than "" or "N"/"n" ensures a row, and
            ' otherwise existing rows get SAREC00 7.
            If Not _rs._ResultContent._partnerJur._vipCode = "" And Not UCase(_rs._ResultContent._partnerJur._vipCode) = "N" Then
                'Eintrag in Tabelle edoka_etvip0_data wenn vipcode ungleich 'n' oder '' ist
                Dim darEtVip0Data As New SqlClient.SqlDataAdapter("select * from edoka_etvip0_data where nrpar00 = @nrpar00", sConnectionString_edoka)
                darEtVip0Data.SelectCommand.Parameters.AddWithValue("@nrpar00", _rs._ResultContent._partnerJur._partnerNummer)
                darEtVip0Data.SelectCommand.CommandTimeout = Params.SqlTimeout
                Try
                    darEtVip0Data.Fill(dsDataEtVip0Data, "edoka_etvip0_data")
                    If dsDataEtVip0Data.Tables(0).Rows.Count < 1 Then
                        mystring = " insert"

                        With dsDataEtVip0Data.Tables(0)
                            Zeile = .NewRow
                            Zeile.Item("NRPAR00") = _rs._ResultContent._partnerJur._partnerNummer
                            Zeile.Item("NRVRN00") = 9999
                            Zeile.Item("NRVIP00") = 1
                            Zeile.Item("SAREC00") = 2
                            Zeile.Item("CDMUTER") = Params.CDMuter
                            Zeile.Item("TSMUT00") = hlp_MutDatum("2")
                            Zeile.Item("DSMUT00") = hlp_MutDatum("2")
                            .Rows.Add(Zeile)
                            Dim cb As New SqlClient.SqlCommandBuilder(darEtVip0Data)
                            darEtVip0Data.Update(dsDataEtVip0Data, "edoka_etvip0_data")
                            darEtVip0Data.Dispose()
                            dsDataEtVip0Data.Clear()
                            GoTo myVipJur_insert
                        End With
                    Else
                        mystring = " Überprüfung"
                    End If
                Catch ex As Exception
                    m_log.Log("LORBEVIO: DBHandling.partnerJur, Tabelle edoka_etvip0_data: " & ex.Message, Common.Common.JournalEntryType.ErrorMsg)
                    bRet = False
                End Try
            Else
                Dim sqlcmd As New SqlClient.SqlCommand
                Dim conn As SqlClient.SqlConnection
                Try
                    conn = New SqlClient.SqlConnection
                    ' Inactive path: rows keep existing, and only their status becomes 7.
                    sqlcmd.CommandText = "UPDATE edoka_etvip0_data SET SAREC00 = 7 WHERE nrpar00 = @nrpar00"
                    sqlcmd.Parameters.AddWithValue("@nrpar00", _rs._ResultContent._partnerJur._partnerNummer)
                    sqlcmd.CommandTimeout = Params.SqlTimeout
                    conn.ConnectionString = sConnectionString_edoka
                    conn.Open()
                    sqlcmd.Connection = conn
                    sqlcmd.ExecuteNonQuery()
                    conn.Close()
                    sqlcmd.Dispose()
                    conn.Dispose()
                    mystring = " inaktiv oder nicht vorhanden"
                Catch ex As Exception
                    m_log.Log("LORBEVIO: DBHandling.partnerJur, Tabelle edoka_etvip0_data: " & ex.Message, Common.Common.JournalEntryType.ErrorMsg)
                    conn.Close()
                    bRet = False
                End Try
            End If
myVipJur_insert:
            m_log.Log("LORBEVIO: PartnerJur edoka_etvip0: " & _rs._ResultContent._partnerJur._partnerNummer & mystring & " erfolgreich", Common.Common.JournalEntryType.SuccessAudit)
        End If

        ' Same as in partnerNat: runs after either branch, and CInt outside any Try lets a
        ' non-numeric partner number raise to the caller.
        Helper_UID(CInt(_rs._ResultContent._partnerJur._partnerNummer), _rs._ResultContent._partnerJur._uid)

        Return bRet
    End Function
    ''' <summary>
    ''' Applies a main address from _rs._ResultContent._hauptAdresse to an existing partner in four
    ''' steps. The steps write the partner_Hauptadresse row (names split according to the stored
    ''' CDPAW00), the address slots on the partner row, the short name on edoka_etpar0, and the
    ''' AVQ_PnrMapping link for _objektNr. Which slot group on the partner row is written depends on
    ''' what partnerVersandadresse stored and on isVorherigVI.
    ''' </summary>
    Function partnerHauptadresse() As Boolean
        Dim bRet As Boolean = True
        Dim dar2 As SqlClient.SqlDataAdapter
        Dim dar As SqlClient.SqlDataAdapter
        Dim dar1 As SqlClient.SqlDataAdapter
        Dim dsData As New DataSet
        Dim dsData1 As New DataSet
        Dim dsData2 As New DataSet
        Dim mystring As String = ""
        ' Looks the partner up by __nrpar00 of the main address, not by the partner number fields
        ' used by partnerNat and partnerJur.
        dar = New SqlClient.SqlDataAdapter("select * from partner_Hauptadresse where nrpar00 = @nrpar00", sConnectionString_edoka)
        dar.SelectCommand.Parameters.AddWithValue("@nrpar00", _rs._ResultContent._hauptAdresse.__nrpar00)
        dar.SelectCommand.CommandTimeout = Params.SqlTimeout
        Try
            dar.Fill(dsData, "partner_Hauptadresse")
            If dsData.Tables(0).Rows.Count < 1 Then
                ' Returning here also skips the partner, edoka_etpar0 and AVQ_PnrMapping steps
                ' below.
                m_log.Log("LORBEVIO: DBHandling.Hauptadresse , Partner " & _rs._ResultContent._hauptAdresse.__nrpar00 & " wurde noch nicht eröffnet", Common.Common.JournalEntryType.ErrorMsg)
                Return True   'Wenn HA noch nicht existiert, kann der weitere Import fortgesetzt werden.
            Else
                Dim sToken As String = ""
                ' The split rule comes from the form code already stored for the partner, not from
                ' the incoming record. A NULL CDPAW00 raises when assigned to the string, which
                ' skips the rest of this step through the Catch.
                sToken = dsData.Tables(0).Rows(0).Item("CDPAW00")
                Select Case sToken
                    'B	Betreuer (Altersheim, Bibliothek, Hilfswerk)
                    'I	Stift/Verein
                    'N	Nachname
                    'R	Rubrik (familiär, juristisch)
                    'S	Firmengruppe
                    'U	Firmennamen
                    'Z	Zusammenfassung eines Paars (Ehepartner, etc

                    Case "U"
                        ' With a _firma, the company text fills up to three BENAM fields of 255
                        ' characters each, and the surname fills BENNM01 and BENNM02; its third
                        ' part goes to sDummy and is dropped. Without a _firma, the surname takes
                        ' the BENAM fields and the BENNM fields keep their stored values.
                        If Not _rs._ResultContent._hauptAdresse._firma = "" Then
                            'DBName:BENAM01VARCHAR255
                            Cutter(_rs._ResultContent._hauptAdresse._firma,
                                       255, 255, 255,
                                       _rs._ResultContent._hauptAdresse._BENAM01,
                                       _rs._ResultContent._hauptAdresse._BENAM02,
                                       _rs._ResultContent._hauptAdresse._BENAM03)
                            dsData.Tables(0).Rows(0).Item("BENAM01") = _rs._ResultContent._hauptAdresse._BENAM01
                            dsData.Tables(0).Rows(0).Item("BENAM02") = _rs._ResultContent._hauptAdresse._BENAM02
                            dsData.Tables(0).Rows(0).Item("BENAM03") = _rs._ResultContent._hauptAdresse._BENAM03

                            ' Das Direktmapping Nachname -> BENNM01 gibt es so nicht mehr.
                            Dim sDummy As String = ""
                            Cutter(_rs._ResultContent._hauptAdresse._nachname,
                                       255, 255, 0,
                                       _rs._ResultContent._hauptAdresse._BENNM01,
                                       _rs._ResultContent._hauptAdresse._BENNM02,
                                       sDummy)
                            dsData.Tables(0).Rows(0).Item("BENNM01") = _rs._ResultContent._hauptAdresse._BENNM01
                            dsData.Tables(0).Rows(0).Item("BENNM02") = _rs._ResultContent._hauptAdresse._BENNM02

                            ' BETRZNN is cleared whenever a company is given.
                            dsData.Tables(0).Rows(0).Item("BETRZNN") = ""
                        Else
                            Cutter(_rs._ResultContent._hauptAdresse._nachname,
                                       255, 255, 255,
                                       _rs._ResultContent._hauptAdresse._BENAM01,
                                       _rs._ResultContent._hauptAdresse._BENAM02,
                                       _rs._ResultContent._hauptAdresse._BENAM03)
                            dsData.Tables(0).Rows(0).Item("BENAM01") = _rs._ResultContent._hauptAdresse._BENAM01
                            dsData.Tables(0).Rows(0).Item("BENAM02") = _rs._ResultContent._hauptAdresse._BENAM02
                            dsData.Tables(0).Rows(0).Item("BENAM03") = _rs._ResultContent._hauptAdresse._BENAM03
                        End If

                        ' These truncations change _rs. hlp_GetDefaultAnrede (salutation plus
                        ' _nachname) and hlp_GetKurzname (which uses _firma) therefore see at most
                        ' 255 characters.
                        _rs._ResultContent._hauptAdresse._nachname = Left(_rs._ResultContent._hauptAdresse._nachname, 255)
                        _rs._ResultContent._hauptAdresse._firma = Left(_rs._ResultContent._hauptAdresse._firma, 255)

                    ' Form code "N" clears the company fields and splits the surname into BENNM01
                    ' and BENNM02 of 255 characters each; anything past 510 characters is lost.
                    ' BETRZNN is cleared too.
                    Case "N"
                        dsData.Tables(0).Rows(0).Item("BENAM01") = ""
                        dsData.Tables(0).Rows(0).Item("BENAM02") = ""
                        dsData.Tables(0).Rows(0).Item("BENAM03") = ""

                        ' Das Direktmapping Nachname -> BENNM01 gibt es so nicht mehr.
                        Dim sDummy As String = ""
                        Cutter(_rs._ResultContent._hauptAdresse._nachname,
                                   255, 255, 0,
                                   _rs._ResultContent._hauptAdresse._BENNM01,
                                   _rs._ResultContent._hauptAdresse._BENNM02,
                                   sDummy)
                        dsData.Tables(0).Rows(0).Item("BENNM01") = _rs._ResultContent._hauptAdresse._BENNM01
                        dsData.Tables(0).Rows(0).Item("BENNM02") = _rs._ResultContent._hauptAdresse._BENNM02

                        dsData.Tables(0).Rows(0).Item("BETRZNN") = ""
                    Case Else
                        ' Any other form code puts the truncated surname directly into BENAM01
                        ' without Cutter. BENAM02, BENAM03 and the BENNM fields keep their stored
                        ' values.
                        _rs._ResultContent._hauptAdresse._nachname = Left(_rs._ResultContent._hauptAdresse._nachname, 255)
                        'Notlösung, falls nachname gefehlt hat
                        dsData.Tables(0).Rows(0).Item("BENAM01") = _rs._ResultContent._hauptAdresse._nachname
                End Select
                ' An empty salutation line is replaced by hlp_GetDefaultAnrede, which reads
                ' NRSEX00 from etparn, so the default depends on the person data stored by
                ' partnerNat.
                If Not _rs._ResultContent._hauptAdresse._briefanrede2Zeile1 = "" Then
                    dsData.Tables(0).Rows(0).Item("BEBAN01") = _rs._ResultContent._hauptAdresse._briefanrede2Zeile1   'Speichern
                Else
                    dsData.Tables(0).Rows(0).Item("BEBAN01") = hlp_GetDefaultAnrede(_rs._ResultContent._hauptAdresse.__nrpar00)
                End If
                ' From here on the fields are written unconditionally, so an empty incoming value
                ' clears the stored one. BENNMZ1, which partnerNat and partnerJur seeded with the
                ' name, is replaced by _namenZusatz.
                dsData.Tables(0).Rows(0).Item("BENNMZ1") = _rs._ResultContent._hauptAdresse._namenZusatz

                dsData.Tables(0).Rows(0).Item("BEBAN02") = _rs._ResultContent._hauptAdresse._briefanrede2Zeile2
                dsData.Tables(0).Rows(0).Item("NRHAU00") = _rs._ResultContent._hauptAdresse._hausNr
                dsData.Tables(0).Rows(0).Item("BEORTPT") = _rs._ResultContent._hauptAdresse._ort
                dsData.Tables(0).Rows(0).Item("BEORTZS") = _rs._ResultContent._hauptAdresse._ortZusatz
                dsData.Tables(0).Rows(0).Item("CDPLZ00") = _rs._ResultContent._hauptAdresse._plz
                dsData.Tables(0).Rows(0).Item("SAREC00") = _rs._ResultContent._hauptAdresse.__SAREC00
                dsData.Tables(0).Rows(0).Item("BESTR00") = _rs._ResultContent._hauptAdresse._strasse
                dsData.Tables(0).Rows(0).Item("BEVNM01") = _rs._ResultContent._hauptAdresse._vorname1
                dsData.Tables(0).Rows(0).Item("BEVNM02") = _rs._ResultContent._hauptAdresse._vorname2
                dsData.Tables(0).Rows(0).Item("BEVNM03") = _rs._ResultContent._hauptAdresse._vorname3
                dsData.Tables(0).Rows(0).Item("BEVNM04") = _rs._ResultContent._hauptAdresse._vorname4
                dsData.Tables(0).Rows(0).Item("BEWEI00") = _rs._ResultContent._hauptAdresse._weiler
                ' The three code columns get DBNull for an empty value rather than "", unlike the
                ' text columns above.
                If Not _rs._ResultContent._hauptAdresse._briefanrede1Code = "" Then
                    dsData.Tables(0).Rows(0).Item("NRFOG01") = _rs._ResultContent._hauptAdresse._briefanrede1Code
                Else
                    dsData.Tables(0).Rows(0).Item("NRFOG01") = System.DBNull.Value
                End If
                If Not _rs._ResultContent._hauptAdresse._titelVorgestellt = "" Then
                    dsData.Tables(0).Rows(0).Item("NRTTV00") = _rs._ResultContent._hauptAdresse._titelVorgestellt
                Else
                    dsData.Tables(0).Rows(0).Item("NRTTV00") = System.DBNull.Value
                End If
                If Not _rs._ResultContent._hauptAdresse._titelZwischengestellt = "" Then
                    dsData.Tables(0).Rows(0).Item("NRTTZ00") = _rs._ResultContent._hauptAdresse._titelZwischengestellt
                Else
                    dsData.Tables(0).Rows(0).Item("NRTTZ00") = System.DBNull.Value
                End If
                dsData.Tables(0).Rows(0).Item("NRLND00") = _rs._ResultContent._hauptAdresse._laenderCode
                dsData.Tables(0).Rows(0).Item("TSMUT00") = hlp_MutDatum("2")
                dsData.Tables(0).Rows(0).Item("CDMUTER") = Params.CDMuter
                ' The row is known to exist at this point, so the step can only be an update.
                mystring = " update"
                Dim cb As New SqlClient.SqlCommandBuilder(dar)
                dar.Update(dsData, "partner_HAUPTADRESSE")
                dar.Dispose()
                dsData.Clear()
                m_log.Log("LORBEVIO: Hauptadresse Hauptadresse : " & _rs._ResultContent._hauptAdresse.__nrpar00 & mystring & " erfolgreich", Common.Common.JournalEntryType.SuccessAudit)
            End If
        Catch ex As Exception
            m_log.Log("LORBEVIO: DBHandling.Hauptadresse , Tabelle Hauptadresse : " & ex.Message, Common.Common.JournalEntryType.ErrorMsg)
            bRet = False
        End Try
        'Tabelle partner
        dar2 = New SqlClient.SqlDataAdapter("select * from partner where nrpar00 = @nrpar00", sConnectionString_edoka)
        dar2.SelectCommand.Parameters.AddWithValue("@nrpar00", _rs._ResultContent._hauptAdresse.__nrpar00)
        dar2.SelectCommand.CommandTimeout = Params.SqlTimeout
        Try
            dar2.Fill(dsData1, "partner")
            ' Only exactly one partner row counts. Zero rows or several rows log "nicht gefunden"
            ' and leave bRet unchanged.
            If dsData1.Tables(0).Rows.Count = 1 Then
                Dim myfall As String = ""
                Dim myversandadresse_nur_neu As Boolean = False

                Dim strTXADZ011 As String = ""
                Dim strTXADZ012 As String = ""
                ' The reads sit in their own Try blocks because assigning a NULL column to a
                ' String raises. A NULL slot is therefore treated like "".
                Try
                    strTXADZ012 = dsData1.Tables(0).Rows(0).Item("TXADZ012")
                Catch ex As Exception

                End Try
                Try
                    strTXADZ011 = dsData1.Tables(0).Rows(0).Item("TXADZ011")
                Catch ex As Exception

                End Try

                ' V1 is the TXADZ0x1 group and V2 the TXADZ0x2 group, as in partnerVersandadresse.
                ' Case 1: both are empty. Case 2: only V1 is filled and the previous record was a
                ' Versandadresse for this partner. Case 3: both are filled and there was no such
                ' record. Case 4: both are filled and there was one. Case 5: only V1 is filled and
                ' there was none. V2 filled with V1 empty matches no case, leaves myfall "" and
                ' changes nothing.
                If (strTXADZ012 = "") And (strTXADZ011 = "") Then
                    myfall = "1"
                    myversandadresse_nur_neu = True
                End If
                ' isVorherigVI looks at the record from the previous Init call, so the chosen case
                ' depends on the order in which records are processed.
                Dim myVersandVorhanden As Boolean = isVorherigVI(_rs._ResultContent._hauptAdresse.__nrpar00)
                If myversandadresse_nur_neu = False Then
                    'Fall 2
                    If (strTXADZ012 = "") And (strTXADZ011 <> "") And (myVersandVorhanden = True) Then
                        myfall = "2"
                        myversandadresse_nur_neu = True
                    End If
                End If
                If myversandadresse_nur_neu = False Then
                    'Fall 3
                    If (strTXADZ012 <> "") And (strTXADZ011 <> "") And (myVersandVorhanden = False) Then
                        myfall = "3"
                        myversandadresse_nur_neu = True
                    End If
                End If
                If myversandadresse_nur_neu = False Then
                    'Fall 4
                    If (strTXADZ012 <> "") And (strTXADZ011 <> "") And (myVersandVorhanden = True) Then
                        myfall = "4"
                        myversandadresse_nur_neu = True
                    End If
                End If
                If myversandadresse_nur_neu = False Then
                    'Fall 5
                    If (strTXADZ012 = "") And (strTXADZ011 <> "") And (myVersandVorhanden = False) Then
                        myfall = "5"
                        myversandadresse_nur_neu = True
                    End If
                End If

                ' The flag is reset before each writing block, so it no longer gates anything. The
                ' blocks exclude each other only through myfall.
                myversandadresse_nur_neu = False
                ' Cases 1 and 5 write the main address into V1 (TXADZ0x1, BEBAN011, BEBAN21) and
                ' leave V2 as stored. Example: V1 holds an older line, V2 is empty and the
                ' previous record was not this partner's Versandadresse. That is case 5, so V1 is
                ' overwritten.
                If (myversandadresse_nur_neu = False) And ((myfall = "1") Or (myfall = "5")) Then
                    myversandadresse_nur_neu = True
                    ' hlp_GetKurzname runs its own query each time it is called, here and again
                    ' for edoka_etpar0.
                    dsData1.Tables(0).Rows(0).Item("BKPAR00") = Left(hlp_GetKurzname(), 255)
                    If Not _rs._ResultContent._hauptAdresse._briefanrede2Zeile1 = "" Then
                        dsData1.Tables(0).Rows(0).Item("BEBAN011") = _rs._ResultContent._hauptAdresse._briefanrede2Zeile1

                    Else
                        dsData1.Tables(0).Rows(0).Item("BEBAN011") = hlp_GetDefaultAnrede(_rs._ResultContent._hauptAdresse.__nrpar00)
                    End If
                    ' The second salutation line is written even when empty; only the first line
                    ' gets a default.
                    dsData1.Tables(0).Rows(0).Item("BEBAN21") = _rs._ResultContent._hauptAdresse._briefanrede2Zeile2

                    dsData1.Tables(0).Rows(0).Item("TXADZ011") = _rs._ResultContent._hauptAdresse._zeile_1
                    dsData1.Tables(0).Rows(0).Item("TXADZ021") = _rs._ResultContent._hauptAdresse._zeile_2
                    dsData1.Tables(0).Rows(0).Item("TXADZ031") = _rs._ResultContent._hauptAdresse._zeile_3
                    dsData1.Tables(0).Rows(0).Item("TXADZ041") = _rs._ResultContent._hauptAdresse._zeile_4
                    dsData1.Tables(0).Rows(0).Item("TXADZ051") = _rs._ResultContent._hauptAdresse._zeile_5
                    dsData1.Tables(0).Rows(0).Item("TXADZ061") = _rs._ResultContent._hauptAdresse._zeile_6
                    dsData1.Tables(0).Rows(0).Item("TXADZ071") = _rs._ResultContent._hauptAdresse._zeile_7
                    dsData1.Tables(0).Rows(0).Item("SAVRS00") = _rs._ResultContent._hauptAdresse._versandfaehig
                    dsData1.Tables(0).Rows(0).Item("AZEPL00") = _rs._ResultContent._hauptAdresse._kopien
                    dsData1.Tables(0).Rows(0).Item("CDBAL00") = _rs._ResultContent._hauptAdresse._banklagernd
                    dsData1.Tables(0).Rows(0).Item("TSMUT00") = hlp_MutDatum("1")
                    dsData1.Tables(0).Rows(0).Item("VDMUTER") = Params.CDMuter
                    mystring = " rechts abfüllen"
                End If
                myversandadresse_nur_neu = False
                ' Cases 2 and 4 write the main address into V2 (TXADZ0x2, BEBAN012, BEBAN022) and
                ' keep V1. Example: partnerVersandadresse has just stored a new instruction in V1
                ' for this partner and V2 is empty. isVorherigVI is then True, and case 2 puts the
                ' main address into V2 beside it.
                If (myversandadresse_nur_neu = False) And ((myfall = "2") Or (myfall = "4")) Then
                    myversandadresse_nur_neu = True
                    dsData1.Tables(0).Rows(0).Item("BKPAR00") = Left(hlp_GetKurzname(), 255)
                    If Not _rs._ResultContent._hauptAdresse._briefanrede2Zeile1 = "" Then
                        dsData1.Tables(0).Rows(0).Item("BEBAN012") = _rs._ResultContent._hauptAdresse._briefanrede2Zeile1
                    Else
                        dsData1.Tables(0).Rows(0).Item("BEBAN012") = hlp_GetDefaultAnrede(_rs._ResultContent._hauptAdresse.__nrpar00)
                    End If
                    dsData1.Tables(0).Rows(0).Item("BEBAN022") = _rs._ResultContent._hauptAdresse._briefanrede2Zeile2

                    dsData1.Tables(0).Rows(0).Item("TXADZ012") = _rs._ResultContent._hauptAdresse._zeile_1
                    dsData1.Tables(0).Rows(0).Item("TXADZ022") = _rs._ResultContent._hauptAdresse._zeile_2
                    dsData1.Tables(0).Rows(0).Item("TXADZ032") = _rs._ResultContent._hauptAdresse._zeile_3
                    dsData1.Tables(0).Rows(0).Item("TXADZ042") = _rs._ResultContent._hauptAdresse._zeile_4
                    dsData1.Tables(0).Rows(0).Item("TXADZ052") = _rs._ResultContent._hauptAdresse._zeile_5
                    dsData1.Tables(0).Rows(0).Item("TXADZ062") = _rs._ResultContent._hauptAdresse._zeile_6
                    dsData1.Tables(0).Rows(0).Item("TXADZ072") = _rs._ResultContent._hauptAdresse._zeile_7
                    dsData1.Tables(0).Rows(0).Item("SAVRS00") = _rs._ResultContent._hauptAdresse._versandfaehig
                    dsData1.Tables(0).Rows(0).Item("AZEPL00") = _rs._ResultContent._hauptAdresse._kopien
                    dsData1.Tables(0).Rows(0).Item("CDBAL00") = _rs._ResultContent._hauptAdresse._banklagernd
                    dsData1.Tables(0).Rows(0).Item("TSMUT00") = hlp_MutDatum("1")
                    dsData1.Tables(0).Rows(0).Item("VDMUTER") = Params.CDMuter
                    mystring = " links abfüllen"
                End If
                myversandadresse_nur_neu = False
                ' Case 3 (both slots filled, no Versandadresse for this partner just before)
                ' writes V1 and empties V2 including its salutation lines. It also resets NRPARAD
                ' to "00" plus the partner number.
                If (myversandadresse_nur_neu = False) And (myfall = "3") Then
                    myversandadresse_nur_neu = True
                    dsData1.Tables(0).Rows(0).Item("BKPAR00") = Left(hlp_GetKurzname(), 255)
                    If Not _rs._ResultContent._hauptAdresse._briefanrede2Zeile1 = "" Then
                        dsData1.Tables(0).Rows(0).Item("BEBAN011") = _rs._ResultContent._hauptAdresse._briefanrede2Zeile1
                    Else

                        dsData1.Tables(0).Rows(0).Item("BEBAN011") = hlp_GetDefaultAnrede(_rs._ResultContent._hauptAdresse.__nrpar00)
                    End If
                    dsData1.Tables(0).Rows(0).Item("BEBAN21") = _rs._ResultContent._hauptAdresse._briefanrede2Zeile2
                    dsData1.Tables(0).Rows(0).Item("TXADZ011") = _rs._ResultContent._hauptAdresse._zeile_1
                    dsData1.Tables(0).Rows(0).Item("TXADZ021") = _rs._ResultContent._hauptAdresse._zeile_2
                    dsData1.Tables(0).Rows(0).Item("TXADZ031") = _rs._ResultContent._hauptAdresse._zeile_3
                    dsData1.Tables(0).Rows(0).Item("TXADZ041") = _rs._ResultContent._hauptAdresse._zeile_4
                    dsData1.Tables(0).Rows(0).Item("TXADZ051") = _rs._ResultContent._hauptAdresse._zeile_5
                    dsData1.Tables(0).Rows(0).Item("TXADZ061") = _rs._ResultContent._hauptAdresse._zeile_6
                    dsData1.Tables(0).Rows(0).Item("TXADZ071") = _rs._ResultContent._hauptAdresse._zeile_7
                    dsData1.Tables(0).Rows(0).Item("SAVRS00") = _rs._ResultContent._hauptAdresse._versandfaehig
                    dsData1.Tables(0).Rows(0).Item("AZEPL00") = _rs._ResultContent._hauptAdresse._kopien
                    dsData1.Tables(0).Rows(0).Item("CDBAL00") = _rs._ResultContent._hauptAdresse._banklagernd
                    dsData1.Tables(0).Rows(0).Item("BEBAN012") = ""
                    dsData1.Tables(0).Rows(0).Item("BEBAN022") = ""
                    dsData1.Tables(0).Rows(0).Item("TXADZ012") = ""
                    dsData1.Tables(0).Rows(0).Item("TXADZ022") = ""
                    dsData1.Tables(0).Rows(0).Item("TXADZ032") = ""
                    dsData1.Tables(0).Rows(0).Item("TXADZ042") = ""
                    dsData1.Tables(0).Rows(0).Item("TXADZ052") = ""
                    dsData1.Tables(0).Rows(0).Item("TXADZ062") = ""
                    dsData1.Tables(0).Rows(0).Item("TXADZ072") = ""
                    dsData1.Tables(0).Rows(0).Item("NRPARAD") = "00" & _rs._ResultContent._hauptAdresse.__nrpar00
                    dsData1.Tables(0).Rows(0).Item("TSMUT00") = hlp_MutDatum("1")
                    dsData1.Tables(0).Rows(0).Item("VDMUTER") = Params.CDMuter
                    mystring = " rechts abfüllen, links löschen"
                End If
                ' When myfall is "", no field changed, so Update sends nothing and the log shows
                ' an empty case number.
                Dim cb As New SqlClient.SqlCommandBuilder(dar2)
                dar2.Update(dsData1, "partner")
                dar2.Dispose()
                dsData1.Clear()
                m_log.Log("LORBEVIO: Hauptadresse Partner : " & _rs._ResultContent._hauptAdresse.__nrpar00 & mystring & " erfolgreich (Fall " & myfall & ")", Common.Common.JournalEntryType.SuccessAudit)
            Else
                m_log.Log("LORBEVIO: Hauptadresse Partner : Adresse Nr " & _rs._ResultContent._hauptAdresse.__nrpar00 & " nicht gefunden", Common.Common.JournalEntryType.ErrorMsg)
            End If
        Catch ex As Exception
            m_log.Log("LORBEVIO: DBHandling.Hauptadresse , Tabelle Partner : " & ex.Message, Common.Common.JournalEntryType.ErrorMsg)
            bRet = False
        End Try
        'Tabelle edoka_etpar0
        dar1 = New SqlClient.SqlDataAdapter("select * from edoka_etpar0 where nrpar00 = @nrpar00", sConnectionString_edoka)
        dar1.SelectCommand.Parameters.AddWithValue("@nrpar00", _rs._ResultContent._hauptAdresse.__nrpar00)
        dar1.SelectCommand.CommandTimeout = Params.SqlTimeout
        Try
            dar1.Fill(dsData2, "edoka_etpar0")
            ' A missing edoka_etpar0 row is not created. Exit Try skips the Update and the success
            ' log, and bRet stays True.
            If dsData2.Tables(0).Rows.Count < 1 Then
                mystring = " insert"
                Exit Try
            Else
                ' Only the short name and the modification fields are refreshed on edoka_etpar0.
                dsData2.Tables(0).Rows(0).Item("BKPAR00") = Left(hlp_GetKurzname(), 255)
                dsData2.Tables(0).Rows(0).Item("TSMUT00") = hlp_MutDatum("2")
                dsData2.Tables(0).Rows(0).Item("CDMUTER") = Params.CDMuter
                mystring = " update"
            End If
            ' The builder must exist before Update, for the same reason as in the partner steps.
            Dim cb As New SqlClient.SqlCommandBuilder(dar1)
            dar1.Update(dsData2, "edoka_etpar0")
            dar1.Dispose()
            dsData2.Clear()
            m_log.Log("LORBEVIO: Hauptadresse edoka_etpar0 : " & _rs._ResultContent._hauptAdresse.__nrpar00 & mystring & " erfolgreich", Common.Common.JournalEntryType.SuccessAudit)
        Catch ex As Exception
            m_log.Log("LORBEVIO: DBHandling.Hauptadresse , Tabelle edoka_etpar0 : " & ex.Message, Common.Common.JournalEntryType.ErrorMsg)
            bRet = False
        End Try

        'Tabelle AVQ_PnrMapping
        If Not _rs._ResultContent._hauptAdresse._objektNr = "" Then
            ' AVQ_PnrMapping links an address id (_objektNr) to partner numbers. With no row for
            ' the id, one is inserted. When the first row already belongs to this partner, nothing
            ' changes. When it belongs to another partner, a second row with the same id is added
            ' and a FailureAudit line records both numbers.
            Dim dsData3 As New DataSet
            Dim Zeile As DataRow
            Dim ssql As String = ""
            Dim dar3 As SqlClient.SqlDataAdapter

            ssql = "SELECT * FROM AVQ_PnrMapping WHERE adressid = @adressid"
            dar3 = New SqlClient.SqlDataAdapter(ssql, sConnectionString_edoka)
            dar3.SelectCommand.Parameters.AddWithValue("@adressid", _rs._ResultContent._hauptAdresse._objektNr)
            dar3.SelectCommand.CommandTimeout = Params.SqlTimeout
            Try
                Dim cb As SqlClient.SqlCommandBuilder
                ' The lookup is by address id, so rows of other partners can come back.
                dar3.Fill(dsData3, "AVQ_PnrMapping")

                If dsData3.Tables(0).Rows.Count < 1 Then
                    With dsData3.Tables(0)
                        Zeile = .NewRow
                        Zeile.Item("NRPAR00") = _rs._ResultContent._hauptAdresse.__nrpar00
                        Zeile.Item("adressid") = _rs._ResultContent._hauptAdresse._objektNr
                        '=============================
                        .Rows.Add(Zeile)
                        '=============================
                        mystring = " insert"
                    End With
                Else
                    ' The column value is compared with a string through run-time conversion. Only
                    ' the first returned row is checked, so further rows for the same id are not
                    ' considered.
                    If dsData3.Tables(0).Rows(0).Item("nrpar00") = _rs._ResultContent._hauptAdresse.__nrpar00 Then
                    Else
                        With dsData3.Tables(0)
                            Zeile = .NewRow
                            Zeile.Item("NRPAR00") = _rs._ResultContent._hauptAdresse.__nrpar00
                            Zeile.Item("adressid") = _rs._ResultContent._hauptAdresse._objektNr
                            '=============================
                            .Rows.Add(Zeile)
                            '=============================
                            mystring = " insert"
                            m_log.Log("LORBEVIO: Hauptadresse AVQ_PnrMapping, Doppelte AdressID bei Partnern : " & _rs._ResultContent._hauptAdresse.__nrpar00 & " und " & dsData3.Tables(0).Rows(0).Item("nrpar00") & " / AdressID : " & _rs._ResultContent._hauptAdresse._objektNr, Common.Common.JournalEntryType.FailureAudit)
                        End With
                    End If
                End If
                ' Update inserts the added row; when nothing was added it sends nothing.
                cb = New SqlClient.SqlCommandBuilder(dar3)
                dar3.Update(dsData3, "AVQ_PnrMapping")
                dar3.Dispose()
                dsData3.Clear()
                m_log.Log("LORBEVIO: Hauptadresse AVQ_PnrMapping: " & _rs._ResultContent._hauptAdresse.__nrpar00 & mystring & " erfolgreich", Common.Common.JournalEntryType.SuccessAudit)
            Catch ex As Exception
                m_log.Log("LORBEVIO: DBHandling.Hauptadresse, Tabelle AVQ_PnrMapping: " & ex.Message, Common.Common.JournalEntryType.ErrorMsg)
                bRet = False
            End Try
        Else
            ' Without _objektNr the mapping is skipped and logged as FailureAudit; bRet stays as
            ' it was.
            m_log.Log("LORBEVIO: Hauptadresse : " & _rs._ResultContent._hauptAdresse.__nrpar00 & " wurde ohne Mapping Key geliefert", Common.Common.JournalEntryType.FailureAudit)
        End If
        Return bRet
    End Function
    ''' <summary>
    ''' Stores a Versandadresse from _versandAdresse on the partner row named by _objektRefNr,
    ''' keeping at most two instructions. Slot group V1 (TXADZ0x1 with BEBAN011 and BEBAN21) takes
    ''' the new one, and V2 (TXADZ0x2 with BEBAN012 and BEBAN022) may receive the old V1. Which case
    ''' applies depends on which slots hold text. partnerHauptadresse later reads the same slots and
    ''' learns through isVorherigVI when this method ran for the same partner just before.
    ''' </summary>
    Function partnerVersandadresse() As Boolean
        Dim bRet As Boolean = True
        Dim dar2 As SqlClient.SqlDataAdapter
        Dim dsData2 As New DataSet
        Dim mystring As String = ""

        '-- Tabelle partner
        dar2 = New SqlClient.SqlDataAdapter("select * from partner where nrpar00 = @nrpar00", sConnectionString_edoka)
        ' The partner is found through _objektRefNr, the number isVorherigVI compares later.
        dar2.SelectCommand.Parameters.AddWithValue("@nrpar00", _rs._ResultContent._versandAdresse._objektRefNr)
        dar2.SelectCommand.CommandTimeout = Params.SqlTimeout
        Try
            dar2.Fill(dsData2, "partner")
            ' With the partner missing, nothing is written and the result is False.
            If dsData2.Tables(0).Rows.Count < 1 Then
                m_log.Log("LORBEVIO: VersandAdresse partner: Fehler, Partner: " & _rs._ResultContent._versandAdresse._objektRefNr & " - übergeordneter Partner existiert nicht", Common.Common.JournalEntryType.ErrorMsg)
                bRet = False
            Else
                'Fall 1: V2 leer, V1 belegt: bisherige Versandinstruktion wird von V1 nach V2 geschoben, die neue wird in V1 geschrieben
                Dim bVintoV2 As Boolean = False
                ' These comparisons need the slots to hold "" rather than NULL, because comparing
                ' a DBNull with "" raises and ends in the outer Catch. Case 1 pushes the current
                ' V1 into V2 and writes the new instruction into V1. Example: V1 "A" and V2 ""
                ' give V2 "A" and V1 the new lines.
                If (dsData2.Tables(0).Rows(0).Item("TXADZ012") = "") And (dsData2.Tables(0).Rows(0).Item("TXADZ011") <> "") Then
                    ' bVintoV2 records that a case has run. Without it, the writes of case 1 (V2
                    ' now filled, V1 filled) would make case 3 match and run again on the same
                    ' row.
                    bVintoV2 = True
                    Dim txad011 As String = ""
                    Dim txad021 As String = ""
                    Dim txad031 As String = ""
                    Dim txad041 As String = ""
                    Dim txad051 As String = ""
                    Dim txad061 As String = ""
                    Dim txad071 As String = ""
                    Dim BeBaN011 As String = ""
                    Dim BeBaN21 As String = ""

                    Try
                        ' Each line is read in its own Try, so a NULL in one line becomes "" when
                        ' copied into V2 while the other lines still copy.
                        txad011 = dsData2.Tables(0).Rows(0).Item("TXADZ011")
                    Catch ex As System.Exception
                        txad011 = ""
                    End Try
                    Try
                        txad021 = dsData2.Tables(0).Rows(0).Item("TXADZ021")
                    Catch ex As System.Exception
                        txad021 = ""
                    End Try
                    Try
                        txad031 = dsData2.Tables(0).Rows(0).Item("TXADZ031")
                    Catch ex As System.Exception
                        txad031 = ""
                    End Try
                    Try
                        txad041 = dsData2.Tables(0).Rows(0).Item("TXADZ041")
                    Catch ex As System.Exception
                        txad041 = ""
                    End Try
                    Try
                        txad051 = dsData2.Tables(0).Rows(0).Item("TXADZ051")
                    Catch ex As System.Exception
                        txad051 = ""
                    End Try
                    Try
                        txad061 = dsData2.Tables(0).Rows(0).Item("TXADZ061")
                    Catch ex As System.Exception
                        txad061 = ""
                    End Try
                    Try
                        txad071 = dsData2.Tables(0).Rows(0).Item("TXADZ071")
                    Catch ex As System.Exception
                        txad071 = ""
                    End Try
                    Try
                        BeBaN011 = dsData2.Tables(0).Rows(0).Item("BEBAN011")
                    Catch ex As System.Exception
                        BeBaN011 = ""
                    End Try
                    Try
                        BeBaN21 = dsData2.Tables(0).Rows(0).Item("BEBAN21")
                    Catch ex As System.Exception
                        BeBaN21 = ""
                    End Try


                    ' V2 is written before V1 is overwritten, so the old V1 values come from the
                    ' local copies, not from the row.
                    dsData2.Tables(0).Rows(0).Item("TXADZ012") = txad011
                    dsData2.Tables(0).Rows(0).Item("TXADZ022") = txad021
                    dsData2.Tables(0).Rows(0).Item("TXADZ032") = txad031
                    dsData2.Tables(0).Rows(0).Item("TXADZ042") = txad041
                    dsData2.Tables(0).Rows(0).Item("TXADZ052") = txad051
                    dsData2.Tables(0).Rows(0).Item("TXADZ062") = txad061
                    dsData2.Tables(0).Rows(0).Item("TXADZ072") = txad071
                    dsData2.Tables(0).Rows(0).Item("BEBAN012") = BeBaN011
                    dsData2.Tables(0).Rows(0).Item("BEBAN022") = BeBaN21

                    dsData2.Tables(0).Rows(0).Item("TXADZ011") = _rs._ResultContent._versandAdresse._zeile1
                    dsData2.Tables(0).Rows(0).Item("TXADZ021") = _rs._ResultContent._versandAdresse._zeile2
                    dsData2.Tables(0).Rows(0).Item("TXADZ031") = _rs._ResultContent._versandAdresse._zeile3
                    dsData2.Tables(0).Rows(0).Item("TXADZ041") = _rs._ResultContent._versandAdresse._zeile4
                    dsData2.Tables(0).Rows(0).Item("TXADZ051") = _rs._ResultContent._versandAdresse._zeile5
                    dsData2.Tables(0).Rows(0).Item("TXADZ061") = _rs._ResultContent._versandAdresse._zeile6
                    dsData2.Tables(0).Rows(0).Item("TXADZ071") = _rs._ResultContent._versandAdresse._zeile7

                    ' These fields are replaced only when delivered, and NRADR00 also needs
                    ' banklagernd "Y". The address and salutation lines are always written, so
                    ' empty incoming lines clear V1. No default salutation is filled in here.
                    If Not _rs._ResultContent._versandAdresse.__NRPARAD = "" Then
                        dsData2.Tables(0).Rows(0).Item("NRPARAD") = "00" & _rs._ResultContent._versandAdresse.__NRPARAD
                    End If
                    If Not _rs._ResultContent._versandAdresse._banklagernd = "" Then
                        dsData2.Tables(0).Rows(0).Item("CDBAL00") = _rs._ResultContent._versandAdresse._banklagernd
                    End If
                    If _rs._ResultContent._versandAdresse._banklagernd = "Y" And Not _rs._ResultContent._versandAdresse.__NRADR00 = "" Then
                        dsData2.Tables(0).Rows(0).Item("NRADR00") = _rs._ResultContent._versandAdresse.__NRADR00
                    End If
                    If Not _rs._ResultContent._versandAdresse._kopien = "" Then
                        dsData2.Tables(0).Rows(0).Item("AZEPL00") = _rs._ResultContent._versandAdresse._kopien
                    End If
                    If Not _rs._ResultContent._versandAdresse.__SAVRS00 = "" Then
                        dsData2.Tables(0).Rows(0).Item("SAVRS00") = _rs._ResultContent._versandAdresse.__SAVRS00
                    End If

                    dsData2.Tables(0).Rows(0).Item("BEBAN011") = _rs._ResultContent._versandAdresse._briefanrede2Zeile1
                    dsData2.Tables(0).Rows(0).Item("BEBAN21") = _rs._ResultContent._versandAdresse._briefanrede2Zeile2

                    ' Like partnerNat, the partner table gets the format "1" timestamp and
                    ' VDMUTER.
                    dsData2.Tables(0).Rows(0).Item("TSMUT00") = hlp_MutDatum("1")
                    dsData2.Tables(0).Rows(0).Item("VDMUTER") = Params.CDMuter
                    mystring = " update (neue VI, Fall 1)"
                End If

                'Fall 2: V1 und V2 leer: die neue Versandinstruktion wird in V1 geschrieben
                If (bVintoV2 = False) And (dsData2.Tables(0).Rows(0).Item("TXADZ012") = "") And (dsData2.Tables(0).Rows(0).Item("TXADZ011") = "") Then
                    bVintoV2 = True

                    ' The same conditional fields as in case 1, without touching V2.
                    If Not _rs._ResultContent._versandAdresse.__NRPARAD = "" Then
                        dsData2.Tables(0).Rows(0).Item("NRPARAD") = "00" & _rs._ResultContent._versandAdresse.__NRPARAD
                    End If
                    If Not _rs._ResultContent._versandAdresse._banklagernd = "" Then
                        dsData2.Tables(0).Rows(0).Item("CDBAL00") = _rs._ResultContent._versandAdresse._banklagernd
                    End If
                    If _rs._ResultContent._versandAdresse._banklagernd = "Y" And Not _rs._ResultContent._versandAdresse.__NRADR00 = "" Then
                        dsData2.Tables(0).Rows(0).Item("NRADR00") = _rs._ResultContent._versandAdresse.__NRADR00
                    End If
                    If Not _rs._ResultContent._versandAdresse._kopien = "" Then
                        dsData2.Tables(0).Rows(0).Item("AZEPL00") = _rs._ResultContent._versandAdresse._kopien
                    End If
                    If Not _rs._ResultContent._versandAdresse.__SAVRS00 = "" Then
                        dsData2.Tables(0).Rows(0).Item("SAVRS00") = _rs._ResultContent._versandAdresse.__SAVRS00
                    End If

                    dsData2.Tables(0).Rows(0).Item("TXADZ011") = _rs._ResultContent._versandAdresse._zeile1
                    dsData2.Tables(0).Rows(0).Item("TXADZ021") = _rs._ResultContent._versandAdresse._zeile2
                    dsData2.Tables(0).Rows(0).Item("TXADZ031") = _rs._ResultContent._versandAdresse._zeile3
                    dsData2.Tables(0).Rows(0).Item("TXADZ041") = _rs._ResultContent._versandAdresse._zeile4
                    dsData2.Tables(0).Rows(0).Item("TXADZ051") = _rs._ResultContent._versandAdresse._zeile5
                    dsData2.Tables(0).Rows(0).Item("TXADZ061") = _rs._ResultContent._versandAdresse._zeile6
                    dsData2.Tables(0).Rows(0).Item("TXADZ071") = _rs._ResultContent._versandAdresse._zeile7

                    dsData2.Tables(0).Rows(0).Item("BEBAN011") = _rs._ResultContent._versandAdresse._briefanrede2Zeile1
                    dsData2.Tables(0).Rows(0).Item("BEBAN21") = _rs._ResultContent._versandAdresse._briefanrede2Zeile2

                    dsData2.Tables(0).Rows(0).Item("TSMUT00") = hlp_MutDatum("1")
                    dsData2.Tables(0).Rows(0).Item("VDMUTER") = Params.CDMuter
                    mystring = " update (update VI, Fall 2)"
                End If

                'Fall 3: V1 und V2 belegt: die neue Versandinstruktion wird in V1 geschrieben
                If (bVintoV2 = False) And (dsData2.Tables(0).Rows(0).Item("TXADZ012") <> "") And (dsData2.Tables(0).Rows(0).Item("TXADZ011") <> "") Then
                    bVintoV2 = True
                    If Not _rs._ResultContent._versandAdresse.__NRPARAD = "" Then
                        dsData2.Tables(0).Rows(0).Item("NRPARAD") = "00" & _rs._ResultContent._versandAdresse.__NRPARAD
                    End If
                    If Not _rs._ResultContent._versandAdresse._banklagernd = "" Then
                        dsData2.Tables(0).Rows(0).Item("CDBAL00") = _rs._ResultContent._versandAdresse._banklagernd
                    End If
                    If _rs._ResultContent._versandAdresse._banklagernd = "Y" And Not _rs._ResultContent._versandAdresse.__NRADR00 = "" Then
                        dsData2.Tables(0).Rows(0).Item("NRADR00") = _rs._ResultContent._versandAdresse.__NRADR00
                    End If
                    If Not _rs._ResultContent._versandAdresse._kopien = "" Then
                        dsData2.Tables(0).Rows(0).Item("AZEPL00") = _rs._ResultContent._versandAdresse._kopien
                    End If
                    If Not _rs._ResultContent._versandAdresse.__SAVRS00 = "" Then
                        dsData2.Tables(0).Rows(0).Item("SAVRS00") = _rs._ResultContent._versandAdresse.__SAVRS00
                    End If

                    dsData2.Tables(0).Rows(0).Item("TXADZ011") = _rs._ResultContent._versandAdresse._zeile1
                    dsData2.Tables(0).Rows(0).Item("TXADZ021") = _rs._ResultContent._versandAdresse._zeile2
                    dsData2.Tables(0).Rows(0).Item("TXADZ031") = _rs._ResultContent._versandAdresse._zeile3
                    dsData2.Tables(0).Rows(0).Item("TXADZ041") = _rs._ResultContent._versandAdresse._zeile4
                    dsData2.Tables(0).Rows(0).Item("TXADZ051") = _rs._ResultContent._versandAdresse._zeile5
                    dsData2.Tables(0).Rows(0).Item("TXADZ061") = _rs._ResultContent._versandAdresse._zeile6
                    dsData2.Tables(0).Rows(0).Item("TXADZ071") = _rs._ResultContent._versandAdresse._zeile7
                    dsData2.Tables(0).Rows(0).Item("BEBAN011") = _rs._ResultContent._versandAdresse._briefanrede2Zeile1
                    dsData2.Tables(0).Rows(0).Item("BEBAN21") = _rs._ResultContent._versandAdresse._briefanrede2Zeile2

                    dsData2.Tables(0).Rows(0).Item("TSMUT00") = hlp_MutDatum("1")
                    dsData2.Tables(0).Rows(0).Item("VDMUTER") = Params.CDMuter
                    mystring = " update (update VI, Fall 3)"
                End If
            End If
            ' Update also runs when no case matched or no partner row exists; unchanged rows
            ' generate no statement.
            Dim cb2 As New SqlClient.SqlCommandBuilder(dar2)
            dar2.Update(dsData2, "partner")
            dar2.Dispose()
            dsData2.Clear()

            m_log.Log("LORBEVIO: VersandAdresse partner: " & _rs._ResultContent._versandAdresse._objektRefNr & " " & mystring & " erfolgreich", Common.Common.JournalEntryType.SuccessAudit)
        Catch ex As Exception
            m_log.Log("LORBEVIO: DBHandling.VersandAdresse, Tabelle partner: " & _rs._ResultContent._versandAdresse._objektRefNr & " Error: " & ex.Message, Common.Common.JournalEntryType.ErrorMsg)
            bRet = False
        End Try

        Return bRet
    End Function
    ''' <summary>
    ''' Returns True without reading _rs or touching the database.
    ''' </summary>
    Function Mitarbeiter() As Boolean
        Dim bRet As Boolean = True
        Return bRet
    End Function
    ''' <summary>
    ''' Upserts one row of table vv, found by external number or else by formatted number, then sets
    ''' CDVIG00 on the partner row of _PartnerNummer. Missing identification throws instead of
    ''' returning False.
    ''' </summary>
    Function VV() As Boolean
        Dim bRet As Boolean = True

        Dim dsData As New DataSet
        Dim dar As SqlClient.SqlDataAdapter

        Dim dsData2 As DataSet
        Dim dar2 As SqlClient.SqlDataAdapter
        Dim Zeile As DataRow

        Dim mystring As String = ""
        'Splitten in formattiert und externe Nummer
        Dim _formatwhereclauser As String = ""
        Dim _formatwherevalue As String = ""

        ' A non-empty _externeNr wins and is matched against NEVVG00; _formatierteNr is matched
        ' against NAVVG00 only when the external number is empty. Example: external "12" and
        ' formatted "0-12" select by NEVVG00 = "12".
        If Not _rs._ResultContent._vv._externeNr = "" Then
            _formatwhereclauser = "SELECT * FROM vv WHERE NEVVG00 = @nr"             'Switch ob _rs._vv._externeNr oder _rs._vv._formatierteNr geschrieben wird
            _formatwherevalue = _rs._ResultContent._vv._externeNr
        End If
        If _formatwhereclauser = "" And Not _rs._ResultContent._vv._formatierteNr = "" Then
            _formatwhereclauser = "SELECT * FROM vv WHERE NAVVG00 = @nr"
            _formatwherevalue = _rs._ResultContent._vv._formatierteNr
        End If
        ' With neither number present, the exception is raised before any Try. It reaches the
        ' caller and nothing is written.
        If _formatwhereclauser = "" Then
            'Hier VV Import Abbrechen
            Throw New Exception("DBHandling: VV: Keine Daten für Referenzierung gefunden")
        End If

        dar = New SqlClient.SqlDataAdapter(_formatwhereclauser, sConnectionString_edoka)
        ' The same parameter name serves both query texts, so only the value differs.
        dar.SelectCommand.Parameters.AddWithValue("@nr", _formatwherevalue)
        dar.SelectCommand.CommandTimeout = Params.SqlTimeout
        Try
            dar.Fill(dsData, "vv")
            If dsData.Tables(0).Rows.Count < 1 Then
                With dsData.Tables(0)
                    Zeile = .NewRow
                    ' A new account key is the current maximum plus one, or 0 when
                    ' hlp_GetNewKey_vv cannot read it. Every other field is written only when
                    ' non-empty, on insert and on update alike.
                    Zeile.Item("NRVVG00") = hlp_GetNewKey_vv()

                    If Not _rs._ResultContent._vv._ablaufDatum = "" Then Zeile.Item("validto") = _rs._ResultContent._vv._ablaufDatum
                    If Not _rs._ResultContent._vv._externeNr = "" Then Zeile.Item("NEVVG00") = _rs._ResultContent._vv._externeNr
                    If Not _rs._ResultContent._vv._formatierteNr = "" Then Zeile.Item("NAVVG00") = _rs._ResultContent._vv._formatierteNr
                    If Not _rs._ResultContent._vv._produkt = "" Then Zeile.Item("NRPRD00") = _rs._ResultContent._vv._produkt
                    If Not _rs._ResultContent._vv._kontoTyp = "" Then Zeile.Item("BEPRDLG") = _rs._ResultContent._vv._kontoTyp
                    If Not _rs._ResultContent._vv.__SAREC00 = "" Then Zeile.Item("SAREC00") = _rs._ResultContent._vv.__SAREC00
                    If Not _rs._ResultContent._vv._text = "" Then Zeile.Item("TXRBK00") = _rs._ResultContent._vv._text
                    If Not _rs._ResultContent._vv._PartnerNummer = "" Then Zeile.Item("NRPAR00") = _rs._ResultContent._vv._PartnerNummer
                    '=============================
                    .Rows.Add(Zeile)
                    '=============================
                    mystring = " insert"
                End With
            Else
                ' Update branch: the same non-empty rule, so an empty incoming value never clears
                ' a stored field.
                If Not _rs._ResultContent._vv._ablaufDatum = "" Then dsData.Tables(0).Rows(0).Item("validto") = _rs._ResultContent._vv._ablaufDatum
                If Not _rs._ResultContent._vv._externeNr = "" Then dsData.Tables(0).Rows(0).Item("NEVVG00") = _rs._ResultContent._vv._externeNr
                If Not _rs._ResultContent._vv._formatierteNr = "" Then dsData.Tables(0).Rows(0).Item("NAVVG00") = _rs._ResultContent._vv._formatierteNr
                If Not _rs._ResultContent._vv._produkt = "" Then dsData.Tables(0).Rows(0).Item("NRPRD00") = _rs._ResultContent._vv._produkt
                If Not _rs._ResultContent._vv._kontoTyp = "" Then dsData.Tables(0).Rows(0).Item("BEPRDLG") = _rs._ResultContent._vv._kontoTyp
                If Not _rs._ResultContent._vv.__SAREC00 = "" Then dsData.Tables(0).Rows(0).Item("SAREC00") = _rs._ResultContent._vv.__SAREC00
                If Not _rs._ResultContent._vv._text = "" Then dsData.Tables(0).Rows(0).Item("TXRBK00") = _rs._ResultContent._vv._text
                If Not _rs._ResultContent._vv._PartnerNummer = "" Then dsData.Tables(0).Rows(0).Item("NRPAR00") = _rs._ResultContent._vv._PartnerNummer
                mystring = " update"
            End If
            Dim cb As New SqlClient.SqlCommandBuilder(dar)
            dar.Update(dsData, "vv")
            dar.Dispose()
            dsData.Clear()
            ' The log shows _formatierteNr even when the row was found by external number.
            m_log.Log("LORBEVIO: vv vv: " & _rs._ResultContent._vv._formatierteNr & mystring & " erfolgreich", Common.Common.JournalEntryType.SuccessAudit)
        Catch ex As Exception
            m_log.Log("LORBEVIO: DBHandling.vv, Tabelle vv: " & ex.Message, Common.Common.JournalEntryType.ErrorMsg)
            bRet = False
        End Try

        'Tabelle partner
        dsData2 = New DataSet
        dar2 = New SqlClient.SqlDataAdapter("select * from partner where nrpar00 = @nrpar00", sConnectionString_edoka)
        dar2.SelectCommand.Parameters.AddWithValue("@nrpar00", _rs._ResultContent._vv._PartnerNummer)
        dar2.SelectCommand.CommandTimeout = Params.SqlTimeout
        Try
            dar2.Fill(dsData2, "partner")
            ' The vv row stays written even when the partner is missing; that case is only logged
            ' as FailureAudit.
            If dsData2.Tables(0).Rows.Count < 1 Then
                m_log.Log("LORBEVIO: VV partner: " & _rs._ResultContent._vv._PartnerNummer & " existiert noch nicht, die Kontodaten wurden trotzdem gespeichert", Common.Common.JournalEntryType.FailureAudit)
            Else
                ' CDVIG00 is overwritten unconditionally, also with an empty __CDVIG00.
                dsData2.Tables(0).Rows(0).Item("CDVIG00") = _rs._ResultContent._vv.__CDVIG00
                mystring = " update"
            End If
            Dim cb2 As New SqlClient.SqlCommandBuilder(dar2)
            dar2.Update(dsData2, "partner")
            dar2.Dispose()
            dsData2.Clear()
            m_log.Log("LORBEVIO: VV partner: " & _rs._ResultContent._vv._PartnerNummer & mystring & " erfolgreich", Common.Common.JournalEntryType.SuccessAudit)
        Catch ex As Exception
            m_log.Log("LORBEVIO: DBHandling.vv, Tabelle partner: " & ex.Message, Common.Common.JournalEntryType.ErrorMsg)
            bRet = False
        End Try
        Return bRet
    End Function
    ''' <summary>
    ''' Returns True only for status "7" with either no date or a date that IsDate accepts and that
    ''' is not after Now. Every other input reaches End Function without an assignment, which
    ''' returns False for a Boolean function. Examples with "7": "" gives True, a past date True, a
    ''' future date False, unparseable text False. Status "2" gives False for any date. IsDate and
    ''' CDate follow the current culture.
    ''' </summary>
    Private Function hlp_Check_Saldierung(ByVal instr As String, ByVal Status As String) As Boolean
        If Len(instr) = 0 AndAlso Status = "7" Then
            'kein Ablaufdatum, aber Status = 7 -> zu Saldieren
            Return True
        End If
        If Len(instr) <> 0 Then
            'nicht leer gemeldet, prüfen ob Datum und kleiner als heute -> true
            If IsDate(instr) AndAlso CDate(instr) <= Now AndAlso Status = "7" Then
                Return True
            ElseIf IsDate(instr) AndAlso CDate(instr) > Now AndAlso Status = "7" Then
                'nicht leer gemeldet, prüfen ob Datum und grösser als heute -> false
                Return False
            End If
        End If
    End Function
    ''' <summary>
    ''' Returns True only when the text is non-empty, parses as a date and that date is not after
    ''' Now. Empty text returns False, and text CDate cannot parse raises inside the Try and also
    ''' returns False.
    ''' </summary>
    Private Function hlp_Ablaufdatum_beruecksichtigen(ByVal instr As String) As Boolean
        hlp_Ablaufdatum_beruecksichtigen = False
        Try
            If Len(instr) = 0 Then Exit Function                                    'Kein Ablaufdatum
            If CDate(instr) <= Now Then hlp_Ablaufdatum_beruecksichtigen = True    'Ablaufdatum ist bereits erreicht
        Catch ex As Exception
            hlp_Ablaufdatum_beruecksichtigen = False
            Exit Function
        End Try
    End Function
    ''' <summary>
    ''' Builds the modification timestamp from Now, with month, day, hour, minute and second padded
    ''' to two digits, so minute 4 becomes "04". Format "1" is
    ''' year-month-day-hour.minute.second.000000 for the partner table. Format "2" is day.month.year
    ''' hour:minute:second. Format "3" is day.month.year for creation dates. Any other code returns
    ''' "".
    ''' </summary>
    Private Function hlp_MutDatum(ByVal sformat As String) As String
        'Ermittelt den Mutationstimestamp aufgrund von System.Now
        hlp_MutDatum = ""
        Dim sMonth As String = Month(Now)                                             'Month
        If Len(sMonth) = 1 Then sMonth = "0" & sMonth
        Dim sday As String = Day(Now)                                                 'Day
        If Len(sday) = 1 Then sday = "0" & sday
        Dim shour As String = Hour(Now)                                               'Hour
        If Len(shour) = 1 Then shour = "0" & shour
        Dim sminute As String = Minute(Now)                                           'Minute
        If Len(sminute) = 1 Then sminute = "0" & sminute
        Dim ssecond As String = Second(Now)                                           'Second
        If Len(ssecond) = 1 Then ssecond = "0" & ssecond
        Select Case sformat
            Case "1"
                hlp_MutDatum = Year(Now) & "-" & sMonth & "-" & sday & "-" & shour & "." & sminute & "." & ssecond & ".000000"
            Case "2"
                hlp_MutDatum = sday & "." & sMonth & "." & Year(Now) & " " & shour & ":" & sminute & ":" & ssecond
            Case "3"
                hlp_MutDatum = sday & "." & sMonth & "." & Year(Now)
        End Select
    End Function
    ''' <summary>
    ''' Returns the highest NRBEZ00 plus one, so 41 gives 42. An empty table makes Rows(0) raise and
    ''' a NULL makes CInt raise; both return 0. The connection is opened explicitly, and Fill leaves
    ''' it open in that case, so the Finally block closes it.
    ''' </summary>
    Private Function hlp_GetNewKey_etbez0() As Integer                                          'max key + 1 für neuen Satz aus DB holen
        Dim _DBMAS2KAdapt As SqlClient.SqlDataAdapter
        Dim _DBMAS2KCon As SqlClient.SqlConnection
        Dim _DBMAS2KDs As DataSet
        Dim myret As Integer = 0
        ' TOP 1 with a descending order returns the current maximum already incremented.
        Dim ssql As String = "SELECT TOP 1 NRBEZ00 + 1 AS NewRow FROM edoka_etbez0 Order By NRBEZ00 DESC"
        _DBMAS2KCon = New SqlClient.SqlConnection
        _DBMAS2KAdapt = New SqlClient.SqlDataAdapter(ssql, _DBMAS2KCon)
        _DBMAS2KDs = New DataSet
        Try
            _DBMAS2KCon.ConnectionString = sConnectionString_edoka
            _DBMAS2KCon.Open()
            _DBMAS2KAdapt.Fill(_DBMAS2KDs)
            myret = CInt(_DBMAS2KDs.Tables(0).Rows(0).Item(0))
        Catch ex As Exception
            myret = 0
            Exit Try
        Finally
            _DBMAS2KDs = Nothing
            _DBMAS2KAdapt = Nothing
            _DBMAS2KCon.Close()
            _DBMAS2KCon = Nothing
        End Try
        hlp_GetNewKey_etbez0 = myret
    End Function
    ''' <summary>
    ''' Same maximum-plus-one rule for vv.NRVVG00; an empty table or an error returns 0.
    ''' </summary>
    Private Function hlp_GetNewKey_vv() As Integer
        Dim _DBMAS2KAdapt As SqlClient.SqlDataAdapter
        Dim _DBMAS2KCon As SqlClient.SqlConnection
        Dim _DBMAS2KDs As DataSet
        Dim myret As Integer = 0
        Dim ssql As String = "SELECT TOP 1 NRVVG00 + 1 AS NewRow FROM vv Order By NRVVG00 DESC"
        _DBMAS2KCon = New SqlClient.SqlConnection
        _DBMAS2KAdapt = New SqlClient.SqlDataAdapter(ssql, _DBMAS2KCon)
        _DBMAS2KDs = New DataSet
        Try
            _DBMAS2KCon.ConnectionString = sConnectionString_edoka
            _DBMAS2KCon.Open()
            _DBMAS2KAdapt.Fill(_DBMAS2KDs)
            myret = CInt(_DBMAS2KDs.Tables(0).Rows(0).Item(0))
        Catch ex As Exception
            myret = 0
            Exit Try
        Finally
            _DBMAS2KDs = Nothing
            _DBMAS2KAdapt = Nothing
            _DBMAS2KCon.Close()
            _DBMAS2KCon = Nothing
        End Try
        hlp_GetNewKey_vv = myret
    End Function
    ''' <summary>
    ''' Builds a salutation from the sex code in etparn. "1" gives "Herr " plus
    ''' _hauptAdresse._nachname, and any other stored value gives "Frau " plus the same name; for
    ''' example, code "1" and surname "B" give "Herr B". No etparn row, a query error or a NULL
    ''' code, which raises in the comparison, gives "Damen und Herren". The surname comes from _rs,
    ''' not from nrpar.
    ''' </summary>
    Private Function hlp_GetDefaultAnrede(ByVal nrpar As String) As String
        Dim _DBMAS2KAdapt As SqlClient.SqlDataAdapter
        Dim _DBMAS2KCon As SqlClient.SqlConnection
        Dim _DBMAS2KDs As DataSet
        Dim myret As String = ""
        Dim ssql As String = "SELECT TOP 1 NRSEX00 FROM etparn WHERE nrpar00 = @nrpar00"
        _DBMAS2KCon = New SqlClient.SqlConnection
        _DBMAS2KAdapt = New SqlClient.SqlDataAdapter(ssql, _DBMAS2KCon)
        _DBMAS2KAdapt.SelectCommand.Parameters.AddWithValue("@nrpar00", nrpar)
        _DBMAS2KDs = New DataSet
        Try
            _DBMAS2KCon.ConnectionString = sConnectionString_edoka
            _DBMAS2KCon.Open()
            _DBMAS2KAdapt.Fill(_DBMAS2KDs)
            If _DBMAS2KDs.Tables(0).Rows.Count > 0 Then
                ' Any value other than "1", including empty text, yields the "Frau " form.
                If _DBMAS2KDs.Tables(0).Rows(0).Item(0) = "1" Then
                    myret = "Herr " & _rs._ResultContent._hauptAdresse._nachname
                Else
                    myret = "Frau " & _rs._ResultContent._hauptAdresse._nachname
                End If
            Else
                myret = "Damen und Herren"
            End If
        Catch ex As Exception
            myret = "Damen und Herren"
            Exit Try
        Finally
            _DBMAS2KDs = Nothing
            _DBMAS2KAdapt = Nothing
            _DBMAS2KCon.Close()
            _DBMAS2KCon = Nothing
        End Try
        hlp_GetDefaultAnrede = myret
    End Function
    ''' <summary>
    ''' Builds the short name for BKPAR00 from _hauptAdresse. With an etparn row, or without a
    ''' _firma, it joins first name, space, full surname, comma and place, leaving out separators
    ''' next to empty parts. So "A", "B", "C" give "A B, C", and with no first name "B, C".
    ''' Otherwise it gives company and place, such as "F, C". An etparn row therefore makes the
    ''' company name ignored. Errors are logged and give "".
    ''' </summary>
    Private Function hlp_GetKurzname() As String
        Dim _DBMAS2KAdapt As SqlClient.SqlDataAdapter
        Dim _DBMAS2KCon As SqlClient.SqlConnection
        Dim _DBMAS2KDs As DataSet
        Dim myret As String = ""
        ' Only the existence of an etparn row is tested; the returned value is not read.
        Dim ssql As String = "SELECT TOP 1 nrpar00 FROM etparn WHERE nrpar00 = @nrpar00"
        Dim myvorname As String = ""
        _DBMAS2KCon = New SqlClient.SqlConnection
        _DBMAS2KAdapt = New SqlClient.SqlDataAdapter(ssql, _DBMAS2KCon)
        _DBMAS2KAdapt.SelectCommand.Parameters.AddWithValue("@nrpar00", _rs._ResultContent._hauptAdresse.__nrpar00)
        _DBMAS2KDs = New DataSet
        Try
            _DBMAS2KCon.ConnectionString = sConnectionString_edoka
            _DBMAS2KCon.Open()
            _DBMAS2KAdapt.Fill(_DBMAS2KDs)
            'if Partner is Natürlich
            If _DBMAS2KDs.Tables(0).Rows.Count > 0 Then

                myret = _rs._ResultContent._hauptAdresse._vorname1                                                     'vorname1
                ' The space goes in only when both parts are present, so a missing first name
                ' leaves no leading space.
                If (myret <> "" And _rs._ResultContent._hauptAdresse.__NachnameUngekuerzt <> "") Then
                    myret &= " "
                End If
                myret &= _rs._ResultContent._hauptAdresse.__NachnameUngekuerzt                                           'longformat-nachname
                If (_rs._ResultContent._hauptAdresse._ort <> "") Then myret &= ", "
                myret &= _rs._ResultContent._hauptAdresse._ort                                                          'ort
            Else
                'if Partner isnot Natürlich
                If _rs._ResultContent._hauptAdresse._firma = "" Then
                    myret = _rs._ResultContent._hauptAdresse._vorname1                                                     'vorname1
                    If (myret <> "" And _rs._ResultContent._hauptAdresse.__NachnameUngekuerzt <> "") Then
                        myret &= " "
                    End If
                    myret &= _rs._ResultContent._hauptAdresse.__NachnameUngekuerzt                                           'longformat-nachname
                    If (_rs._ResultContent._hauptAdresse._ort <> "") Then myret &= ", "
                    myret &= _rs._ResultContent._hauptAdresse._ort                                                          'ort
                Else
                    ' A company with no place gives just the company name, without a comma.
                    myret = _rs._ResultContent._hauptAdresse._firma                                                        'firma
                    If _rs._ResultContent._hauptAdresse._ort <> "" And _rs._ResultContent._hauptAdresse._firma <> "" Then myret &= ", "
                    myret &= _rs._ResultContent._hauptAdresse._ort                                                         'ort
                End If
            End If
        Catch ex As Exception
            m_log.Log("LORBEVIO: DBHandling.hlp_GetKurzname() : " & ex.Message, Common.Common.JournalEntryType.ErrorMsg)
            myret = ""
            Exit Try
        Finally
            _DBMAS2KDs = Nothing
            _DBMAS2KAdapt = Nothing
            _DBMAS2KCon.Close()
            _DBMAS2KCon = Nothing
        End Try
        hlp_GetKurzname = myret
    End Function
    ''' <summary>
    ''' Returns True only when the record from the previous Init call was a Versandadresse whose
    ''' _objektRefNr equals this partner number as integers, so "0042" and "42" match. Any
    ''' exception, such as _old not being set yet or a non-numeric number, leaves False.
    ''' </summary>
    Private Function isVorherigVI(ByVal aktuelle_Pnr As String) As Boolean
        isVorherigVI = False
        Try
            If _old.HasVersandadresse = True Then
                ' Both numbers go through CInt, so leading zeros do not matter for the comparison.
                If CInt(_old._ResultContent._versandAdresse._objektRefNr) = CInt(aktuelle_Pnr) Then
                    isVorherigVI = True
                Else
                    m_log.Log("LORBEVIO: Vorheriges Objekt ist NICHT VI von gleichem Partner", Common.Common.JournalEntryType.SuccessAudit)
                End If
            End If
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Betreuer fallback. It starts with Params.DefaultBetreuerID and replaces it with the NRBEU01
    ''' of the partner's first edoka_etbez0 row, unless that value is "0". Each outcome is logged as
    ''' an error. A query failure, including a NULL NRBEU01 that CStr cannot convert, keeps the
    ''' default.
    ''' </summary>
    Private Function hlp_GetBetreuerID_Substitute(ByVal strPnr As String) As String
        Dim myret As String
        Dim _DBMAS2KAdapt As SqlClient.SqlDataAdapter
        Dim _DBMAS2KCon As SqlClient.SqlConnection
        Dim _DBMAS2KDs As DataSet
        myret = Params.DefaultBetreuerID                                                                                'Default Wert wenn DB Abfrage fehlschlägt
        Dim ssql As String = "SELECT TOP 1 NRBEU01 FROM edoka_etbez0 WHERE nrpar00 = @nrpar00"
        _DBMAS2KCon = New SqlClient.SqlConnection
        _DBMAS2KAdapt = New SqlClient.SqlDataAdapter(ssql, _DBMAS2KCon)
        _DBMAS2KAdapt.SelectCommand.Parameters.AddWithValue("@nrpar00", strPnr)
        _DBMAS2KDs = New DataSet
        Try
            _DBMAS2KCon.ConnectionString = sConnectionString_edoka
            _DBMAS2KCon.Open()
            _DBMAS2KAdapt.Fill(_DBMAS2KDs)
            If _DBMAS2KDs.Tables(0).Rows.Count > 0 Then
                ' "0" in the stored row is treated like a missing Betreuer and keeps the default.
                If Not CStr(_DBMAS2KDs.Tables(0).Rows(0).Item(0)) = "0" Then
                    myret = _DBMAS2KDs.Tables(0).Rows(0).Item(0)
                    m_log.Log("LORBEVIO: Fehler in Partner, keine BetreuerID es wird der vorhandene Betreuer weiterverwendet, PartnerNr: " & strPnr, Common.Common.JournalEntryType.ErrorMsg)
                Else
                    m_log.Log("LORBEVIO: Fehler in Partner, keine BetreuerID es wurde der Defaultbetreuer eingesetzt, PartnerNr: " & strPnr, Common.Common.JournalEntryType.ErrorMsg)
                End If
            Else
                m_log.Log("LORBEVIO: Fehler in Partner, keine BetreuerID es wurde der Defaultbetreuer eingesetzt, PartnerNr: " & strPnr, Common.Common.JournalEntryType.ErrorMsg)
            End If
        Catch ex As Exception
            m_log.Log("LORBEVIO: Fehler in hlp_GetBetreuerID_Substitute, PartnerNr: " & strPnr & ", Error" & ex.Message, Common.Common.JournalEntryType.ErrorMsg)
            Exit Try
        Finally
            _DBMAS2KDs = Nothing
            _DBMAS2KAdapt = Nothing
            _DBMAS2KCon.Close()
            _DBMAS2KCon = Nothing
        End Try
        Return myret
    End Function
    ''' <summary>
    ''' Splits strIn into three fields of at most olen1, olen2 and olen3 characters. The first two
    ''' break at the last space that keeps them within their limit and drop that space; with no such
    ''' space the text is cut hard. The third field is only truncated, so any text beyond all three
    ''' is lost.
    ''' </summary>
    Private Sub Cutter(ByVal strIn As String,      'String
              ByVal olen1 As Integer,       'max Laenge Feld 1
              ByVal olen2 As Integer,       'max Laenge Feld 2
              ByVal olen3 As Integer,       'max Laenge Feld 3
              ByRef strOut1 As String,      'Text an Feld 1
              ByRef strOut2 As String,      'Text an Feld 2
              ByRef strOut3 As String)      'Text an Feld 3
        'Der Inhalt von strIn wird in die 3 Zielfelder verteilt. Die einzelnen Zielfelder sind max von der Laenge der Feldlaenge.
        Dim sToken As String = " "
        Dim blBreakstate As Boolean
        Dim lIndex As Integer
        Dim temp12 As String = ""
        Dim temp123 As String = ""
        lIndex = 0
        blBreakstate = False
        ' Text that fits in the first field is returned whole, with the other two cleared.
        If Len(strIn) > olen1 Then
            ' The scan starts at lIndex -1, which is position olen1 + 1, just after the limit, so
            ' a space right after a full-length first part breaks cleanly. It then moves left to
            ' position 1. A space at position p gives a first part of p - 1 characters and a
            ' remainder that starts at p + 1. Example with olen1 5: "abc defgh" checks positions
            ' 6, 5 and 4, finds the space at 4 and gives "abc" and "defgh".
            For lIndex = -1 To olen1 - 1
                If InStr(Mid(strIn, olen1 - lIndex, 1), sToken, CompareMethod.Text) > 0 Then
                    strOut1 = Left(strIn, olen1 - lIndex - 1)
                    temp12 = Right(strIn, Len(strIn) - olen1 + lIndex)
                    blBreakstate = True
                    Exit For
                End If
            Next
            ' With no space in reach, the text is cut hard at olen1 and the remainder starts right
            ' after it.
            If Not blBreakstate Then
                strOut1 = Left(strIn, olen1)
                temp12 = Right(strIn, Len(strIn) - olen1)
            End If
            blBreakstate = False
            ' The second field uses the same scan on the remainder. If the remainder fits, it goes
            ' whole into field 2 and field 3 is empty.
            If Len(temp12) > olen2 Then
                For lIndex = -1 To olen2 - 1
                    If InStr(Mid(temp12, olen2 - lIndex, 1), sToken, CompareMethod.Text) > 0 Then
                        strOut2 = Left(temp12, olen2 - lIndex - 1)
                        temp123 = Right(temp12, Len(temp12) - olen2 + lIndex)
                        blBreakstate = True
                        Exit For
                    End If
                Next
                If Not blBreakstate Then
                    strOut2 = Left(temp12, olen2)
                    temp123 = Right(temp12, Len(temp12) - olen2)
                End If
                ' Field 3 is only truncated. An olen3 of 0, as used for the surname split, makes
                ' it empty.
                strOut3 = Left(temp123, olen3)
            Else
                strOut2 = temp12
                strOut3 = ""
            End If
        Else
            strOut1 = strIn
            strOut2 = ""
            strOut3 = ""
        End If
    End Sub
    ''' <summary>
    ''' Passes the partner number and _uid to the stored procedure sp_partneruid on a fresh
    ''' connection. Failures are only logged, so the calling method keeps its own result; the
    ''' function returns no value.
    ''' </summary>
    Private Function Helper_UID(nrpar00 As Integer, uid As String)
        Dim sqlcmd As SqlClient.SqlCommand
        Dim conn As SqlClient.SqlConnection

        Try
            sqlcmd = New SqlClient.SqlCommand
            conn = New SqlClient.SqlConnection

            sqlcmd.CommandText = "dbo.sp_partneruid"
            sqlcmd.CommandTimeout = Params.SqlTimeout
            ' The partner number arrives already converted to Integer by the caller, so a
            ' non-numeric number fails there, before this method runs.
            sqlcmd.Parameters.Add(New SqlClient.SqlParameter("@nrpar00", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, nrpar00))
            sqlcmd.Parameters.Add(New SqlClient.SqlParameter("@uid", SqlDbType.VarChar, 255, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, uid))
            sqlcmd.CommandType = CommandType.StoredProcedure
            conn.ConnectionString = sConnectionString_edoka
            conn.Open()
            sqlcmd.Connection = conn
            sqlcmd.ExecuteNonQuery()
            conn.Close()
            sqlcmd.Dispose()
            conn.Dispose()
        Catch ex As Exception
            m_log.Log("LORBEVIO: Fehler in Helper_UID, PartnerNr: " & nrpar00.ToString & ", Error" & ex.Message, Common.Common.JournalEntryType.ErrorMsg)
            conn.Close()
        End Try

    End Function

End Module
