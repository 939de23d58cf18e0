Imports System.Net
Imports System.Net.Sockets
Imports InventoryDBLib
Imports Entities
Imports EFEntities

''' <summary>
''' A dunning run of logicMahnwesen against the local SMTP stand-in (stubs/smtp/run_smtp.py:
''' STARTTLS with a self-signed certificate, AUTH required), started by the test.
''' </summary>
<Collection("VB-Bibliothek")>
Public Class MahnwesenTests
    Implements IDisposable

    Private ReadOnly U As TestUmgebung
    Private ReadOnly P As Plausibilitaet
    Private ReadOnly _smtp As Process
    Private ReadOnly _port As Integer
    Private ReadOnly _maildir As String

    Public Sub New(u As TestUmgebung)
        Me.U = u
        ' Each test instance gets a new folder and fresh tables. Meldungen is called so that
        ' set-up messages are not counted by the tests.
        P = u.NeuePlausi(TestUmgebung.NeuerOrdner())
        P.CreateDBTables()
        u.Meldungen()

        ' Port 0 lets the system choose a free port. The listener is stopped at once so that the
        ' script can bind that same number.
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        _port = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        _maildir = TestUmgebung.NeuerOrdner()
        _smtp = Process.Start(New ProcessStartInfo("/usr/bin/python3", """" & TestUmgebung.RepoDatei("stubs/smtp/run_smtp.py") & """ --port " & _port & " --maildir """ & _maildir & """") With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
        ' ReadLine blocks until the script prints its first line, so no test connects before the
        ' server is listening.
        Assert.Contains("smtp listening", _smtp.StandardOutput.ReadLine())
        Dim zertifikat = New System.Security.Cryptography.X509Certificates.X509Certificate2(IO.Path.Combine(_maildir, "smtp-cert.pem"))
        ' The callback is process-wide. It accepts only a certificate whose hash equals that of
        ' the PEM file the script left in the maildir, and Dispose removes the callback again.
        ServicePointManager.ServerCertificateValidationCallback = Function(s, cert, chain, fehler) cert IsNot Nothing AndAlso cert.GetCertHashString() = zertifikat.GetCertHashString()
    End Sub

    Private Function Mahnung(personId As String) As MahnwesenObj
        ' A mail record in the sending state for one copy. insertDB_bu_Mahnwesen stores it under
        ' the given person id.
        Dim m As New MahnwesenObj With {.PersonID = personId, .ExemplarId = "0000000001", .Status = StatusMW.sending,
            .Titel1 = "Mathematik 7", .Preis = "25,00", .ISBN = "9783123456789"}
        P.insertDB_bu_Mahnwesen(m)
        Return m
    End Function

    Private Function Status(personId As String) As Integer
        ' The id is concatenated into the query. Rows(0) throws when the person has no record,
        ' which makes a missing insert fail the test.
        Return CInt(U.Tabelle("select mw_status from bu_mahnwesen where mw_sch_id = " & personId).Rows(0)(0))
    End Function

    <Fact>
    Public Sub Mahnlauf_verschickt_die_Mail_und_setzt_den_Status()
        ' The host and the chosen port point the mailer at the local script.
        Dim lm As New logicMahnwesen(P, "bibliothek@schule.example", "Testschule", "Bitte geben Sie zurück:", "Ihre Bibliothek", True, "127.0.0.1", CStr(_port), True)
        Dim texte As New List(Of String)
        AddHandler lm.EVESetStatusText, Sub(t) texte.Add(t)

        Assert.True(lm.sendMail(New List(Of MahnwesenObj) From {Mahnung("4711")}, "w", "eltern@example.org", "Eva", "Muster"))

        Assert.Equal(CInt(helper.enuStatusMahnwesen.EmailInfo), Status("4711"))
        Assert.Contains("Die eMail wurde versendet!", texte)
        ' Each test has its own maildir, so the first mail stored there is expected as 1.eml.
        Dim mail = IO.File.ReadAllText(IO.Path.Combine(_maildir, "1.eml"))
        Assert.Contains("Infomail Testschule Lernmittelverwaltung", mail)
        Assert.Contains("To: eltern@example.org", mail)
        ' The body starts after the first blank line and is base64 of UTF-8 text. The decoded
        ' lines are separated by vbCr.
        Dim inhalt = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(mail.Substring(mail.IndexOf(vbCrLf & vbCrLf))))
        Assert.StartsWith("Sehr geehrte Frau" & vbCr & "Eva Muster" & vbCr & "Bitte geben Sie zurück:", inhalt)
        Assert.Contains("- Mathematik 7 :25,00 € ISBN:9783123456789", inhalt)
    End Sub

    <Fact>
    Public Sub Ungueltige_Adresse_wird_nicht_verschickt()
        Dim lm As New logicMahnwesen(P, "bibliothek@schule.example", "Testschule", "", "", False, "127.0.0.1", CStr(_port), False)

        ' The library rejects this address. sendMail returns False, the status becomes
        ' AdresseFehler, and no mail file appears.
        Assert.False(lm.sendMail(New List(Of MahnwesenObj) From {Mahnung("4712")}, "m", "keine-adresse", "Max", "Muster"))

        Assert.Equal(CInt(helper.enuStatusMahnwesen.AdresseFehler), Status("4712"))
        Assert.False(IO.File.Exists(IO.Path.Combine(_maildir, "1.eml")))
    End Sub

    <Fact>
    Public Sub Lange_Bemerkung_mit_Apostroph_an_der_Grenze_wird_gespeichert()
        ' The apostrophe is the 254th character, the last one the remark keeps.
        Dim bemerkung = New String("x"c, 253) & "'s Atlas fehlt"
        Dim m As New MahnwesenObj With {.PersonID = "4713", .ExemplarId = "0000000001", .Status = StatusMW.sending, .Bemerkung = bemerkung}
        P.insertDB_bu_Mahnwesen(m)
        ' With 253 x's in front, the apostrophe is character 254. The stored remark must equal
        ' exactly the first 254 characters, quote included.
        Assert.Equal(Left(bemerkung, 254), U.Tabelle("select mw_bemerkung from bu_mahnwesen where mw_id = " & m.Id).Rows(0)(0))

        m.Bemerkung = New String("y"c, 253) & "'s Atlas ist da"
        ' The update path must keep the same cut and quote handling.
        P.updateDB_bu_Mahnwesen(m)
        Assert.Equal(Left(m.Bemerkung, 254), U.Tabelle("select mw_bemerkung from bu_mahnwesen where mw_id = " & m.Id).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub Fehler_beim_Versand_wird_gemeldet()
        ' A port setting that is no number.
        Dim lm As New logicMahnwesen(P, "bibliothek@schule.example", "Testschule", "", "", False, "127.0.0.1", "smtp", False)
        Dim texte As New List(Of String)
        AddHandler lm.EVESetStatusText, Sub(t) texte.Add(t)

        Assert.False(lm.sendMail(New List(Of MahnwesenObj) From {Mahnung("4713")}, "w", "eltern@example.org", "Eva", "Muster"))

        Assert.Equal({"Die eMail konnte nicht versendet werden!"}, texte)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The callback is reset before the script is killed so that later tests do not use a
        ' certificate check that no longer matches anything.
        ServicePointManager.ServerCertificateValidationCallback = Nothing
        If Not _smtp.HasExited Then _smtp.Kill()
    End Sub
End Class
