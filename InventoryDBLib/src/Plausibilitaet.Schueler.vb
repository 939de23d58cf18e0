Option Explicit On

Imports Entities
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports combit.ListLabel28
Imports InventoryBibliothek
imports Microsoft.Win32
Imports System.Linq
Imports Npgsql
Imports NpgsqlTypes
Partial Public Class Plausibilitaet
    ''' <summary>
    ''' Returns one row per teacher for printing. Each branch aliases its columns to LehrerName,
    ''' LehrerVorname and LehrerID, so consumers can read those three columns whatever the host.
    ''' Other columns differ by host. The Standalone and SPlan branch returns only those three, and
    ''' the ASV branch returns an empty table.
    ''' </summary>
    Public Function GetLehrerPrintData(ByVal SchuljahrId As String) As DataTable

        Dim Sql As String = ""

        ' Called at the start and paired with MultiServerAtlantisSwitchAccess just before the
        ' return, so every branch runs between the two calls.
        MultiServerAtlantisSwitchAtlantis()

        Dim dt As New DataTable
        If m_HostAnwendung = helper.HostProgramm.SVP Then
            If SchuljahrId = "" Then
            End If

            ' Keeps only teachers linked to the given school year whose ehemalig flag is '0',
            ' ordered by surname and then first name. SchuljahrId is placed unquoted into the SQL
            ' text. The vbTab pieces act only as whitespace inside the statement.
            Sql =
           " SELECT Lehrer.ehemalig,lehrer.id as LehrerID,lehrer.id as lehrerkz,lehrer.namenskuerzel,lehrer.personalnummer,lehrer.name as LehrerName,lehrer.vorname as LehrerVorname,lehrer.strasse,lehrer.hausnr,lehrer.geburtstag,lehrer.plz,lehrer.ort,lehrer.email1, lehrer.telefon1,lehrer.telefon2," & vbTab & "lehrer_in_schuljahren.lehrer_id," & vbTab & "lehrer_in_schuljahren.schuljahr_id FROM" & vbTab & "public.lehrer_in_schuljahren lehrer_in_schuljahren " & vbTab & "INNER JOIN public.lehrer lehrer " & vbTab & "ON lehrer_in_schuljahren.lehrer_id = lehrer.id WHERE" & vbTab & "(lehrer_in_schuljahren.schuljahr_id =" & SchuljahrId & " AND Lehrer.ehemalig='0') order by lehrer.name, lehrer.vorname"

            dt = _ExecQuery.ExecQueryDTAdapter(Sql, 0)

        ElseIf m_HostAnwendung = helper.HostProgramm.ASV Then

        ElseIf m_HostAnwendung = helper.HostProgramm.Schild Then
            ' The INNER JOIN on PLZ leaves out any teacher whose PLZ has no row in K_Ort, so Ort
            ' can be filled from K_Ort.Bezeichnung.
            Sql = "SELECT K_Lehrer.Nachname AS LehrerName, K_Lehrer.Vorname as LehrerVorname, K_Lehrer.id as LehrerID, K_Lehrer.kuerzel AS namenskuerzel," & vbCrLf &
