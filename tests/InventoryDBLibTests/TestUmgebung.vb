Imports System.Threading
Imports InventoryDBLib
Imports Npgsql

''' <summary>
''' Shared set-up of the VB library tests: a database of their own on the local PostgreSQL (from
''' INVENTORY_PG, database inventory_vblib, DateStyle DMY as on a German server), an X
''' display (Xvfb when DISPLAY is unset) for the library's message boxes and forms, and a watcher
''' that records and closes every message box the library shows.
''' </summary>
Public Class TestUmgebung
    Implements IDisposable

    Public ReadOnly ConnectionString As String
    Private ReadOnly _xvfb As Process
    Private ReadOnly _watcher As Thread
    Private _stop As Boolean
    Private ReadOnly _lock As New Object
    Private ReadOnly _meldungen As New List(Of String)
    Private _formHandler As Func(Of Form, Boolean)
    Private ReadOnly _erledigt As New HashSet(Of Form)

    Public Sub New()
        Globalization.CultureInfo.DefaultThreadCurrentCulture = New Globalization.CultureInfo("de-DE")
        Dim basis As New NpgsqlConnectionStringBuilder(If(Environment.GetEnvironmentVariable("INVENTORY_PG"),
            "Server=127.0.0.1;Port=5432;Database=postgres;User Id=inventory;Password=inventory"))
        Dim ziel As New NpgsqlConnectionStringBuilder(basis.ConnectionString) With {.Database = "inventory_vblib", .Pooling = False}
        Using con As New NpgsqlConnection(basis.ConnectionString)
            con.Open()
            For Each befehl In {"DROP DATABASE IF EXISTS """ & ziel.Database & """ WITH (FORCE)",
                             "CREATE DATABASE """ & ziel.Database & """",
                             "ALTER DATABASE """ & ziel.Database & """ SET datestyle TO 'ISO, DMY'"}
                Using cmd As New NpgsqlCommand(befehl, con)
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
        ConnectionString = ziel.ConnectionString

        If String.IsNullOrEmpty(Environment.GetEnvironmentVariable("DISPLAY")) Then
            Dim nummer = 90 + Process.GetCurrentProcess().Id Mod 100
            _xvfb = Process.Start(New ProcessStartInfo("Xvfb", ":" & nummer & " -nolisten tcp") With {.UseShellExecute = False})
            Thread.Sleep(1500)
            Environment.SetEnvironmentVariable("DISPLAY", ":" & nummer)
        End If
        _watcher = New Thread(AddressOf Beobachten) With {.IsBackground = True}
        _watcher.Start()
    End Sub

    ''' <summary>Texts of the message boxes shown since the last call; the list is emptied.</summary>
    Public Function Meldungen() As List(Of String)
        SyncLock _lock
            Dim r = New List(Of String)(_meldungen)
            _meldungen.Clear()
            Return r
        End SyncLock
    End Function

    ''' <summary>Button (e.g. "Yes") to press on a message box whose text starts with the key;
    ''' other boxes are closed.</summary>
    Public ReadOnly Antworten As New Dictionary(Of String, String)

    ''' <summary>Called once for every other form that opens (True = handled).</summary>
    Public Property FormHandler As Func(Of Form, Boolean)
        Get
            Return _formHandler
        End Get
        Set(value As Func(Of Form, Boolean))
            SyncLock _lock
                _formHandler = value
                _erledigt.Clear()
            End SyncLock
        End Set
    End Property

    Private Sub Beobachten()
        While Not _stop
            Thread.Sleep(150)
            Try
                For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                    If Not f.IsHandleCreated OrElse Not f.Visible Then Continue For
                    If f.GetType().Name = "MessageBoxForm" Then
                        Dim feld = f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                        Dim text = CStr(feld?.GetValue(f))
                        Dim taste As String = Nothing
                        SyncLock _lock
                            If Not _erledigt.Add(f) Then Continue For
                            _meldungen.Add(text)
                            taste = Antworten.Where(Function(a) text.StartsWith(a.Key)).Select(Function(a) a.Value).FirstOrDefault()
                        End SyncLock
                        f.BeginInvoke(New Action(Sub()
                                                     Dim knopf = f.Controls.OfType(Of Button)().FirstOrDefault(Function(b) b.Text.Replace("&", "") = taste)
                                                     If knopf IsNot Nothing Then knopf.PerformClick() Else f.Close()
                                                 End Sub))
                    Else
                        Dim handler As Func(Of Form, Boolean)
                        SyncLock _lock
                            handler = If(_erledigt.Contains(f), Nothing, _formHandler)
                        End SyncLock
                        If handler IsNot Nothing AndAlso handler(f) Then
                            SyncLock _lock
                                _erledigt.Add(f)
                            End SyncLock
                        End If
                    End If
                Next
            Catch ex As InvalidOperationException
                ' OpenForms changed while it was copied; look again.
            End Try
        End While
    End Sub

    ''' <summary>A Plausibilitaet (German culture on the calling thread) on the test database through DataAdapterSVP (host SVP).</summary>
    Public Function NeuePlausi(ordner As String) As Plausibilitaet
        ' The library formats dates with the current culture, as on the German machines it runs on.
        Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.DefaultThreadCurrentCulture
        Dim em As New ErrorManager(False, ordner, ordner)
        Dim p As New Plausibilitaet(New InventoryBibliothek.OptionenObj(), em, ordner, New DataAdapterSVP(ConnectionString, em),
                                    ordner, ordner, False, Sub()
                                                           End Sub, Sub(d)
                                                                    End Sub)
        Return p
    End Function

    Public Function Tabelle(abfrage As String) As DataTable
        Dim dt As New DataTable
        Using con As New NpgsqlConnection(ConnectionString)
            Using ad As New NpgsqlDataAdapter(abfrage, con)
                ad.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    Public Sub Ausfuehren(befehl As String)
        Using con As New NpgsqlConnection(ConnectionString)
            con.Open()
            Using cmd As New NpgsqlCommand(befehl, con)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>A file of the repository, found upwards from the test binaries.</summary>
    Public Shared Function RepoDatei(relativ As String) As String
        Dim ordner = New IO.DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While Not IO.File.Exists(IO.Path.Combine(ordner.FullName, relativ))
            ordner = ordner.Parent
        End While
        Return IO.Path.Combine(ordner.FullName, relativ)
    End Function

    Private Shared ReadOnly _ordner As New List(Of String)

    ''' <summary>A new temporary folder, deleted when the tests end.</summary>
    Public Shared Function NeuerOrdner() As String
        Dim ordner = IO.Path.Combine(IO.Path.GetTempPath(), "vblib-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(ordner)
        SyncLock _ordner
            _ordner.Add(ordner)
        End SyncLock
        Return ordner
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _stop = True
        _watcher.Join(2000)
        If _xvfb IsNot Nothing AndAlso Not _xvfb.HasExited Then _xvfb.Kill()
        For Each ordner In _ordner
            Try
                IO.Directory.Delete(ordner, True)
            Catch ex As IO.IOException
            End Try
        Next
    End Sub
End Class

<CollectionDefinition("VB-Bibliothek")>
Public Class VbBibliothekCollection
    Implements ICollectionFixture(Of TestUmgebung)
End Class
