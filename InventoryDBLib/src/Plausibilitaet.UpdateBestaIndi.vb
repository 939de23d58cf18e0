Imports InventoryBibliothek
Imports Npgsql
Imports Entities


Partial Public Class Plausibilitaet

#Region "Update BU_Besta and BU_INDI"
    ''' <summary>
    ''' Writes book master records in BU_BESTA and individual copies in BU_INDI by building UPDATE
    ''' statements and handing them to _ExecQuery, and also offers ISBN and copy lookups and the
    ''' next BU_BESTA key. Most methods branch on m_HostAnwendung: for the SVP and ASV hosts, the
    ''' copy updates bind status, borrower and date columns as Npgsql parameters, while every other
    ''' host gets the same columns as quoted string literals. Text is usually cut with Left to the
    ''' column width and has single quotes doubled before it is spliced into the statement. ISBN
    ''' values pass through ClearISBN before they are compared or stored, so lookups and writes
    ''' match on the same normalised form.
    ''' </summary>
    Public Sub updateDB_BU_BESTA(ISBNNr As String, Buchtitel1 As String, Buchtitel2 As String, Herausgeber As String, Bemerkungen As String,
                                 Fach As String, Auflage As String, Jahrgang As String, Listenpreis As String, SchulEKPreis As String, SchuelerEKPreis As String,
                                 SchulartKZ As String, Anzahl As String, Mindestbestand As String, Bestellbestand As String, VerlagsBestNr As String, fuer_Schueler As String,
                                 fuer_Lehrer As String, BuchJN As String, Jahrgang_ab As String, Jahrgang_bis As String, entliehen As String, verkauft As String,
                                 verschwunden As String, Lagerbestand As String, LagerbestStr As String, Preis_ms As String, KeinePauRueck As String, Autoren As String, InventurJN As String, BeschDat As String,
                                 BuchId As String, OrtId As String, ProfilId As String, longLast As Integer)
        ' Every column is written as a quoted string literal, including the counts and prices. The
        ' text columns are cut to 254 characters with Left before their quotes are doubled. The
        ' ISBN is normalised by ClearISBN first.
        Dim sSQL As String = "UPDATE  BU_BESTA SET " &
                              " ISBNNr =  '" & ClearISBN(ISBNNr).Replace("'", "''") & "', " &
                              "Buchtitel1 =  '" & Left(Buchtitel1, 254).Replace("'", "''") & "', " &
                              "Buchtitel2 =  '" & Left(Buchtitel2, 254).Replace("'", "''") & "', " &
                              "Herausgeber =  '" & Left(Herausgeber, 254).Replace("'", "''") & "', " &
                              "Bemerkungen =  '" & Left(Bemerkungen, 254).Replace("'", "''") & "', " &
                               "Fach =  '" & Left(Fach, 254).Replace("'", "''") & "', " &
                               "Auflage =  '" & Left(Auflage, 254).Replace("'", "''") & "', " &
                               "Jahrgang =  '" & Left(Jahrgang, 254).Replace("'", "''") & "', " &
                               "Listenpreis =  '" & Listenpreis.Replace("'", "''") & "', " &
                               "SchulEKPreis =  '" & SchulEKPreis.Replace("'", "''") & "', " &
                               "SchuelerEKPreis =  '" & SchuelerEKPreis.Replace("'", "''") & "', " &
                               "SchulartKZ =  '" & SchulartKZ.Replace("'", "''") & "', " &
                               "Anzahl =  '" & Anzahl.Replace("'", "''") & "', " &
                               "Mindestbestand =  '" & Mindestbestand.Replace("'", "''") & "', " &
                               "Bestellbestand =  '" & Bestellbestand.Replace("'", "''") & "', " &
                               "VerlagsBestNr =  '" & VerlagsBestNr.Replace("'", "''") & "', " &
                               "fuer_Schueler =  '" & fuer_Schueler.Replace("'", "''") & "', " &
                               "fuer_Lehrer =  '" & fuer_Lehrer.Replace("'", "''") & "', " &
                               "BuchJN =  '" & BuchJN.Replace("'", "''") & "', " &
                               "Jahrgang_ab =  '" & Jahrgang_ab.Replace("'", "''") & "', " &
                               "Jahrgang_bis =  '" & Jahrgang_bis.Replace("'", "''") & "', " &
                               "entliehen =  '" & entliehen.Replace("'", "''") & "', " &
                               "verkauft =  '" & verkauft.Replace("'", "''") & "', " &
                               "verschwunden =  '" & verschwunden.Replace("'", "''") & "', " &
                               "Lagerbestand =  '" & Lagerbestand.Replace("'", "''") & "', " &
                               "LagerbestStr =  '" & LagerbestStr.Replace("'", "''") & "', " &
                               "Preis_ms =  '" & Preis_ms.Replace("'", "''") & "', " &
                               "KeinePauRueck =  '" & KeinePauRueck.Replace("'", "''") & "', " &
                               "Autoren =  '" & Left(Autoren, 254).Replace("'", "''") & "', " &
                               "InventurJN =  '" & InventurJN & "', " &
                               "BeschDat =  '" & BeschDat
        ' The base string leaves the BeschDat literal open, so each branch must close it. With
        ' OrtId "7" the tail becomes "BeschDat = '…', ORT_ID = 7". With an empty OrtId only the
        ' closing quote is added and ORT_ID keeps its stored value. OrtId is spliced in unquoted,
        ' so it has to be numeric text.
        If String.IsNullOrEmpty(OrtId) = False Then
            sSQL &= "', " &
                    "ORT_ID =  " & OrtId
        Else
            sSQL &= "'"
        End If
        ' PROFIL_ID is appended with a leading comma after the BeschDat/ORT_ID part, so it works
        ' whichever branch ran above. It is unquoted and skipped when empty.
        If String.IsNullOrEmpty(ProfilId) = False Then
            sSQL &= ", PROFIL_ID =  " & ProfilId
        End If
        If String.IsNullOrEmpty(longLast) = False Then
            sSQL &= ", LongLast =  " & longLast
        End If
        ' The WHERE clause must come last, after all optional SET parts. It targets exactly the
        ' BU_BESTA row whose BuchId matches.
        sSQL &= " WHERE BuchId = '" & BuchId & "'"
        _ExecQuery.ExecQuery(sSQL, 0)

    End Sub

    ''' <summary>
    ''' DataRow overload of the same update. The row must contain every named column, because
    ''' DataRow.Item throws for a missing column name. Unlike the string overload, it never touches
    ''' ORT_ID, PROFIL_ID or LongLast. It also cuts InventurJN to one character and BeschDat to 50,
    ''' while leaving Auflage and Jahrgang at full length.
    ''' </summary>
    Public Sub updateDB_BU_BESTA(tmp As DataRow)
        ' The three price columns have the euro sign removed before truncation. For example, a
        ' cell "12,50 €" is stored as "12,50 " (with a trailing space), because only the symbol is
        ' removed and nothing is trimmed.
        Dim sSQL As String = "UPDATE  BU_BESTA SET " &
                              " ISBNNr =  '" & ClearISBN(tmp.Item("ISBNNr").ToString.Replace("'", "''")) & "', " &
                              "Buchtitel1 =  '" & Left(tmp.Item("Buchtitel1").ToString, 254).Replace("'", "''") & "', " &
                              "Buchtitel2 =  '" & Left(tmp.Item("Buchtitel2").ToString, 254).Replace("'", "''") & "', " &
                              "Herausgeber =  '" & Left(tmp.Item("Herausgeber").ToString, 254).Replace("'", "''") & "', " &
                              "Bemerkungen =  '" & Left(tmp.Item("Bemerkungen").ToString, 254).Replace("'", "''") & "', " &
                               "Fach =  '" & Left(tmp.Item("Fach").ToString, 254).Replace("'", "''") & "', " &
                               "Auflage =  '" & tmp.Item("Auflage").ToString.Replace("'", "''") & "', " &
                               "Jahrgang =  '" & tmp.Item("Jahrgang").ToString.Replace("'", "''") & "', " &
                               "Listenpreis =  '" & Left(tmp.Item("Listenpreis").ToString.Replace("€", ""), 254).Replace("'", "''") & "', " &
                               "SchulEKPreis =  '" & Left(tmp.Item("SchulEKPreis").ToString.Replace("€", ""), 254).Replace("'", "''") & "', " &
                               "SchuelerEKPreis =  '" & Left(tmp.Item("SchuelerEKPreis").ToString.Replace("€", ""), 254).Replace("'", "''") & "', " &
                               "SchulartKZ =  '" & Left(tmp.Item("SchulartKZ").ToString, 254).Replace("'", "''") & "', " &
                               "Anzahl =  '" & Left(tmp.Item("Anzahl").ToString, 254).Replace("'", "''") & "', " &
                               "Mindestbestand =  '" & Left(tmp.Item("Mindestbestand").ToString, 254).Replace("'", "''") & "', " &
                               "Bestellbestand =  '" & Left(tmp.Item("Bestellbestand").ToString, 254).Replace("'", "''") & "', " &
                               "VerlagsBestNr =  '" & Left(tmp.Item("VerlagsBestNr").ToString, 254).Replace("'", "''") & "', " &
                               "fuer_Schueler =  '" & tmp.Item("fuer_Schueler").ToString & "', " &
                               "fuer_Lehrer =  '" & tmp.Item("fuer_Lehrer").ToString & "', " &
                               "BuchJN =  '" & tmp.Item("BuchJN").ToString & "', " &
                               "Jahrgang_ab =  '" & tmp.Item("Jahrgang_ab").ToString & "', " &
                               "Jahrgang_bis =  '" & tmp.Item("Jahrgang_bis").ToString & "', " &
                               "entliehen =  '" & tmp.Item("entliehen").ToString & "', " &
                               "verkauft =  '" & tmp.Item("verkauft").ToString & "', " &
                               "verschwunden =  '" & tmp.Item("verschwunden").ToString & "', " &
                               "Lagerbestand =  '" & tmp.Item("Lagerbestand").ToString & "', " &
                               "LagerbestStr =  '" & tmp.Item("LagerbestStr").ToString & "', " &
                               "Preis_ms =  '" & tmp.Item("Preis_ms").ToString & "', " &
                               "KeinePauRueck =  '" & tmp.Item("KeinePauRueck").ToString & "', " &
                               "Autoren =  '" & Left(tmp.Item("Autoren").ToString, 254).Replace("'", "''") & "', " &
                               "InventurJN =  '" & Left(tmp.Item("InventurJN").ToString, 1).Replace("'", "''") & "', " &
                               "BeschDat =  '" & Left(tmp.Item("BeschDat").ToString, 50).Replace("'", "''") & "' WHERE BuchId = '" & tmp.Item("BuchId").ToString & "'"
        _ExecQuery.ExecQuery(sSQL, 0)

    End Sub
    ''' <summary>
    ''' Stores the stock and lent counts and recomputes the total as their sum. For example,
    ''' Lagerbestand "12" and entliehen "3" give Anzahl 15. CInt throws for text that is not a
    ''' number, and in that case no statement is sent.
    ''' </summary>
    Public Sub updateDB_BU_BESTA_Anzahl(BuchId As String, Lagerbestand As String, entliehen As String)
        Dim Anzahl As String = CInt(Lagerbestand) + CInt(entliehen)
        Dim sSQL As String = "UPDATE  BU_BESTA SET  " &
                               "Lagerbestand =  '" & Lagerbestand & "', " &
                               "entliehen =  '" & entliehen & "', " &
                               "Anzahl =  '" & Anzahl & "' WHERE BuchId = '" & BuchId & "'"
        _ExecQuery.ExecQuery(sSQL, 0)
    End Sub

    ''' <summary>
    ''' Overwrites only the title, publisher, author and list price columns of one BU_BESTA row,
    ''' chosen by the row's BuchId. Stock, flags and dates stay untouched. The row needs columns
    ''' Buchtitel1, Buchtitel2, listenpreis, Herausgeber, Autoren and BuchId.
    ''' </summary>
    Public Sub updateDB_BU_BESTA_ISBNUpdate(tmp As DataRow)
        Dim sSQL As String = "UPDATE  BU_BESTA SET  " &
                                  "Buchtitel1 =  '" & Left(tmp.Item("Buchtitel1").ToString, 254).Replace("'", "''") & "', " &
                                  "Buchtitel2 =  '" & Left(tmp.Item("Buchtitel2").ToString, 254).Replace("'", "''") & "', " &
                                  "listenpreis =  '" & Left(tmp.Item("listenpreis").ToString, 254).Replace("'", "''") & "', " &
                                  "Herausgeber =  '" & Left(tmp.Item("Herausgeber").ToString, 254).Replace("'", "''") & "', " &
                                  "Autoren =  '" & Left(tmp.Item("Autoren").ToString, 254).Replace("'", "''") & "' WHERE BuchId = '" & tmp.Item("BuchId").ToString & "'"
        _ExecQuery.ExecQuery(sSQL, 0)
    End Sub
    ''' <summary>
    ''' Matches on ISBNNr rather than BuchId, so every BU_BESTA row carrying that ISBN receives the
    ''' three prices. The ISBN is not passed through ClearISBN here, so it must already be in the
    ''' stored form. Double.ToString follows the current culture; 12.5 becomes "12,5" under a German
    ''' culture.
    ''' </summary>
    Public Sub updateDB_BU_BESTA_PreisUpdate(PreisSchueler As Double, PreisSchule As Double, PreisListe As Double, ISBN As String)
        Dim sSQL As String = "UPDATE  BU_BESTA SET  " &
                                  "SchulEKPreis =  '" & PreisSchule.ToString & "', " &
                                  "SchuelerEKPreis =  '" & PreisSchueler.ToString & "', " &
                                  "listenpreis =  '" & PreisListe.ToString & "' WHERE ISBNNr = '" & ISBN.Replace("'", "''") & "'"
        _ExecQuery.ExecQuery(sSQL, 0)
    End Sub

    ''' <summary>
    ''' Derives the next BU_BESTA key as the current maximum buchid plus one, formatted as ten
    ''' digits.
    ''' </summary>
    Public Function GetNewBu_Besta_ID() As String
        Dim ID As String = ""
        ' The result column of max() is named differently by each database, so the branches below
        ' read it under the name each host's backend produces.
        Dim tmpDT As DataTable = _ExecQuery.ExecQueryDTAdapter("Select max(buchid) from BU_BESTA ", 0)
        Dim iID As Integer
        Try
            ' SVP and ASV read the column named "max". Atlantis reads "max(BU_BESTA.ID)".
            ' Standalone, SPlan and Schild read "Expr1000".
            If m_HostAnwendung = helper.HostProgramm.SVP Then
                iID = 1 + CInt(tmpDT.Rows(0).Item("max"))
            ElseIf m_HostAnwendung = helper.HostProgramm.ASV Then
                iID = 1 + CInt(tmpDT.Rows(0).Item("max"))
            ElseIf m_HostAnwendung = helper.HostProgramm.Atlantis Then
                iID = 1 + CInt(tmpDT.Rows(0).Item("max(BU_BESTA.ID)"))
            ElseIf m_HostAnwendung = helper.HostProgramm.Standalone Or m_HostAnwendung = helper.HostProgramm.SPlan Or m_HostAnwendung = helper.HostProgramm.Schild Then
                iID = 1 + CInt(tmpDT.Rows(0).Item("Expr1000"))
            Else
                ' For any other host, only a message is raised. iID stays 0, and the key returned
                ' is "0000000000".
                EM.InfoHandling("not implemented")
            End If
            ' Pads to ten digits. A stored maximum of 42 gives iID 43 and the key "0000000043".
            ID = iID.ToString("0000000000")
        Catch ex As Exception
            EM.InfoHandlingSilent("Set Bu_besta ID to 0000000001" & vbNewLine & ex.Message)
            ID = "0000000001"
        End Try
        Return ID
    End Function

    ''' <summary>
    ''' The input goes through ClearISBN before matching, so it is compared in the same normalised
    ''' form that the BU_BESTA updates store. Returns True for one or more matching rows.
    ''' </summary>
    Public Function CheckIfISBNExists(isbn As String) As Boolean
        Dim sSql As String = "select * from bu_besta where ISBNNR ='" & ClearISBN(isbn).Replace("'", "''") & "'"
        Dim tmp As DataTable = _ExecQuery.ExecQueryDTAdapter(sSql, 0)
        If tmp.Rows.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Same lookup as CheckIfISBNExists, but it hands back the matching rows. An unknown ISBN gives
    ''' an empty table rather than Nothing from this method.
    ''' </summary>
    Public Function CheckIfISBNExistsReturnResults(isbn As String) As DataTable
        Dim sSql As String = "select * from bu_besta where isbnNR ='" & ClearISBN(isbn).Replace("'", "''") & "'"
        Return _ExecQuery.ExecQueryDTAdapter(sSql, 0)
    End Function

    ''' <summary>
    ''' Tests whether a copy with this BU_INDI id exists. It is true as soon as one row matches.
    ''' </summary>
    Public Function CheckIfBUIndiExists(id As String) As Boolean
        Dim sSql As String = "select * from bu_indi where id ='" & id.Replace("'", "''") & "'"
        Dim tmp As DataTable = _ExecQuery.ExecQueryDTAdapter(sSql, 0)
        If tmp.Rows.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Writes all editable columns of one copy from a DataRow, keyed by the row's ID. It returns
    ''' whatever _ExecQuery.ExecQuery returns for the host-specific statement.
    ''' </summary>
    Public Function updateDB_BU_INDI(tmp As DataRow) As Integer
        Dim sSQL As String = ""
        ' The SVP/ASV branch binds the status, borrower and date columns as parameters. Auflage,
        ' the JN flags, Bemerkungen, InventurJN and BeschDat are still spliced in as literals.
        If m_HostAnwendung = helper.HostProgramm.SVP Or m_HostAnwendung = helper.HostProgramm.ASV Then
            sSQL = "UPDATE  BU_INDI SET  " &
                                  "Zustand = :Zustand, " &
                                  "ausgeliehen = :ausgeliehen, " &
                                  "verkauft = :verkauft, " &
                                  "verschwunden = :verschwunden, " &
                                  "Auflage =  '" & Trim(tmp.Item("Auflage").ToString).Replace("'", "''") & "', " &
                                  "BCDruckJN =  '" & Trim(tmp.Item("BCDruckJN").ToString) & "', " &
                                  "PaketJN =  '" & Trim(tmp.Item("PaketJN").ToString) & "', " &
                                  "Bemerkungen =  '" & Left(Trim(tmp.Item("Bemerkungen").ToString), 254).Replace("'", "''") & "', " &
                                   "LeihSchuelerID = :LSID, " &
                                   "LeihLehrerID = :LLID, " &
                                   "InventurJN =  '" & tmp.Item("InventurJN").ToString & "', " &
                                   "BeschDat =  '" & Left(tmp.Item("BeschDat").ToString, 49) & "', " &
                                   "rueckdatum =  :Rueckdatum, " &
                                   "AusleihDatum = :AusLDat " &
                                   "WHERE ID = '" & tmp.Item("ID").ToString & "'"
            ' Each parameter name must match a :name placeholder in sSQL. A missing or misspelt
            ' one leaves an unbound placeholder when the statement runs.
            Dim ParamListe = New List(Of NpgsqlParameter)

            Dim Param = New NpgsqlParameter("Zustand", NpgsqlTypes.NpgsqlDbType.Text)
            Param.Value = tmp.Item("Zustand").ToString
            ParamListe.Add(Param)
            Param = New NpgsqlParameter("ausgeliehen", NpgsqlTypes.NpgsqlDbType.Text)
            Param.Value = tmp.Item("ausgeliehen").ToString
            ParamListe.Add(Param)
            Param = New NpgsqlParameter("verkauft", NpgsqlTypes.NpgsqlDbType.Text)
            Param.Value = Trim(Left(tmp.Item("verkauft").ToString.Replace("'", "''"), 255))
            ParamListe.Add(Param)
            Param = New NpgsqlParameter("verschwunden", NpgsqlTypes.NpgsqlDbType.Text)
            Param.Value = Trim(Left(tmp.Item("verschwunden").ToString.Replace("'", "''"), 255))
            ParamListe.Add(Param)
            Param = New NpgsqlParameter("LSID", NpgsqlTypes.NpgsqlDbType.Text)
            ' Both borrower IDs pass through remove10Null and Trim before binding, as text
            ' parameters.
            Param.Value = Trim(remove10Null(tmp.Item("LeihSchuelerID").ToString)).ToString
            ParamListe.Add(Param)
            Param = New NpgsqlParameter("LLID", NpgsqlTypes.NpgsqlDbType.Text)
            Param.Value = Trim(remove10Null(tmp.Item("LeihLehrerID").ToString)).ToString
            ParamListe.Add(Param)
            ' The raw cell value is bound as a Date, so a DBNull cell is passed on as DBNull
            ' rather than converted.
            Param = New NpgsqlParameter("Rueckdatum", NpgsqlTypes.NpgsqlDbType.Date)
            Param.Value = tmp.Item("rueckdatum")
            ParamListe.Add(Param)
            ' DataRow.Item throws if the row has no AusleihDatum column. In that case the loan
            ' date is bound to the current time instead, so the statement still has all its
            ' placeholders.
            Try
                Param = New NpgsqlParameter("AusLDat", NpgsqlTypes.NpgsqlDbType.Date)
                Param.Value = tmp.Item("AusleihDatum")
                ParamListe.Add(Param)
            Catch ex As Exception
                Param = New NpgsqlParameter("AusLDat", NpgsqlTypes.NpgsqlDbType.Date)
                Param.Value = Now()
                ParamListe.Add(Param)
            End Try


            Return _ExecQuery.ExecQuery(sSQL, ParamListe, 0)
        Else
            ' For other hosts, every column becomes a quoted literal. The dates are written as
            ' their DataRow ToString text, and rueckdatum is cut to 49 characters, so their format
            ' is whatever the current culture produces.
            sSQL = "UPDATE  BU_INDI SET  " &
                                  "Zustand =  '" & Trim(tmp.Item("Zustand").ToString.Replace("'", "''")) & "', " &
                                  "ausgeliehen =  '" & Trim(tmp.Item("ausgeliehen").ToString) & "', " &
                                  "verkauft =  '" & Trim(tmp.Item("verkauft").ToString) & "', " &
                                  "verschwunden =  '" & Trim(tmp.Item("verschwunden").ToString) & "', " &
                                  "Auflage =  '" & Trim(tmp.Item("Auflage").ToString).Replace("'", "''") & "', " &
                                  "BCDruckJN =  '" & Trim(tmp.Item("BCDruckJN").ToString) & "', " &
                                  "PaketJN =  '" & Trim(tmp.Item("PaketJN").ToString) & "', " &
                                  "Bemerkungen =  '" & Left(Trim(tmp.Item("Bemerkungen").ToString), 254).Replace("'", "''") & "', " &
                                   "LeihSchuelerID =  '" & tmp.Item("LeihSchuelerID").ToString.Replace("'", "''") & "', " &
                                   "LeihLehrerID =  '" & tmp.Item("LeihLehrerID").ToString.Replace("'", "''") & "', " &
                                   "InventurJN =  '" & tmp.Item("InventurJN").ToString.Replace("'", "''") & "', " &
                                   "BeschDat =  '" & Left(tmp.Item("BeschDat").ToString, 49).Replace("'", "''") & "', " &
                                   "rueckdatum =  '" & Left(tmp.Item("rueckdatum").ToString, 49).Replace("'", "''") & "', " &
                                   "AusleihDatum =  '" & tmp.Item("AusleihDatum").ToString.Replace("'", "''") & "' " &
                                   "WHERE ID = '" & tmp.Item("ID").ToString.Replace("'", "''") & "'"
            Return _ExecQuery.ExecQuery(sSQL, 0)
        End If

    End Function


    ''' <summary>
    ''' Records a copy as issued to a pupil. It sets LeihSchuelerID to schid and clears LeihLehrerID
    ''' to an empty string, so a copy carries at most one borrower after this call. verschwunden
    ''' defaults to "N" when omitted.
    ''' </summary>
    Public Function updateDB_BU_INDIAusgabe(ID As String, schid As String, ausgeliehen As Char, verkauft As Char, Zustand As Char, paket As Char, rueckdatum As Date, Ausgabedatum As Date, Optional verschwunden As Char = "N"c) As Integer
        Dim sSQL As String
        If m_HostAnwendung = helper.HostProgramm.SVP Or m_HostAnwendung = helper.HostProgramm.ASV Then
            ' PaketJN and the WHERE ID are spliced in as literals. The status characters, pupil ID
            ' and both dates are bound below under the names used here.
            sSQL = "UPDATE  BU_INDI SET  " &
                                  "Zustand = :Zustand, " &
                                  "ausgeliehen = :ausgeliehen, " &
                                  "verkauft = :verkauft, " &
                                  "verschwunden = :verschwunden, " &
                                  "PaketJN =  '" & paket & "', " &
                                  "LeihLehrerID ='', " &
                                  "LeihSchuelerID = :LSID, " &
                                  "rueckdatum = :RueckDat, " &
                                  " AusleihDatum = :AusLDat WHERE ID = '" & ID & "'"
            Dim ParamListeAu = New List(Of NpgsqlParameter)

            Dim Param = New NpgsqlParameter("Zustand", NpgsqlTypes.NpgsqlDbType.Text)
            Param.Value = Zustand
            ParamListeAu.Add(Param)
            Param = New NpgsqlParameter("ausgeliehen", NpgsqlTypes.NpgsqlDbType.Text)
            Param.Value = ausgeliehen
            ParamListeAu.Add(Param)
            Param = New NpgsqlParameter("verkauft", NpgsqlTypes.NpgsqlDbType.Text)
            Param.Value = Trim(Left(verkauft.ToString.Replace("'", "''"), 255))
            ParamListeAu.Add(Param)
            Param = New NpgsqlParameter("verschwunden", NpgsqlTypes.NpgsqlDbType.Text)
            Param.Value = verschwunden
            ParamListeAu.Add(Param)
            Param = New NpgsqlParameter("LSID", NpgsqlTypes.NpgsqlDbType.Text)
            ' The pupil ID is passed through remove10Null and trimmed before binding.
            Param.Value = Trim(remove10Null(schid))
            ParamListeAu.Add(Param)
            Param = New NpgsqlParameter("RueckDat", NpgsqlTypes.NpgsqlDbType.Date)
            Param.Value = rueckdatum
            ParamListeAu.Add(Param)
            Param = New NpgsqlParameter("AusLDat", NpgsqlTypes.NpgsqlDbType.Date)
            Param.Value = Ausgabedatum
            ParamListeAu.Add(Param)

            Return _ExecQuery.ExecQuery(sSQL, ParamListeAu, 0)
        Else
            ' For other hosts, the two dates are written with ToShortDateString. Their text
            ' therefore follows the current culture's short date pattern, for example "01.09.2023"
            ' under a German culture.
            sSQL = "UPDATE  BU_INDI SET  " &
                                  "ausgeliehen =  '" & ausgeliehen & "', " &
                                  "Zustand =  '" & Zustand & "', " &
                                  "LeihSchuelerID =  '" & schid & "', " &
                                  "LeihLehrerID =  '', " &
                                  "AusleihDatum =  '" & Ausgabedatum.ToShortDateString & "', " &
                                  "rueckdatum =  '" & rueckdatum.ToShortDateString & "', " &
                                  "verkauft =  '" & verkauft & "', " &
                                  "verschwunden =  '" & Trim(verschwunden) & "', " &
                                  "PaketJN =  '" & paket & "' " &
                                  " WHERE ID = '" & ID & "'"
            Return _ExecQuery.ExecQuery(sSQL, 0)
        End If

    End Function


    ''' <summary>
    ''' Teacher counterpart of updateDB_BU_INDIAusgabe. It sets LeihLehrerID to lehid and clears
    ''' LeihSchuelerID, with the same status, package and date handling.
    ''' </summary>
    Public Function updateDB_BU_INDIAusgabeLehrer(ID As String, lehid As String, ausgeliehen As Char, verkauft As Char, Zustand As Char, paket As Char, rueckdatum As Date, ausgabedatum As Date, Optional verschwunden As Char = "N"c) As Integer
        Dim sSQL As String
        If m_HostAnwendung = helper.HostProgramm.SVP Or m_HostAnwendung = helper.HostProgramm.ASV Then
            sSQL = "UPDATE  BU_INDI SET  " &
                                  "Zustand = :Zustand, " &
                                  "ausgeliehen = :ausgeliehen, " &
                                  "verkauft = :verkauft, " &
                                  "verschwunden = :verschwunden, " &
                                  "LeihLehrerID = :LLID, " &
                                  "LeihSchuelerID ='', " &
                                  "PaketJN =  '" & paket & "'," &
                                  "rueckdatum = :rueckDat, " &
                                  "AusleihDatum = :AusLDat WHERE ID = '" & ID & "'"
            Dim ParamListeAu = New List(Of NpgsqlParameter)

            Dim Param = New NpgsqlParameter("Zustand", NpgsqlTypes.NpgsqlDbType.Text)
            Param.Value = Zustand
            ParamListeAu.Add(Param)
            Param = New NpgsqlParameter("ausgeliehen", NpgsqlTypes.NpgsqlDbType.Text)
            Param.Value = ausgeliehen
            ParamListeAu.Add(Param)
            Param = New NpgsqlParameter("verkauft", NpgsqlTypes.NpgsqlDbType.Text)
            Param.Value = Trim(Left(verkauft.ToString.Replace("'", "''"), 255))
            ParamListeAu.Add(Param)
            Param = New NpgsqlParameter("verschwunden", NpgsqlTypes.NpgsqlDbType.Text)
            Param.Value = verschwunden
            ParamListeAu.Add(Param)
            Param = New NpgsqlParameter("LLID", NpgsqlTypes.NpgsqlDbType.Text)
            ' The teacher ID goes through remove10Null and Trim, just as the pupil ID does in the
            ' pupil variant.
            Param.Value = Trim(remove10Null(lehid))
            ParamListeAu.Add(Param)
            Param = New NpgsqlParameter("rueckDat", NpgsqlTypes.NpgsqlDbType.Date)
            Param.Value = rueckdatum
            ParamListeAu.Add(Param)
            Param = New NpgsqlParameter("AusLDat", NpgsqlTypes.NpgsqlDbType.Date)
            Param.Value = ausgabedatum
            ParamListeAu.Add(Param)


            Return _ExecQuery.ExecQuery(sSQL, ParamListeAu, 0)
        Else
            ' The dates follow the current culture through ToShortDateString, as in the pupil
            ' variant.
            sSQL = "UPDATE  BU_INDI SET  " &
                                  "ausgeliehen =  '" & ausgeliehen & "', " &
                                  "Zustand =  '" & Zustand & "', " &
                                  "LeihLehrerID =  '" & lehid & "', " &
                                  "LeihSchuelerID =  '', " &
                                  "verkauft =  '" & verkauft & "', " &
                                  "PaketJN =  '" & paket & "', " &
                                  "verschwunden =  '" & Trim(verschwunden) & "'," &
                                  "rueckdatum =  '" & rueckdatum.ToShortDateString & "', " &
                                  " AusleihDatum =  '" & ausgabedatum.ToShortDateString & "' WHERE ID = '" & ID & "'"

            Return _ExecQuery.ExecQuery(sSQL, 0)
        End If

    End Function

    ''' <summary>
    ''' Sets the inventory flag of a single copy by its BU_INDI ID and leaves all other columns
    ''' unchanged.
    ''' </summary>
    Public Function updateDB_BU_INDI_InventurJN(ID As String, InventurJN As String) As Integer
        Dim sSQL As String = "UPDATE  BU_INDI SET  " &
                              "InventurJN =  '" & InventurJN & "' " &
                              " WHERE ID = '" & ID & "'"
        Return _ExecQuery.ExecQuery(sSQL, 0)
    End Function

    ''' <summary>
    ''' Saves only the four status characters of one copy found during inventory. Borrowers, dates
    ''' and flags are not touched.
    ''' </summary>
    Public Function updateDB_BU_INDI_InventurSaveItem(ID As String, Zustand As Char, ausgeliehen As Char, verkauft As Char, verschwunden As Char) As Integer
        Dim sSQL As String
        If m_HostAnwendung = helper.HostProgramm.SVP Or m_HostAnwendung = helper.HostProgramm.ASV Then
            sSQL = "UPDATE  BU_INDI SET  " &
                          "Zustand = :Zustand, " &
                          "ausgeliehen = :ausgeliehen, " &
                          "verkauft = :verkauft, " &
                          "verschwunden = :verschwunden" &
                          " WHERE ID = '" & ID & "'"
            Dim ParamListeAu = New List(Of NpgsqlParameter)

            Dim Param = New NpgsqlParameter("Zustand", NpgsqlTypes.NpgsqlDbType.Text)
            Param.Value = Zustand
            ParamListeAu.Add(Param)
            Param = New NpgsqlParameter("ausgeliehen", NpgsqlTypes.NpgsqlDbType.Text)
            Param.Value = ausgeliehen
            ParamListeAu.Add(Param)
            Param = New NpgsqlParameter("verkauft", NpgsqlTypes.NpgsqlDbType.Text)
            Param.Value = Trim(Left(verkauft.ToString.Replace("'", "''"), 255))
            ParamListeAu.Add(Param)
            Param = New NpgsqlParameter("verschwunden", NpgsqlTypes.NpgsqlDbType.Text)
            Param.Value = verschwunden
            ParamListeAu.Add(Param)
            Return _ExecQuery.ExecQuery(sSQL, ParamListeAu, 0)
        Else
            ' For other hosts, the four characters are written as quoted literals. verschwunden is
            ' trimmed, while the other three are inserted as they are.
            sSQL = "UPDATE  BU_INDI SET  " &
                              "Zustand =  '" & Zustand & "', " &
                              "ausgeliehen =  '" & ausgeliehen & "', " &
                              "verkauft =  '" & verkauft & "', " &
                              "verschwunden =  '" & Trim(verschwunden) & "'" &
                              " WHERE ID = '" & ID & "'"

            Return _ExecQuery.ExecQuery(sSQL, 0)
        End If

    End Function

    ''' <summary>
    ''' Sets the inventory flag on every copy whose buchID matches, that is, all copies of one
    ''' BU_BESTA book.
    ''' </summary>
    Public Function updateDB_BU_INDI_InventurJN_alleExemplareDesBuches(BU_BESTA_ID As String, InventurJN As String) As Integer
        Dim sSQL As String = "UPDATE  BU_INDI SET  " &
                              "InventurJN =  '" & InventurJN & "' " &
                              " WHERE buchID = '" & BU_BESTA_ID & "'"
        Return _ExecQuery.ExecQuery(sSQL, 0)
    End Function
    ''' <summary>
    ''' Resolves the book through its normalised ISBN, then flags all of its copies through
    ''' updateDB_BU_INDI_InventurJN_alleExemplareDesBuches.
    ''' </summary>
    Public Function updateDB_BU_INDI_InventurJN_alleExemplareDesBuchesISBN(ISBN_ID As String, InventurJN As String) As Integer
        Dim sSQL As String = "SELECT * FROM bu_besta where ISBNNR ='" & ClearISBN(ISBN_ID).Replace("'", "''") & "'"
        Dim tmpDT As DataTable = _ExecQuery.ExecQueryDTAdapter(sSQL, 0)
        If tmpDT.Rows.Count > 0 Then
            ' If several BU_BESTA rows share the ISBN, only the copies of the first returned row
            ' are updated.
            updateDB_BU_INDI_InventurJN_alleExemplareDesBuches(tmpDT.Rows(0).Item("buchid").ToString, InventurJN)

        Else
            ' An unknown ISBN is reported through EM.ErrorHandling with the ISBN appended, and no
            ' copies are changed.
            EM.ErrorHandling(New Exception, "ISBN konnte nicht gefunden werden!" & ISBN_ID)
        End If

        ' Returns 1 whether or not a book was found. The return value therefore does not show
        ' success.
        Return 1
    End Function

    ''' <summary>
    ''' The statement has no WHERE clause, so the inventory flag is set on every row of BU_INDI.
    ''' </summary>
    Public Function updateDB_BU_INDI_InventurJN_alleBuecher(InventurJN As String) As Integer
        Dim sSQL As String = "UPDATE  BU_INDI SET  " &
                              "InventurJN =  '" & InventurJN & "'"
        Return _ExecQuery.ExecQuery(sSQL, 0)
    End Function

    ''' <summary>
    ''' Sets the barcode-print flag of one copy by its ID.
    ''' </summary>
    Public Function updateDB_BU_INDI_BCDruckJN(ID As String, BCDruckJN As String) As Integer
        Dim sSQL As String = "UPDATE  BU_INDI SET  " &
                              "BCDruckJN =  '" & BCDruckJN & "' " &
                              " WHERE ID = '" & ID & "'"
        Return _ExecQuery.ExecQuery(sSQL, 0)
    End Function
    ''' <summary>
    ''' Sets the barcode-print flag on all copies of one book, matched by buchID.
    ''' </summary>
    Public Function updateDB_BU_INDI_BCDruckJN_alleExemplare(BU_BESTA_ID As String, BCDruckJN As String) As Integer
        Dim sSQL As String = "UPDATE  BU_INDI SET  " &
                              "BCDruckJN =  '" & BCDruckJN & "' " &
                              " WHERE buchID = '" & BU_BESTA_ID & "'"
        Return _ExecQuery.ExecQuery(sSQL, 0)
    End Function

    ''' <summary>
    ''' Changes only the return date of one copy. The SVP/ASV branch binds it as a Date parameter.
    ''' Other hosts get the culture-dependent short date text as a literal.
    ''' </summary>
    Public Sub updateDB_BU_INDIRueckgabeDatumChange(BU_INDI_ID As String, rueckdat As Date)
        If m_HostAnwendung = helper.HostProgramm.SVP Or m_HostAnwendung = helper.HostProgramm.ASV Then
            Dim sSQL As String = "UPDATE  BU_INDI SET " &
                                  "   rueckdatum = :rueckDat" &
                                  " WHERE ID = '" & BU_INDI_ID & "'"
            Dim ParamListe = New List(Of NpgsqlParameter)
            Dim Param = New NpgsqlParameter("rueckDat", NpgsqlTypes.NpgsqlDbType.Date)
            Param.Value = rueckdat
            ParamListe.Add(Param)
            _ExecQuery.ExecQuery(sSQL, ParamListe, 0)
        Else
            Dim sSQL As String = "UPDATE  BU_INDI SET  " &
                              "rueckdatum =  '" & rueckdat.ToShortDateString & "' " &
                              " WHERE ID = '" & BU_INDI_ID & "'"

            _ExecQuery.ExecQuery(sSQL, 0)
        End If

    End Sub

#End Region


End Class