"K_Lehrer.geschlecht, K_Lehrer.Geburtsdatum AS geburtstag, K_Lehrer.PLZ, K_Lehrer.Strasse, K_Lehrer.Email AS email1, K_Lehrer.Tel AS telefon1, K_Lehrer.Sichtbar," & vbCrLf &
"K_Ort.Bezeichnung as Ort FROM K_Lehrer INNER JOIN K_Ort ON K_Lehrer.PLZ = K_Ort.PLZ ORDER BY K_Lehrer.Nachname, K_Lehrer.Vorname;"
            ' Schild queries pass 1 as the second argument, where the other hosts in this method
            ' pass 0. The ASV and Schild lookups in getDBSchueler follow the same split.
            dt = _ExecQuery.ExecQueryDTAdapter(Sql, 1)

        ElseIf m_HostAnwendung = helper.HostProgramm.Standalone Or m_HostAnwendung = helper.HostProgramm.SPlan Then
            Sql = "select vorname as LehrerVorname, name as LehrerName,id as LehrerID from lehrer order by name"
            dt = _ExecQuery.ExecQueryDTAdapter(Sql, 0)


        ElseIf m_HostAnwendung = helper.HostProgramm.Atlantis Then
            ' ErrorHandling is called first, and the query below still runs, so its result is
            ' returned.
            EM.ErrorHandling(New Exception, "not implemented error 0001")
            Sql = "select name_2 as LehrerVorname, name_1 as LehrerName,le_id as LehrerID from lehrer order by name_1,name_2"
            dt = _ExecQuery.ExecQueryDTAdapter(Sql, 0)
        Else
            ' For unrecognised hosts dt stays the empty DataTable created above, so the caller
            ' gets a table with no rows.
            EM.ErrorHandling(New Exception, "not implemented error 0002")
        End If

        MultiServerAtlantisSwitchAccess()
        Return dt

    End Function

    ''' <summary>
    ''' Gibt die Daten aus Schueler und Adresse zurück.
    ''' </summary>
    Public Function GetSchuelerIdentifikationsFile() As DataTable

        MultiServerAtlantisSwitchAtlantis()
        Dim Sql As String = ""
        If m_HostAnwendung = helper.HostProgramm.SVP Then
            ' The Standalone and SPlan branch sends the same statement, so both read the same
            ' columns, including postfach.
            Sql = "SELECT name,vorname,geschlecht,id,strasse,hausnr,geburtstag,plz,ort,email1, telefon1,telefon2,postfach from schueler"
        ElseIf m_HostAnwendung = helper.HostProgramm.ASV Then
            ' For ASV this throws before MultiServerAtlantisSwitchAccess is reached.
            Throw New NotImplementedException()
        ElseIf m_HostAnwendung = helper.HostProgramm.Standalone Or m_HostAnwendung = helper.HostProgramm.SPlan Then
            Sql = "SELECT name,vorname,geschlecht,id,strasse,hausnr,geburtstag,plz,ort,email1, telefon1,telefon2,postfach from schueler"

        ElseIf m_HostAnwendung = helper.HostProgramm.Atlantis Then
            ' Aliases Atlantis columns to the names the other branches use. The address comes from
            ' the adresse row referenced by id_hauptadresse. This statement has no postfach
            ' column.
            Sql = "SELECT schueler.name_1 as name,schueler.name_2 as vorname,schueler.pu_id as id,s_geschl as geschlecht, dat_geburt as geburtstag,adresse.plz,strasse,ort,haus_nr as hausnr, email as email1,tel_1 as telefon1, tel_2 as telefon2 FROM" & vbTab & "schueler " & vbTab & "INNER JOIN adresse " & vbTab & "ON schueler.id_hauptadresse = adresse.ad_id  order by schueler.name_1"
        Else
            EM.InfoHandlingSilent("GetSchuelerIdentifikationsFile: DBvariante nicht erkannt! ")
        End If


        Dim dt As DataTable

        dt = _ExecQuery.ExecQueryDTAdapter(Sql, 0)

        MultiServerAtlantisSwitchAccess()


        Return dt
    End Function


#Region "Lehrer dubletten bereinigen"



#End Region

#Region "Die Wert-Listen"

    ''' <summary>
    ''' Builds the religion value list from a different source for each host. Atlantis reads
    ''' wl_Religionen.xml under the install path, ASV reads werteliste_id '1037' from the ASV
    ''' schema, and every other host reads svp_werteliste rows with type 26.
    ''' </summary>
    Public Function getDTReligionen() As DataTable


        Dim dt As DataTable
        If m_HostAnwendung = helper.HostProgramm.Atlantis Then

            Dim ds As New DataSet
            ' ReadXml is not wrapped in a Try, so a missing or unreadable file throws to the
            ' caller. getDTProfile, by contrast, catches this case.
            ds.ReadXml(m_AppInstallPath & "\Listen\wl_Religionen.xml")
            dt = ds.Tables(0)
        ElseIf m_HostAnwendung = helper.HostProgramm.ASV Then
            Dim sql = "select schluessel as id,anzeigeform as bezeichnung,kurzform as wl_kuerzel   from " & schemaASV & "svp_wl_wert where werteliste_id ='1037'  "
            dt = _ExecQuery.ExecQueryDTAdapter(sql, 1)
        Else
            Dim sql = "select * from svp_werteliste where wl_wt_werte_typ_id =26  "

            dt = _ExecQuery.ExecQueryDTAdapter(sql, 0)
        End If

        Return dt
    End Function

    ''' <summary>
    ''' Atlantis, ASV, Standalone and SPlan leave dt as an empty table, so they always fall through
    ''' to the XML file below. SVP tries two tables first.
    ''' </summary>
    Public Function getDTProfile() As DataTable
        Dim dt As New DataTable

        If m_HostAnwendung = helper.HostProgramm.Atlantis Or m_HostAnwendung = helper.HostProgramm.ASV Then
        ElseIf m_HostAnwendung = helper.HostProgramm.Standalone Or m_HostAnwendung = helper.HostProgramm.SPlan Then
        ElseIf m_HostAnwendung = helper.HostProgramm.SVP Then
            Dim sql = "select * from svp_werteliste where wl_wt_werte_typ_id = 64 order by wl_kurz_bezeichnung"
            dt = _ExecQuery.ExecQueryDTAdapter(sql, 0)
            ' When svp_werteliste has no type-64 rows, svn_sd_werteliste is tried with the same
            ' filter and order.
            If dt IsNot Nothing AndAlso dt.Rows.Count = 0 Then
                sql = "select * from svn_sd_werteliste where wl_wt_werte_typ_id = 64 order by wl_kurz_bezeichnung"
                dt = _ExecQuery.ExecQueryDTAdapter(sql, 0)
            End If
        End If

        Try
            ' Reached with zero rows when no source had data. If a query returned Nothing, reading
            ' Rows throws, the Catch logs it, and Nothing is returned.
            If dt.Rows.Count = 0 Then
                Dim ds As New DataSet
                ds.ReadXml(m_AppInstallPath & "\Listen\wl_64.xml")
                dt = ds.Tables(0)

            End If

        Catch ex As Exception
            ' A missing wl_64.xml, or one without tables, ends here silently, and the empty table
            ' built earlier is returned.
            EM.ErrorHandlingSilent(ex, "Keine Werteliste: Profile im Setup")
        End Try

        Return dt


    End Function

    ''' <summary>
    ''' Get Schuelerin Klassen, done for lernmittelausgabe
    ''' </summary>
    ''' <remarks>ASV Kompatibel </remarks>
    Public Function getDBSchueler(ByVal schid As String) As DataTable

        Dim sql As String = ""
        Dim dt As New DataTable
        ' An empty or Nothing schid skips all lookups and returns Nothing, not an empty table,
        ' after a silent log entry.
        If Not String.IsNullOrEmpty(schid) Then
            schid = Trim(schid)

            Dim tmp As Double = 0
            ' schid is treated as a reference only if it parses as a number of at least 900000000.
            ' The string-to-number comparison is late-bound. Example: "900000123" sets istRef
            ' True, while "12345" and "abc" both leave it False.
            Dim istRef As Boolean = Double.TryParse(schid, tmp)
            If istRef Then

                If schid >= 900000000 Then
                    istRef = True
                Else
                    istRef = False
                End If
            End If
            ' The switch runs only for reference IDs, but MultiServerAtlantisSwitchAccess runs for
            ' every non-empty schid.
            If istRef Then
                MultiServerAtlantisSwitchAtlantis()
            End If
            If m_HostAnwendung = helper.HostProgramm.Atlantis Then
                If istRef Then

                    ' Reference IDs are read from bu_praktikanten on every host. Each branch
                    ' aliases the pr_ columns to the names used for pupils, such as id, name,
                    ' vorname and geburtstag.
                    sql = "select pr_religion_1_id,pr_religion_2_id, pr_sprache_1  , pr_sprache_2 , pr_sprache_3, pr_geburtstag as geburtstag,  pr_telefon_1 as telefon1, pr_email as email1,  pr_id as id,pr_vorname as vorname, pr_name as name, pr_strasse as strasse, pr_ort as ort, pr_plz as plz,pr_hausnr as hausnr ,pr_geschlecht,pr_konfession,PR_AnlageDatum   from bu_praktikanten where pr_id = " & Trim(schid) & ""

                    dt = _ExecQuery.ExecQueryDTAdapter(sql, 0)
                Else
                    sql = "SELECT akt_kl_id as klasse_id,schueler.name_1 as schuelername,schueler.name_1 as Name,schueler.name_2 as vorname,schueler.pu_id as id,schueler.pu_id as schuelerid,adresse.plz,strasse,ort,haus_nr as hausnr, email as email1,tel_1 as telefon1, tel_2 as telefon2 " &
                    "  FROM" & vbTab & " ( schueler INNER JOIN adresse " & vbTab & "ON schueler.id_hauptadresse = adresse.ad_id) where schueler.pu_id = '" & Replace(schid, "'", "''") & "'"
                    dt = _ExecQuery.ExecQueryDTAdapter(sql, 0)

                End If
            ElseIf m_HostAnwendung = helper.HostProgramm.SVP Then
                If istRef Then
                    ' Text(...) turns the unquoted numeric ID into text for the comparison with
                    ' pr_id. The Atlantis branch compares it without conversion, and the Schild
                    ' and fallback branches quote it.
                    sql = "select pr_religion_1_id,pr_religion_2_id, pr_sprache_1  , pr_sprache_2 , pr_sprache_3, pr_geburtstag as geburtstag, pr_telefon_1 as telefon1, pr_email as email1, pr_id as id,pr_vorname as vorname, pr_name as name, pr_strasse as strasse, pr_ort as ort, pr_plz as plz,pr_hausnr as hausnr,pr_geschlecht,pr_konfession,PR_AnlageDatum   from bu_praktikanten where pr_id = Text(" & Trim(schid) & ")"

                    dt = _ExecQuery.ExecQueryDTAdapter(sql, 0)
                Else
                    sql = "select schueler.*, schueler_in_klassen.*, *  from ( schueler_in_klassen INNER JOIN schueler ON schueler_in_klassen.schueler_id = schueler.id) where schueler.id = '" & Replace(Trim(schid), "'", "''") & "'"

                    dt = _ExecQuery.ExecQueryDTAdapter(sql, 0)
                End If

            ElseIf m_HostAnwendung = helper.HostProgramm.ASV Then
                Try
                    If istRef Then
                        sql = "select pr_religion_1_id,pr_religion_2_id, pr_sprache_1  , pr_sprache_2 , pr_sprache_3, pr_geburtstag as geburtstag, pr_telefon_1 as telefon1, pr_email as email1, pr_id as id,pr_vorname as vorname, pr_name as name, pr_strasse as strasse, pr_ort as ort, pr_plz as plz,pr_hausnr as hausnr,pr_geschlecht,pr_konfession,PR_AnlageDatum   from bu_praktikanten where pr_id = Text(" & Trim(schid) & ")"

                        dt = _ExecQuery.ExecQueryDTAdapter(sql, 0)

                    Else
                        'Stamm schueler
                        Dim dtx As DataTable
                        ' Maps the inventory ID (id_inv) to the ASV pupil ID (id_asv). Only the
                        ' first mapping row is used.
                        sql = "select * from bu_sch_id_map  where id_inv='" & Replace(Trim(schid), "'", "''") & "'"
                        dtx = _ExecQuery.ExecQueryDTAdapter(sql, 0)

                        'work arround für viele referenzen auf "id" im sie wird hier mit schid aus id_inv gefuellt (alterwert im inv) 
                        sql = "select svp_klassengruppe.id as klagrpID," &
                                         "svp_schueler_schuljahr.schueler_stamm_id as id " &
                                          " ,svp_schueler_stamm.familienname as name" &
                                          ",svp_schueler_stamm.vornamen as vorname" &
                                           "  ,svp_schueler_stamm.wl_geschlecht_id" &
                                           ",svp_schueler_stamm.wl_staatsangehoerigkeit_id" &
                                           ",svp_schueler_stamm.wl_religionszugehoerigkeit_id" &
                                           ",svp_schueler_stamm.geburtsdatum" &
                                           ",svp_schueler_stamm.bild" &
                                           " from " & schemaASV & "svp_klassengruppe " &
                                           " inner join      " & schemaASV & "svp_schueler_schuljahr    on svp_klassengruppe.id=svp_schueler_schuljahr.klassengruppe_id inner join " & schemaASV & "svp_schueler_stamm on svp_schueler_schuljahr.schueler_stamm_id = svp_schueler_stamm.id          where svp_schueler_stamm.id ='" & dtx.Rows(0)("id_asv") & "'   "


                        ' Runs with 1 as the second argument, like the Schild branch. The map
                        ' lookup above uses 0.
                        dt = _ExecQuery.ExecQueryDTAdapter(sql, 1)
                        ' Overwrites id in the first result row with the inventory schid, so
                        ' callers see the same ID they passed in, not the ASV one. With no mapping
                        ' row or no ASV row, Rows(0) throws, the Catch logs it, and dt stays the
                        ' empty table.
                        dt.Rows(0)("id") = schid
                    End If

                Catch ex As Exception
                    EM.ErrorHandlingSilent(ex, "Fatal: SchuelerId mismatch! #765idi56")
                End Try

            ElseIf m_HostAnwendung = helper.HostProgramm.Schild Then
                Try
                    If istRef Then
                        sql = "select pr_religion_1_id,pr_religion_2_id, pr_sprache_1  , pr_sprache_2 , pr_sprache_3, pr_geburtstag as geburtstag, pr_telefon_1 as telefon1, pr_email as email1, pr_id as id,pr_vorname as vorname, pr_name as name, pr_strasse as strasse, pr_ort as ort, pr_plz as plz,pr_hausnr as hausnr ,pr_geschlecht,pr_konfession ,PR_AnlageDatum   from bu_praktikanten where pr_id = '" & Trim(schid) & "'"

                        dt = _ExecQuery.ExecQueryDTAdapter(sql, 0)
                    Else


                        Dim schildId As Long
                        ' Schild pupil IDs must parse as a Long under invariant culture. Any other
                        ' ID throws, is logged silently, and leaves an empty table.
                        If Not Long.TryParse(Trim(schid), System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, schildId) Then
                            Throw New ArgumentException("SchuelerId ist keine Zahl: " & schid)
                        End If
                        sql = "select * from schueler where id=" & schildId.ToString(System.Globalization.CultureInfo.InvariantCulture)
                        dt = _ExecQuery.ExecQueryDTAdapter(sql, 1)

                    End If


                Catch ex As Exception
                    EM.ErrorHandlingSilent(ex, "Fatal: SchuelerId mismatch! #765idi56")
                End Try
            Else
                ' Standalone, SPlan and any other host use the same statements as SVP, except that
                ' the reference ID is quoted instead of wrapped in Text().
                If istRef Then
                    sql = "select pr_religion_1_id,pr_religion_2_id, pr_sprache_1  , pr_sprache_2 , pr_sprache_3, pr_geburtstag as geburtstag, pr_telefon_1 as telefon1, pr_email as email1, pr_id as id,pr_vorname as vorname, pr_name as name, pr_strasse as strasse, pr_ort as ort, pr_plz as plz,pr_hausnr as hausnr ,pr_geschlecht,pr_konfession ,PR_AnlageDatum   from bu_praktikanten where pr_id = '" & Trim(schid) & "'"

                    dt = _ExecQuery.ExecQueryDTAdapter(sql, 0)
                Else


                    sql = "select schueler.*, schueler_in_klassen.*, *  from ( schueler_in_klassen INNER JOIN schueler ON schueler_in_klassen.schueler_id = schueler.id) where schueler.id = '" & Replace(Trim(schid), "'", "''") & "'"
                    dt = _ExecQuery.ExecQueryDTAdapter(sql, 0)

                End If

            End If


            MultiServerAtlantisSwitchAccess()

            Return dt
        Else
            EM.ErrorHandlingSilent(New Exception, "Keine SchuelerId übergeben!")
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Get Schuelerin Schueler, done for ausweis drucken
    ''' </summary>
    ''' <remarks>ASV Kompatibel </remarks>
    Public Function getDBSchuelerAusweis(ByVal schid As String) As DataTable

        Dim sql As String = ""
        Dim dt As New DataTable

        If Not String.IsNullOrEmpty(schid) Then
            schid = Trim(schid)
            Dim tmp As Double = 0
            Dim istRef As Boolean = Double.TryParse(schid, tmp)
            If istRef Then

                If schid >= 900000000 Then
                    istRef = True
                Else
                    istRef = False
                End If
            End If

            If istRef Then
                MultiServerAtlantisSwitchAtlantis()
            End If

            If m_HostAnwendung = helper.HostProgramm.Atlantis Then
            ElseIf m_HostAnwendung = helper.HostProgramm.SVP Then
            ElseIf m_HostAnwendung = helper.HostProgramm.ASV Then
            ElseIf m_HostAnwendung = helper.HostProgramm.Schild Then
                Try
                    If Not istRef Then
                        ' Matches the Ausweisnummer column, not id, so schid here holds the card
                        ' number.
                        sql = "select * from schueler where  Ausweisnummer ='" & Replace(Trim(schid), "'", "''") & "'"
                        dt = _ExecQuery.ExecQueryDTAdapter(sql, 1)
                    End If


                Catch ex As Exception
                    EM.ErrorHandlingSilent(ex, "Fatal: SchuelerId mismatch! #765idi56")
                End Try
            Else


            End If


            MultiServerAtlantisSwitchAccess()

            Return dt
        Else
            EM.ErrorHandlingSilent(New Exception, "Keine SchuelerId übergeben!")
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Requires exact matches on IdOld, Vorname and Name. Only IdOld is trimmed, so a stray space
    ''' in either name gives no rows.
    ''' </summary>
    Public Function getDBSchuelerStandaloneOldId(IdOld As String, vorname As String, name As String) As DataTable

        Dim sql As String = ""
        sql = "select * from schueler where IdOld = '" & Replace(Trim(IdOld), "'", "''") & "' And Vorname ='" & Replace(vorname, "'", "''") & "' And Name ='" & Replace(name, "'", "''") & "'"
        Return _ExecQuery.ExecQueryDTAdapter(sql, 0)

    End Function

    ''' <summary>
    ''' The IdOld argument is compared against the Id column. The first row is returned only if its
    ''' trimmed vorname and name equal the trimmed arguments. For example, a stored vorname with a
    ''' trailing space still matches.
    ''' </summary>
    Public Function getDBSchuelerStandaloneId(IdOld As String, vorname As String, name As String) As DataTable

        Dim sql As String = ""
        sql = "select * from schueler where Id = '" & Replace(Trim(IdOld), "'", "''") & "'"
        Dim dt = _ExecQuery.ExecQueryDTAdapter(sql, 0)

        ' No row, or a name mismatch on the first row, both give Nothing instead of an empty
        ' table. Callers must test for Nothing.
        If dt.Rows.Count > 0 Then
            If Trim(dt.Rows(0)("vorname").ToString) = Trim(vorname) AndAlso Trim(dt.Rows(0)("name").ToString) = Trim(name) Then
                Return dt
            Else
                Return Nothing
            End If
        Else

            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Overload by argument count. It returns every pupil with this exact first name and surname
    ''' whose IdOld starts with "Inv".
    ''' </summary>
    Public Function getDBSchuelerStandaloneOldId(vorname As String, name As String) As DataTable

        Dim sql As String = ""
        sql = "select * from schueler where IdOld like 'Inv%' and Vorname ='" & Replace(vorname, "'", "''") & "' And Name ='" & Replace(name, "'", "''") & "'"
        Return _ExecQuery.ExecQueryDTAdapter(sql, 0)
    End Function

#End Region
End Class
