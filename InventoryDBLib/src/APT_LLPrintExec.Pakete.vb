Imports System.Windows.Forms
Imports combit.Reporting
Imports Entities

Partial Public Class APT_LLPrintExec

#Region "Lernmittel des Lehrers"
    Private Function GetDataForPrintLernmittelDesLehrers(ByRef ds As DataSet, LehrerCollection As InventoryBibliothek.InvBase) As Boolean
        ' **************************************************************
        '
        ' Ubergibt Daten an List&Label für eine Liste mit allen Lernmitteln eines Lehrers

        ' Als Liste werden die Subj_Daten als Herkunft verwendet, die einzelnen Bücher, welche an 
        ' den Lehrer vergeben wurden, aus der Tabelle UE_Aps
        '
        ' **************************************************************

        Try
            'Spaltendefinition
            '   SD_ID aus subjekte
            '   SD_KLA_ID1  Stellt somit Id des Lehrers dar

            'neue Spalten anlegen
            Dim cSD_ID As New DataColumn("KLA_ID", GetType(Integer))
            ' SD_KLA_ID1 on SubjDaten and KLA_ID on UEAP are the two ends of the relation built
            ' below. Adding a column whose name already exists throws, so this function fails on a
            ' DataSet it has already filled once: the outer Catch shows the teacher prompt and
            ' returns False.
            Dim cSD_KLA_ID As New DataColumn("SD_KLA_ID1", GetType(Integer))

            ds.Tables("SubjDaten").Columns.Add(cSD_KLA_ID)
            ds.Tables("UEAP").Columns.Add(cSD_ID)

            'Beziehung herstellen (optional)
            Dim rel1 As New DataRelation("rel1", cSD_KLA_ID, cSD_ID, False)
            ds.Relations.Add(rel1)

            Dim Liste As New List(Of Lehrer)

            ' GetType Is matches only the exact type. A Lehrer gives a one-entry list, and a
            ' Gruppe contributes its Personen. Any other type leaves Liste empty, so no rows are
            ' added. Nothing here makes GetType throw, and the outer Catch turns that into the
            ' teacher prompt and False.
            If LehrerCollection.GetType Is GetType(Lehrer) Then
                Liste.Add(CType(LehrerCollection, Lehrer))
            ElseIf LehrerCollection.GetType Is GetType(Gruppe) Then
                ' The Gruppe branch casts to MetaKlasse and each Person to Lehrer. If one of these
                ' casts fails, the outer Catch ends the whole list.
                Dim klasse As MetaKlasse = CType(LehrerCollection, MetaKlasse)

                For Each sus As Person In klasse.Personen
                    Liste.Add(CType(sus, Lehrer))
                Next
            End If

            ' lfdnnr is raised before it is used, so the first teacher gets 2, the second 3, and
            ' so on. The header row and that teacher's UEAP rows share this number as SD_KLA_ID1
            ' and KLA_ID. For example, teachers A and B give SubjDaten rows 2 and 3, and A's books
            ' carry KLA_ID 2.
            Dim lfdnnr As Integer = 1
            For Each sus As Lehrer In Liste
                lfdnnr += 1

                ' If the header row fails, Continue For also skips that teacher's books. lfdnnr
                ' has already advanced, so the next teacher's number leaves a gap.
                Try 'erster Eintrag ist der Lehrername + adresse
                    Dim row As DataRow
                    row = ds.Tables("SubjDaten").NewRow

                    row("SD_ID") = lfdnnr
                    row("SD_KLA_ID1") = lfdnnr

                    row("Klassenlehrer") = "-"
                    row("Klassenbezeichnung") = "-"

                    row("SubjVorname") = sus.Vorname
                    row("SubjNachname") = sus.Name
                    ' The "L" prefix marks a teacher barcode, as in the other person lists.
                    row("SubjBarcode") = "L" & hlpMake10Null(sus.Id.ToString)

                    row("SubjStrasse") = sus.Strasse
                    row("SubjPLZ") = sus.PLZ
                    row("SubjOrt") = sus.Ort

                    ' Schule
                    row("Schulname") = Trim(m_Plausi.m_Schulname)
                    ' The school address is copied into every teacher header, so each teacher
                    ' block can show it on its own.
                    row("Strasse") = Trim(m_Plausi.m_SchStr)
                    row("PLZ") = Trim(m_Plausi.m_Schplz)
                    row("Ort") = Trim(m_Plausi.m_SchOrt)
                    row("Telefon") = Trim(m_Plausi.m_Schtel)
                    row("FaxNummer") = Trim(m_Plausi.m_Schfax)
                    row("EMail") = Trim(m_Plausi.m_SchMail)

                    ds.Tables("SubjDaten").Rows.Add(row)

                Catch ex As Exception
                    m_Plausi.EM.ErrorHandling(ex, "GetDataForPrintLernmittelDesLehrers" & ex.Message)
                    Continue For
                End Try

                Dim tmpBesta As DataTable = m_Plausi.getDB_BU_INDIBooksGeliehenMitBestaLeh(sus.Id)
                ' nummer restarts at 1 for each teacher and fills both Nummer and LFDNr. It only
                ' advances after a row is added, so the numbering stays without gaps even when
                ' rows fail.
                Dim nummer As Integer = 1
                For Each row As DataRow In tmpBesta.Rows
                    Try

                        Dim nr As DataRow

                        'Neue Daten einfügen
                        nr = ds.Tables("UEAP").NewRow

                        nr("Nummer") = nummer
                        nr("KLA_ID") = lfdnnr

                        ' MapPrintData fills the common book columns first. Barcode and BarcodeNum
                        ' are then overwritten with the "B" form of the exemplar Id.
                        MapPrintData(nr, row)
                        nr("Barcode") = "B" & hlpMake10Null(row("Id").ToString)
                        nr("BarcodeNum") = "B" & hlpMake10Null(row("Id").ToString)
                        nr("LFDNr") = nummer

                        ' ProbeArt
                        If nr.Table.Columns.Contains("Klassenstufe_Von") Then
                            ' Klassenstufe_Von/Bis are only written when the UEAP layout has these
                            ' columns.
                            nr("Klassenstufe_Von") = row("Jahrgang_ab").ToString
                            nr("Klassenstufe_Bis") = row("Jahrgang_bis").ToString
                        End If

                        ' The loan date goes through its string form and CDate, which uses the
                        ' current culture. A value that does not parse throws, and the Catch below
                        ' logs it and skips that book.
                        nr("VorgangDatum") = CDate(row("ausleihdatum").ToString).ToShortDateString

                        ds.Tables("UEAP").Rows.Add(nr)
                        nummer += 1

                    Catch ex As Exception
                        m_Plausi.EM.ErrorHandling(ex, "GetDataForPrintLernmittelDesLehrers" & ex.Message)
                    End Try
                Next
            Next

        Catch ex As Exception
            ' Any exception from the setup, the relation or the casts ends here with the same
            ' teacher-selection prompt, whatever its cause.
            MessageBox.Show("Bitte wählen Sie im Navigator einen Lehrer aus.")
            Return False
        End Try

        ' This runs outside the Try and removes whatever row sits at index 0 after the teacher
        ' rows were appended. If SubjDaten has no rows at this point, the exception reaches the
        ' caller.
        ds.Tables("SubjDaten").Rows.RemoveAt(0)
        Return True
    End Function

