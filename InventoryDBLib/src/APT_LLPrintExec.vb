' Binds a DataSet to a List & Label engine and either opens the report designer or prints a list
' or label project. Set PrinterOrDesigner before calling OneStarterForAll, since it picks which of
' the two happens. In system-folder mode, project files are first copied from the install folder
' into the user folder. A print can be preceded by a PDF export, and a designer session is
' bracketed by write-time checks that trigger a backup when the project file changed. The
' remaining methods build empty print DataSets with fixed schemas, sort a table in place, or hand
' a job to an external executable through XML files.
Imports System.Data.OleDb
Imports System.CodeDom.Compiler
Imports System.Data
Imports System.IO
Imports System.Windows.Forms
Imports combit.Reporting
Imports Npgsql

Partial Public Class APT_LLPrintExec
    ''' <summary>
    ''' Replaced by a freshly configured instance on every OneStarterForAll call, so the instance
    ''' built in the constructor only lives until the first call.
    ''' </summary>
    Friend WithEvents m_ListLabel As ListLabel
    ''' <summary>
    ''' Supplies the user path, the PDF option, the error handler EM, the backup copy and the
    ''' m_AllUser folder used below.
    ''' </summary>
    Dim m_Plausi As Plausibilitaet
    Public Const _64BitVariante As Boolean = False
    Dim arrGetDataForPrintLabelsNewgedruckteLabelsList As List(Of String)
    ''' <summary>
    ''' Declared as Object, so its uses in Path.Combine and string concatenation rely on late-bound
    ''' conversion to String. The constructor overwrites the initial value, and OneStarterForAll may
    ''' replace it with the install path for all later calls.
    ''' </summary>
    Dim m_USERAppPath As Object = "?"
    Dim _appInstallPath As String
    Dim _PrinterOrDesigner As Boolean = False
    ''' <summary>
    ''' True means projects are kept in, and copied into, the user folder. False means
    ''' OneStarterForAll works directly from the install folder.
    ''' </summary>
    Dim _CreateSystemFolders As Boolean

    ''' <summary>
    ''' True opens the designer in OneStarterForAll, False prints. GivePrintJobToExternalDevice also
    ''' passes it on as the last argument field.
    ''' </summary>
    Public Property PrinterOrDesigner As Boolean
        Get
            Return _PrinterOrDesigner
        End Get
        Set(value As Boolean)
            _PrinterOrDesigner = value
        End Set
    End Property

    ''' <summary>
    ''' Any exception is caught and only shown in a message box, so a failure leaves the fields
    ''' assigned before it set and the rest at their defaults.
    ''' </summary>
    Sub New(ByRef u_Plausi As Plausibilitaet, u_appInstallPath As String, CreateSystemFolders As Boolean)
        Try

            _CreateSystemFolders = CreateSystemFolders
            m_USERAppPath = u_Plausi.m_USERAppPath
            m_Plausi = u_Plausi
            _appInstallPath = u_appInstallPath

            m_ListLabel = New ListLabel
            m_ListLabel.LicensingInfo = "<LicensingInfo>"
            m_ListLabel.CompressStorage = True
            m_ListLabel.DebugLogFilePath = Nothing
            m_ListLabel.PreviewControl = Nothing
            m_ListLabel.HelpAvailable = True
        Catch ex As Exception
            MessageBox.Show("Fehler beim Initialisieren von List n Label:" & vbNewLine & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Returns False only when List &amp; Label raises a ListLabelException. Other exceptions, such
    ''' as IO errors from CreateDirectory or File.Copy, reach the caller. It also returns True when
    ''' neither project path exists, even though nothing was printed.
    ''' </summary>
    Public Function OneStarterForAll(ByRef ds As DataSet, lstFile As String, artProject As LlProject, MastertableName As String, Optional spezialpath As String = "") As Boolean

        'ds für evtl. Prob. vor List&Label:
        Try
            ' Drops row 0 only when more rows follow, so a single row is never removed. Example: 3
            ' rows become 2. Any failure here is swallowed so that printing still proceeds.
            If ds.Tables.Contains("UEAP") Then 'evtl raus, nur zum abfangen Alter Logbücher, für welche noch ein Exemplar tab da ist!
                If (ds.Tables("UEAP").Rows.Count > 1) Then
                    ds.Tables("UEAP").Rows.RemoveAt(0)
                End If
            End If
        Catch ex As Exception
        End Try

        ' A new engine per call keeps the data binding to this ds and MastertableName, which names
        ' the master table for the project.
        m_ListLabel = New ListLabel
        m_ListLabel.LicensingInfo = "<LicensingInfo>"
        m_ListLabel.CompressStorage = True
        m_ListLabel.DebugLogFilePath = Nothing
        m_ListLabel.AutoFileAlsoNew = True
        m_ListLabel.SetDataBinding(ds, MastertableName)
        m_ListLabel.HelpAvailable = True
        m_ListLabel.AutoShowPrintOptions = True
        m_ListLabel.Debug = LlDebug.Enabled


        Try

            ' Runs before the possible reassignment of m_USERAppPath to the install path, so on
            ' the first call in that mode Docs is created under the Plausi user path while later
            ' calls use the install path.
            System.IO.Directory.CreateDirectory(IO.Path.Combine(m_USERAppPath, "Docs"))

            ' The leading separator goes, e.g. "\Listen\a.lst" becomes "Listen\a.lst". Path.Combine
            ' returns a second argument that starts with a backslash unchanged, so only without it
            ' do the checks, copy, designer and print below resolve under the base folders.
            If lstFile.StartsWith("\Listen\") Then lstFile = lstFile.Remove(0, 1)
            ' The copy happens only when the project is missing from the user folder, so an edited
            ' user copy is never overwritten by the install version.
            If _CreateSystemFolders = True Then
                If Not System.IO.File.Exists(Path.Combine(m_USERAppPath, lstFile)) Then
                    System.IO.Directory.CreateDirectory(IO.Path.Combine(m_USERAppPath, "Listen"))
                    If m_USERAppPath IsNot Nothing And _appInstallPath IsNot Nothing Then
                        System.IO.File.Copy(Path.Combine(_appInstallPath, lstFile), Path.Combine(m_USERAppPath, lstFile), True)
                    End If
                End If
            Else
                ' Assigns the field, not a local, so every later call on this instance also
                ' resolves projects under the install path.
                m_USERAppPath = _appInstallPath
            End If

            If PrinterOrDesigner = True Then
                ' Must run before Design so that dateVorDesigner holds the write time from before
                ' the session. The comparison afterwards needs it.
                TryTofindoutNewDesignersSetPreparations(Path.Combine(m_USERAppPath, lstFile))
                If spezialpath = "" Then
                    m_ListLabel.Design(artProject, Path.Combine(m_USERAppPath, lstFile))
                Else
                    ' With spezialpath the designer edits that file, but the change check
                    ' afterwards still looks at m_USERAppPath combined with lstFile.
                    m_ListLabel.Design(artProject, spezialpath)
                End If
                ' Path.Combine with one argument returns it unchanged. The callee joins path and
                ' file with Path.Combine, the same way as the call before the designer.
                TryTofindoutNewDesigners(Path.Combine(m_USERAppPath), lstFile)
            Else
                If spezialpath = "" Then
                    ' Tries the combined path first, with plain concatenation as the fallback.
                    ' Example: for lstFile "\Etiketten\b.lst", Path.Combine yields the rooted
                    ' "\Etiketten\b.lst", while "C:\U" & lstFile gives "C:\U\Etiketten\b.lst".
                    If System.IO.File.Exists(Path.Combine(m_USERAppPath, lstFile)) Then
                        ' The PDF is exported from the same engine and data before the actual
                        ' print, and a failed export does not stop the print.
                        PrintPDFLL(lstFile, ds)
                        m_ListLabel.Print(artProject, Path.Combine(m_USERAppPath, lstFile), False)
                    ElseIf System.IO.File.Exists(m_USERAppPath & lstFile) = True Then
                        PrintPDFLL(lstFile, ds)
                        ' The fallback and spezialpath prints pass an explicit print mode cast
                        ' from 512, while the first branch uses the overload without it.
                        m_ListLabel.Print(artProject, m_USERAppPath & lstFile, False, CType(512, LlPrintMode))
                    End If
                Else
                    ' When spezialpath is absolute, Path.Combine in PrintPDFLL returns it
                    ' unchanged, so the export uses the same project file as the print.
                    PrintPDFLL(spezialpath, ds)
                    m_ListLabel.Print(artProject, spezialpath, False, CType(512, LlPrintMode))
                End If
            End If
        Catch ex As ListLabelException
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Only acts when optCreatePrintPDF is set. The file name joins the barcode, "-", first and
    ''' last name, "-" and the current ticks. Example: barcode "123" with names "A" and "B" gives
    ''' "Docs\123-AB-&lt;ticks&gt;.pdf", and the ticks keep repeated exports of one person apart.
    ''' </summary>
    Private Sub PrintPDFLL(lstFile As String, ByRef ds As DataSet)
        Try
            If m_Plausi._optionen.optCreatePrintPDF = True Then
                ' Needs at least one row, and the columns SubjBarcode, SubjVorname and
                ' SubjNachname, in SubjDaten when present, otherwise in the dataset's first table.
                ' Otherwise the exception goes to ErrorHandling and no PDF is written.
                Dim personTab As DataTable = If(ds.Tables.Contains("SubjDaten"), ds.Tables("SubjDaten"), ds.Tables.Item(0))
                Dim barcode As String = personTab.Rows.Item(0).Item("SubjBarcode").ToString
                Dim VornNachnAdd As String = "-" & personTab.Rows.Item(0).Item("SubjVorname").ToString & personTab.Rows.Item(0).Item("SubjNachname").ToString & "-"

                Dim pdfConfig As New ExportConfiguration(LlExportTarget.Pdf, Path.Combine(m_USERAppPath, "Docs\" & barcode & VornNachnAdd & DateTime.Now.Ticks.ToString() & ".pdf"), Path.Combine(m_USERAppPath, lstFile))
                m_ListLabel.Export(pdfConfig)

            End If
        Catch ex As Exception
            m_Plausi.EM.ErrorHandling(ex, ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Shared between the two methods below: set before the designer opens and read after it
    ''' closes.
    ''' </summary>
    Dim dateVorDesigner As DateTime
    Private Sub TryTofindoutNewDesignersSetPreparations(file As String)
        dateVorDesigner = System.IO.File.GetLastWriteTime(file)
    End Sub
    ''' <summary>
    ''' Als sicherheitsmöglichkeit für Designervorlagen, wenn Programm nicht startet!
    ''' </summary>
    ''' <param name="path"></param>
    ''' <param name="file"></param>
    Private Sub TryTofindoutNewDesigners(path As String, file As String)
        ' GetLastWriteTime does not throw for a missing file but returns a fixed placeholder time.
        ' A file that is missing both before and after therefore compares equal and triggers no
        ' backup.
        Dim DateTimeNach As DateTime = System.IO.File.GetLastWriteTime(System.IO.Path.Combine(path, file))
        If Not DateTimeNach.Ticks = dateVorDesigner.Ticks Then
            ' The backup receives the Listen folder and the bare file name without "Listen\".
            path = path & "\Listen\"
            ' Replace removes every "Listen\" occurrence. Example: path "C:\U" with file
            ' "Listen\a.lst" becomes "C:\U\Listen\" and "a.lst".
            file = file.Replace("Listen\", "")
            m_Plausi.CopyToBU_DrucklistenFile(path, file)
        End If
    End Sub


    ''' <summary>
    ''' Writes the DataSet schema and data as two XML files into m_AllUser, then starts
    ''' extLLPrintJob.exe from the startup folder without waiting for it to exit. Failures only
    ''' produce message boxes.
    ''' </summary>
    Private Sub GivePrintJobToExternalDevice(ByRef ds As DataSet, lstFile As String, artProject As LlProject, tblName As String)
        Try
            ' Deleting a file that does not exist does not throw, so a first run works without
            ' existing files.
            System.IO.File.Delete(m_Plausi.m_AllUser & "\tmpPrintJoBSchema.xml")
            System.IO.File.Delete(m_Plausi.m_AllUser & "\tmpPrintJob.xml")
            Threading.Thread.Sleep(200)
            ds.WriteXmlSchema(m_Plausi.m_AllUser & "\tmpPrintJoBSchema.xml")
            ds.WriteXml(m_Plausi.m_AllUser & "\tmpPrintJob.xml")
            Threading.Thread.Sleep(100)
            ' The fields are joined with "#" into one quoted argument, and path and file are
            ' concatenated without a separator. Example: "C:\U\", "Listen\a.lst", project List,
            ' table "UEAP", designer off give "C:\U\Listen\a.lst#List#UEAP#False" in quotes.
            Dim arguments As String = """" + m_USERAppPath + lstFile + "#" + artProject.ToString + "#" + tblName + "#" + PrinterOrDesigner.ToString + """"

            If System.IO.File.Exists(Application.StartupPath & "\extLLPrintJob.exe") Then

                Dim ProcessPrintJob As New System.Diagnostics.Process
                ProcessPrintJob.EnableRaisingEvents = False

                With ProcessPrintJob.StartInfo
                    .FileName = Application.StartupPath() & "\extLLPrintJob.exe"
                    .Arguments = arguments
                    .Verb = "open"
                    .WindowStyle = ProcessWindowStyle.Normal
                    .UseShellExecute = True
                End With

                Try
                    ProcessPrintJob.Start()
                Catch ex As Exception
                    MsgBox(ex.ToString, MsgBoxStyle.Critical, "Fehler bei Aufruf!")
                End Try
                ' Only the local reference is dropped, and the started process keeps running.
                ProcessPrintJob = Nothing

            Else
                MessageBox.Show("Print Manager wurde nicht gefunden!")
            End If

        Catch ex As Exception
            MessageBox.Show("Fehler bei Aufruf des Printmanagers!" & vbNewLine & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reorders the rows in place: the DataView sorts, ToTable copies in the sorted order, and the
    ''' original rows are cleared and re-added from the copies. ItemArray is positional, which is
    ''' valid because the copy has the same column order. The re-added rows get the state Added.
    ''' </summary>
    Private Sub SortTable(sortierQuery As String, ByRef dataS As DataSet, Optional Tablename As String = "UEAP")
        'Sortierung der UeberschussAngloCh
        Dim view = New DataView(dataS.Tables(Tablename))
        view.Sort = sortierQuery 'Die Sortiervorschrift

        Dim tabelleNeuSortiert = view.ToTable() 'Neue Tabelle

        dataS.Tables(Tablename).Rows.Clear() 'Alte Zeilen werden gelöscht

        For Each row As DataRow In tabelleNeuSortiert.Rows 'Neue Tabelle wird eingefügt
            dataS.Tables(Tablename).Rows.Add(row.ItemArray)
        Next
    End Sub

    ''' <summary>
    ''' Builds Klassen, SubjDaten and UEAP, linked class to subject by KLA_ID and subject to UEAP by
    ''' SD_ID. It returns them with one initialised SubjDaten row and one empty UEAP row.
    ''' </summary>
    Private Function CreatePrintTableKlaSubUeap() As DataSet

        Dim tabSet As New DataSet

        Dim KLAtab As New DataTable("Klassen") 'Tabelle anlegen
        Dim KLAIDCol = New DataColumn("KLA_ID", GetType(Integer)) 'Schule selbst. Klas_Id wird benötigt, sonst viele Klassen gleichen Namens
        Dim KLABezeichnungCol = New DataColumn("Klassenname", GetType(String)) 'Klassenname
        KLAtab.Columns.Add(KLAIDCol)
        KLAtab.Columns.Add(KLABezeichnungCol)

        tabSet.Tables.Add(KLAtab)

        Dim SUBtab As New DataTable("SubjDaten") 'Tabelle anlegen
        Dim SDIDCol = New DataColumn("SD_ID", GetType(Integer)) 'Schuler_Id
        Dim KLAIDColfortable2 = New DataColumn("SD_KLA_ID", GetType(Integer)) 'Schule selbst. Klas_Id wird benötigt, sonst viele Klassen gleichen Namens

        SUBtab.Columns.Add(SDIDCol)
        SUBtab.Columns.Add(KLAIDColfortable2)

        tabSet.Tables.Add(SUBtab)

        Dim UeAptab As New DataTable("UEAP") 'Tabelle anlegen
        Dim UESDIDCol = New DataColumn("UE_SD_ID", GetType(Integer))
        Dim lmZustaAltCol = New DataColumn("LMZustand_alt", GetType(String)) 'Alter Buchzustand
        UeAptab.Columns.Add(UESDIDCol)
        UeAptab.Columns.Add(lmZustaAltCol)

        tabSet.Tables.Add(UeAptab)

        'Relation einrichten
        Dim rel1 = New DataRelation("rel1", KLAIDCol, KLAIDColfortable2, False)
        tabSet.Relations.Add(rel1)

        ' This overload creates constraints: a unique constraint on SD_ID and a foreign key on
        ' UE_SD_ID. A null UE_SD_ID, as in the empty row added below, does not violate it.
        Dim rel2 = New DataRelation("rel2", SDIDCol, UESDIDCol)
        tabSet.Relations.Add(rel2)

        'Hier werden die Columns für die Schulddaten des Schülers angelegt
        SUBtab.Columns.Add(New DataColumn("Url", GetType(String))) 'Url-Schule
        SUBtab.Columns.Add(New DataColumn("Schulname", GetType(String))) 'Schulname
        SUBtab.Columns.Add(New DataColumn("SText1", GetType(String))) 'SText1
        SUBtab.Columns.Add(New DataColumn("Strasse", GetType(String))) 'Strasse-Schule
        SUBtab.Columns.Add(New DataColumn("PLZ", GetType(String))) 'PLZ-Schule
        SUBtab.Columns.Add(New DataColumn("Ort", GetType(String))) 'Ort-Schule
        SUBtab.Columns.Add(New DataColumn("Telefon", GetType(String))) 'Telefon-Schule
        SUBtab.Columns.Add(New DataColumn("FaxNummer", GetType(String))) 'Fax-Schule
        SUBtab.Columns.Add(New DataColumn("EMail", GetType(String))) 'EMail-Schule
        SUBtab.Columns.Add(New DataColumn("Schuljahr", GetType(String))) 'Schuljahr
        SUBtab.Columns.Add(New DataColumn("Auflage", GetType(String))) 'Auflage
        SUBtab.Columns.Add(New DataColumn("Autoren", GetType(String))) 'Autoren
        SUBtab.Columns.Add(New DataColumn("Buchtitel1", GetType(String))) 'Buchtitel 1-Zeile
        SUBtab.Columns.Add(New DataColumn("Buchtitel2", GetType(String))) 'Buchtitel 2-Zeile
        SUBtab.Columns.Add(New DataColumn("Barcode", GetType(String)))
        SUBtab.Columns.Add(New DataColumn("BarcodeNum", GetType(String)))
        SUBtab.Columns.Add(New DataColumn("ISBN", GetType(String))) 'ISBN
        SUBtab.Columns.Add(New DataColumn("Klassenbezeichnung", GetType(String))) 'Klassenbezeichnung
        SUBtab.Columns.Add(New DataColumn("Klassenlehrer", GetType(String))) 'Klassenlehrer
        SUBtab.Columns.Add(New DataColumn("SubjVorname", GetType(String))) 'Schülervorname
        SUBtab.Columns.Add(New DataColumn("SubjNachname", GetType(String))) 'Schülernachname
        SUBtab.Columns.Add(New DataColumn("SubjBarcode", GetType(String))) 'Schüler-Barcode
        SUBtab.Columns.Add(New DataColumn("SubjStrasse", GetType(String))) 'Schüler Strasse-Schule
        SUBtab.Columns.Add(New DataColumn("SubjHausnr", GetType(String))) 'Schüler HausNr-Schule
        SUBtab.Columns.Add(New DataColumn("SubjOrt", GetType(String))) 'Schüler Ort-Schule
        SUBtab.Columns.Add(New DataColumn("SubjPLZ", GetType(String))) 'Schüler Plz-Schule
        SUBtab.Columns.Add(New DataColumn("xDef1", GetType(String))) 'Definitionsfeld Schüler_Tab
        SUBtab.Columns.Add(New DataColumn("xDef2", GetType(String))) 'Definitionsfeld Schüler_Tab
        SUBtab.Columns.Add(New DataColumn("xDef3", GetType(String))) 'Definitionsfeld Schüler_Tab
        SUBtab.Columns.Add(New DataColumn("xDef4", GetType(String))) 'Definitionsfeld Schüler_Tab

        ' The names may repeat SubjDaten columns such as Auflage or ISBN, because column names
        ' only need to be unique within one table.
        UeAptab.Columns.Add((New DataColumn("Preis_aktuell", GetType(String)))) 'aktueller Preis zum Titel
        UeAptab.Columns.Add((New DataColumn("LMZustand_neu", GetType(String)))) 'neuer Buchzustand (optional, falls nicht initisiert durch Benutzer, = leer!)
        UeAptab.Columns.Add((New DataColumn("Vorgang", GetType(String)))) 'Vorgang ist Ausleihen/ Zurück nehmen
        UeAptab.Columns.Add((New DataColumn("VorgangDatum", GetType(String)))) 'Datum des Vorgangs
        UeAptab.Columns.Add((New DataColumn("VorgangZeit", GetType(String)))) 'Uhrzeit des Vorgangs
        UeAptab.Columns.Add((New DataColumn("Nummer", GetType(String)))) 'Nummer im Pool
        UeAptab.Columns.Add((New DataColumn("Abteilung", GetType(String)))) 'Abteilung
        UeAptab.Columns.Add((New DataColumn("Ansprechpartner", GetType(String)))) 'Ansprechpartner
        UeAptab.Columns.Add((New DataColumn("Auflage", GetType(String)))) '"Auflage"
        UeAptab.Columns.Add((New DataColumn("Autoren", GetType(String)))) '"Autoren"
        UeAptab.Columns.Add((New DataColumn("Buchtitel1", GetType(String)))) '"Buchtitel1"
        UeAptab.Columns.Add((New DataColumn("Buchtitel2", GetType(String)))) '"Buchtitel2"
        UeAptab.Columns.Add((New DataColumn("Barcode", GetType(String)))) '"Barcode"
        UeAptab.Columns.Add((New DataColumn("BarcodeNum", GetType(String))))
        UeAptab.Columns.Add((New DataColumn("Beschaffungsart", GetType(String))))
        UeAptab.Columns.Add((New DataColumn("Fach", GetType(String))))
        UeAptab.Columns.Add((New DataColumn("GarantieBis", GetType(String))))
        UeAptab.Columns.Add((New DataColumn("Gegenstand", GetType(String))))
        UeAptab.Columns.Add((New DataColumn("Herausgeber", GetType(String))))
        UeAptab.Columns.Add((New DataColumn("ISBN", GetType(String))))
        UeAptab.Columns.Add((New DataColumn("InventarNr", GetType(String))))
        UeAptab.Columns.Add((New DataColumn("Jahr", GetType(String))))
        UeAptab.Columns.Add((New DataColumn("Kaufdatum", GetType(String))))
        UeAptab.Columns.Add((New DataColumn("Kaufpreis", GetType(String))))
        UeAptab.Columns.Add((New DataColumn("Preis_ms", GetType(String))))
        UeAptab.Columns.Add((New DataColumn("Preis_Leiher", GetType(String))))
        UeAptab.Columns.Add((New DataColumn("Preis_Schule", GetType(String))))
        UeAptab.Columns.Add((New DataColumn("LFDNr", GetType(String))))
        UeAptab.Columns.Add((New DataColumn("Lieferant", GetType(String))))
        UeAptab.Columns.Add((New DataColumn("RaumBemerkung", GetType(String))))
        UeAptab.Columns.Add((New DataColumn("RaumBezeichnung", GetType(String))))
        UeAptab.Columns.Add((New DataColumn("Sachbegriff", GetType(String))))
        UeAptab.Columns.Add((New DataColumn("LagerArt", GetType(String))))
        UeAptab.Columns.Add((New DataColumn("Schulart", GetType(String)))) 'Schulart
        UeAptab.Columns.Add((New DataColumn("SerienNr", GetType(String))))
        UeAptab.Columns.Add((New DataColumn("Standort", GetType(String))))
        UeAptab.Columns.Add((New DataColumn("Stueckzahl", GetType(String))))
        UeAptab.Columns.Add((New DataColumn("Verantwortlicher", GetType(String))))
        UeAptab.Columns.Add((New DataColumn("Bestellnummer", GetType(String))))
        UeAptab.Columns.Add((New DataColumn("stat_gut_iLager", GetType(String))))
        UeAptab.Columns.Add((New DataColumn("stat_gut_verliehen", GetType(String))))
        UeAptab.Columns.Add((New DataColumn("stat_gut_Gesamt", GetType(String))))
        UeAptab.Columns.Add((New DataColumn("stat_mittel_iLager", GetType(String))))
        UeAptab.Columns.Add((New DataColumn("stat_mittel_verliehen", GetType(String))))
        UeAptab.Columns.Add((New DataColumn("stat_mittel_Gesamt", GetType(String))))
        UeAptab.Columns.Add((New DataColumn("stat_schlecht_iLager", GetType(String))))
        UeAptab.Columns.Add((New DataColumn("stat_schlecht_verliehen", GetType(String))))
        UeAptab.Columns.Add((New DataColumn("stat_schlecht_Gesamt", GetType(String))))
        UeAptab.Columns.Add((New DataColumn("stat_unbek_iLager", GetType(String))))
        UeAptab.Columns.Add((New DataColumn("stat_unbek_verliehen", GetType(String))))
        UeAptab.Columns.Add((New DataColumn("stat_unbek_Gesamt", GetType(String))))
        UeAptab.Columns.Add((New DataColumn("stat_verliehen_gesamt", GetType(String))))
        UeAptab.Columns.Add((New DataColumn("stat_Gesamt_gesamt", GetType(String))))
        UeAptab.Columns.Add((New DataColumn("stat_iLager_gesamt", GetType(String))))
        UeAptab.Columns.Add((New DataColumn("Klassenstufe_Von", GetType(String))))
        UeAptab.Columns.Add((New DataColumn("Klassenstufe_Bis", GetType(String))))
        UeAptab.Columns.Add((New DataColumn("PaketBezeichnung", GetType(String))))
        UeAptab.Columns.Add((New DataColumn("Def1", GetType(String))))
        UeAptab.Columns.Add((New DataColumn("Def2", GetType(String))))
        UeAptab.Columns.Add((New DataColumn("Def3", GetType(String))))
        UeAptab.Columns.Add((New DataColumn("Def4", GetType(String))))


        Dim drubeiRow = SUBtab.NewRow
        ' The row is passed together with its table for initialisation and only added afterwards,
        ' so it enters the table already filled.
        InitSchuldatenDruck(SUBtab, drubeiRow)
        SUBtab.Rows.Add(drubeiRow)

        ' All columns of this row are null, and OneStarterForAll removes the first UEAP row once
        ' further rows follow it.
        UeAptab.Rows.Add(UeAptab.NewRow())
        Return tabSet
    End Function

    ''' <summary>
    ''' Unlike the three related tables, the logbook uses one flat table "Daten" with no relations.
    ''' It holds school, subject, book and transaction columns together. Because there is no
    ''' SubjDaten table, PrintPDFLL reads the person fields from this first table.
    ''' </summary>
    Public Function CreatePrintTableSubUeapLogBuch() As DataSet

        Dim tabSet As New DataSet
        Dim LogBuchtab As New DataTable("Daten") 'Tabelle anlegen

        Dim columnSdId = New DataColumn("SD_ID", GetType(Integer))
        Dim columnSdKlaId = New DataColumn("SD_KLA_ID", GetType(Integer))
        LogBuchtab.Columns.Add(columnSdId)
        LogBuchtab.Columns.Add(columnSdKlaId)

        tabSet.Tables.Add(LogBuchtab)

        'Hier werden die Columns für die Schulddaten des Schülers angelegt
        LogBuchtab.Columns.Add(New DataColumn("Url", GetType(String))) 'Url-Schule
        LogBuchtab.Columns.Add(New DataColumn("Schulname", GetType(String))) 'Schulname
        LogBuchtab.Columns.Add(New DataColumn("Schulname2", GetType(String))) 'Schulname
        LogBuchtab.Columns.Add(New DataColumn("SText1", GetType(String))) 'SText1
        LogBuchtab.Columns.Add(New DataColumn("Strasse", GetType(String))) 'Strasse-Schule
        LogBuchtab.Columns.Add(New DataColumn("PLZ", GetType(String))) 'PLZ-Schule
        LogBuchtab.Columns.Add(New DataColumn("Ort", GetType(String))) 'Ort-Schule
        LogBuchtab.Columns.Add(New DataColumn("Telefon", GetType(String))) 'Telefon-Schule
        LogBuchtab.Columns.Add(New DataColumn("FaxNummer", GetType(String))) 'Fax-Schule
        LogBuchtab.Columns.Add(New DataColumn("EMail", GetType(String))) 'EMail-Schule
        LogBuchtab.Columns.Add(New DataColumn("Schuljahr", GetType(String))) 'Schuljahr
        LogBuchtab.Columns.Add(New DataColumn("Auflage", GetType(String))) 'Auflage
        LogBuchtab.Columns.Add(New DataColumn("Autoren", GetType(String))) 'Autoren
        LogBuchtab.Columns.Add(New DataColumn("Buchtitel1", GetType(String))) 'Buchtitel 1-Zeile
        LogBuchtab.Columns.Add(New DataColumn("Buchtitel2", GetType(String))) 'Buchtitel 2-Zeile
        LogBuchtab.Columns.Add(New DataColumn("Barcode", GetType(String)))
        LogBuchtab.Columns.Add(New DataColumn("BarcodeNum", GetType(String)))
        LogBuchtab.Columns.Add(New DataColumn("ISBN", GetType(String))) 'ISBN
        LogBuchtab.Columns.Add(New DataColumn("Klassenbezeichnung", GetType(String))) 'Klassenbezeichnung
        LogBuchtab.Columns.Add(New DataColumn("Klassenlehrer", GetType(String))) 'Klassenlehrer
        LogBuchtab.Columns.Add(New DataColumn("SubjVorname", GetType(String))) 'Schülervorname
        LogBuchtab.Columns.Add(New DataColumn("SubjNachname", GetType(String))) 'Schülernachname
        LogBuchtab.Columns.Add(New DataColumn("SubjBarcode", GetType(String))) 'Schüler-Barcode
        LogBuchtab.Columns.Add(New DataColumn("SubjStrasse", GetType(String))) 'Schüler Strasse-Schule
        LogBuchtab.Columns.Add(New DataColumn("SubjOrt", GetType(String))) 'Schüler Ort-Schule
        LogBuchtab.Columns.Add(New DataColumn("SubjPLZ", GetType(String))) 'Schüler Plz-Schule
        LogBuchtab.Columns.Add(New DataColumn("xDef1", GetType(String))) 'Definitionsfeld Schüler_Tab
        LogBuchtab.Columns.Add(New DataColumn("xDef2", GetType(String))) 'Definitionsfeld Schüler_Tab
        LogBuchtab.Columns.Add(New DataColumn("xDef3", GetType(String))) 'Definitionsfeld Schüler_Tab
        LogBuchtab.Columns.Add(New DataColumn("xDef4", GetType(String))) 'Definitionsfeld Schüler_Tab

        ' The book title and barcode columns have LM names here, next to the Buchtitel and Barcode
        ' columns added above.
        LogBuchtab.Columns.Add((New DataColumn("LMTitel1", GetType(String)))) 'Buchtitel 1-Zeile
        LogBuchtab.Columns.Add((New DataColumn("LMTitel2", GetType(String)))) 'Buchtitel 2-Zeile
        LogBuchtab.Columns.Add((New DataColumn("LMBarcode", GetType(String))))
        LogBuchtab.Columns.Add((New DataColumn("LMBarcodeExemplar", GetType(String))))

        LogBuchtab.Columns.Add((New DataColumn("LMZustand_alt", GetType(String)))) 'Alter Buchzustand
        LogBuchtab.Columns.Add((New DataColumn("LMZustand_neu", GetType(String)))) 'neuer Buchzustand (optional, falls nicht initisiert durch Benutzer, = leer!)
        LogBuchtab.Columns.Add((New DataColumn("Vorgang", GetType(String)))) 'Vorgang ist Ausleihen/ Zurück nehmen
        LogBuchtab.Columns.Add((New DataColumn("VorgangDatum", GetType(String)))) 'Datum des Vorgangs
        LogBuchtab.Columns.Add((New DataColumn("VorgangZeit", GetType(String)))) 'Uhrzeit des Vorgangs
        LogBuchtab.Columns.Add((New DataColumn("preis_aktuell", GetType(String)))) 'aktueller Preis zum Titel

        ' Initialised like the SubjDaten row, but this table has Schulname2 and lacks SubjHausnr,
        ' so the initialiser meets a different column set.
        Dim drubeiRow = LogBuchtab.NewRow
        InitSchuldatenDruck(LogBuchtab, drubeiRow)
        LogBuchtab.Rows.Add(drubeiRow)

        Return tabSet
    End Function

End Class
