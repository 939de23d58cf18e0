' Builds navigator data: the list of students with their class and the list of teachers, each read
' with a query chosen by the host program in m_HostAnwendung, plus two value lists (denominations
' and religion-class participation) that are loaded once and cached in fields. Every query goes
' through _ExecQuery with dbTyp 0 or 1 fixed per host, and failures are reported through
' EM.ErrorHandling instead of being thrown. The religion-participation list must be loaded before
' MapReliUnterrichtDatalistIDBezeichnung runs, because that method reads the cached table directly
' to turn long names into ids.
Imports Microsoft.Office.Interop.Excel
Imports InventoryBibliothek
Imports helper
Imports Entities
Imports InventoryDBLib.Basedata
Imports InventoryDBLib.Basedata.LehrerS
Imports InventoryDBLib.Basedata.SchuelerS
Imports InventoryDBLib.Basedata.KlasseS
Imports InventoryDBLib.Basedata.BasedataLib
Imports InventoryDB.DBInit

''' <summary>
''' Basisdaten
''' </summary>
Partial Public Class Plausibilitaet

    ''' <summary>
    ''' Liefert alle Klassenschüler
    ''' </summary>
    Public Function GetStructureNavigatorKlassenSchueler(ByVal SVPschuljahr_id As String, ByVal AtlantisSJName As String) As DataTable
        ' Created up front so the caller gets an empty table, not Nothing, when the host is
        ' unhandled or the first query fails.
        Dim dtSchuelerklassen As New DataTable
        Try
            Dim strQuery As String = ""

            Select Case m_HostAnwendung
                Case HostProgramm.ASV
                    strQuery = "select  " & _
                                    " svp_klassengruppe.id as klagrpID," & _
                                    "svp_schueler_schuljahr.schueler_stamm_id     ," & _
                                    "svp_schueler_stamm.familienname as name,svp_schueler_stamm.vornamen as vorname  ," & _
                                    "svp_schueler_stamm.wl_geschlecht_id,svp_schueler_stamm.wl_staatsangehoerigkeit_id," & _
                                    "svp_schueler_stamm.wl_religionszugehoerigkeit_id,svp_schueler_stamm.geburtsdatum,svp_schueler_stamm.bild " & _
                                "from " & schemaASV & "svp_klassengruppe inner join   " & _
                                    "    " & schemaASV & "svp_schueler_schuljahr    on svp_klassengruppe.id=svp_schueler_schuljahr.klassengruppe_id         inner join   " & schemaASV & "svp_schueler_stamm on svp_schueler_schuljahr.schueler_stamm_id = svp_schueler_stamm.id         ORDER BY  svp_schueler_stamm.familienname,svp_schueler_stamm.vornamen  "
                    ' Reads every student with its class group across all school years; the
                    ' school-year filter applies only to the class-name query below.
                    dtSchuelerklassen = _ExecQuery.ExecQueryDTAdapter(strQuery, 1)
                    ' Added empty so the class name can be filled in later; students whose class
                    ' group is not in the requested year keep DBNull here.
                    dtSchuelerklassen.Columns.Add("BezeichnungKL")
                    Dim strQueryKlasse As String = " SELECT svp_klassengruppe.id as klagruID, svp_klasse.id as klid,klassenname as bezeichnung FROM " & schemaASV & "svp_klasse  " & _
                                 " inner join  " & schemaASV & "svp_klassengruppe on   svp_klasse.id =   svp_klassengruppe.klasse_id  " & _
                                 "  Where svp_klasse.schule_schuljahr_id = '" & Replace(SVPschuljahr_id, "'", "''") & "'  " & _
                                   " ORDER BY svp_klasse.klassenname"
                    Dim dtKlassen As DataTable = _ExecQuery.ExecQueryDTAdapter(strQueryKlasse, 1)
                    ' Matches each student's class group to a class row: a student with klagrpID 7
                    ' takes the bezeichnung of the class row whose klagruID is 7. Column lookups
                    ' ignore case, so klagrpid finds klagrpID. Exit For stops at the first match,
                    ' so a class group listed twice gets the first class in name order.
                    For Each KSchueler As DataRow In dtSchuelerklassen.Rows
                        For Each Klasse As DataRow In dtKlassen.Rows
                            If KSchueler("klagrpid") = Klasse("klagruid") Then
                                KSchueler("BezeichnungKL") = Klasse("bezeichnung")
                                Exit For
                            End If
                        Next
                    Next
                Case HostProgramm.SVP
                    ' The school-year id goes into the SQL without quotes, so it must be numeric
                    ' text. Class types 25 through 31 are left out: klassenart_id 24 or 32 passes,
                    ' but 25 and 31 do not.
                    strQuery = "SELECT klassen.id,klassen.klassenart_id,klassen.schuljahr_id,klassen.bezeichnung,klassen.kurz_bezeichnung," & _
                        "schueler.id,schueler.name,schueler.vorname,schueler.hausnr,schueler.geburtstag,schueler.ort,schueler.plz,schueler.strasse," & _
                        "schueler.telefon1,schueler.geschlecht,schueler.religion_id,schueler_in_klassen.fremdsprache4_id," & _
                        "schueler_in_klassen.fremdsprache3_id,schueler_in_klassen.fremdsprache2_id,schueler_in_klassen.fremdsprache1_id," & _
                        "schueler_in_klassen.teilnahme_ru_hj_1,schueler_in_klassen.teilnahme_ru_hj_2,schueler_in_klassen.schueler_id," & _
                        "schueler_in_klassen.klasse_id ,schueler.email1 " & _
                         "FROM public.schueler_in_klassen schueler_in_klassen " & _
                         "INNER JOIN public.schueler schueler ON schueler_in_klassen.schueler_id = schueler.id " & _
                         "INNER JOIN public.klassen klassen ON klassen.id = schueler_in_klassen.klasse_id " & _
                         "Where klassen.schuljahr_id = " & SVPschuljahr_id & " and (klassenart_id < 25 or klassenart_id > 31) " & _
                         "ORDER BY klassen.bezeichnung,schueler.name"
                    dtSchuelerklassen = _ExecQuery.ExecQueryDTAdapter(strQuery, 0)
                Case HostProgramm.Standalone
                    ' Same query as the SPlan branch, with no school-year filter.
                    strQuery = "SELECT schueler.*, schueler_in_klassen.*, klassen.*, * FROM (schueler_in_klassen INNER JOIN klassen ON schueler_in_klassen.klasse_id = klassen.id) INNER JOIN schueler ON schueler_in_klassen.schueler_id = schueler.id order by klassen.bezeichnung,schueler.name;"
                    dtSchuelerklassen = _ExecQuery.ExecQueryDTAdapter(strQuery, 0)

                Case HostProgramm.Schild
                    ' Aliases Klasse to bezeichnungKL and id to schueler_stamm_id, the same column
                    ' names the ASV branch produces, and reads through dbTyp 1 like ASV.
                    strQuery = "  Select Klasse As bezeichnungKL,  id as schueler_stamm_id, Name,Vorname from schueler where    " & _
                         "AktSchuljahr=" & SVPschuljahr_id & "   order by Klasse, schueler.name,schueler.vorname;"
                    dtSchuelerklassen = _ExecQuery.ExecQueryDTAdapter(strQuery, 1)
                Case HostProgramm.SPlan
                    strQuery = "SELECT schueler.*, schueler_in_klassen.*, klassen.*, * FROM (schueler_in_klassen INNER JOIN klassen ON schueler_in_klassen.klasse_id = klassen.id) INNER JOIN schueler ON schueler_in_klassen.schueler_id = schueler.id order by klassen.bezeichnung,schueler.name;"
                    dtSchuelerklassen = _ExecQuery.ExecQueryDTAdapter(strQuery, 0)

                Case HostProgramm.Atlantis
                    ' Filters by school-year name, not id, using LIKE with quotes doubled, so % or
                    ' _ in AtlantisSJName act as wildcards. The inner join to adresse drops
                    ' students who have no main address.
                    strQuery = "  " & _
                "select schueler.name_1 as name,schueler.name_2 as vorname,schueler.pu_id as schueler_id ,vorgang_schuljahr," & _
                "schue_sj.pu_id,klasse.kl_id as klasse_id,klasse.klasse as bezeichnung ,s_geschl as geschlecht," & _
                "dat_geburt as geburtstag,plz,strasse,ort,haus_nr as hausnr,email as email1,tel_1 as telefon1, tel_2 as telefon2 " & _
                "from schue_sj inner join klasse on klasse.kl_id = schue_sj.kl_id " & _
                "inner join schueler on schueler.pu_id = schue_sj.pu_id" & _
                " INNER JOIN adresse 	ON schueler.id_hauptadresse = adresse.ad_id  " & _
                             "where schue_sj.vorgang_schuljahr like '" & Replace(AtlantisSJName, "'", "''") & "' order by klasse.klasse, schueler.name_1, schueler.name_2"

                    dtSchuelerklassen = _ExecQuery.ExecQueryDTAdapter(strQuery, 0)

                Case Else
                    ' An unhandled host is reported, and the empty table created at the start is
                    ' returned.
                    EM.ErrorHandling(New Exception, "Init_NavigatorDB:nichts implementiert Fehler")
            End Select

        Catch ex As Exception
            ' Errors are reported, not rethrown; whatever the table holds at that point is still
            ' returned.
            EM.ErrorHandling(ex, "Ihr Schulverwaltungsprogramm ist wahrscheinlich nicht auf dem aktuellsten Stand.")

        End Try

        Return dtSchuelerklassen
    End Function

    ''' <summary>
    ''' Only the SVP branch reads the passed Schuljahr, through its Id, and only SVP drops teachers
    ''' flagged ehemalig. An exception yields Nothing, while an unhandled host yields an empty
    ''' table, so callers must handle both.
    ''' </summary>
    Public Function GetStructureNavigatorLehrer(ByVal SVPschuljahr_id As InventoryBibliothek.Schuljahr) As DataTable

        Try
            Dim strQuery As String = ""
            Dim dtLehrer As New DataTable
            Select Case m_HostAnwendung
                Case HostProgramm.ASV

                    strQuery = "SELECT " & _
                        " svp_lehrer_stamm.listenname as  lehrerkz, " & _
                        " svp_lehrer_stamm.geburtsdatum as geburtstag , " & _
                        "svp_lehrer_stamm.vornamen as vorname,svp_lehrer_stamm.familienname as name," & _
                        "svp_lehrer_schuljahr.lehrer_stamm_id as id,svp_lehrer_schuljahr.schuljahr_id ,svp_lehrer_stamm.anschrift_id, " & _
                        "svp_anschrift.strasse as strasse,svp_anschrift.postleitzahl as plz ,svp_anschrift.ortsbezeichnung  as  ort,svp_anschrift.nummer   as hausnr " & _
                        "FROM " & schemaASV & "svp_lehrer_schuljahr svp_lehrer_schuljahr " & _
                        "	INNER JOIN " & schemaASV & "svp_lehrer_stamm svp_lehrer_stamm ON svp_lehrer_schuljahr.lehrer_stamm_id = svp_lehrer_stamm.id " & _
                        "  INNER JOIN   " & schemaASV & "svp_anschrift  ON svp_lehrer_stamm.anschrift_id=  svp_anschrift.id  " & _
                        " order by svp_lehrer_stamm.familienname,svp_lehrer_stamm.vornamen "
                    ' No school-year filter here, so a teacher appears once per
                    ' svp_lehrer_schuljahr row; the inner join to svp_anschrift drops teachers
                    ' without an address record.
                    dtLehrer = _ExecQuery.ExecQueryDTAdapter(strQuery, 1)
                Case HostProgramm.SVP

                    strQuery = "SELECT Lehrer.ehemalig,lehrer.id,lehrer.id as lehrerkz,lehrer.namenskuerzel,lehrer.personalnummer,lehrer.name,lehrer.vorname,lehrer.strasse,lehrer.hausnr,lehrer.geburtstag,lehrer.plz,lehrer.ort,lehrer.email1, lehrer.telefon1,lehrer.telefon2,lehrer_in_schuljahren.lehrer_id,lehrer_in_schuljahren.schuljahr_id FROM	public.lehrer_in_schuljahren lehrer_in_schuljahren 	INNER JOIN public.lehrer lehrer ON lehrer_in_schuljahren.lehrer_id = lehrer.id WHERE(lehrer_in_schuljahren.schuljahr_id =" & SVPschuljahr_id.Id & " AND Lehrer.ehemalig='0') order by lehrer.name,lehrer.vorname"
                    dtLehrer = _ExecQuery.ExecQueryDTAdapter(strQuery, 0)

                Case HostProgramm.Standalone

                    strQuery = "select * from lehrer order by name,vorname"
                    dtLehrer = _ExecQuery.ExecQueryDTAdapter(strQuery, 0)


                Case HostProgramm.SPlan

                    strQuery = "select * from lehrer order by name,vorname"
                    dtLehrer = _ExecQuery.ExecQueryDTAdapter(strQuery, 0)

                Case HostProgramm.Atlantis

                    strQuery = "SELECT " &
                        " lehrer.name_1 as name,lehrer.name_2 as vorname,lehrer.le_id as id,le_kuerzel as namenskuerzel," &
                        "s_geschl as geschlecht, " &
                        "dat_geburt as geburtstag,plz,strasse,ort,haus_nr as hausnr, " &
                        "email as email1,tel_1 as telefon1, tel_2 as telefon2 " &
                        "FROM	lehrer 	" &
                        "INNER JOIN adresse 	ON id_hauptadresse = ad_id order by lehrer.name_1,lehrer.name_2"
                    dtLehrer = _ExecQuery.ExecQueryDTAdapter(strQuery, 0)
                Case HostProgramm.Schild
                    ' The inner join on PLZ drops teachers whose postcode has no K_Ort entry; Ort
                    ' is taken from that table.
                    strQuery = "SELECT K_Lehrer.Nachname AS name, K_Lehrer.Vorname, K_Lehrer.id, K_Lehrer.kuerzel AS namenskuerzel, K_Lehrer.geschlecht, K_Lehrer.Geburtsdatum AS geburtstag, K_Lehrer.PLZ, K_Lehrer.Strasse, K_Lehrer.Email AS email1, K_Lehrer.Tel AS telefon1, K_Lehrer.Sichtbar, K_Ort.Bezeichnung as Ort FROM K_Lehrer INNER JOIN K_Ort ON K_Lehrer.PLZ = K_Ort.PLZ ORDER BY K_Lehrer.Nachname, K_Lehrer.Vorname;"
                    dtLehrer = _ExecQuery.ExecQueryDTAdapter(strQuery, 1)

                Case Else
                    EM.ErrorHandling(New Exception, "Init_NavigatorDB:nichts implementiert Fehler")
            End Select
            Return dtLehrer
        Catch ex As Exception
            EM.ErrorHandling(ex, "Das Lehreridentifikationsfile wurde nicht gefunden." & vbNewLine & ex.Message)
        End Try
        Return Nothing
    End Function

    Public Function getWertelisteKonfessionen() As DataTable

        ' Loaded only while the field is Nothing, so later calls reuse the cached table; if a load
        ' returns Nothing, the next call tries again.
        If m_dtSVP_Werteliste26 Is Nothing Then
            If m_HostAnwendung = HostProgramm.Atlantis Or m_HostAnwendung = HostProgramm.ASV Then
                Dim ds = New DataSet()
                ' Atlantis and ASV read the list from an XML file under the install path and use
                ' its first table.
                ds.ReadXml(m_AppInstallPath + "\Listen\wl_Konfessionen.xml")
                m_dtSVP_Werteliste26 = ds.Tables(0)
            ElseIf m_HostAnwendung = HostProgramm.Schild Then
                m_dtSVP_Werteliste26 = _ExecQuery.ExecQueryDTAdapter("select * from K_Religion ", 1)
            Else

                ' All remaining hosts read value type 26 from svp_werteliste through dbTyp 0.
                m_dtSVP_Werteliste26 = _ExecQuery.ExecQueryDTAdapter("select * from svp_werteliste where wl_wt_werte_typ_id =26", 0)
            End If


        End If
        Return m_dtSVP_Werteliste26
    End Function
    Public Function GetWertelisteRegligionsunterricht() As DataTable

        If m_dtSVP_Werteliste33 Is Nothing Then
            If m_HostAnwendung = HostProgramm.Atlantis Then
                Dim ds = New DataSet()
                ds.ReadXml(m_AppInstallPath + "\Listen\wl_Nummer33.xml")
                m_dtSVP_Werteliste33 = ds.Tables(0)
            ElseIf m_HostAnwendung = HostProgramm.ASV Then
                ' ASV columns are renamed to bezeichnung, id, wl_kuerzel and wl_lang_bezeichnung,
                ' so the mapping method can read the ASV table with the same column names as the
                ' SVP one.
                m_dtSVP_Werteliste33 = _ExecQuery.ExecQueryDTAdapter("Select anzeigeform as bezeichnung, id, kurzform  as wl_kuerzel,langform  as wl_lang_bezeichnung From " & schemaASV & "svp_wl_teilnahme_religion_ethik  ", 1)
            Else
                ' All remaining hosts, including SVP, SPlan and Standalone, read value type 33
                ' through ExecQueryDTAdapterSilent.
                m_dtSVP_Werteliste33 = _ExecQuery.ExecQueryDTAdapterSilent("Select * From SVP_werteliste where wl_wt_werte_typ_id = 33", 0)
            End If
        End If
        Return m_dtSVP_Werteliste33
    End Function

    ''' <summary>
    ''' Replaces each half-year value in place when it equals a list entry's name, writing that
    ''' row's id as text. SVP and ASV compare against wl_lang_bezeichnung, while SPlan and
    ''' Standalone compare against Bezeichnung. For example, an HJ1 value equal to the name in the
    ''' row with id 4 becomes "4". Values without a match, and all values for other hosts, stay
    ''' unchanged. m_dtSVP_Werteliste33 must already be loaded.
    ''' </summary>
    Private Sub MapReliUnterrichtDatalistIDBezeichnung(ByRef PR_Reli_HJ1 As String, ByRef PR_Reli_HJ2 As String)

        If HostProgramm.SVP = m_HostAnwendung Or m_HostAnwendung = HostProgramm.ASV Then
            For Each metaReliRow As DataRow In m_dtSVP_Werteliste33.Rows
                If PR_Reli_HJ1 = metaReliRow("wl_lang_bezeichnung").ToString Then
                    PR_Reli_HJ1 = metaReliRow("id").ToString
                End If
                If PR_Reli_HJ2 = metaReliRow("wl_lang_bezeichnung").ToString Then
                    PR_Reli_HJ2 = metaReliRow("id").ToString
                End If
            Next
        ElseIf HostProgramm.SPlan = m_HostAnwendung Or HostProgramm.Standalone = m_HostAnwendung Then
            For Each metaReliRow As DataRow In m_dtSVP_Werteliste33.Rows
                If PR_Reli_HJ1 = metaReliRow("Bezeichnung").ToString Then
                    PR_Reli_HJ1 = metaReliRow("id").ToString
                End If
                If PR_Reli_HJ2 = metaReliRow("Bezeichnung").ToString Then
                    PR_Reli_HJ2 = metaReliRow("id").ToString
                End If
            Next
        Else

        End If
    End Sub

    ''' <summary>
    ''' Reduces a long gender word to one letter: "weiblich" gives W, "unbekannt" gives U, and
    ''' anything else, including an empty string or Nothing, gives M. The argument is passed ByRef
    ''' but is not changed.
    ''' </summary>
    Private Function MapGeschlechtWeiblichAufW(ByRef geschlecht As String) As String
        Dim geschlechtKurz As String

        If geschlecht = "weiblich" Then
            geschlechtKurz = "W"
        ElseIf geschlecht = "unbekannt" Then
            geschlechtKurz = "U"
        Else
            geschlechtKurz = "M"
        End If

        Return geschlechtKurz
    End Function


End Class
