' Shared helpers for the inventory library: enumerations for categories, dunning statuses and host
' programs, string normalisers, and a mapping from loan operations to one-letter codes and on to
' readable labels. It also stores integer and string dictionaries in a small binary file format
' and reads them back. Setting strings are encrypted per Windows user. One module-level entropy
' array is used by both encryption and decryption, so values encrypted by secEncryptString can be
' read only through secDecryptString.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports InventoryBibliothek
Imports Entities

Public Module helper
	Public m_RegistrykeyPfad As String = "Software\Briririo\Inventory"

	Public Enum enumImpAssWin
		Synchronisation
		BasisImport
		MigrationSVP
		''' <summary>
		''' Synchronize and importASV are aliases of Synchronisation, so all three equal 0;
		''' importASVSax shares BasisImport's value 1.
		''' </summary>
		Synchronize = Synchronisation
		' the menu's ASV XML sync and base import (InventoryMenuVM AssSync, AssBasis)
		importASV = Synchronisation
		importASVSax = BasisImport
	End Enum

	Public Const hlpMinPraktikantenId As Double = 900000000

	Public Enum KategorieNavigator
		Gruppen = 0
		Klassen = 1
		Lehrer = 2
		Gäste = 3
		Abgangsklassen = 4
		Importfehler = 5
		Schüler = 6
	End Enum

	Public Enum KategorieTabPages
		Gruppen = 0
		Bestand = 1
		Lernmittel = 2
		Suchen = 3
		Paket = 4
		Drucklisten = 5
		LogBuch = 6
		Datascan = 7
		Mahnwesen = 8
		Praktikanten = 9
	End Enum

	Public Enum enuPerson
		wedernoch = 0
		Schueler = 1
		Lehrer = 2
		Klasse = 3
		Gruppe = 4
		Exemplar = 5
	End Enum


	''' <summary>
	''' Every nonzero value is a single bit (1 to 1024), so statuses can be combined with Or and
	''' tested with And; for example Mahnstufe1 Or AutoVORG gives 10. nix and EMailFehler both equal
	''' 0, so a zero value cannot tell the two apart.
	''' </summary>
	Public Enum enuStatusMahnwesen
		EMailFehler = 0
		EmailInfo = 1
		Mahnstufe1 = 2
		Mahnstufe2 = 4
		unbekannt = 32
		AdresseFehler = 64
		sending = 128
		Abgeschlossen = 256
		nix = 0
		AutoVORG = 8
		Mahnung1 = Mahnstufe1
		Mahnung2 = Mahnstufe2
		MahnungNot = 16
		VerlustAnzeige = 512
		ClosedAndInvStatusNotify = 1024
		Closed_RueckgabeMW = Abgeschlossen
		inActive = Abgeschlossen
		beendet = sending

	End Enum

	Public Enum HostProgramm
		''' <summary>
		''' The values run from 1 to 12 in declaration order, so no member is named 0, the value an
		''' uninitialised field holds.
		''' </summary>
		SVP = 1
		Schulkartei
		Magellan
		Atlantis
		Standalone
		SPlan
		ASV
		Schild
		StudiPlaner
		SchuCloud
		FreesoftSchild3
		ASV_IQES_Mvp3
	End Enum

    ''' <summary>
    ''' This text equals the name of the member KategorieNavigator.Gäste.
    ''' </summary>
    Public hlpNamePraktikantenKnoten As String = "Gäste"

    ''' <summary>
    ''' Trims the input and pads it on the left with zeros to 10 characters, so " 123 " becomes
    ''' "0000000123". Input that is already 10 or more characters is returned only trimmed.
    ''' </summary>
    Public Function hlpMake10Null(ByVal str As String) As String
        str = Trim(str)
        Do While str.Length < 10
            str = "0" + str
        Loop
        Return str
    End Function

    ''' <summary>
    ''' Removes hyphens, dots and slashes and leaves other characters, so "978-3-12/4.5" becomes
    ''' "97831245".
    ''' </summary>
    Public Function ClearISBN(ByVal ISBN As String) As String
        ISBN = ISBN.Replace("-", "")
        ISBN = ISBN.Replace(".", "")
        ISBN = ISBN.Replace("/", "")
        Return ISBN
    End Function

    ''' <summary>
    ''' The letters this returns are the same ones hlpEnumVorgangCharItem turns into labels. Any
    ''' member not listed gives "F", which that function shows as "unbekannte Angabe".
    ''' </summary>
    Public Function hlpEnumVorgang(ByVal tmpVorgang As VorgangLMVergabe) As Char
        Select Case tmpVorgang
            Case VorgangLMVergabe.NoEntry
                Return "A"c
            Case VorgangLMVergabe.Paket
                Return "P"c
            Case VorgangLMVergabe.SingleReturn
                Return "R"c
            Case VorgangLMVergabe.unknown
                Return "X"c
            Case VorgangLMVergabe.Umkonfigurierung
                Return "U"c
            Case VorgangLMVergabe.PaketRückgabe
                Return "S"c
            Case VorgangLMVergabe.pauschale_Rueckgabe
                Return "D"c
            Case VorgangLMVergabe.verkauft
                Return "T"c
            Case VorgangLMVergabe.verschwunden
                Return "N"c
            Case VorgangLMVergabe.gelöscht
                Return "C"c
            Case Else
                Return "F"c
        End Select
    End Function

    Public Function hlpEnumVorgangCharItem(ByVal item As String) As String
        ' Upper-casing the input lets lowercase codes match too; an empty string and "-" have
        ' their own labels.
        Select Case item.ToUpper()
            Case "U"
                Return "LM umkonfiguriert"
            Case "S"
                Return "Paket Rückgabe"
            Case "R"
                Return "Rückgabe"
            Case "A"
                Return "Leihe"
            Case "P"
                Return "Paket Leihe"
            Case ""
                Return "keine Angabe"
            Case "-"
                Return "-"
            Case "F"
                Return "unbekannte Angabe"
            Case "N"
                Return "LM ist verschwunden"
            Case "T"
                Return "LM ist verkauft"
            Case "D"
                Return "pauschale Rückgabe"
            Case "X"
                Return "LM umkonfiguriert"
            Case "C"
                Return "LM gelöscht"
        End Select
        ' Reached for any code that is not listed above.
        Return "Fehler: nicht implementiert 0008"
    End Function