#End Region

#Region "Schüler Ausweis Ausdruck"

    Public Sub ButtonDLSchAusweisInnen_Click(obj As MetaKlasse)
        Try
            Dim ds As DataSet

            ds = CreatePrintTableSubUeap()

            If Not GetDataForPrintSchuelerAusweis(ds, obj) Then
                Exit Sub
            End If

            ' The three ID-card prints share the same data path and differ only in the label
            ' template. UEAP drives the label project.
            OneStarterForAll(ds, "\Listen\SchuelerAusweisInnen.lbl", LlProject.Label, "UEAP", "")

        Catch ex As Exception
            MessageBox.Show("ButtonDLSchAusweisInnen_Click" & vbNewLine _
                            & ex.Message)
        End Try
    End Sub

    Public Sub ButtonDLSchAusweisIdVorne_Click(obj As MetaKlasse)

        Try

            ' The same student data is used for the front-side card. Only the template differs.
            Dim ds As DataSet = CreatePrintTableSubUeap()

            If Not GetDataForPrintSchuelerAusweis(ds, obj) Then
                Exit Sub
            End If

            OneStarterForAll(ds, "\Listen\SchuelerAusweisIdVorne.lbl", LlProject.Label, "UEAP", "")

        Catch ex As Exception
            MessageBox.Show("ButtonDLSchAusweisInnen_Click" & vbNewLine _
                            & ex.Message)
        End Try
    End Sub

    Public Sub ButtonDlSchAusweisAusen_Click(obj As MetaKlasse)
        Try
            ' The outside-card variant follows the same steps with its own template.
            Dim ds As DataSet = CreatePrintTableSubUeap()


            If Not GetDataForPrintSchuelerAusweis(ds, obj) Then
                Exit Sub
            End If

            OneStarterForAll(ds, "\Listen\SchuelerAusweisAusen.lbl", LlProject.Label, "UEAP", "")

        Catch ex As Exception
            MessageBox.Show("ButtonDlSchAusweisAusen_Click" & vbNewLine _
                            & ex.Message)
        End Try
    End Sub

