Imports System.Security.Cryptography

Public Class LizenzVerifier

    Private Shared ReadOnly m_Rng As New RNGCryptoServiceProvider()

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Generates a keysring for assignment to the Lehrer
    ''' </summary>
    ''' <param name="pincode">pincode of lehrer</param>
    ''' <returns></returns>
    Public Function GenerateKey(pincode As String) As String
        ' *****************************************************************
        ' Erzeugt ein Schlüssel für die Lehrerinnen und Lehrer
        ' *****************************************************************

        Dim gueltig As New List(Of String) From {
            "A", "C", "E", "F", "G", "H", "K", "L", "M", "P", "Q", "R", "T", "U", "V", "W", "X", "Y", "Z", "0", "1", "2", "3", "4", "5", "6", "7", "8", "9"}

        Dim key(19) As Char

        Dim pos As Integer

        pincode.ToCharArray()

        For i As Integer = 0 To 3
            Dim tmp As String
            tmp = gueltig(ZufallsZahl(0, gueltig.Count))

            key(i) = CChar(tmp)
        Next
        key(4) = CChar("-")
        For i As Integer = 5 To 8
            Dim tmp As String
            tmp = gueltig(ZufallsZahl(0, gueltig.Count))

            key(i) = CChar(tmp)
        Next
        key(9) = CChar("-")
        For i As Integer = 10 To 13
            Dim tmp As String
            tmp = gueltig(ZufallsZahl(0, gueltig.Count))

            key(i) = CChar(tmp)
        Next
        key(14) = CChar("-")
        For i As Integer = 15 To 18
            Dim tmp As String
            tmp = gueltig(ZufallsZahl(0, gueltig.Count))

            key(i) = CChar(tmp)
        Next
        pos = ZufallsZahl(0, 1)
        key(pos) = CChar("F")
        pos = ZufallsZahl(2, 3)
        key(pos) = CChar("K")
        pos = ZufallsZahl(5, 8)
        key(pos) = CChar("C")
        pos = ZufallsZahl(10, 13)
        key(pos) = CChar("2")
        pos = ZufallsZahl(15, 18)
        key(pos) = CChar("7")
        key(19) = CChar("-")

        Dim vKey As String
        vKey = New String(key)

        Dim checks As Integer
        checks = GenerateChecksum(vKey, pincode)

        vKey = vKey & checks.ToString
        Return vKey
    End Function

    ''' <summary>
    ''' Liefert eine kryptografisch sichere Zufallszahl im Bereich minWert (inklusive) bis maxWert (exklusive)
    ''' </summary>
    Private Shared Function ZufallsZahl(minWert As Integer, maxWert As Integer) As Integer
        If maxWert <= minWert Then Return minWert
        Dim bytes(3) As Byte
        m_Rng.GetBytes(bytes)
        Dim wert As UInteger = BitConverter.ToUInt32(bytes, 0)
        Return minWert + CInt(wert Mod CUInt(maxWert - minWert))
    End Function

    ''' <summary>
    ''' greift die Checksumme zurück und testet, ob die Formatierung eingehalten wird
    ''' </summary>
    ''' <param name="key"></param>
    Public Function VerifyKey(key As String, pincode As String) As Boolean
        ' ******************************************************
        ' Prüfung die Anmeldung vom Key:
        ' 
        ' - Checksumme
        ' - Formatierung
        '
        ' key ist der Key, den der USer eingeben muss
        '
        ' Es muss vorher erst ein Key erstellt werden! mit "1"-generatekey
        ' ******************************************************

        ' Prüfung auf nicht erlaubte Zeichen im Key
        If (key.Contains("S") Or key.Contains("N") Or key.Contains("B") Or key.Contains("O") Or
            key.Contains("D") Or key.Contains("J") Or key.Contains("I")) Then

            ' Key wird als nicht gültig eingestuft
            Return False
        End If

        ' - Formalia, alle Pflichtzeichen enthalten?
        Dim Teile() As String
        Teile = key.Split(CChar("-"))
        If Teile.Length < 5 OrElse key.Length < 20 Then Return False
        If Not (Teile(0).Contains("F")) Then Return False
        If Not (Teile(0).Contains("K")) Then Return False

        If Not (Teile(1).Contains("C")) Then Return False

        If Not (Teile(2).Contains("2")) Then Return False

        If Not (Teile(3).Contains("7")) Then Return False

        ' - Checksumme
        Dim checks As Integer
        checks = GenerateChecksum(key.Substring(0, 20), pincode)
        If Not (CDbl(Teile(4)) = checks) Then Return False


        Return True
    End Function

    ''' <summary>
    ''' prüft anhand des Firmenschlüssels die Richtigkeit der Teilschlüssel, die in der Datenbank stehen
    ''' </summary>
    ''' <param name="data">die einzelnen Teile der Lizenz</param>
    ''' <param name="pincode">Firmenschlüssel der einzelnen Firma</param>
    ''' <returns></returns>
    Public Function GenerateChecksum(data As String, ByRef pincode As String) As Integer
        ' ****************************************************************
        ' Prüft die Korrektheit der Lizenz-Daten aus der Datenbank
        ' ****************************************************************
        Dim v As Integer = 0
        For i = 1 To Len(data)
            v += Asc(Mid(data, i, 1))
        Next

        Dim t As Integer = 0

        If String.IsNullOrEmpty(pincode) Then
            Return 0
        Else
            For i = 1 To Len(pincode)
                t += Asc(Mid(pincode, i, 1))
            Next

            ' prüfziffer berechnen
            Dim chksm As Integer
            chksm = v + t
            While chksm < 1000
                chksm = chksm + 17
            End While

            While chksm > 10000
                chksm = chksm - 97
            End While

            Return chksm
        End If
    End Function

End Class
