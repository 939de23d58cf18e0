' Fills the tables of a DataSet that combit List & Label reports print from: SubjDaten holds
' header rows (school, class, pupil) and UEAP holds one detail row per person or item. Each method
' reads people either from a class entity's Personen list (when the host is ASV) or from a
' DataTable returned by m_Plausi, and numbers its rows with a running index that starts at 1.
' Several methods expect SubjDaten row 0 to already hold the school's name and address. The
' lending-list and Lernmittel methods instead create one header per pupil, keyed by SD_ID and
' SD_KLA_ID. GetDataForPrintLeihKaufListe and MapPrintDataSchuelerToPrintDataset then attach
' detail rows to those keys.
Imports System.Data.OleDb
Imports System.IO
Imports System.Runtime.InteropServices
Imports combit.Reporting
Imports InventoryBibliothek
Imports Npgsql

Partial Public Class APT_LLPrintExec


    ''' <summary>
    ''' Builds the lending and purchase list for the selected group or class. For each member it
    ''' adds one SubjDaten header whose SD_ID and SD_KLA_ID both equal the running index, then calls
    ''' GetDataForPrintLeihKaufListe with that same index. It returns False for any other selection
    ''' type or on the first exception, and rows added before the failure stay in ds.
    ''' </summary>
    Private Function GetDataForPrintLeihKauflisteStarter(ByRef ds As DataSet, ByVal listPakete As List(Of Entities.Paket),
                                   ByVal aktuelleKla As Entities.MetaKlasse) As Boolean
        ' The check compares exact runtime types with Is, so a type derived from Gruppe or Klasse
        ' matches neither branch and falls to the message in the Else.
        If aktuelleKla.GetType Is GetType(Entities.Gruppe) Then
            Try
                Dim rowInstance As DataRow
                Dim dtInstance As DataTable
                Dim newRow As DataRow
                Dim dt As DataTable
                Dim index As Integer
                index = 1

                ' Group members come with personal data; the surname column here is "name", not
                ' "schuelername" as in the class query.
                dt = m_Plausi.getDB_bu_gruppe_personInclPersData(aktuelleKla.Id)

                ' Removes the template header row before adding one header per person. If
                ' SubjDaten is empty, RemoveAt throws, which ends in the Catch and returns False.
                ds.Tables("SubjDaten").Rows.RemoveAt(0)

                For Each rowInstance In dt.Rows

                    newRow = ds.Tables("SubjDaten").NewRow()
                    newRow("Klassenbezeichnung") = aktuelleKla.Bezeichnung
                    newRow("SubjVorname") = rowInstance("vorname").ToString
                    newRow("SubjNachname") = rowInstance("name").ToString

                    dtInstance = ds.Tables("SubjDaten")
                    ' InitSchuldatenDruck runs before the keys are set and before the row is
                    ' added. Any value it puts into SD_ID or SD_KLA_ID is overwritten by the next
                    ' two assignments.
                    InitSchuldatenDruck(dtInstance, newRow)

                    ' Both keys take the running index, so the first person gets 1/1 and the
                    ' second gets 2/2. Each person is therefore a header of their own.
                    newRow("SD_ID") = index
                    newRow("SD_KLA_ID") = index
                    ds.Tables("SubjDaten").Rows.Add(newRow)
                    ' AcceptChanges marks every row in every table of ds as unchanged. Only the
                    ' group branch calls it.
                    ds.AcceptChanges()

                    'Print UESCORRECT
                    GetDataForPrintLeihKaufListe(ds, listPakete, index)
                    'UESCORRECT
                    If ds.Tables("UEAP").Rows.Count <> 0 Then
                        ' Only the last UEAP row gets this person's names, since it is taken to be
                        ' the row just produced for this index. When UEAP is empty nothing is
                        ' written.
                        ds.Tables("UEAP").Rows(ds.Tables("UEAP").Rows.Count - 1)("Vorname") = rowInstance("vorname").ToString
                        ds.Tables("UEAP").Rows(ds.Tables("UEAP").Rows.Count - 1)("Nachname") = rowInstance("name").ToString
                    End If
                    index = index + 1
                Next rowInstance
            Catch ex As Exception
                ' One failing member aborts the whole loop and makes the method return False.
                m_Plausi.EM.ErrorHandling(ex, "LL GetDataForPrintLeihKauflisteStarter objGruppe")
                Return False
            End Try

        ElseIf aktuelleKla.GetType Is GetType(Entities.Klasse) Then
            Try

                Dim rowInstance As DataRow
                Dim dtInstance As DataTable
                Dim newRow As DataRow
                Dim index As Integer
                Dim dt As DataTable
                index = 1
                ' Class pupils come from the database; the surname column is "schuelername".
                dt = m_Plausi.getDB_klassenmitschueler(aktuelleKla.Id)


                ds.Tables("SubjDaten").Rows.RemoveAt(0)

                ' With the ASV host the pupils are read from the entity's Personen list and dt is
                ' not read. The same header-and-list steps run as in the database branch.
                If m_Plausi.m_HostAnwendung = helper.HostProgramm.ASV Then
                    For Each persTemp In aktuelleKla.Personen
                        newRow = ds.Tables("SubjDaten").NewRow()
                        newRow("Klassenbezeichnung") = aktuelleKla.Bezeichnung
                        newRow("SubjVorname") = persTemp.Vorname
                        newRow("SubjNachname") = persTemp.Name

                        dtInstance = ds.Tables("SubjDaten")
                        InitSchuldatenDruck(dtInstance, newRow)

                        newRow("SD_ID") = index
                        newRow("SD_KLA_ID") = index
                        ds.Tables("SubjDaten").Rows.Add(newRow)


                        'Print UESCORRECT
                        GetDataForPrintLeihKaufListe(ds, listPakete, index)
                        'UESCORRECT
                        If ds.Tables("UEAP").Rows.Count <> 0 Then
                            ds.Tables("UEAP").Rows(ds.Tables("UEAP").Rows.Count - 1)("Vorname") = persTemp.Vorname
                            ds.Tables("UEAP").Rows(ds.Tables("UEAP").Rows.Count - 1)("Nachname") = persTemp.Name
                        End If
                        index = index + 1
                    Next
                Else
                    For Each rowInstance In dt.Rows
                        newRow = ds.Tables("SubjDaten").NewRow()
                        newRow("Klassenbezeichnung") = aktuelleKla.Bezeichnung
                        newRow("SubjVorname") = rowInstance("vorname").ToString
                        newRow("SubjNachname") = rowInstance("schuelername").ToString

                        dtInstance = ds.Tables("SubjDaten")
                        InitSchuldatenDruck(dtInstance, newRow)

                        newRow("SD_ID") = index
                        newRow("SD_KLA_ID") = index
                        ds.Tables("SubjDaten").Rows.Add(newRow)


                        'Print UESCORRECT
                        GetDataForPrintLeihKaufListe(ds, listPakete, index)
                        'UESCORRECT
                        If ds.Tables("UEAP").Rows.Count <> 0 Then
                            ds.Tables("UEAP").Rows(ds.Tables("UEAP").Rows.Count - 1)("Vorname") = rowInstance("vorname").ToString
                            ds.Tables("UEAP").Rows(ds.Tables("UEAP").Rows.Count - 1)("Nachname") = rowInstance("schuelername").ToString
                        End If
                        index = index + 1

                    Next rowInstance
                End If
            Catch ex As Exception
                m_Plausi.EM.ErrorHandling(ex, "LL GetDataForPrintLeihKauflisteStarter objKlasse:")
                Return False
            End Try
        Else
            ' Neither exact type matched, so ds is left as it was and False is returned.
            MessageBox.Show("Bitte wählen Sie im Navigator eine Klasse/Gruppe aus.")
            Return False
        End If


        Return True
    End Function

    ''' <summary>
    ''' Produces one ID-card row in UEAP per pupil of the class. Each row copies the school name and
    ''' address from SubjDaten row 0 and adds the birth date, photo path, contact data and barcode.
    ''' The first per-pupil exception returns False, and cards added before it remain in UEAP.
    ''' </summary>
    Private Function GetDataForPrintSchuelerAusweis(ByRef ds As DataSet, obj As Entities.MetaKlasse) As Boolean
        Try
            Dim aktKlasse = obj


            ds.Tables("SubjDaten").Rows(0)("Klassenbezeichnung") = aktKlasse.Bezeichnung
            ' The teacher column is fixed to "-" for this report.
            ds.Tables("SubjDaten").Rows(0)("Klassenlehrer") = "-"

            Dim dr As DataRow
            Dim index As Integer
            Dim dt As DataTable
            index = 1
            dt = m_Plausi.getDB_klassenmitschueler(aktKlasse.Id)

            If m_Plausi.m_HostAnwendung = helper.HostProgramm.ASV Then
                For Each persTemp In obj.Personen
                    Try
                        Dim drAusweis = ds.Tables("UEAP").NewRow()
                        drAusweis("Def1") = ds.Tables("SubjDaten").Rows(0)("Schulname").ToString
                        ' Def2 joins the school address as "street - postcode town", for example
                        ' "Street 1 - 12345 Town".
                        drAusweis("Def2") = ds.Tables("SubjDaten").Rows(0)("strasse").ToString + " - " +
                                ds.Tables("SubjDaten").Rows(0)("PLZ").ToString + " " +
                                ds.Tables("SubjDaten").Rows(0)("ort").ToString
                        Try
                            Dim dtTemp As Date = persTemp.GebDat
                            ' Integer.ToString(0) uses the format "0", so there is no zero
                            ' padding. Day 5 and month 3 give "5.3." followed by the four-digit
                            ' year.
                            drAusweis("Def4") = dtTemp.Day.ToString(0) + "." + dtTemp.Month.ToString(0) + "." + dtTemp.Year.ToString
                        Catch exGedDat As Exception
                            drAusweis("Def4") = String.Empty
                        End Try

                        ' The photo is looked up as <m_AllUser>\PicsP\<Id>.jpg. If the file is
                        ' absent, the path to ll.ico in the install folder is stored instead, so
                        ' Def3 always holds a file path.
                        If System.IO.File.Exists(m_Plausi.m_AllUser + "\PicsP\" + persTemp.Id + ".jpg") = True Then
                            drAusweis("Def3") = m_Plausi.m_AllUser + "\PicsP\" + persTemp.Id + ".jpg"
                        Else
                            drAusweis("Def3") = _appInstallPath & "\ll.ico"
                        End If

                        drAusweis("Nummer") = index
                        drAusweis("Vorname") = persTemp.Vorname
                        drAusweis("Nachname") = persTemp.Name
                        drAusweis("Strasse") = persTemp.Strasse + " " + persTemp.HausNr
                        drAusweis("PLZ") = persTemp.PLZ
                        drAusweis("ort") = persTemp.Ort
                        drAusweis("Telefon") = persTemp.Telefon
                        drAusweis("EMail") = persTemp.eMail
                        ' The guarantee date is the current time plus 12 months, formatted with
                        ' the current culture's default date-time format.
                        drAusweis("GarantieBis") = Now.AddMonths(12).ToString
                        ' Barcode and BarcodeNum get the identical text: "S" followed by what
                        ' hlpMake10Null returns for the pupil's Id.
                        drAusweis("Barcode") = "S" + helper.hlpMake10Null(persTemp.Id)
                        drAusweis("BarcodeNum") = "S" + helper.hlpMake10Null(persTemp.Id)
                        drAusweis("Lernmittel") = "nicht vorhanden"
                        ds.Tables("UEAP").Rows.Add(drAusweis)


                        index = index + 1
                    Catch ex As Exception
                        m_Plausi.EM.ErrorHandling(ex, "GetDataForPrintSchuelerAusweis" + ex.Message)
                        Return False
                    End Try
                Next
            Else
                For Each dr In dt.Rows
                    Try
                        Dim drAusweis = ds.Tables("UEAP").NewRow()
                        drAusweis("Def1") = ds.Tables("SubjDaten").Rows(0)("Schulname").ToString
                        drAusweis("Def2") = ds.Tables("SubjDaten").Rows(0)("strasse").ToString + " - " +
                                ds.Tables("SubjDaten").Rows(0)("PLZ").ToString + " " +
                                ds.Tables("SubjDaten").Rows(0)("ort").ToString
                        Try
                            ' CDate parses the text according to the current culture. A DBNull
                            ' value becomes "", which fails to parse and falls to the empty Def4
                            ' below.
                            Dim dtTemp As Date = CDate(dr("geburtstag").ToString)
                            drAusweis("Def4") = dtTemp.Day.ToString(0) + "." + dtTemp.Month.ToString(0) + "." + dtTemp.Year.ToString
                        Catch exGedDat As Exception
                            drAusweis("Def4") = String.Empty
                        End Try


                        If System.IO.File.Exists(m_Plausi.m_AllUser + "\PicsP\" + dr("SchuelerId").ToString + ".jpg") = True Then
                            drAusweis("Def3") = m_Plausi.m_AllUser + "\PicsP\" + dr("SchuelerId").ToString + ".jpg"
                        Else
                            drAusweis("Def3") = _appInstallPath & "\ll.ico"
                        End If


                        drAusweis("Nummer") = index
                        drAusweis("Vorname") = dr("Vorname").ToString
                        drAusweis("Nachname") = dr("SchuelerName").ToString

                        ' Different queries return different column sets, so each optional column
                        ' is tested before use. hausnr is appended only when present, and ortabk,
                        ' telefon1 and email1 stand in when ort, telefon and EMail are missing.
                        If dr.Table.Columns.Contains("hausnr") = True Then
                            drAusweis("Strasse") = dr("strasse").ToString + " " + dr("hausnr").ToString
                        Else
                            drAusweis("Strasse") = dr("strasse").ToString
                        End If
                        drAusweis("PLZ") = dr("plz").ToString

                        If dr.Table.Columns.Contains("ort") = True Then
                            drAusweis("ort") = dr("ort").ToString
                        Else
                            drAusweis("ort") = dr("ortabk").ToString
                        End If

                        If dr.Table.Columns.Contains("telefon") = True Then
                            drAusweis("Telefon") = dr("telefon").ToString
                        Else
                            drAusweis("Telefon") = dr("telefon1").ToString
                        End If

                        If dr.Table.Columns.Contains("EMail") = True Then
                            drAusweis("EMail") = dr("EMail").ToString
                        Else
                            drAusweis("EMail") = dr("email1").ToString
                        End If

                        drAusweis("GarantieBis") = Now.AddMonths(12).ToString

                        Try
                            ' Only the SVP host fills Religionsteilnehmer, and it uses the value
                            ' of getDBNationality for staat_id. A failure, such as a DBNull that
                            ' CInt cannot convert, is ignored and leaves the column unset.
                            Select Case m_Plausi.m_HostAnwendung
                                Case helper.HostProgramm.SVP
                                    drAusweis("Religionsteilnehmer") = m_Plausi.getDBNationality(CInt(dr("staat_id")))
                            End Select
                        Catch exRel As Exception
                        End Try

                        drAusweis("Barcode") = "S" + helper.hlpMake10Null(dr("SchuelerId").ToString)
                        drAusweis("BarcodeNum") = "S" + helper.hlpMake10Null(dr("SchuelerId").ToString)
                        drAusweis("Lernmittel") = "nicht vorhanden"
                        ds.Tables("UEAP").Rows.Add(drAusweis)
                        index = index + 1
                    Catch ex As Exception
                        m_Plausi.EM.ErrorHandling(ex, "GetDataForPrintSchuelerAusweis" + ex.Message)
                        Return False
                    End Try
                Next dr
            End If
        Catch ex As Exception
            ' Any failure outside the per-pupil handler, for example a missing row 0 in SubjDaten,
            ' is shown with the selection hint and logged.
            MessageBox.Show("Bitte wählen Sie im Navigator eine Klasse aus." & vbCrLf & ex.Message)
            m_Plausi.EM.ErrorHandlingSilent(ex, "")
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Lists every record returned by GetDB_BU_Praktikanten_ALLE as one UEAP row. A failing record
    ''' is passed to ErrorHandling and skipped. Because index advances only after a successful Add,
    ''' Nummer stays gap-free, with 1, 2, 3 even if a record in between fails.
    ''' </summary>
    Public Sub GetDataForPrintPraktikanten(ByRef ds As DataSet)
        Dim dr As DataRow
        Dim index As Integer
        index = 1
        For Each dr In m_Plausi.GetDB_BU_Praktikanten_ALLE.Rows
            Try
                Dim newRow As DataRow
                newRow = ds.Tables("UEAP").NewRow
                newRow("Nummer") = index
                newRow("Vorname") = dr("PR_VORNAME").ToString
                newRow("Nachname") = dr("PR_NAME").ToString
                newRow("PLZ") = dr("PR_PLZ").ToString
                newRow("STRASSE") = dr("PR_STRASSE").ToString
                newRow("ORT") = dr("PR_ORT").ToString
                newRow("EMAIL") = dr("PR_EMAIL").ToString
                newRow("TELEFON") = dr("PR_TELEFON_1").ToString
                ' The same "S"-prefixed text goes into both barcode columns, built from PR_ID.
                newRow("Barcode") = "S" + helper.hlpMake10Null(dr("PR_ID").ToString)
                newRow("BarcodeNum") = "S" + helper.hlpMake10Null(dr("PR_ID").ToString)
                newRow("Sprachen") = dr("PR_SPRACHE_1").ToString
                ' Religionsteilnehmer receives the religion id as text, not a resolved name.
                newRow("Religionsteilnehmer") = dr("PR_RELIGION_1_ID").ToString
                newRow("Lernmittel") = "nicht vorhanden"
                ds.Tables("UEAP").Rows.Add(newRow)
                index = index + 1
            Catch ex As Exception
                m_Plausi.EM.ErrorHandling(ex, "GetDataForPrintSchueler" + vbCrLf + ex.Message)
            End Try
        Next dr
    End Sub

    ''' <summary>
    ''' Prints a class list: the class label and the teacher text go into SubjDaten row 0, and then
    ''' there is one UEAP row per pupil. A pupil that fails is reported and skipped, and the
    ''' numbering stays contiguous because index moves only after Add.
    ''' </summary>
    Public Sub GetDataForPrintKlasse(ByRef ds As DataSet, ByVal kla As Entities.Klasse)
        Try

            Try
                ds.Tables("SubjDaten").Rows(0)("Klassenbezeichnung") = kla.Bezeichnung
                ' The teacher text reads "Kuerzel, Name, Vorname". Any failure here is swallowed,
                ' for example a class without a teacher or a missing row 0, and the header fields
                ' are simply left as they were.
                ds.Tables("SubjDaten").Rows(0)("Klassenlehrer") = kla.Klassenlehrer.Kuerzel + ", " + kla.Klassenlehrer.Name + ", " + kla.Klassenlehrer.Vorname
            Catch secEx As Exception
            End Try

            Dim dr As DataRow
            Dim index As Integer
            index = 1

            ' ASV rows carry only names and barcode. Sprachen is filled only in the database
            ' branch.
            If m_Plausi.m_HostAnwendung = helper.HostProgramm.ASV Then
                For Each persTemp In kla.Personen
                    Try
                        Dim newRow As DataRow
                        newRow = ds.Tables("UEAP").NewRow
                        newRow("Nummer") = index
                        newRow("Vorname") = persTemp.Vorname
                        newRow("Nachname") = persTemp.Name
                        newRow("Barcode") = "S" + helper.hlpMake10Null(persTemp.Id)
                        newRow("BarcodeNum") = "S" + helper.hlpMake10Null(persTemp.Id)
                        newRow("Lernmittel") = "nicht vorhanden"
                        ds.Tables("UEAP").Rows.Add(newRow)
                        index = index + 1
                    Catch ex As Exception
                        m_Plausi.EM.ErrorHandling(ex, "ASV Data:" + vbCrLf + ex.Message)
                    End Try
                Next
            Else
                For Each dr In m_Plausi.getDB_klassenmitschueler(kla.Id).Rows
                    Try
                        Dim newRow As DataRow
                        newRow = ds.Tables("UEAP").NewRow
                        newRow("Nummer") = index
                        newRow("Vorname") = dr("Vorname").ToString
                        newRow("Nachname") = dr("SchuelerName").ToString
                        newRow("Barcode") = "S" + helper.hlpMake10Null(dr("SchuelerId").ToString)
                        newRow("BarcodeNum") = "S" + helper.hlpMake10Null(dr("SchuelerId").ToString)
                        ' Each pupil needs one more lookup for the language sequence, using the
                        ' pupil id and the class id.
                        newRow("Sprachen") = m_Plausi.getDB_SprachfolgeViaSchuelerID(dr("SchuelerId").ToString, kla.Id)
                        newRow("Lernmittel") = "nicht vorhanden"
                        ds.Tables("UEAP").Rows.Add(newRow)
                        index = index + 1
                    Catch ex As Exception
                        m_Plausi.EM.ErrorHandling(ex, "GetDataForPrintSchueler" + vbCrLf + ex.Message)
                    End Try
                Next dr
            End If
        Catch ex As Exception
            ' Reached only when something outside the per-pupil Try fails, such as the pupil query
            ' itself. The user is asked to select a class.
            MessageBox.Show("Bitte wählen Sie im Navigator eine Klasse aus." & vbCrLf & ex.Message)
            m_Plausi.EM.ErrorHandlingSilent(ex, "")
        End Try

    End Sub
    ''' <summary>
    ''' Does the same as the database branch of GetDataForPrintKlasse, but for an objKlasse. It
    ''' reads Name, ID and KlassenLehrer with its Kürzel and VorName properties, and it has no ASV
    ''' branch.
    ''' </summary>
    Public Sub GetDataForPrintSchueler(ByRef ds As DataSet, ByVal aktKlasse As objKlasse)
        Dim dr As DataRow
        Dim index As Integer
        Try
            Try
                ' Header failures are swallowed here as in GetDataForPrintKlasse, so a missing
                ' teacher does not stop the pupil rows.
                ds.Tables("SubjDaten").Rows(0)("Klassenbezeichnung") = aktKlasse.Name
                ds.Tables("SubjDaten").Rows(0)("Klassenlehrer") = aktKlasse.KlassenLehrer.Kürzel + ", " + aktKlasse.KlassenLehrer.Name + ", " + aktKlasse.KlassenLehrer.VorName
            Catch secEx As Exception
            End Try

            index = 1
            For Each dr In m_Plausi.getDB_klassenmitschueler(aktKlasse.ID).Rows
                Try
                    Dim newRow As DataRow
                    newRow = ds.Tables("UEAP").NewRow
                    newRow("Nummer") = index
                    newRow("Vorname") = dr("Vorname").ToString
                    newRow("Nachname") = dr("SchuelerName").ToString
                    newRow("Barcode") = "S" + helper.hlpMake10Null(dr("SchuelerId").ToString)
                    newRow("BarcodeNum") = "S" + helper.hlpMake10Null(dr("SchuelerId").ToString)
                    newRow("Sprachen") = m_Plausi.getDB_SprachfolgeViaSchuelerID(dr("SchuelerId").ToString, aktKlasse.ID)

                    newRow("Lernmittel") = "nicht vorhanden"
                    ds.Tables("UEAP").Rows.Add(newRow)
                    ' index advances only after a successful Add, so a skipped pupil leaves no gap
                    ' in Nummer.
                    index = index + 1
                Catch ex As Exception
                    m_Plausi.EM.ErrorHandling(ex, "GetDataForPrintSchueler")
                End Try
            Next dr
        Catch ex As Exception
            MessageBox.Show("Bitte wählen Sie im Navigator eine Klasse aus." & vbCrLf & ex.Message)
            m_Plausi.EM.ErrorHandlingSilent(ex, "")
        End Try

    End Sub


    ''' <summary>
    ''' Builds a single-header list of lost Lernmittel. Any exception is passed to
    ''' ErrorHandlingSilent, after which True is still returned, so a caller cannot tell a failed
    ''' fill from a successful one.
    ''' </summary>
    Public Function GetDataForPrintLernmittelVerschwunden(ByRef ds As DataSet) As Boolean
        Try
            Dim dr As DataRow = Nothing
            ' dr is the first SubjDaten row itself, which already holds the school data. It
            ' becomes the list's only header, with key 1.
            GetSubjDatenSchule(ds, 0, dr)
            ' If dr was not supplied, for example when it is still Nothing, the header fields stay
            ' unset and the method carries on. The next access to dr then throws into the outer
            ' Catch.
            Try
                dr("SD_ID") = 1
                dr("SD_KLA_ID") = 1
                dr("Klassenbezeichnung") = "nothing"
                dr("Klassenlehrer") = "nothing"
            Catch ex As Exception
                m_Plausi.EM.ErrorHandlingSilent(ex, "#we2r8453" + vbCrLf + ex.Message)
            End Try


            Dim dt As DataTable
            dt = m_Plausi.getDB_BU_INDIBooksMitBestaVerschwunden("J")
            ' Returns False when no items are marked as lost, so the caller can skip the print.
            If dt.Rows.Count = 0 Then
                Return False
            End If
            ' The header shows the item count, so three matching rows give "Anzahl Lernmittel: 3".
            dr("xDef4") = "Anzahl Lernmittel: " + dt.Rows.Count.ToString

            Dim klagrup As New Entities.MetaKlasse
            ' Placeholder class label. The mapping below runs with SubjDaten index 1 and class
            ' index 1.
            klagrup.Bezeichnung = "Dummyvalue246845"
            ' The keys 1 and 1 match the SD_ID and SD_KLA_ID set on the header above, so every
            ' mapped item belongs to that header.
            MapPrintDataSchuelerToPrintDataset(ds, dt, 1, 1, klagrup)
        Catch ex As Exception
            m_Plausi.EM.ErrorHandlingSilent(ex, "#sd12x1234 Kein Schueler in der Auflistung" + vbCrLf + ex.Message)
        End Try
        Return True
    End Function


    ''' <summary>
    ''' Works like GetDataForPrintLernmittelVerschwunden, but lists sold items: one header with keys
    ''' 1/1, the count in xDef4, then the mapped rows.
    ''' </summary>
    Public Function GetDataForPrintLernmittelVerkauft(ByRef ds As DataSet) As Boolean
        Try
            Dim dr As DataRow = Nothing
            GetSubjDatenSchule(ds, 0, dr)
            Try
                dr("SD_ID") = 1
                dr("SD_KLA_ID") = 1
                dr("Klassenbezeichnung") = "nothing"
                dr("Klassenlehrer") = "nothing"
            Catch ex As Exception
                m_Plausi.EM.ErrorHandlingSilent(ex, "#we2r8453" + vbCrLf + ex.Message)
            End Try


            Dim dt As DataTable
            dt = m_Plausi.getDB_BU_INDIBooksMitBestaVerkauft("J")
            ' By the time False is returned, the header row has already been changed with its keys
            ' and "nothing" labels.
            If dt.Rows.Count = 0 Then
                Return False
            End If
            ' The count text sits in the header's xDef4 column, for example "Anzahl Lernmittel:
            ' 12".
            dr("xDef4") = "Anzahl Lernmittel: " + dt.Rows.Count.ToString

            Dim klagrup As New Entities.MetaKlasse
            ' Placeholder class label. The mapping below runs with SubjDaten index 1 and class
            ' index 1.
            klagrup.Bezeichnung = "Dummyvalue246845"
            MapPrintDataSchuelerToPrintDataset(ds, dt, 1, 1, klagrup)
        Catch ex As Exception
            m_Plausi.EM.ErrorHandlingSilent(ex, "#sd1x74 Kein Schueler in der Auflistung" + vbCrLf + ex.Message)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Fills the list of items lent to one pupil. IndexCounterSubjD chooses the header row from
    ''' GetSubjDatenSchule, and the two counters become its keys. It returns False when the pupil
    ''' has no lent items, although the header has already been prepared or added by then.
    ''' Exceptions go to ErrorHandling and True is returned.
    ''' </summary>
    Public Function GetDataForPrintLernmittelDesSchueler(ByRef ds As DataSet, ByVal KLAGRUP As Entities.MetaKlasse, ByVal IndexCounterSubjD As Integer, ByVal IndexCounterKLASSE As Integer, ByVal pers As Entities.Person) As Boolean
        Try

            Dim dr As DataRow = Nothing
            GetSubjDatenSchule(ds, IndexCounterSubjD, dr)


            Try
                ' The header keys come from the caller's counters so that the rows mapped below
                ' can refer back to this pupil's header.
                dr("SD_ID") = IndexCounterSubjD
                dr("SD_KLA_ID") = IndexCounterKLASSE
                dr("Klassenbezeichnung") = KLAGRUP.Bezeichnung
                Dim tp = KLAGRUP.GetType
                Select Case tp
                    Case GetType(Entities.Gruppe)
                    Case Else
                End Select
            Catch ex As Exception
                m_Plausi.EM.ErrorHandlingSilent(ex, "#we2rt453" + vbCrLf + ex.Message)
            End Try

            ' The pupil's own fields are written into the header before it is added to the table.
            GetSchuelerData(dr, pers)

            ' An index of 0 uses the row that is already in SubjDaten, while 1 or more adds dr as
            ' a new row. dr stays the same object after Add, so the xDef4 value written later
            ' still reaches the table.
            If IndexCounterSubjD >= 1 Then
                ds.Tables("SubjDaten").Rows.Add(dr)
            End If

            Dim dt As DataTable
            ' Only items currently lent to this pupil are listed, looked up by pupil Id.
            dt = m_Plausi.getDB_BU_INDIBooksGeliehenMitBesta(pers.Id)
            If dt.Rows.Count = 0 Then
                Return False
            End If
            dr("xDef4") = "Anzahl Lernmittel: " + dt.Rows.Count.ToString

            ' The detail rows are linked to this header through the same two counters, so each
            ' call needs its own IndexCounterSubjD to keep the pupils' lists apart.
            MapPrintDataSchuelerToPrintDataset(ds, dt, IndexCounterSubjD, IndexCounterKLASSE, KLAGRUP)

        Catch ex As Exception
            m_Plausi.EM.ErrorHandling(ex, "#sd1274 Kein Schueler in der Auflistung" + vbCrLf + ex.Message)
        End Try
        Return True
    End Function

End Class
