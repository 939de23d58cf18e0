' Builds and sends reminder e-mails listing a person's items, and records the outcome for that
' person through the Plausibilitaet object's status update. The constructor stores all mail
' settings. sendMail builds the body from a salutation, one line per item and a closing text,
' checks the address, then sends through a lazily created SMTP client. It then writes EmailInfo,
' AdresseFehler or EMailFehler for the first job's PersonID and reports progress through the
' EVESetStatusText event. GetDataGridinfos separately filters a grid table against a reminder list
' and keeps both in public fields.
Imports inObjects = Entities
Imports System.Data.SqlClient
Imports Npgsql
Imports System.Security.Cryptography
Imports System.Text
Imports System.Runtime.InteropServices
Imports InventoryBibliothek
Imports System.Net.Mail

Public Class logicMahnwesen

    Private m_Plausi As Plausibilitaet
    ''' <summary>
    ''' Filled by GetDataGridinfos with the filtered table passed in, together with
    ''' objVorgangMahnstufe.
    ''' </summary>
    Public dtVorgangUnbearb As DataTable
    Public objVorgangMahnstufe As List(Of objMahnwesen)
    Public Delegate Sub delSetStatusText(ByVal statusText As String)
    Public Event EVESetStatusText As delSetStatusText

    Private tmpschueler As New List(Of objSchueler)
    Private SettingMWmailadresse As String
    Private SettiSchulname As String
    Private SettingMWemailtext1 As String
    Private SettingMWemailtext2 As String
    Private SettingMWPreisAnzeigen As Boolean
    Private SettingMWISBNAnzeigen As Boolean
    Private SettingMWadPostausgangSMTP As String
    Private SettingMWport As String


    Public Sub New(ByVal Plausi As Plausibilitaet, ByVal SettingMWmailadresse As String, ByVal SettiSchulname As String,
                   ByVal SettingMWemailtext1 As String, ByVal SettingMWemailtext2 As String, ByVal SettingMWPreisAnzeigen As Boolean,
                   ByVal SettingMWadPostausgangSMTP As String, ByVal SettingMWport As String, ByVal SettingMWISBNAnzeigen As Boolean)

        m_Plausi = Plausi
        Me.SettingMWmailadresse = SettingMWmailadresse
        Me.SettiSchulname = SettiSchulname
        Me.SettingMWemailtext1 = SettingMWemailtext1
        Me.SettingMWemailtext2 = SettingMWemailtext2
        Me.SettingMWPreisAnzeigen = SettingMWPreisAnzeigen
        Me.SettingMWISBNAnzeigen = SettingMWISBNAnzeigen
        Me.SettingMWadPostausgangSMTP = SettingMWadPostausgangSMTP
        Me.SettingMWport = SettingMWport

    End Sub
    ''' <summary>
    ''' For each reminder object, removes at most one row whose "id" text equals MW_BU_INDI_ID, so
    ''' the table keeps only rows that have no matching reminder.
    ''' </summary>
    Public Sub GetDataGridinfos(ByRef dtSchLmMahn As DataTable, ByVal listMahnwesen As List(Of objMahnwesen))

        For Each objMW As objMahnwesen In listMahnwesen

            For Each row As DataRow In dtSchLmMahn.Rows
                If objMW.MW_BU_INDI_ID = row("id").ToString Then
                    dtSchLmMahn.Rows.Remove(row)
                    ' Leaving the inner loop right after Remove is required, because continuing to
                    ' enumerate Rows after removing one would invalidate the enumerator.
                    GoTo rowDeleted
                End If
            Next
