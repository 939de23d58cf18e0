''' <summary>
''' Backs up the inventory tables of the current database to a folder of XML files and restores them
''' from such a folder. The backup path queries each table through m_Plausi's query helper, wraps it
''' in a DataSet and writes a data file plus an "s"-prefixed schema file; which person and class
''' tables are written depends on the host program. Restoring runs in two stages through
''' StartImportRuecksicherung: a read stage loads the data files into the DataSet fields, then a map
''' stage recreates the tables and passes each DataSet to an ImportInsertTo method that inserts it
''' row by row through m_Plausi. Progress goes out both through the parameterless event and through
''' the two constructor callbacks, and errors are reported to the ErrorManager rather than thrown to
''' the caller.
''' </summary>
Public Class ImportManagerSicherung
    ''' <summary>
    ''' Raised once per processed table in both directions, so a listener can only count steps; it
    ''' carries no table name or total.
    ''' </summary>
    Public Event evemsgToolstripProgressBar As delmsgToolstripProgressBar
    Private m_Plausi As Plausibilitaet
    Private path As String 'Pfad zur Sicherungsdatei
    ''' <summary>
    ''' The DataSet fields are the hand-off between DoRuecksicherung1Read and DoRuecksicherung2Map;
    ''' during a backup some of them are reused as scratch holders for several different tables.
    ''' </summary>
    Private m_dsBU_INDI As DataSet
    Private m_dsBU_BESTA As DataSet
    Private m_dsBU_PAKET As DataSet
    Private m_dsBU_Praktikanten As DataSet
    Private m_dsBU_PAKET_BESTA As DataSet
    Private m_dsBU_Log As DataSet
    Private m_dsBU_MAHNWESEN As DataSet
    Private m_dsBU_ORTE As DataSet
    Private m_dsBU_ORTE_ART As DataSet
    Private m_dsBU_GRUPPE As DataSet
    Private m_dsSchueler As DataSet
    Private m_dsKlassen As DataSet
    Private m_dsLehrer As DataSet
    Private m_bu_lizenz As DataSet
    ''' <summary>
    ''' The two id-map DataSets are created here instead of in the read stage, so the ASV import
    ''' always receives a non-null DataSet even when its file could not be read.
    ''' </summary>
    Private m_dsbu_leh_map As New DataSet
    Private m_dsbu_sch_map As New DataSet
    Private EM As ErrorManager
    ''' <summary>
    ''' Advances the progress bar by one step; may be Nothing for a backup, but the restore
    ''' importers invoke it without a check.
    ''' </summary>
    Private m_SetProgressBarValue As Action
    ''' <summary>
    ''' Sets the progress maximum, typically to the row count of the table about to be imported.
    ''' </summary>
    Private m_SetProgressBarMaxValue As Action(Of Double)
    Private m_dsSCHINKLA As DataSet
    ''' <summary>
    ''' Restored group memberships, filled by the read stage and consumed by
    ''' ImportInsertToBU_GRUPPE_PERSON.
    ''' </summary>
    Private dsBU_GRUPPE_Person As New DataSet


    ''' <summary>
    ''' Both callbacks are stored as given; the ErrorManager is built from the user path and
    ''' all-users flag held by the Plausibilitaet instance, so that instance must be fully set up
    ''' first.
    ''' </summary>
    Sub New(ByVal m_Plausi As Plausibilitaet, ByVal path As String,
            ByVal SetProgressBarValue As Action, ByVal SetProgressBarMaxValue As Action(Of Double))
        m_SetProgressBarMaxValue = SetProgressBarMaxValue
        m_SetProgressBarValue = SetProgressBarValue
        EM = New ErrorManager(False, m_Plausi.m_USERAppPath, m_Plausi.m_AllUser)
        Me.m_Plausi = m_Plausi
        Me.path = path
    End Sub

    ''' <summary>
    ''' Returns the result of the backup unchanged: False for the Atlantis and Schild hosts, True
    ''' once every table has been written.
    ''' </summary>
    Public Function StartImportSicherung() As Boolean
        If DoSicherung1() Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' The map stage only runs when every required file was read, so a failed read leaves the
    ''' database untouched, because CreateDBTables is never reached. The flag selects the
    ''' SPlan-to-SVP mapping, which rewrites borrower ids and skips several tables.
    ''' </summary>
    Public Function StartImportRuecksicherung(Optional ByVal MApFromSplanToSVP As Boolean = False) As Boolean
        If DoRuecksicherung1Read() Then
            If DoRuecksicherung2Map(MApFromSplanToSVP) = True Then
                Return True
            Else
                Return False

            End If

        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Writes one XML data file and one schema file per table into the target folder, in a fixed
    ''' order, reporting progress after each table.
    ''' </summary>
    Private Function DoSicherung1() As Boolean
        'Datenbanktabelle deklarieren

        Dim tbDBLager As DataTable
        ' A path that already names an InvDS folder is used as is; otherwise a subfolder named
        ' with the current short date string, whose format depends on the culture, is appended and
        ' created. The field path is overwritten, so later calls on the same instance reuse this
        ' folder.
        If Not path.Contains("InvDS") Then
            path = path & "\\InvDS" & Date.Now.ToShortDateString


            System.IO.Directory.CreateDirectory(path)
        End If

        ' Each exported table then raises the event once and invokes the value callback once, when
        ' that callback is set, against a maximum of 15.
        RaiseEvent evemsgToolstripProgressBar()

        If Not m_SetProgressBarMaxValue Is Nothing Then
            m_SetProgressBarMaxValue.Invoke(15)
        End If
        ' Atlantis and Schild hosts write no files and return False, but the folder has already
        ' been created by this point.
        If m_Plausi.m_HostAnwendung = helper.HostProgramm.Atlantis Then


            RaiseEvent evemsgToolstripProgressBar()
            RaiseEvent evemsgToolstripProgressBar()

            RaiseEvent evemsgToolstripProgressBar()
            RaiseEvent evemsgToolstripProgressBar()

            Return False

        End If

        If m_Plausi.m_HostAnwendung = helper.HostProgramm.Schild Then

            Return False

        End If



        ' Non-ASV hosts export the person tables themselves; ASV hosts export only the two id-map
        ' tables, which advance no progress and raise no event.
        If m_Plausi.m_HostAnwendung <> helper.HostProgramm.ASV Then
            'Schüler exportieren

            m_dsSchueler = New DataSet
            ' The second argument to ExecQueryDTAdapter is 0 in every query of this class.
            m_dsSchueler.Tables.Add(m_Plausi._ExecQuery.ExecQueryDTAdapter("SELECT * FROM schueler", 0))
            m_dsSchueler.WriteXml(path & "\SCHUELER.xml")
            m_dsSchueler.WriteXmlSchema(path & "\sSCHUELER.xml")
            RaiseEvent evemsgToolstripProgressBar()
            If Not m_SetProgressBarValue Is Nothing Then
                m_SetProgressBarValue.Invoke()
            End If

            'Lehrer
            m_dsLehrer = New DataSet
            m_dsLehrer.Tables.Add(m_Plausi._ExecQuery.ExecQueryDTAdapter("SELECT * FROM LEHRER", 0))
            ' The teacher file name "_EHRER.xml" must match the name read back in
            ' DoRuecksicherung1Read and in the SPlan-to-SVP mapping.
            m_dsLehrer.WriteXml(path & "\_EHRER.xml")
            m_dsLehrer.WriteXmlSchema(path & "\s_EHRER.xml")
            RaiseEvent evemsgToolstripProgressBar()
            If Not m_SetProgressBarValue Is Nothing Then
                m_SetProgressBarValue.Invoke()
            End If

            'SCHULERSINKLASSEN NOT ASV
            m_dsKlassen = New DataSet
            m_dsKlassen.Tables.Add(m_Plausi._ExecQuery.ExecQueryDTAdapter("SELECT * FROM schueler_in_klassen", 0))
            m_dsKlassen.WriteXml(path & "\SCHINKLASSEN.xml")
            m_dsKlassen.WriteXmlSchema(path & "\sSCHINKLASSEN.xml")
            RaiseEvent evemsgToolstripProgressBar()
            If Not m_SetProgressBarValue Is Nothing Then
                m_SetProgressBarValue.Invoke()
            End If

            'Klassen SVP and Standalone
            m_dsKlassen = New DataSet
            If m_Plausi.m_HostAnwendung = helper.HostProgramm.SVP Then
                ' hlpGetSchuljahrID returns a constant, so on SVP hosts only klassen rows with
                ' schuljahr_id 1 are written; other hosts write all classes.
                m_dsKlassen.Tables.Add(m_Plausi._ExecQuery.ExecQueryDTAdapter("SELECT * FROM klassen where schuljahr_id = " & hlpGetSchuljahrID(), 0))
            Else
                m_dsKlassen.Tables.Add(m_Plausi._ExecQuery.ExecQueryDTAdapter("SELECT * FROM klassen  ", 0))
            End If
            m_dsKlassen.WriteXml(path & "\KLASSEN.xml")
            m_dsKlassen.WriteXmlSchema(path & "\sKLASSEN.xml")
            RaiseEvent evemsgToolstripProgressBar()
            If Not m_SetProgressBarValue Is Nothing Then
                m_SetProgressBarValue.Invoke()
            End If
        Else

            Dim dsLehrerMap As New DataSet

            dsLehrerMap.Tables.Add(m_Plausi._ExecQuery.ExecQueryDTAdapter("SELECT * FROM bu_leh_id_map", 0))
            dsLehrerMap.WriteXml(path & "\bu_leh_id_map.xml")
            dsLehrerMap.WriteXmlSchema(path & "\sbu_leh_id_map.xml")

            Dim m_dssch_id_map As New DataSet

            m_dssch_id_map.Tables.Add(m_Plausi._ExecQuery.ExecQueryDTAdapter("SELECT * FROM bu_sch_id_map", 0))
            m_dssch_id_map.WriteXml(path & "\bu_sch_id_map.xml")
            m_dssch_id_map.WriteXmlSchema(path & "\sbu_sch_id_map.xml")

        End If


        tbDBLager = m_Plausi._ExecQuery.ExecQueryDTAdapter("SELECT * FROM BU_PAKET", 0)
        m_dsBU_PAKET = New DataSet
        m_dsBU_PAKET.Tables.Add(tbDBLager)
        m_dsBU_PAKET.WriteXml(path & "\BU_PAKET.xml")
        m_dsBU_PAKET.WriteXmlSchema(path & "\sBU_PAKET.xml")
        If Not m_SetProgressBarValue Is Nothing Then
            m_SetProgressBarValue.Invoke()
        End If
        RaiseEvent evemsgToolstripProgressBar()

        tbDBLager = m_Plausi._ExecQuery.ExecQueryDTAdapter("SELECT * FROM BU_INDI", 0)
        m_dsBU_INDI = New DataSet
        m_dsBU_INDI.Tables.Add(tbDBLager)
        ' The BU_INDI data goes to Index.xml and BU_BESTA to Bestand.xml; these file names differ
        ' from the table names and are the ones the read stage expects.
        m_dsBU_INDI.WriteXml(path & "\Index.xml")
        m_dsBU_INDI.WriteXmlSchema(path & "\sIndex.xml")
        RaiseEvent evemsgToolstripProgressBar()

        If Not m_SetProgressBarValue Is Nothing Then
            m_SetProgressBarValue.Invoke()
        End If
        tbDBLager = m_Plausi._ExecQuery.ExecQueryDTAdapter("SELECT * FROM BU_BESTA", 0)
        m_dsBU_BESTA = New DataSet
        m_dsBU_BESTA.Tables.Add(tbDBLager)
        m_dsBU_BESTA.WriteXml(path & "\Bestand.xml")
        m_dsBU_BESTA.WriteXmlSchema(path & "\sBestand.xml")
        RaiseEvent evemsgToolstripProgressBar()

        If Not m_SetProgressBarValue Is Nothing Then
            m_SetProgressBarValue.Invoke()
        End If

        tbDBLager = m_Plausi._ExecQuery.ExecQueryDTAdapter("SELECT * FROM BU_PAKET_BESTA", 0)
        m_dsBU_PAKET_BESTA = New DataSet
        m_dsBU_PAKET_BESTA.Tables.Add(tbDBLager)
        m_dsBU_PAKET_BESTA.WriteXml(path & "\BU_PAKET_BESTA.xml")
        m_dsBU_PAKET_BESTA.WriteXmlSchema(path & "\sBU_PAKET_BESTA.xml")
        RaiseEvent evemsgToolstripProgressBar()

        If Not m_SetProgressBarValue Is Nothing Then
            m_SetProgressBarValue.Invoke()
        End If

        tbDBLager = m_Plausi._ExecQuery.ExecQueryDTAdapter("SELECT * FROM BU_gruppe", 0)
        ' From here on m_dsBU_BESTA and m_dsBU_PAKET_BESTA serve as scratch DataSets for other
        ' tables; only the file name written decides which table a file restores into.
        m_dsBU_BESTA = New DataSet
        m_dsBU_BESTA.Tables.Add(tbDBLager)
        m_dsBU_BESTA.WriteXml(path & "\BU_GRUPPE.xml")
        m_dsBU_BESTA.WriteXmlSchema(path & "\sBU_GRUPPE.xml")
        RaiseEvent evemsgToolstripProgressBar()

        If Not m_SetProgressBarValue Is Nothing Then
            m_SetProgressBarValue.Invoke()
        End If
        tbDBLager = m_Plausi._ExecQuery.ExecQueryDTAdapter("SELECT * FROM BU_gruppe_person", 0)
        m_dsBU_PAKET_BESTA = New DataSet
        m_dsBU_PAKET_BESTA.Tables.Add(tbDBLager)
        m_dsBU_PAKET_BESTA.WriteXml(path & "\BU_GRUPPE_PERSON.xml")
        m_dsBU_PAKET_BESTA.WriteXmlSchema(path & "\sBU_GRUPPE_PERSON.xml")
        RaiseEvent evemsgToolstripProgressBar()
        If Not m_SetProgressBarValue Is Nothing Then
            m_SetProgressBarValue.Invoke()
        End If
        tbDBLager = m_Plausi._ExecQuery.ExecQueryDTAdapter("SELECT * FROM BU_praktikanten", 0)
        m_dsBU_BESTA = New DataSet
        m_dsBU_BESTA.Tables.Add(tbDBLager)
        m_dsBU_BESTA.WriteXml(path & "\BU_PRAKTIKANTEN.xml")
        m_dsBU_BESTA.WriteXmlSchema(path & "\sBU_PRAKTIKANTEN.xml")
        'BU_Praktikanten
        RaiseEvent evemsgToolstripProgressBar()

        If Not m_SetProgressBarValue Is Nothing Then
            m_SetProgressBarValue.Invoke()
        End If

        tbDBLager = m_Plausi._ExecQuery.ExecQueryDTAdapter("SELECT * FROM BU_Log", 0)
        m_dsBU_BESTA = New DataSet
        m_dsBU_BESTA.Tables.Add(tbDBLager)
        m_dsBU_BESTA.WriteXml(path & "\BU_Log.xml")
        m_dsBU_BESTA.WriteXmlSchema(path & "\sBU_Log.xml")
        RaiseEvent evemsgToolstripProgressBar()
        If Not m_SetProgressBarValue Is Nothing Then
            m_SetProgressBarValue.Invoke()
        End If
        tbDBLager = m_Plausi._ExecQuery.ExecQueryDTAdapter("SELECT * FROM BU_MAHNWESEN", 0)
        m_dsBU_BESTA = New DataSet
        m_dsBU_BESTA.Tables.Add(tbDBLager)
        m_dsBU_BESTA.WriteXml(path & "\BU_MAHNWESEN.xml")
        m_dsBU_BESTA.WriteXmlSchema(path & "\sBU_MAHNWESEN.xml")
        RaiseEvent evemsgToolstripProgressBar()
        If Not m_SetProgressBarValue Is Nothing Then
            m_SetProgressBarValue.Invoke()
        End If
        tbDBLager = m_Plausi._ExecQuery.ExecQueryDTAdapter("SELECT * FROM BU_ORTE", 0)
        m_dsBU_BESTA = New DataSet
        m_dsBU_BESTA.Tables.Add(tbDBLager)
        m_dsBU_BESTA.WriteXml(path & "\BU_ORTE.xml")
        m_dsBU_BESTA.WriteXmlSchema(path & "\sBU_ORTE.xml")
        RaiseEvent evemsgToolstripProgressBar()
        If Not m_SetProgressBarValue Is Nothing Then
            m_SetProgressBarValue.Invoke()
        End If

        tbDBLager = m_Plausi._ExecQuery.ExecQueryDTAdapter("SELECT * FROM BU_ORTE_ART", 0)
        m_dsBU_BESTA = New DataSet
        m_dsBU_BESTA.Tables.Add(tbDBLager)
        m_dsBU_BESTA.WriteXml(path & "\BU_ORTE_ART.xml")
        m_dsBU_BESTA.WriteXmlSchema(path & "\sBU_ORTE_ART.xml")
        RaiseEvent evemsgToolstripProgressBar()
        If Not m_SetProgressBarValue Is Nothing Then
            m_SetProgressBarValue.Invoke()
        End If


        ' The license table est_lizenzen is saved as BU_Liz.xml, which the read stage treats as
        ' optional.
        tbDBLager = m_Plausi._ExecQuery.ExecQueryDTAdapter("SELECT * FROM est_lizenzen", 0)
        m_dsBU_PAKET = New DataSet
        m_dsBU_PAKET.Tables.Add(tbDBLager)
        m_dsBU_PAKET.WriteXml(path & "\BU_Liz.xml")
        m_dsBU_PAKET.WriteXmlSchema(path & "\sBU_Liz.xml")
        If Not m_SetProgressBarValue Is Nothing Then
            m_SetProgressBarValue.Invoke()
        End If
        RaiseEvent evemsgToolstripProgressBar()
        EM.InfoHandling("Bestandsdaten wurden gesichert.")
        Return True

    End Function

    ''' <summary>
    ''' Loads the backup files into the DataSet fields, reading only data files with ReadXml, so
    ''' column names come from the data itself. Index, Bestand, BU_PAKET, BU_PAKET_BESTA, BU_GRUPPE
    ''' and BU_GRUPPE_PERSON are required: any failure there reaches the outer Catch and returns
    ''' False without a message. The other files each have their own Try, leaving an empty DataSet
    ''' behind on failure.
    ''' </summary>
    Private Function DoRuecksicherung1Read() As Boolean
        Try
        m_dsBU_INDI = New DataSet
        m_dsBU_INDI.ReadXml(path & "\Index.xml")
            RaiseEvent evemsgToolstripProgressBar()


            m_dsBU_BESTA = New DataSet
            m_dsBU_BESTA.ReadXml(path & "\Bestand.xml")
            RaiseEvent evemsgToolstripProgressBar()

            m_dsBU_PAKET = New DataSet
            m_dsBU_PAKET.ReadXml(path & "\BU_PAKET.xml")
            RaiseEvent evemsgToolstripProgressBar()
            Try
                ' A missing practicant file is reported silently; the empty DataSet then has no
                ' tables, so ImportInsertToBU_PRAKTIKANTEN skips it.
                m_dsBU_Praktikanten = New DataSet
                m_dsBU_Praktikanten.ReadXml(path & "\BU_PRAKTIKANTEN.xml")
                RaiseEvent evemsgToolstripProgressBar()
            Catch ex As Exception
                EM.ErrorHandlingSilent(ex, "Keine Sicherung der Praktikanten vorhanden!" & vbNewLine & ex.Message)
            End Try
        m_dsBU_PAKET_BESTA = New DataSet
        m_dsBU_PAKET_BESTA.ReadXml(path & "\BU_PAKET_BESTA.xml")
            RaiseEvent evemsgToolstripProgressBar()
        m_dsBU_GRUPPE = New DataSet
            m_dsBU_GRUPPE.ReadXml(path & "\BU_GRUPPE.xml")
            RaiseEvent evemsgToolstripProgressBar()

            dsBU_GRUPPE_Person = New DataSet
            dsBU_GRUPPE_Person.ReadXml(path & "\BU_GRUPPE_PERSON.xml")
            RaiseEvent evemsgToolstripProgressBar()

            Try
                ' Unlike the other optional files, a missing log file is reported through the
                ' visible ErrorHandling, but reading still continues.
                m_dsBU_Log = New DataSet
                m_dsBU_Log.ReadXml(path & "\BU_Log.xml")
                RaiseEvent evemsgToolstripProgressBar()
            Catch ex As Exception
                EM.ErrorHandling(ex, "File nicht gefunden" & path & "\BU_Log.xml")
            End Try

            ' The DataSet is created outside the Try, so the field is never Nothing even when the
            ' file is absent.
            m_dsBU_MAHNWESEN = New DataSet
            Try
                m_dsBU_MAHNWESEN.ReadXml(path & "\BU_MAHNWESEN.xml")
            Catch ex As Exception
                EM.ErrorHandlingSilent(ex, "s+BU_MAHNWESEN.xml wurde nicht gefunden!")
            End Try
            RaiseEvent evemsgToolstripProgressBar()
            m_dsBU_ORTE = New DataSet
            Try
                m_dsBU_ORTE.ReadXml(path & "\BU_Orte.xml")
            Catch ex As Exception
                EM.ErrorHandlingSilent(ex, "s+BU_Orte.xml wurde nicht gefunden!")
            End Try
            RaiseEvent evemsgToolstripProgressBar()
            m_dsBU_ORTE_ART = New DataSet
            Try
                m_dsBU_ORTE_ART.ReadXml(path & "\BU_Orte_ART.xml")
            Catch ex As Exception
                EM.ErrorHandlingSilent(ex, "s+BU_Orte_ART.xml wurde nicht gefunden!")
            End Try

            Try
                ' Both map files are read only on ASV hosts; if the student map fails, the teacher
                ' map is not attempted, because both reads share one Try.
                If m_Plausi.m_HostAnwendung = helper.HostProgramm.ASV Then
                    m_dsbu_sch_map.ReadXml(path & "\BU_sch_id_map.xml")
                    m_dsbu_leh_map.ReadXml(path & "\BU_leh_id_map.xml")
                End If
            Catch ex As Exception
                EM.ErrorHandling(ex, path & "\BU_sch_id_map.xml/BU_leh_id_map wurde nicht gefunden!")
            End Try

            RaiseEvent evemsgToolstripProgressBar()
            m_bu_lizenz = New DataSet
            Try
                m_bu_lizenz.ReadXml(path & "\BU_Liz.xml")
            Catch ex As Exception
                EM.ErrorHandlingSilent(ex, "s+BU_Liz.xml wurde nicht gefunden!")
            End Try
            RaiseEvent evemsgToolstripProgressBar()


            ' Person and class files are required only for Standalone and SPlan; any failure among
            ' these four reports an error and aborts the read.
            If m_Plausi.m_HostAnwendung = helper.HostProgramm.Standalone Or m_Plausi.m_HostAnwendung = helper.HostProgramm.SPlan Then
                'Schueler etc. nur bei Standalone bzw Splan
                Try
                    m_dsSchueler = New DataSet
                    m_dsSchueler.ReadXml(path & "\SCHUELER.xml")
                    RaiseEvent evemsgToolstripProgressBar()

                    m_dsKlassen = New DataSet
                    m_dsKlassen.ReadXml(path & "\KLASSEN.xml")
                    RaiseEvent evemsgToolstripProgressBar()

                    m_dsLehrer = New DataSet
                    m_dsLehrer.ReadXml(path & "\_EHRER.xml")
                    RaiseEvent evemsgToolstripProgressBar()

                    m_dsSCHINKLA = New DataSet
                    m_dsSCHINKLA.ReadXml(path & "\SCHINKLASSEN.xml")
                    RaiseEvent evemsgToolstripProgressBar()
                Catch ex As Exception
                    EM.ErrorHandling(ex, "Fehler beim laden der Sicherungsdateien(Schüler,Klasse,Lehrer).")
                    Return False
                End Try
            End If

        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Recreates the tables and imports every loaded DataSet in a fixed order. Each importer except
    ''' ImportInsertToBu_Indi and the mapping variant catches its own errors, so one failing table
    ''' does not stop the others. An exception that escapes an importer ends the remaining steps
    ''' here, reports possibly incomplete data and returns False.
    ''' </summary>
    Private Function DoRuecksicherung2Map(Optional ByVal MApFromSplanToSVP As Boolean = False) As Boolean
        Try

            ' Runs before any insert; everything below assumes the target tables exist.
            m_Plausi.CreateDBTables()


            ' The id maps come first on ASV hosts, ahead of all inventory data.
            If m_Plausi.m_HostAnwendung = helper.HostProgramm.ASV Then
                ImportInsertToBu_leh_map_id(m_dsbu_leh_map)
                ImportInsertToBu_sch_map_id(m_dsbu_sch_map)
            End If
            ' Location types are inserted before locations; both steps are skipped when mapping
            ' from SPlan to SVP.
            If MApFromSplanToSVP = False Then
                ImportInsertToBU_Orte_Art(m_dsBU_ORTE_ART)
                ImportInsertToBU_Orte(m_dsBU_ORTE)
            End If

            ImportInsertToBu_Besta(m_dsBU_BESTA)
            RaiseEvent evemsgToolstripProgressBar()
            ' The mapping variant rewrites borrower ids to match the current database before
            ' inserting; the plain variant inserts the backup ids unchanged.
            If MApFromSplanToSVP Then
                    ImportInsertToBu_IndiMapFromSplanToSVP(m_dsBU_INDI)
                Else
                    ImportInsertToBu_Indi(m_dsBU_INDI)
                End If

                RaiseEvent evemsgToolstripProgressBar()

                ImportInsertToBU_PAKET_BESTA(m_dsBU_PAKET_BESTA)
            RaiseEvent evemsgToolstripProgressBar()

            ImportInsertToBU_PAKET(m_dsBU_PAKET)
            RaiseEvent evemsgToolstripProgressBar()

            ImportInsertToBU_GRUPPE(m_dsBU_GRUPPE)
            RaiseEvent evemsgToolstripProgressBar()

            ImportInsertToBU_GRUPPE_PERSON(dsBU_GRUPPE_Person)
            RaiseEvent evemsgToolstripProgressBar()

            ImportInsertToBU_Lizenz(m_bu_lizenz)
            RaiseEvent evemsgToolstripProgressBar()

            ' Practicants, log and reminder data are restored only in a plain restore, not when
            ' mapping from SPlan to SVP.
            If MApFromSplanToSVP = False Then
                ImportInsertToBU_PRAKTIKANTEN(m_dsBU_Praktikanten)
                ImportInsertToBU_Log(m_dsBU_Log)
                ImportInsertToBU_Mahnwesen(m_dsBU_MAHNWESEN)



            End If
            RaiseEvent evemsgToolstripProgressBar()
            ' This condition must match the one in DoRuecksicherung1Read. For other hosts these
            ' DataSets are not read (only the SPlan mapping reads the teachers).
            If m_Plausi.m_HostAnwendung = helper.HostProgramm.Standalone Or m_Plausi.m_HostAnwendung = helper.HostProgramm.SPlan Then
                ' Teachers, classes, students and the student-class links are imported in this
                ' order, each from the DataSet loaded in the read stage.
                ImportInsertToLehrerSTANDALONE(m_dsLehrer)
                RaiseEvent evemsgToolstripProgressBar()
                ImportInsertToKlassenSTANDALONE(m_dsKlassen)
                RaiseEvent evemsgToolstripProgressBar()
                ImportInsertToSchuelerSTANDALONE(m_dsSchueler)
                RaiseEvent evemsgToolstripProgressBar()
                ImportInsertToSCHINKlassenSTANDALONE(m_dsSCHINKLA)
                RaiseEvent evemsgToolstripProgressBar()
            End If

            Return True

        Catch ex As Exception
            EM.ErrorHandling(ex, "Beim wiederherstellen der Daten ist ein Fehler aufgetreten." & vbNewLine _
                             & "Eventuell sind bereits hergestellte Daten unvollständig.")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts every inventory-item row, first adding BeschDat and InventurJN when the file lacks
    ''' them and filling them with "n.bek." and "N". There is no outer Try: a DataSet without tables
    ''' throws at Tables(0), and the exception ends the whole map stage in DoRuecksicherung2Map.
    ''' Errors on single rows are reported and the loop continues with the next row.
    ''' </summary>
    Public Sub ImportInsertToBu_Indi(ByRef ds As DataSet)
        Dim bBeschdat As Boolean = False

        ' The flags record whether a column was added here, so only then are its values
        ' overwritten; columns present in the file keep their stored values.
        If ds.Tables(0).Columns.Contains("BeschDat") = False Then
            ds.Tables(0).Columns.Add("BeschDat")
            bBeschdat = True
        End If

        Dim bInventur As Boolean = False

        If ds.Tables(0).Columns.Contains("InventurJN") = False Then
            ds.Tables(0).Columns.Add("InventurJN")
            bInventur = True
        End If
        m_SetProgressBarMaxValue.Invoke(ds.Tables(0).Rows.Count)
        Dim row As DataRow
        For Each row In ds.Tables(0).Rows
            If bBeschdat = True Then
                row("BeschDat") = "n.bek."
            End If
            If bInventur = True Then
                row("InventurJN") = "N"
            End If
            Try

                m_Plausi.insertDB_BU_INDI(row)
                ' The progress step runs only after a successful insert, so failed rows do not
                ' advance the bar.
                m_SetProgressBarValue.Invoke()
            Catch ex As Exception
                EM.ErrorHandling(ex, "ImportInsertToBu_Indi DS")
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Inserts inventory-item rows from an SPlan backup into an SVP database, replacing each
    ''' borrower id with the matching id in the current database. Rows whose borrower cannot be
    ''' matched are still inserted with their original id and only logged silently. Column additions
    ''' leave the new columns empty, and the columns are checked on m_dsBU_INDI, which is the
    ''' DataSet that DoRuecksicherung2Map passes in.
    ''' </summary>
    Public Sub ImportInsertToBu_IndiMapFromSplanToSVP(ByRef ds As DataSet)


        If m_dsBU_INDI.Tables(0).Columns.Contains("BeschDat") = False Then
            ds.Tables(0).Columns.Add("BeschDat")
        End If

        If m_dsBU_INDI.Tables(0).Columns.Contains("InventurJN") = False Then
            ds.Tables(0).Columns.Add("InventurJN")
        End If

        Dim found As Boolean = False

        ' The backup's teachers are read only for Standalone and SPlan hosts, so this mapping
        ' reads them here when they are not loaded.
        If m_dsLehrer Is Nothing Then
            m_dsLehrer = New DataSet
            m_dsLehrer.ReadXml(path & "\_EHRER.xml")
        End If

        For Each row As DataRow In ds.Tables(0).Rows
            Try
                found = False

                ' A row with only a teacher id is a teacher loan: the backup teacher with that id
                ' is found, then the current teacher with the same first and last name, and the
                ' first name match supplies the new id.
                If Trim(row("LeihSchuelerID").ToString) = "" And Trim(row("LeihLehrerID").ToString) <> "" Then
                    'Lehrer leiht
                    For Each rowLeh As DataRow In m_dsLehrer.Tables(0).Rows
                        If rowLeh("id").ToString = Trim(row("LeihLehrerID").ToString) Then
                            Try

                                Dim dt As DataTable = m_Plausi.getDBLehrer(rowLeh("vorname").ToString(), rowLeh("name").ToString())
                                If dt.Rows.Count > 0 Then
                                    row("LeihLehrerID") = Trim(dt.Rows(0)("id").ToString)
                                    found = True
                                End If
                                ' The search stops at the first backup teacher with a matching id,
                                ' whether or not a database teacher with that name exists.
                                Exit For


                            Catch ex As Exception
                                EM.InfoHandlingSilent("Kein Erg in DB: LehrerId=" & row("LeihLehrerID").ToString & "ExId:" & row("id").ToString & "LmId:" & row("Buchid").ToString & "-:" & ex.Message)

                            End Try

                        End If

                    Next


                ElseIf Trim(row("LeihSchuelerID").ToString) <> "" And Trim(row("LeihLehrerID").ToString) = "" Then
                    'Schüler leiht
                    Try
                        Dim schid As String = Trim(row("LeihSchuelerID").ToString)
                        ' Left-pads the student id with zeros to ten characters, for example
                        ' "12345" becomes "0000012345", before the lookup; an id already ten
                        ' characters or longer is left unchanged.
                        While schid.Length <= 9
                            schid = schid.Insert(0, "0")
                        End While

                        Dim dt As DataTable = m_Plausi.getDBSchuelerSPSVP(schid)
                        If dt.Rows.Count > 0 Then
                            row("LeihSchuelerID") = dt.Rows(0)("id").ToString

                            found = True

                        Else
                            EM.InfoHandlingSilent("No Schid:" & schid)

                        End If

                    Catch ex As Exception
                        EM.InfoHandlingSilent("Kein Erg in DB: SchuelerId=" & row("LeihSchuelerID").ToString & "ExId:" & row("id").ToString & "LmId:" & row("Buchid").ToString & "-:" & ex.Message)
                    End Try
                    'Suche in DB  bei SnF

                ElseIf "" = Trim(row("LeihSchuelerID").ToString) And
                    "" = Trim(row("LeihLehrerID").ToString) Then
                    found = True

                End If
                If found = False Then
                    EM.InfoHandlingSilent("Satz wurde nicht gefunden: SchuelerId=" & row("LeihSchuelerID").ToString & "LehrerId" & row("LeihLehrerID").ToString & "ExId:" & row("id").ToString & "LmId:" & row("Buchid").ToString)
                End If
                ' Ids are trimmed before insert, so padded backup values, including unmatched
                ' ones, are stored without surrounding spaces.
                row("LeihLehrerID") = Trim(row("LeihLehrerID").ToString)
                row("LeihSchuelerID") = Trim(row("LeihSchuelerID").ToString)
                m_Plausi.insertDB_BU_INDI(row)

            Catch ex As Exception
                EM.ErrorHandlingSilent(ex, "ImportInsertToBu_Indi DS" & vbNewLine & ex.Message)
            End Try
        Next

    End Sub
    ''' <summary>
    ''' Inserts stock rows after adding BeschDat, InventurJN, ORT_ID, PROFIL_ID and LongLast where
    ''' the file lacks them, so the insert can address those columns; the added columns stay empty.
    ''' </summary>
    Public Sub ImportInsertToBu_Besta(ByRef ds As DataSet)

        Try
            ' A table with no rows may come back from ReadXml with no table at all, so both the
            ' table count and the row count are checked before Tables(0) is used.
            If ds.Tables.Count > 0 Then
                If ds.Tables(0).Rows.Count > 0 Then
                    m_SetProgressBarMaxValue.Invoke(ds.Tables(0).Rows.Count)
                    If ds.Tables(0).Columns.Contains("BeschDat") = False Then
                        ds.Tables(0).Columns.Add("BeschDat")
                    End If
                    If ds.Tables(0).Columns.Contains("InventurJN") = False Then
                        ds.Tables(0).Columns.Add("InventurJN")
                    End If

                    If ds.Tables(0).Columns.Contains("ORT_ID") = False Then
                        ds.Tables(0).Columns.Add("ORT_ID")
                    End If
                    If ds.Tables(0).Columns.Contains("PROFIL_ID") = False Then
                        ds.Tables(0).Columns.Add("PROFIL_ID")
                    End If
                    If ds.Tables(0).Columns.Contains("LongLast") = False Then
                        ds.Tables(0).Columns.Add("LongLast")
                    End If
                    Dim row As DataRow
                    For Each row In ds.Tables(0).Rows
                        Try
                            ' The progress step runs before the insert, so a failing row still
                            ' advances the bar.
                            m_SetProgressBarValue.Invoke()
                            m_Plausi.insertDB_BU_BESTA(row)
                        Catch ex As Exception
                            EM.ErrorHandling(ex, "ImportInsertToBu_Besta")
                        End Try

                    Next


                End If
            End If
        Catch ex As Exception
            EM.ErrorHandling(ex, "ImportInsertToBu_Besta")

        End Try

    End Sub
    ''' <summary>
    ''' There is no per-row Try here, so the first failing row ends the import of the remaining
    ''' package rows; the error is reported once.
    ''' </summary>
    Public Sub ImportInsertToBU_PAKET(ByRef ds As DataSet)

        Try
            If ds.Tables.Count > 0 Then
                If ds.Tables(0).Rows.Count > 0 Then
                    m_SetProgressBarMaxValue.Invoke(ds.Tables(0).Rows.Count)
                    Dim row As DataRow
                    For Each row In ds.Tables(0).Rows

                        m_Plausi.insertDB_bu_paket(row)
                        m_SetProgressBarValue.Invoke()
                    Next

                End If

            End If
        Catch ex As Exception
            EM.ErrorHandling(ex, "ImportInsertToBu_Paket")
        End Try


    End Sub

    Public Sub ImportInsertToBU_PAKET_BESTA(ByRef ds As DataSet)

        Try
            If ds.Tables.Count > 0 Then
                If ds.Tables(0).Rows.Count > 0 Then
                    m_SetProgressBarMaxValue.Invoke(ds.Tables(0).Rows.Count)
                    Dim row As DataRow
                    For Each row In ds.Tables(0).Rows

                        m_Plausi.insertDB_bu_paket_besta(row)
                        m_SetProgressBarValue.Invoke()
                    Next

                End If

            End If
        Catch ex As Exception
            EM.ErrorHandling(ex, "ImportInsertToBU_PAKET_BESTA" & vbNewLine & ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' Only id, gruppe_bez, schulart, fach and jahrgang are passed on, so other columns in the file
    ''' are ignored; a missing one of these throws on the first row and ends this table. No progress
    ''' is reported.
    ''' </summary>
    Public Sub ImportInsertToBU_GRUPPE(ByRef ds As DataSet)

        Try
            If ds.Tables.Count > 0 Then
                If ds.Tables(0).Rows.Count > 0 Then

                    Dim row As DataRow
                    For Each row In ds.Tables(0).Rows

                        m_Plausi.insertDB_bu_gruppe(row("id").ToString, row("gruppe_bez").ToString, row("schulart").ToString, row("fach").ToString, row("jahrgang").ToString)

                    Next

                End If

            End If
        Catch ex As Exception
            EM.ErrorHandling(ex, "ImportInsertTo BU_Gruppe")
        End Try


    End Sub

    ''' <summary>
    ''' Both id columns are added when missing, so files that carry only teacher or only student
    ''' members can still be read row by row.
    ''' </summary>
    Public Sub ImportInsertToBU_GRUPPE_PERSON(ByRef ds As DataSet)

        Try
            If ds.Tables.Count > 0 Then

                If ds.Tables(0).Columns.Contains("lehrer_id") = False Then
                    ds.Tables(0).Columns.Add("lehrer_id")
                End If
                If ds.Tables(0).Columns.Contains("schueler_id") = False Then
                    ds.Tables(0).Columns.Add("schueler_id")
                End If
                If ds.Tables(0).Rows.Count > 0 Then
                    m_SetProgressBarMaxValue.Invoke(ds.Tables(0).Rows.Count)
                    Dim row As DataRow
                    For Each row In ds.Tables(0).Rows
                        Dim personid As String
                        Dim bLehrer As Boolean
                        ' An empty lehrer_id, including DBNull, whose ToString is empty, selects
                        ' schueler_id as the person id; otherwise lehrer_id is used.
                        If String.IsNullOrEmpty(row("lehrer_id").ToString) Then
                            personid = row("schueler_id").ToString
                            bLehrer = True
                        Else
                            personid = row("lehrer_id").ToString
                            bLehrer = False
                        End If
                        m_Plausi.insertDB_bu_gruppe_person(row("gruppe_id").ToString, personid, bLehrer)

                        m_SetProgressBarValue.Invoke()
                    Next

                End If

            End If
        Catch ex As Exception
            EM.ErrorHandling(ex, "ImportInsertTo Gruppe Person")
        End Try


    End Sub

    ''' <summary>
    ''' Each license row passes its email, programm and lizenzschluessel values as strings; a file
    ''' without one of these columns fails on the first row and is reported once.
    ''' </summary>
    Public Sub ImportInsertToBU_Lizenz(ByRef ds As DataSet)

        Try
            If ds.Tables.Count > 0 Then
                If ds.Tables(0).Rows.Count > 0 Then
                    m_SetProgressBarMaxValue.Invoke(ds.Tables(0).Rows.Count)
                    Dim row As DataRow
                    For Each row In ds.Tables(0).Rows

                        m_Plausi.InsertKeyToDBest_lizenzenRueckSich(row("email").ToString, row("programm").ToString, row("lizenzschluessel").ToString)
                        m_SetProgressBarValue.Invoke()
                    Next

                End If

            End If
        Catch ex As Exception
            EM.ErrorHandling(ex, "ImportInsertToBU_Lizenz ")
        End Try


    End Sub

    ''' <summary>
    ''' Practicant rows are inserted one by one; a failing row is logged silently and the loop
    ''' continues.
    ''' </summary>
    Public Sub ImportInsertToBU_PRAKTIKANTEN(ByRef ds As DataSet)

        Try
            If ds.Tables.Count > 0 Then
                If ds.Tables(0).Rows.Count > 0 Then
                    m_SetProgressBarMaxValue.Invoke(ds.Tables(0).Rows.Count)
                    'Beschdat,Leihdat,Rückgabedat
                    Dim row As DataRow
                    For Each row In ds.Tables(0).Rows

                        'Die Daten müssen konvertiert werden!

                        Try
                            m_Plausi.insert_DB_PRAKTIKANTEN(row)
                            m_SetProgressBarValue.Invoke()
                        Catch ex As Exception

                            EM.ErrorHandlingSilent(ex, "ImportInsertToBU_PRAKTIKANTEN")
                        End Try

                    Next
                    ' Runs once after all rows and only when the table had rows; the arguments
                    ' name the sequence, the table and its key column.
                    m_Plausi.RefreshNextValSVP("IDBU_PRAKTIKANTEN_seq", "bu_praktikanten", "pr_id")
                End If

            End If
        Catch ex As Exception
            ' The message text here is the same as the one used for group persons.
            EM.ErrorHandling(ex, "ImportInsertTo Gruppe Person")
        End Try


    End Sub
    ''' <summary>
    ''' Reminder rows are inserted one by one; a failing row is reported visibly and the loop
    ''' continues.
    ''' </summary>
    Public Sub ImportInsertToBU_Mahnwesen(ByRef ds As DataSet)

        Try
            If ds.Tables.Count > 0 Then
                If ds.Tables(0).Rows.Count > 0 Then
                    m_SetProgressBarMaxValue.Invoke(ds.Tables(0).Rows.Count)
                    Dim row As DataRow
                    For Each row In ds.Tables(0).Rows


                        'Die Daten müssen konvertiert werden!

                        Try
                            m_Plausi.insertDB_bu_Mahnwesen(row)
                            m_SetProgressBarValue.Invoke()
                        Catch ex As Exception

                            EM.ErrorHandling(ex, "ImportInsertToBU_Mahnwesen")
                        End Try
                    Next

                End If

            End If
        Catch ex As Exception
            EM.ErrorHandling(ex, "ImportInsertToBU_Mahnwesen 2")
        End Try


    End Sub
    ''' <summary>
    ''' Location rows are inserted without progress reporting; a failing row is reported and the
    ''' next row is tried.
    ''' </summary>
    Public Sub ImportInsertToBU_Orte(ByRef ds As DataSet)

        Try
            If ds.Tables.Count > 0 Then
                If ds.Tables(0).Rows.Count > 0 Then

                    Dim row As DataRow
                    For Each row In ds.Tables(0).Rows


                        'Die Daten müssen konvertiert werden!

                        Try
                            m_Plausi.insertDB_bu_orte(row)
                        Catch ex As Exception

                            EM.ErrorHandling(ex, "ImportInsertToBU_ORTE")
                        End Try
                    Next

                End If

            End If
        Catch ex As Exception
            EM.ErrorHandling(ex, "ImportInsertToBU_Orte 2")
        End Try


    End Sub
    ''' <summary>
    ''' Inserts the teacher id-map rows and then sets the map sequence to one past the highest
    ''' id_inv seen. For example ids 3, 7 and 5 give 8; an empty or missing table gives 1.
    ''' </summary>
    Private Sub ImportInsertToBu_leh_map_id(ByRef ds As DataSet)

        Try

            Dim maxCurID As Long = 0
            If ds.Tables.Count > 0 Then
                If ds.Tables(0).Rows.Count > 0 Then

                    Dim row As DataRow
                    For Each row In ds.Tables(0).Rows
                        Try
                            ' Values read from XML without a schema are strings; this late-bound
                            ' comparison converts them to numbers, so "10" beats 9. A DBNull or
                            ' non-numeric id throws here, which skips that row's insert.
                            If row("id_inv") > maxCurID Then
                                maxCurID = row("id_inv")
                            End If
                            m_Plausi.ImportInsertToBu_leh_map_id(row)
                        Catch ex As Exception

                            EM.ErrorHandling(ex, "ImportInsertToBu_leh_map_id")
                        End Try
                    Next

                End If

            End If
            ' The maximum counts rows whose insert failed, because it is updated before the insert
            ' is attempted.
            maxCurID += 1
            m_Plausi.SetSequenceValueBu_leh_id_map(maxCurID)
        Catch ex As Exception
            EM.ErrorHandling(ex, "ImportInsertToBu_leh_map_id 1232")
        End Try


    End Sub
    ''' <summary>
    ''' Same procedure as the teacher map: insert each row, track the highest id_inv, then set the
    ''' student map sequence to that value plus one.
    ''' </summary>
    Private Sub ImportInsertToBu_sch_map_id(ByRef ds As DataSet)

        Try
            Dim maxCurID As Long = 0
            If ds.Tables.Count > 0 Then
                If ds.Tables(0).Rows.Count > 0 Then
                    Dim row As DataRow
                    For Each row In ds.Tables(0).Rows


                        'Die Daten müssen konvertiert werden!

                        Try
                            If row("id_inv") > maxCurID Then
                                maxCurID = row("id_inv")
                            End If
                            m_Plausi.ImportInsertToBu_sch_map_id(row)
                        Catch ex As Exception

                            EM.ErrorHandling(ex, "ImportInsertToBu_sch_map_id")
                        End Try
                    Next

                End If

            End If
            maxCurID += 1
            m_Plausi.SetSequenceValueBu_sch_id_map(maxCurID)
        Catch ex As Exception
            EM.ErrorHandling(ex, "ImportInsertToBu_sch_map_id 3462")
        End Try


    End Sub
    ''' <summary>
    ''' Only the OA_BEZEICHNUNG value is passed to the insert, so other columns of the location-type
    ''' rows, such as stored ids, are not carried over.
    ''' </summary>
    Public Sub ImportInsertToBU_Orte_Art(ByRef ds As DataSet)

        Try
            If ds.Tables.Count > 0 Then
                If ds.Tables(0).Rows.Count > 0 Then

                    Dim row As DataRow
                    For Each row In ds.Tables(0).Rows


                        'Die Daten müssen konvertiert werden!

                        Try
                            m_Plausi.InsertBU_ORTE_ART(row("OA_BEZEICHNUNG").ToString)
                        Catch ex As Exception

                            EM.ErrorHandling(ex, "ImportInsertToBU_ORTE_ART")
                        End Try
                    Next

                End If

            End If
        Catch ex As Exception
            EM.ErrorHandling(ex, "ImportInsertToBU_Orte_ART 2")
        End Try


    End Sub
    ''' <summary>
    ''' Log rows are inserted after adding blo_leh_id when absent; failing rows are reported and
    ''' skipped, then the log sequence is refreshed once.
    ''' </summary>
    Public Sub ImportInsertToBU_Log(ByRef ds As DataSet)

        Try
            If ds.Tables.Count > 0 Then
                If ds.Tables(0).Rows.Count > 0 Then
                    m_SetProgressBarMaxValue.Invoke(ds.Tables(0).Rows.Count)
                    If ds.Tables(0).Columns.Contains("blo_leh_id") = False Then
                        ds.Tables(0).Columns.Add("blo_leh_id")
                    End If
                    Dim row As DataRow
                    For Each row In ds.Tables(0).Rows


                        'Die Daten müssen konvertiert werden!

                        Try
                            m_Plausi.insertDB_BU_LOG_BU_INDI(row) 'Geändert ab 190218

                            m_SetProgressBarValue.Invoke()

                        Catch ex As Exception

                            EM.ErrorHandling(ex, "ImportInsertToBU_Log")
                        End Try
                    Next
                    m_Plausi.RefreshNextValSVP("IDBU_LOG_seq", "bu_log", "bu_log_id")
                End If
            End If
        Catch ex As Exception
            EM.ErrorHandling(ex, "ImportInsertToBU_Log 2")
        End Try


    End Sub
    ''' <summary>
    ''' Adds LehrerKZ when the backup lacks it, so the per-row teacher insert can read the column;
    ''' the value stays empty.
    ''' </summary>
    Private Sub AddMissingColumnsLehrer(ByRef ds As DataSet)

        If Not ds.Tables(0).Columns.Contains("LehrerKZ") Then
            ds.Tables(0).Columns.Add("LehrerKZ")
        End If

    End Sub
    ''' <summary>
    ''' Adds kurz_bezeichnung to class tables that lack it, leaving it empty.
    ''' </summary>
    Private Sub AddMissingColumnsKlassen(ByRef ds As DataSet)

        If Not ds.Tables(0).Columns.Contains("kurz_bezeichnung") Then
            ds.Tables(0).Columns.Add("kurz_bezeichnung")
        End If
    End Sub

    ''' <summary>
    ''' Adds LernmittLeiheJN to student tables that lack it, leaving it empty.
    ''' </summary>
    Private Sub AddMissingColumnsSchueler(ByRef ds As DataSet)

        If Not ds.Tables(0).Columns.Contains("LernmittLeiheJN") Then
            ds.Tables(0).Columns.Add("LernmittLeiheJN")
        End If


    End Sub
    ''' <summary>
    ''' The missing columns are added only after the row check, and there is no per-row Try, so the
    ''' first failing teacher row ends this table's import.
    ''' </summary>
    Public Sub ImportInsertToLehrerSTANDALONE(ByRef ds As DataSet)

        Try
            If ds.Tables.Count > 0 Then
                If ds.Tables(0).Rows.Count > 0 Then
                    m_SetProgressBarMaxValue.Invoke(ds.Tables(0).Rows.Count)
                    AddMissingColumnsLehrer(ds)
                    Dim row As DataRow
                    For Each row In ds.Tables(0).Rows
                        m_Plausi.insertDBLehrerSTANDALONE(row)
                        m_SetProgressBarValue.Invoke()
                    Next
                End If
            End If
        Catch ex As Exception
            EM.ErrorHandling(ex, "ImportInsertTo LehrerStandalone")
        End Try

    End Sub
    ''' <summary>
    ''' Same pattern as the teacher import: one added column, then row-by-row inserts that stop at
    ''' the first failure.
    ''' </summary>
    Public Sub ImportInsertToSchuelerSTANDALONE(ByRef ds As DataSet)

        Try
            If ds.Tables.Count > 0 Then
                If ds.Tables(0).Rows.Count > 0 Then
                    m_SetProgressBarMaxValue.Invoke(ds.Tables(0).Rows.Count)
                    AddMissingColumnsSchueler(ds)
                    Dim row As DataRow
                    For Each row In ds.Tables(0).Rows
                        m_Plausi.insertDBSchuelerSTANDALONE(row)
                        m_SetProgressBarValue.Invoke()
                    Next
                End If
            End If
        Catch ex As Exception
            EM.ErrorHandling(ex, "ImportInsertToSchueler Standalone" & vbNewLine & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Student-class links need no column additions; the first failing row ends the import and the
    ''' error is reported with its message.
    ''' </summary>
    Public Sub ImportInsertToSCHINKlassenSTANDALONE(ByRef ds As DataSet)

        Try
            If ds.Tables.Count > 0 Then
                If ds.Tables(0).Rows.Count > 0 Then
                    m_SetProgressBarMaxValue.Invoke(ds.Tables(0).Rows.Count)
                    Dim row As DataRow
                    For Each row In ds.Tables(0).Rows
                        m_Plausi.insertDBSCHINKLA_STANDALONE(row)
                        m_SetProgressBarValue.Invoke()
                    Next
                End If
            End If
        Catch ex As Exception
            EM.ErrorHandling(ex, "ImportInsertToKlassenStandalone" & vbNewLine & ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Classes are inserted after kurz_bezeichnung is ensured; DoRuecksicherung2Map calls this
    ''' after the teachers and before the students.
    ''' </summary>
    Public Sub ImportInsertToKlassenSTANDALONE(ByRef ds As DataSet)

        Try
            If ds.Tables.Count > 0 Then
                If ds.Tables(0).Rows.Count > 0 Then
                    m_SetProgressBarMaxValue.Invoke(ds.Tables(0).Rows.Count)
                    AddMissingColumnsKlassen(ds)
                    Dim row As DataRow
                    For Each row In ds.Tables(0).Rows
                        m_Plausi.insertDBKlassenSTANDALONE(row)
                        m_SetProgressBarValue.Invoke()
                    Next
                End If
            End If
        Catch ex As Exception
            EM.ErrorHandling(ex, "ImportInsertToKlassenStandalone" & vbNewLine & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Always returns "1"; its only use is the SVP filter on the klassen export, where it is
    ''' concatenated straight into the query text.
    ''' </summary>
    Private Function hlpGetSchuljahrID() As String
        Return "1"
    End Function

    ''' <summary>
    ''' Event signature without arguments, matching the plain step count that the event conveys.
    ''' </summary>
    Public Delegate Sub delmsgToolstripProgressBar()
End Class
