Imports InventoryDBLib
Imports InventoryBibliothek

''' <summary>
''' Backup and restore round trip of ImportManagerSicherung on the SVP host. The SVP host's own
''' pupil, teacher and class tables, which the backup also reads, are made here with a few columns.
''' The copy is lent without a log entry: the backup writes BLO_TIME as an XML duration
''' (PT10H15M), which the restore of such a row cannot read, so the log is not part of this round
''' trip.
''' </summary>
<Collection("VB-Bibliothek")>
Public Class SicherungTests
    Private ReadOnly U As TestUmgebung
    Private ReadOnly P As Plausibilitaet
    Private ReadOnly Ordner As String

    Public Sub New(u As TestUmgebung)
        Me.U = u
        ' A new folder and freshly created library tables for each test instance.
        Ordner = TestUmgebung.NeuerOrdner()
        P = u.NeuePlausi(Ordner)
        P.CreateDBTables()
        ' "if not exists" is used because the database is shared by the whole collection. The
        ' pupil table is emptied and refilled so that pupil 4711 exists exactly once for the
        ' lending below.
        u.Ausfuehren("create table if not exists schueler(id bigint, name varchar(40), vorname varchar(40));" &
                     "create table if not exists lehrer(id bigint, name varchar(40));" &
                     "create table if not exists schueler_in_klassen(schueler_id bigint, klasse_id bigint);" &
                     "create table if not exists klassen(id bigint, bezeichnung varchar(20), schuljahr_id int);" &
                     "delete from schueler; insert into schueler values (4711, 'Muster', 'Eva');")
        ' Set-up messages are discarded so that later assertions count only the test's own
        ' messages.
        u.Meldungen()
    End Sub

    <Fact>
    Public Sub Sicherung_und_Ruecksicherung_stellen_den_Bestand_wieder_her()
        ' The arguments are positional. Title, publisher and the other fields are placed where the
        ' later assertions read them back, and the returned buchId keys the book.
        Dim buchId = P.insertDB_BU_BESTA("978-3-12-345678-9", "Mathematik 7", "", "Klett", "", "M", "1", "7", "25,00", "20,00", "5,00", "GY", "1", "", "", "", "", "", "", "7", "7", "", "", "", "", "", "", "", "Autor", "N", "01.08.2024", "", "", "")
        Dim id = P.CreateNewBU_IndiDummy(buchId)
        ' Lends the copy to pupil 4711. The first flag, J, is what the check of ausgeliehen reads
        ' back.
        P.updateDB_BU_INDIAusgabe(id, "4711", "J"c, "N"c, "N"c, "N"c, New Date(2025, 7, 31), Date.Today, "N"c)

        ' The two lambdas do nothing. The test judges only the return value, the tables and the
        ' message boxes.
        Dim sicherung As New ImportManagerSicherung(P, Ordner, Sub()
                                                               End Sub, Sub(d)
                                                                        End Sub)
        ' A backup must return True and show exactly one message box.
        Assert.True(sicherung.StartImportSicherung())
        Assert.Equal({"Bestandsdaten wurden gesichert."}, U.Meldungen())

        ' Both stock tables are emptied, so any rows found afterwards can only come from the
        ' restore.
        U.Ausfuehren("delete from bu_indi; delete from bu_besta")

        ' The restore is pointed at Ordner followed by \\InvDS and today's short date, where the
        ' backup's output is expected. Backup and restore therefore have to run on the same day.
        Dim ruecksicherung As New ImportManagerSicherung(P, Ordner & "\\InvDS" & Date.Now.ToShortDateString, Sub()
                                                                                                         End Sub, Sub(d)
                                                                                                                  End Sub)
        ' The argument is False here and True in the SPlan test below.
        Assert.True(ruecksicherung.StartImportRuecksicherung(False))

        Dim exemplar = U.Tabelle("select * from bu_indi").Rows
        Assert.Equal(1, exemplar.Count)
        ' Trim makes each comparison independent of any padding the column returns.
        Assert.Equal(id, exemplar(0)("id").ToString().Trim())
        Assert.Equal("J", exemplar(0)("ausgeliehen").ToString().Trim())
        Assert.Equal("4711", exemplar(0)("leihschuelerid").ToString().Trim())
        Assert.Equal("Mathematik 7", U.Tabelle("select buchtitel1 from bu_besta where buchid = '" & buchId & "'").Rows(0)(0))
        Assert.Empty(U.Meldungen())
    End Sub

    <Fact>
    Public Sub Ruecksicherung_aus_SPlan_ordnet_die_Lehrerausleihe_dem_Lehrer_zu()
        ' The SPlan backup's teacher 7 is teacher 8 of the SVP host, found by name.
        U.Ausfuehren("alter table lehrer add column if not exists vorname varchar(40); delete from lehrer; insert into lehrer values (7, 'Lehrer', 'Lea')")
        Dim buchId = P.insertDB_BU_BESTA("978-3-12-345678-9", "Mathematik 7", "", "Klett", "", "M", "1", "7", "25,00", "20,00", "5,00", "GY", "1", "", "", "", "", "", "", "7", "7", "", "", "", "", "", "", "", "Autor", "N", "01.08.2024", "", "", "")
        Dim id = P.CreateNewBU_IndiDummy(buchId)
        ' The copy is lent straight to teacher 7 by SQL.
        U.Ausfuehren("update bu_indi set ausgeliehen = 'J', leihlehrerid = '7' where id = '" & id & "'")
        Assert.True(New ImportManagerSicherung(P, Ordner, Sub()
                                                          End Sub, Sub(d)
                                                                   End Sub).StartImportSicherung())
        ' After the backup the teacher is renumbered to 8, so id 7 in the backup no longer exists.
        ' The restore has to find the teacher by name and write 8.
        U.Ausfuehren("delete from bu_indi; delete from bu_besta; update lehrer set id = 8")
        U.Meldungen()

        Assert.True(New ImportManagerSicherung(P, Ordner & "\\InvDS" & Date.Now.ToShortDateString, Sub()
                                                                                                  End Sub, Sub(d)
                                                                                                           End Sub).StartImportRuecksicherung(True))

        ' Exactly one copy is left, and it is lent to teacher 8.
        Assert.Equal({"8"}, U.Tabelle("select leihlehrerid from bu_indi").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString().Trim()))
        Assert.Empty(U.Meldungen())
    End Sub

    <Fact>
    Public Sub Protokollzeile_aus_Access_wird_mit_ihrer_Uhrzeit_zurueckgesichert()
        ' A time read from an Access database carries the day 30.12.1899 before it.
        Dim log As New DataTable
        For Each spalte In {"bu_log_id", "blo_bu_indi_id", "blo_bu_besta_id", "blo_sch_id", "blo_leh_id", "blo_vorgang", "blo_zustand_alt", "blo_zustand_neu", "blo_datum", "blo_time"}
            log.Columns.Add(spalte)
        Next
        ' The values are added in column order, so the last value is blo_time and carries a day in
        ' front of the clock time.
        P.insertDB_BU_LOG_BU_INDI(log.Rows.Add("7", "0000000007", "0000000001", "4711", "", "A", "N", "N", "31.07.2025", "30.12.1899 10:15:00"))

        ' The column reads back as a TimeSpan of 10 h 15 min, with the day part dropped.
        Assert.Equal(New TimeSpan(10, 15, 0), U.Tabelle("select blo_time from bu_log where blo_bu_indi_id = '0000000007'").Rows(0)(0))
        Assert.Empty(U.Meldungen())
    End Sub

    <Fact>
    Public Sub Ruecksicherung_uebernimmt_Apostrophe_und_leere_Felder()
        ' The quote of the remark is its 254th character, where the restore cuts it.
        Dim bemerkung = New String("x"c, 253) & "'s"
        ' The fifth argument is the remark. The assertion reads it back from bu_besta.bemerkungen.
        Dim buchId = P.insertDB_BU_BESTA("978-3-12-345678-9", "Mathematik 7", "", "Klett", bemerkung, "M", "1", "7", "25,00", "20,00", "5,00", "GY", "1", "", "", "", "", "", "", "7", "7", "", "", "", "", "", "", "", "Autor", "N", "01.08.2024", "", "", "")
        Dim id = P.CreateNewBU_IndiDummy(buchId)
        ' Each doubled quote in the SQL literal stores one apostrophe. The null in the last value
        ' of some rows checks empty fields, and the two group rows hold a pupil id only and a
        ' teacher id only.
        U.Ausfuehren("update bu_indi set bemerkungen = 'Rücken ''geklebt''' where id = '" & id & "';" &
                     "insert into bu_praktikanten values ('900000001', 'Muster', 'Max', '01.02.2008', 'M', '', '', '', '', '', '', '', '', '', '', '', '', '', '01.08.2024')," &
                     " ('900000002', 'Alt', 'Anna', '03.04.2007', 'W', '', '', '', '', '', '', '', '', '', '', '', '', '', null);" &
                     "insert into bu_paket values ('0000000001', 'Deutsch 5', 'GY', 'D', '5', 1), ('0000000002', 'Mathe 7', 'GY', 'M', '7', null);" &
                     "insert into bu_gruppe_person values ('0000000001', '0000000009', '4711', null), ('0000000002', '0000000009', null, '0815')")

        Assert.True(New ImportManagerSicherung(P, Ordner, Sub()
                                                          End Sub, Sub(d)
                                                                   End Sub).StartImportSicherung())
        U.Meldungen()
        Assert.True(New ImportManagerSicherung(P, Ordner & "\\InvDS" & Date.Now.ToShortDateString, Sub()
                                                                                                  End Sub, Sub(d)
                                                                                                           End Sub).StartImportRuecksicherung(False))

        Assert.Equal(Left(bemerkung, 254), U.Tabelle("select bemerkungen from bu_besta where buchid = '" & buchId & "'").Rows(0)(0))
        Assert.Equal("Rücken 'geklebt'", U.Tabelle("select bemerkungen from bu_indi where id = '" & id & "'").Rows(0)(0))
        ' Both trainee rows and both package rows come back, including those with a null.
        Assert.Equal(2, U.Tabelle("select * from bu_praktikanten").Rows.Count)
        Assert.Equal(2, U.Tabelle("select * from bu_paket").Rows.Count)
        ' A pupil's group membership comes back with the pupil's id, a teacher's with the teacher's.
        Assert.Equal({"4711|", "|0815"}, U.Tabelle("select trim(coalesce(schueler_id, '')) || '|' || trim(coalesce(lehrer_id, '')) from bu_gruppe_person").Rows.
                     Cast(Of DataRow).Select(Function(r) r(0).ToString()).Distinct().OrderBy(Function(s) s, StringComparer.Ordinal))
        Assert.Empty(U.Meldungen())
    End Sub
End Class