#Region "Dictionary Int,Int"
    ''' <summary>
    ''' FileMode.Create replaces an existing file. The file holds an Int32 count followed by one
    ''' key/value pair per entry, and hlpDictionaryIntIntGet reads it back.
    ''' </summary>
    Public Sub hlpDictionaryIntIntSet(ByVal path As String, ByVal arrZuord As Dictionary(Of Integer, Integer))
        Dim myStream As New FileStream(path, FileMode.Create)

        hlpDictionaryIntIntSerialize(arrZuord, myStream)
        myStream.Close()
    End Sub

    Private Sub hlpDictionaryIntIntSerialize(ByVal dict As Dictionary(Of Integer, Integer), ByVal myStream As Stream)
        Dim binwriter As New BinaryWriter(myStream)
        Try
            binwriter.Write(dict.Count)
            ' row is typed Object, so each Write call is bound at run time. The Integer key and
            ' value select the Write(Integer) overload, giving the 4-byte values that ReadInt32
            ' expects.
            For Each row As Object In dict
                binwriter.Write(row.Key)
                binwriter.Write(row.Value)

            Next
        Catch ex As Exception
        Finally
            binwriter.Flush()
        End Try
    End Sub

    ''' <summary>
    ''' FileMode.Open throws if the file does not exist. The stream is closed by the BinaryReader in
    ''' hlpDictionaryIntIntDeserialize.
    ''' </summary>
    Public Function hlpDictionaryIntIntGet(ByVal path As String) As Dictionary(Of Integer, Integer)
        Return hlpDictionaryIntIntDeserialize(New FileStream(path, FileMode.Open))
    End Function

    Private Function hlpDictionaryIntIntDeserialize(ByVal myStream As Stream) As Dictionary(Of Integer, Integer)
        Dim binreader As New BinaryReader(myStream)
        Dim Count As Integer = binreader.ReadInt32()
        ' The count read from the stream sets the dictionary's initial capacity. Add throws if the
        ' file contains the same key twice.
        Dim dict As New Dictionary(Of Integer, Integer)(Count)
        For i As Integer = 0 To Count - 1
            Dim key As Integer = binreader.ReadInt32()
            Dim value As Integer = binreader.ReadInt32()
            dict.Add(key, value)
        Next
        ' Closing the reader also closes the FileStream that the caller opened.
        binreader.Close()
        Return dict
    End Function