rowDeleted:
        Next
        objVorgangMahnstufe = listMahnwesen
        Me.dtVorgangUnbearb = dtSchLmMahn

    End Sub
    Private Sub GetPersonenAnredeData(ByRef emailBody As String, ByVal vorname As String, ByVal name As String, ByVal geschlecht As String)

        ' Only "w" or "W" gives the female salutation; any other value, including an empty string,
        ' gives the male one.
        If geschlecht.ToLower = "w" Then
            emailBody = emailBody & "Sehr geehrte Frau" & ControlChars.Cr
        Else
            emailBody = emailBody & "Sehr geehrter Herr" & ControlChars.Cr
        End If

        emailBody = emailBody & vorname & " "

        emailBody = emailBody & name & ControlChars.Cr

        emailBody = emailBody & Me.SettingMWemailtext1 & ControlChars.Cr

    End Sub
    Private Sub GetBodyData(ByVal JobList As List(Of Entities.MahnwesenObj), ByRef emailBody As String)

        For Each Job As Entities.MahnwesenObj In JobList

            ' The ISBN is shown only together with the price, so with the price off every line
            ' carries just the title; for example Titel1 "Atlas" and Preis "12,50" with only the
            ' price on give "- Atlas :12,50 €".
            If SettingMWPreisAnzeigen And SettingMWISBNAnzeigen Then
                emailBody = emailBody & "- " + Job.Titel1 + " :" + Job.Preis + " € ISBN:" + Job.ISBN + ControlChars.Cr
            ElseIf SettingMWPreisAnzeigen Then
                emailBody = emailBody & "- " + Job.Titel1 + " :" + Job.Preis + " €" + ControlChars.Cr
            Else
                emailBody = emailBody & "- " + Job.Titel1 + ControlChars.Cr
            End If

        Next

    End Sub
    Public Function sendMail(ByVal JobList As List(Of Entities.MahnwesenObj), ByVal geschlecht As String, ByVal email As String, ByVal vorname As String, ByVal name As String) As Boolean

        Dim betreff As String
        Dim emailBody As String = ""

        betreff = "Infomail " + Me.SettiSchulname + " Lernmittelverwaltung"

        ' An empty job list sends nothing and asks for a selection, yet the function still returns
        ' True.
        If JobList.Count > 0 Then

            GetPersonenAnredeData(emailBody, vorname, name, geschlecht)
            GetBodyData(JobList, emailBody)
            emailBody = emailBody & ControlChars.Cr & ControlChars.Cr & Me.SettingMWemailtext2

            Try
                ' On an invalid address, checkEmailIsValid has already stored AdresseFehler before
                ' this branch reports it.
                If checkEmailIsValid(email, JobList) Then

                    Dim eMailobj As New System.Net.Mail.MailMessage(Me.SettingMWmailadresse, email, betreff, emailBody)

                    Try
                        CreateEmailClient().Send(eMailobj)
                        ' The status is written only after Send returns. It is stored for the
                        ' PersonID of the first job alone.
                        m_Plausi.updateDB_bu_MahnwesenStatus(JobList.Item(0).PersonID, helper.enuStatusMahnwesen.EmailInfo)

                    Catch x As System.Net.Mail.SmtpException

                        m_Plausi.updateDB_bu_MahnwesenStatus(JobList.Item(0).PersonID, helper.enuStatusMahnwesen.EMailFehler)
                        m_Plausi.EM.ErrorHandlingSilent(x, "")
                        RaiseEvent EVESetStatusText("Keine Verbindung mit eMail-Client möglich!")
                        Return False
                    End Try
                    RaiseEvent EVESetStatusText("Die eMail wurde versendet!")

                Else

                    RaiseEvent EVESetStatusText("Die eMail Adresse ist ungültig!")
                    Return False

                End If

            Catch ex As Exception

                m_Plausi.EM.ErrorHandlingSilent(ex, "")
                RaiseEvent EVESetStatusText("Die eMail konnte nicht versendet werden!")
                Return False
            End Try

        Else
            RaiseEvent EVESetStatusText("Bitte Auswahl treffen.")
        End If

        Return True

    End Function
    Private Sub RaiseEventEVESetStatusText(ByVal msg As String)
        RaiseEvent EVESetStatusText(msg)
    End Sub
    ''' <summary>
    ''' Writes the given status for the first entry of tmpschueler, with any value outside the three
    ''' listed ones stored as unbekannt, then drops that entry, so the list must not be empty.
    ''' </summary>
    Private Sub GetStatusSendingMail(ByVal status As helper.enuStatusMahnwesen)
        Select Case status
            Case helper.enuStatusMahnwesen.EmailInfo
                m_Plausi.updateDB_bu_MahnwesenStatus(tmpschueler(0).ID, helper.enuStatusMahnwesen.EmailInfo)

            Case helper.enuStatusMahnwesen.AdresseFehler
                m_Plausi.updateDB_bu_MahnwesenStatus(tmpschueler(0).ID, helper.enuStatusMahnwesen.AdresseFehler)

            Case helper.enuStatusMahnwesen.EMailFehler
                m_Plausi.updateDB_bu_MahnwesenStatus(tmpschueler(0).ID, helper.enuStatusMahnwesen.EMailFehler)

            Case Else
                m_Plausi.updateDB_bu_MahnwesenStatus(tmpschueler(0).ID, helper.enuStatusMahnwesen.unbekannt)
        End Select

        tmpschueler.RemoveAt(0)

    End Sub
    Private _smtpclnt As SmtpClient
    ''' <summary>
    ''' The client is built once and reused for the lifetime of this instance, so later changes to
    ''' the server, port or password are not picked up. If CInt fails on a non-numeric port, the
    ''' field stays Nothing and the next call tries again.
    ''' </summary>
    Private Function CreateEmailClient() As SmtpClient

        If _smtpclnt Is Nothing Then

            _smtpclnt = New SmtpClient(Me.SettingMWadPostausgangSMTP, CInt(Me.SettingMWport))

            ' Set password from Secure String
            Dim psw As New Security.SecureString
            ' A password that decrypts to Nothing leaves the SecureString empty, and the
            ' credentials are still set with it.
            Dim pswText As String = helper.secHandleKompatibilityDecrypt(Settings.SettingMWpasswort, "SettingMWpasswort")
            If pswText IsNot Nothing Then
                For Each pswChar As Char In pswText
                    psw.AppendChar(pswChar)
                Next
            End If

            _smtpclnt.Credentials = New System.Net.NetworkCredential(Me.SettingMWmailadresse, psw)
            _smtpclnt.EnableSsl = True
        End If
        Return _smtpclnt

    End Function
    Private Function checkEmailIsValid(ByVal mail As String, ByVal JobList As List(Of Entities.MahnwesenObj)) As Boolean

        Dim emailValid As Boolean

        emailValid = System.Text.RegularExpressions.Regex.IsMatch(mail, "^([\w-\.]+)@((\[[0-9]{1,3}\.[0-9]{1,3}\.[0-9]{1,3}\.)|(([\w-]+\.)+))([a-zA-Z]{2,4}|[0-9]{1,3})(\]?)$")
        If emailValid = False Then
            m_Plausi.updateDB_bu_MahnwesenStatus(JobList.Item(0).PersonID, helper.enuStatusMahnwesen.AdresseFehler)
        End If

        Return emailValid

    End Function

End Class