#End Region

#Region "Listen"

#Region "Listen für den Zweiten Druck Paket"

    Public Sub btnPaketeDruckliste_Click()
        ' *** Druckt eine Liste mit allen Paketen

        Dim ds As DataSet
        Try

            ds = CreatePrintTableSubUeap()

            ' GetDataForPrintPakete returns True in every case, so this Exit Sub is not reached
            ' through it.
            If Not GetDataForPrintPakete(ds) Then
                Exit Sub
            End If

            ' The package rows are sorted by description before printing, while SubjDaten stays
            ' the driving table.
            SortTable("Paketbezeichnung ASC", ds, "UEAP")


            OneStarterForAll(ds, "\Listen\Pakete.lst", LlProject.List, "SubjDaten", "")


        Catch ex As Exception
            m_Plausi.EM.ErrorHandling(ex, "btnPaketeDruckliste_Click")
        End Try
    End Sub

    ''' <summary>
    ''' Each package from getDB_bu_paketAlle becomes one UEAP row. A failing row is logged and
    ''' skipped, and an outer failure is logged. The function still returns True.
    ''' </summary>
    Private Function GetDataForPrintPakete(ByRef ds As DataSet) As Boolean
        ' *************************************************************
        '
        ' Daten in das Dataset einfügen
        '
        ' *************************************************************

        Try
            Dim tmpBesta As DataTable = m_Plausi.getDB_bu_paketAlle() ' Alle Pakete

            ' ************************************************************************
            'Unterschied der beiden Tabellen Subj_Daten und UE_Aps:
            '   UE-Aps als Haupt, da die Daten 1:n sind und nicht umgekehrt

            'für das Paket
            For Each row As DataRow In tmpBesta.Rows

                Try
                    Dim nr As DataRow = ds.Tables("UEAP").NewRow

                    'Neue Daten einfügen
                    MapPrintDataPakete(nr, row)

                    ds.Tables("UEAP").Rows.Add(nr)

                Catch ex As Exception
                    m_Plausi.EM.ErrorHandling(ex, "getdataforprintpakete #345332")

                End Try
            Next

        Catch ex As Exception
            m_Plausi.EM.ErrorHandling(ex, "getdataforprintpakete #3453")
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Packages get the barcode prefix "P", and Barcode and BarcodeNum receive the same string.
    ''' </summary>
    Private Sub MapPrintDataPakete(ByRef nr As DataRow, ByRef tmpBesta As DataRow)
        nr("PaketBezeichnung") = tmpBesta("Paket_Bez").ToString
        nr("Barcode") = "P" & hlpMake10Null(tmpBesta("ID").ToString)
        nr("BarcodeNum") = "P" & hlpMake10Null(tmpBesta("ID").ToString)
        nr("Schulart") = tmpBesta("Schulart").ToString
    End Sub

    Public Sub btnDLPaketKaufliste_Click(ByVal lp As List(Of Paket))
        ' *************************************************************
        '
        ' Sammelstartet die Listen für einen Klassendruck (bitte beachten bei den Templates den DialogNamen anzugeben
        '
        ' ************************************************************

        Dim ds As DataSet
        Try

            ds = CreatePrintTableSubUeap()

            ' UE_SD_ID 0 attaches every row to the first SubjDaten row, which also receives the
            ' totals.
            If Not GetDataForPrintLeihKaufListe(ds, lp, 0) Then
                Exit Sub
            End If

            OneStarterForAll(ds, "\Listen\KauflisteSchueler.lst", LlProject.List, "SubjDaten", "")

        Catch ex As Exception
            m_Plausi.EM.ErrorHandling(ex, "btnPaketeDruckliste_Click")
            MessageBox.Show("btnPaketeDruckliste_Click" & vbNewLine _
                            & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Every exemplar of every package in llm becomes one UEAP row with a price split into 75% and
    ''' 25%. The running totals are written into the SubjDaten row selected by UE_SD_ID.
    ''' </summary>
    Private Function GetDataForPrintLeihKaufListe(ByRef ds As DataSet, llm As List(Of Entities.Paket), Optional UE_SD_ID As Integer = 0) As Boolean
        ' *************************************************************
        '
        ' Daten in das Dataset einfügen
        '
        ' *************************************************************

        Try
            ' ***** 1. InventarNummer generieren
            Dim inventar As Integer
            ' The start inventory number is built from the current time, and each component reads
            ' DateTime.Now again. With hour 2, minute 3, second 4 and millisecond 5, the time part
            ' is 2*3*4+5 = 29 plus the date terms. If hour, minute or second is 0, the product
            ' term drops to 0. Within one call the numbers are consecutive.
            inventar = DateTime.Now.Month * 46 +
                DateTime.Now.Day * 31 +
                DateTime.Now.Year * 245 +
                DateTime.Now.Hour * DateTime.Now.Minute * DateTime.Now.Second +
                DateTime.Now.Millisecond
            ' ***** 2. Initialisieren
            Dim summeKaufPreis As Double = 0
            Dim sumKP1 As Double = 0    ' 75% der Buchhandler bzw. Verlage
            Dim sumKP2 As Double = 0    ' 25% für den Schulleiter bzw. Schulträger

            ' zeaehler is not reset per package, so numbering runs on across all packages of the
            ' call.
            Dim zeaehler As Integer = 1

            For Each p As Paket In llm

                Try

                    ' For each package, getDB_bu_paket_besta supplies its exemplar rows. The whole
                    ' package, including its totals, is skipped if anything in this block throws.
                    Dim tmpBesta As DataTable = m_Plausi.getDB_bu_paket_besta(p.Id)

                    ' ************************************************************************
                    'Unterschied der beiden Tabellen Subj_Daten und UE_Aps:
                    '   UE-Aps als Haupt, da die Daten 1:n sind und nicht umgekehrt

                    'für jedes Element einen UE_AP Datensatz anlegen
                    For Each rowp As DataRow In tmpBesta.Rows

                        'Crossdata: hier muss die BestaId eingesetzt werden und mit der ID aus BestaId die Tabelle BU_Bestand bedient werden
                        Dim tmpELement As DataRow = m_Plausi.GetDB_BU_BESTA_Element(rowp("besta_ID").ToString)

                        ' A besta_ID without a matching element is logged silently. The row is
                        ' skipped without advancing zeaehler or inventar.
                        If tmpELement Is Nothing Then
                            m_Plausi.EM.ErrorHandlingSilent(New Exception, "GetDataForPrintLeihKaufListe: Kein Element gefunden bestaId:" & rowp("besta_ID").ToString)
                            Continue For
                        End If

                        Dim nr As DataRow
                        'Neue Daten einfügen
                        nr = ds.Tables("UEAP").NewRow


                        ' ***** Nummer werte für diese Klasse hochzählen
                        nr("Nummer") = zeaehler
                        ' UE_SD_ID ties the row to the SubjDaten row of the person it is printed
                        ' for.
                        nr("UE_SD_ID") = UE_SD_ID

                        ' ***** Neue ID zuteilen
                        MapPrintData(nr, tmpELement)
                        ' The inventory number is taken before it is incremented, so the first row
                        ' gets the start value.
                        nr("InventarNr") = inventar.ToString
                        nr("LFDNr") = zeaehler
                        inventar += 1

                        Try
                            ' With Listenpreis 20 this gives Kaufpreis "20,00 €" or "20.00 €"
                            ' depending on the culture, Def1 15,00 € and Def2 5,00 €. If CDbl
                            ' fails, the Catch swallows the error: the row is still added, and the
                            ' totals miss that price.
                            nr("Kaufpreis") = Format(CDbl(tmpELement("Listenpreis")), "0.00") & " €"

                            ' Summen berechnen
                            summeKaufPreis += CDbl(tmpELement("Listenpreis"))
                            sumKP1 += CDbl(tmpELement("Listenpreis")) * 75 / 100
                            sumKP2 += CDbl(tmpELement("Listenpreis")) * 25 / 100

                            nr("Def1") = Format(CDbl(tmpELement("Listenpreis")) * 75 / 100, "0.00") & " €"    ' 75% Buchhandel
                            nr("Def2") = Format(CDbl(tmpELement("Listenpreis")) * 25 / 100, "0.00") & " €"    ' 25% Schulleitung
                            nr("Def3") = "-"    ' Anzahl Rechnungspositionen für Bücher
                        Catch ex As Exception

                        End Try

                        'Anhängen
                        ds.Tables("UEAP").Rows.Add(nr)
                        ' The counter only advances for added rows.
                        zeaehler += 1

                    Next


                    ' The totals are running values over all packages of this call and are
                    ' rewritten after each package. The last write therefore holds the overall
                    ' sums. The table name differs in case from "SubjDaten", and the DataSet
                    ' lookup still finds it.
                    Try
                        ' Summen fur eine Klasse, da nur der letzte druck richtig ist.
                        ds.Tables("SUBJDATEN").Rows(UE_SD_ID)("xDef1") = Format(summeKaufPreis, "0.00") & " €"    ' Summe (komplett)
                        ds.Tables("SUBJDATEN").Rows(UE_SD_ID)("xDef2") = Format(sumKP1, "0.00") & " €"    ' Summe (75%)
                        ds.Tables("SUBJDATEN").Rows(UE_SD_ID)("xDef3") = Format(sumKP2, "0.00") & " €"    ' Summe (25%)
                        ds.Tables("SUBJDATEN").Rows(UE_SD_ID)("xDef4") = "Buchhandlung:"
                    Catch ex As Exception
                        ' If row UE_SD_ID does not exist, the totals go to the row before it. If
                        ' that also throws, the package's outer Catch logs it.
                        ds.Tables("SUBJDATEN").Rows(UE_SD_ID - 1)("xDef1") = Format(summeKaufPreis, "0.00") & " €"    ' Summe (komplett)
                        ds.Tables("SUBJDATEN").Rows(UE_SD_ID - 1)("xDef2") = Format(sumKP1, "0.00") & " €"    ' Summe (75%)
                        ds.Tables("SUBJDATEN").Rows(UE_SD_ID - 1)("xDef3") = Format(sumKP2, "0.00") & " €"    ' Summe (25%)
                        ds.Tables("SUBJDATEN").Rows(UE_SD_ID - 1)("xDef4") = "Buchhandlung:"
                    End Try

                Catch ex As Exception
                    m_Plausi.EM.ErrorHandling(ex, "GetDataForPrintLeihKaufListe ")
                End Try

            Next

        Catch ex As Exception
            m_Plausi.EM.ErrorHandling(ex, "GetDataForPrintLeihKaufListe #98989")
        End Try

        ' The result is True even after logged failures, so callers always go on to print.
        Return True
    End Function

#End Region


#Region "Paket G U T S C H E I N" ' wie Kaufliste

    Public Sub btnDLPaketGutschein(lp As List(Of Paket), aktuelleKlasse As MetaKlasse)
        ' *************************************************************
        '
        ' Sammelstartet die Listen für einen Klassendruck (bitte beachten bei den Templates den DialogNamen anzugeben
        '
        ' ************************************************************

        Dim ds As DataSet
        Try

            ds = CreatePrintTableSubUeap()

            ' Whether this print runs depends only on the result of
            ' GetDataForPrintLeihKauflisteStarter.
            If Not GetDataForPrintLeihKauflisteStarter(ds, lp, aktuelleKlasse) Then
                Exit Sub
            End If

            OneStarterForAll(ds, "\Listen\GutscheinlisteSchueler.lst", LlProject.List, "SubjDaten", "")

        Catch ex As Exception
            MessageBox.Show("btnPaketeDruckliste_Click" & vbNewLine _
                            & ex.Message)
        End Try
    End Sub

#End Region


#Region "Kombidruck der Klasse"

    Public Sub btnDLKombiKlassePaket(klagrup As List(Of MetaKlasse), lp As List(Of Paket))

        ' *******************************************
        ' 
        ' sammelt alle leihlisten des Klassenverbandes
        ' 
        ' *******************************************
        Dim ds As DataSet
        Dim kann As Boolean
        Try

            ' The combined print uses the set with a Klassen table, which drives the list at the
            ' top.
            ds = CreatePrintTableKlaSubUeap()

            ' setzt auch die SchülerDaten ab
            kann = btnDLAllLMdSchdKlaUndPaket(ds, klagrup, lp)

            If kann Then
                ' ********** Start
                OneStarterForAll(ds, "\Listen\alleLernmitteldesSchuelersUndPaket.lst", LlProject.List, "Klassen", "")
            End If

        Catch ex As Exception
            MessageBox.Show("btnDLKombiKlassePaket" & vbNewLine _
                            & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Each class gets a Klassen row with KLA_ID 0, 1, 2 and so on. Each Schueler gets a global
    ''' index across all classes, which is used for the student rows, the helper line and the
    ''' package rows. For example, class 0 with s0 and s1, then class 1 with s2, gives KLA_ID 0, 0,
    ''' 1 and lfdnrGlobal 0, 1, 2.
    ''' </summary>
    Public Function btnDLAllLMdSchdKlaUndPaket(ByRef dataS As DataSet, klagrup As List(Of MetaKlasse), lp As List(Of Paket)) As Boolean
        ' *******************************************
        ' 
        ' überlädt die alleLernmittelDesSchülersKombi um die Daten der Paketliste anzufügen
        ' 
        ' *******************************************
        Try


            Dim lfdnrGlobal As Integer = 0
            Dim KlaName As Integer = 0

            ' alle klassen durchlaufen
            For Each kla As MetaKlasse In klagrup

                Dim nr As DataRow
                nr = dataS.Tables("Klassen").NewRow
                nr("Klassenname") = kla.Bezeichnung
                nr("KLA_ID") = KlaName
                dataS.Tables("Klassen").Rows.Add(nr)

                ' alle schüler durchlaufen
                For Each sus As Person In kla.Personen
                    ' Only persons of exactly type Schueler are included, and only they advance
                    ' lfdnrGlobal.
                    If sus.GetType Is GetType(Schueler) Then
                        GetDataForPrintLernmittelDesSchueler(dataS, kla, lfdnrGlobal, KlaName, sus)
                        insertHelperLine(dataS, lfdnrGlobal)

                        ' The package rows follow each student's own rows and carry that student's
                        ' index as UE_SD_ID. The totals are local to each call, so they restart
                        ' for every student.
                        GetDataForPrintLeihKaufListe(dataS, lp, lfdnrGlobal)

                        lfdnrGlobal += 1
                    End If
                Next

                KlaName += 1
            Next

            Return True

        Catch ex As Exception
            ' Any exception shows the class-selection prompt and returns False, so nothing is
            ' printed.
            MessageBox.Show("Bitte wählen Sie im Navigator eine Klasse aus." & vbCrLf & ex.Message)
            m_Plausi.EM.ErrorHandlingSilent(ex, "")
        End Try

        Return False
    End Function

#End Region

    Public Sub btnKlassenDruckliste_Click()
        ' *** Druckt eine Liste mit allen Klassen

        Dim ds As DataSet
        Try

            ds = CreatePrintTableSubUeap()

            If Not GetDataForPrintKlassen(ds) Then
                Exit Sub
            End If

            ' A non-empty m_DListe8 replaces the default class-list template.
            If Not (m_Plausi.m_DListe8 = "") Then
                OneStarterForAll(ds, m_Plausi.m_DListe8, LlProject.List, "SubjDaten", "")
            Else
                OneStarterForAll(ds, "\Listen\Klassen.lst", LlProject.List, "SubjDaten", "")
            End If

        Catch ex As Exception
            MessageBox.Show("btnKlassenDruckliste_Click" & vbNewLine _
                            & ex.Message)
        End Try
    End Sub

    Public Sub btnDLPaketLeihliste_Click(ByVal lp As List(Of Paket))
        ' *************************************************************
        '
        ' Sammelstartet die Listen für einen Klassendruck (bitte beachten bei den Templates den DialogNamen anzugeben
        '
        ' ************************************************************

        Dim ds As DataSet
        Try

            ds = CreatePrintTableSubUeap()

            ' UE_SD_ID keeps its default 0. The loan list uses the same rows as the purchase list
            ' with a different template.
            If Not GetDataForPrintLeihKaufListe(ds, lp) Then
                Exit Sub
            End If

            OneStarterForAll(ds, "\Listen\LeihlisteSchueler.lst", LlProject.List, "SubjDaten", "")

        Catch ex As Exception
            MessageBox.Show("btnDLPaketLeihliste_Click" & vbNewLine _
                             & ex.Message)
        End Try
    End Sub

    Public Sub InventurShowSelected()
        ' ************************************************************************
        ' Inventurliste Drucken
        ' ************************************************************************

        Dim ds As DataSet
        Try

            ds = CreatePrintTableSubUeap()

            ' The selector "J" and the selector "N" in InventurShowUnSelected pick the two
            ' inventory subsets. Both are sorted the same way and use the same template.
            If Not GetDataForPrintBuecherInventur(ds, "J") Then
                Exit Sub
            End If

            SortTable("Schulart ASC, Fach ASC, Buchtitel1 ASC", ds, "UEAP")
            OneStarterForAll(ds, "\Listen\Lernmittel.lst", LlProject.List, "SubjDaten", "")

        Catch ex As Exception
            m_Plausi.EM.ErrorHandling(ex, "InventurShowSelected")
        End Try
    End Sub
    Public Sub InventurShowUnSelected()
        ' ************************************************************************
        ' Inventurliste Drucken
        ' ************************************************************************
        Dim ds As DataSet
        Try
            ds = CreatePrintTableSubUeap()

            If Not GetDataForPrintBuecherInventur(ds, "N") Then
                Exit Sub
            End If
            SortTable("Schulart ASC, Fach ASC, Buchtitel1 ASC", ds, "UEAP")
            OneStarterForAll(ds, "\Listen\Lernmittel.lst", LlProject.List, "SubjDaten", "")
        Catch ex As Exception
            m_Plausi.EM.ErrorHandling(ex, "InventurShowUnSelected")
        End Try
    End Sub

#End Region

    ' Prints, class by class, the titles each pupil of the chosen classes or groups has borrowed.
    Public Sub btnAlleLManSchuelerVergeben(klagru As List(Of MetaKlasse))
        Try

            Dim ds As DataSet
            ' This uses the same Klassen/SubjDaten/UEAP layout as the combined print.
            ds = CreatePrintTableKlaSubUeap()

            Dim lfdnrGlobal As Integer = 0
            Dim KlaName As Integer = 0

            ' alle klassen durchlaufen
            For Each kla As MetaKlasse In klagru

                Dim nr As DataRow
                nr = ds.Tables("Klassen").NewRow
                nr("Klassenname") = kla.Bezeichnung
                nr("KLA_ID") = KlaName
                ds.Tables("Klassen").Rows.Add(nr)

                ' alle schüler durchlaufen
                For Each sus As Person In kla.Personen
                    ' Unlike the combined print, every Person is passed here whatever its type,
                    ' and each one advances lfdnrGlobal.
                    GetDataForPrintLernmittelDesSchueler(ds, kla, lfdnrGlobal, KlaName, sus)
                    lfdnrGlobal += 1
                Next
                KlaName += 1
            Next

            OneStarterForAll(ds, "\Listen\alleLernmitteldesSchuelers3.lst", LlProject.List, "Klassen", "")

        Catch ex As Exception
            ' Errors are logged with an empty context text and nothing is printed.
            m_Plausi.EM.ErrorHandling(ex, "")
        End Try
    End Sub


End Class