#End Region

#Region "Dictionary string, string"
    ''' <summary>
    ''' Uses the same layout as the integer version, but each string is written with a length prefix
    ''' by BinaryWriter, and ReadString reads that prefix back.
    ''' </summary>
    Public Sub hlpDictionaryStrStrSet(ByVal path As String, ByVal arrZuord As Dictionary(Of String, String))
        Dim myStream As New FileStream(path, FileMode.Create)

        hlpDictionaryStrStrSerialize(arrZuord, myStream)
        myStream.Close()
    End Sub

    Private Sub hlpDictionaryStrStrSerialize(ByVal dict As Dictionary(Of String, String), ByVal myStream As Stream)
        Dim binwriter As New BinaryWriter(myStream)
        Try
            binwriter.Write(dict.Count)
            ' The run-time String type of Key and Value selects Write(String), which matches the
            ' ReadString calls in hlpDictionaryStrStrDeserialize.
            For Each row As Object In dict
                binwriter.Write(row.Key)
                binwriter.Write(row.Value)

            Next
        Catch ex As Exception
        Finally
            binwriter.Flush()
        End Try
    End Sub

    Public Function hlpDictionaryStrStrGet(ByVal path As String) As Dictionary(Of String, String)
        Return hlpDictionaryStrStrDeserialize(New FileStream(path, FileMode.Open))
    End Function
    Private Function hlpDictionaryStrStrDeserialize(ByVal myStream As Stream) As Dictionary(Of String, String)
        Dim binreader As New BinaryReader(myStream)
        Dim Count As Integer = binreader.ReadInt32()
        Dim dict As New Dictionary(Of String, String)(Count)
        For i As Integer = 0 To Count - 1
            Dim key As String = binreader.ReadString()
            Dim value As String = binreader.ReadString()
            dict.Add(key, value)
        Next
        binreader.Close()
        Return dict
    End Function
#End Region

#Region "Security"
    ''' <summary>
    ''' Protect and Unprotect must receive the same entropy bytes, so changing this array makes all
    ''' previously stored values unreadable.
    ''' </summary>
    Private entropy As Byte() = Encoding.Unicode.GetBytes("ENTROPY_PLACEHOLDER")
    Public Function secEncryptString(ByVal input As String) As String
        ' With CurrentUser scope, only the same Windows user account can decrypt the data. Base64
        ' turns the protected bytes into text that can be stored in settings.
        Dim encryptedData As String = Convert.ToBase64String(ProtectedData.Protect(Encoding.Unicode.GetBytes(input), entropy, DataProtectionScope.CurrentUser))
        Return encryptedData
    End Function
    Public Function secDecryptString(ByVal encryptedData As String) As String
        Try
            ' Bad Base64 or data that cannot be unprotected throws here, and the catch turns that
            ' into an empty string.
            Dim decryptedData As Byte() = ProtectedData.Unprotect(Convert.FromBase64String(encryptedData), entropy, DataProtectionScope.CurrentUser)
            Return Encoding.Unicode.GetString(decryptedData)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' An empty result from secDecryptString is taken to mean an older plaintext value. For the
    ''' four property names listed, that plaintext is encrypted and written back to the matching
    ''' Settings property, then returned unchanged. Any other name only returns the value.
    ''' </summary>
    Public Function secHandleKompatibilityDecrypt(ByVal value As String, ByVal propertyName As String) As String
        Try
            Dim rv = secDecryptString(value)
            If rv = String.Empty Then
                'handle alte nicht encrypted werte
                If propertyName = "conDB" Then
                    Settings.conDB = secEncryptString(value)
                ElseIf propertyName = "conPW" Then
                    Settings.conPW = secEncryptString(value)
                ElseIf propertyName = "conHost" Then
                    Settings.conHost = secEncryptString(value)
                ElseIf propertyName = "SettingMWpasswort" Then
                    Settings.SettingMWpasswort = secEncryptString(value)
                ElseIf propertyName = "m_PasswortAnmeldung" Then
                End If
                Return value
            End If
            Return rv
        Catch ex As Exception
            Return value
        End Try
    End Function
#End Region
End Module
