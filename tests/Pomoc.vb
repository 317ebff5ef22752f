Imports System.Configuration
Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Data.SqlClient

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: the SQL Server stand-in they start, the program's settings and main
''' window, and acting on the windows that a job opens.
''' </summary>
Public Module Pomoc
    Friend serwer As Process

    ''' <summary>
    ''' Starts the SQL Server stand-in once, on a free loopback port with a fresh database, and
    ''' points the program's settings at it.
    ''' </summary>
    Private Sub UruchomSerwer()
        If serwer IsNot Nothing Then Return
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Dim plik As String = Path.Combine(Path.GetTempPath(), "testy-" & port, "MELRATRA.db")
        Directory.CreateDirectory(Path.GetDirectoryName(plik))
        File.Delete(plik)
        Dim katalog As String = AppDomain.CurrentDomain.BaseDirectory
        While Not Directory.Exists(Path.Combine(katalog, "stubs"))
            katalog = Path.GetDirectoryName(katalog)
        End While
        Dim dll As String = Directory.GetFiles(Path.Combine(katalog, "stubs", "SqlServer", "bin"), "SqlServer.dll", SearchOption.AllDirectories)(0)
        serwer = Process.Start(New ProcessStartInfo("dotnet", """" & dll & """ " & port & " """ & plik & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        serwer.StandardOutput.ReadLine()
        Ustaw("SqlSerwer", "127.0.0.1," & port)
    End Sub

    ''' <summary>
    ''' Changes one of the program's settings as the running program reads them (Mono keeps
    ''' the settings file it read in its configuration system).
    ''' </summary>
    Public Sub Ustaw(klucz As String, wartosc As String)
        Dim system As Object = GetType(ConfigurationManager).GetField("configSystem", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
        Dim cfg As Configuration = CType(system.GetType().GetProperty("Configuration", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(system), Configuration)
        cfg.AppSettings.Settings(klucz).Value = wartosc
    End Sub

    ''' <summary>
    ''' Form1's default instance on this thread (the one wybor_tw reads), shown and so started.
    ''' </summary>
    Public Function Program() As Form1
        UruchomSerwer()
        Dim formy As Object = GetType(Form1).Assembly.GetType("ImportPozycjiTowarowMELRATRA.My.MyProject").GetProperty("Forms", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
        Dim f As Form1 = CType(formy.GetType().GetProperty("Form1").GetValue(formy), Form1)
        If Not f.Visible Then f.Show()
        Application.DoEvents()
        Return f
    End Function

    ''' <summary>
    ''' Runs SQL on the stand-in's database, values as parameters; returns the first value.
    ''' </summary>
    Public Function Sql(tekst As String, ParamArray parametry() As Object) As Object
        Using conn As New SqlConnection(Program().Myconn.SqlConn.ConnectionString), cmd As New SqlCommand(tekst, conn)
            conn.Open()
            For i As Integer = 0 To parametry.Length - 2 Step 2
                cmd.Parameters.AddWithValue(CStr(parametry(i)), parametry(i + 1))
            Next
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Public Function Kontrolka(Of T As Control)(f As Form, nazwa As String) As T
        Return CType(f.Controls.Find(nazwa, True)(0), T)
    End Function

    ''' <summary>
    ''' Once a window that pasuje is open, runs akcja on it on the window's own thread, as its
    ''' user would act on it; akcja's result is kept in Wynik.
    ''' </summary>
    Public Function Gdy(pasuje As Func(Of Form, Boolean), akcja As Action(Of Form)) As Timer
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick,
            Sub()
                Dim f As Form = Nothing
                Try
                    f = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(x) x.Visible AndAlso pasuje(x))
                Catch ex As InvalidOperationException
                End Try
                If f Is Nothing Then Return
                t.Stop()
                f.BeginInvoke(Sub() akcja(f))
            End Sub
        t.Start()
        Return t
    End Function

    ''' <summary>
    ''' Closes the next message box, keeping its text in OstatniKomunikat.
    ''' </summary>
    Public OstatniKomunikat As String
    Public Sub ZamknijKomunikat()
        OstatniKomunikat = Nothing
        Gdy(Function(f) f.GetType().Name = "MessageBoxForm",
            Sub(f)
                OstatniKomunikat = CStr(f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f))
                f.Close()
            End Sub)
    End Sub

    Public Sub Czekaj(warunek As Func(Of Boolean))
        Dim koniec As Date = Date.Now.AddSeconds(20)
        While Not warunek() AndAlso Date.Now < koniec
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
    End Sub
End Module

''' <summary>
''' The one collection of every test class: xunit disposes its fixture after the last test, and
''' that stops the SQL Server stand-in the tests started.
''' </summary>
<CollectionDefinition("Program")>
Public Class KoniecTestow
    Implements ICollectionFixture(Of KoniecTestow), IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        If serwer IsNot Nothing Then serwer.Kill()
    End Sub
End Class

''' <summary>
''' The matching dialog as Form1 opens it, shown without blocking, and the keys its user types.
''' </summary>
Public Module Dopasowanie
    Public Function Wybor(Optional symbol As String = "", Optional nazwa As String = "", Optional cena As Decimal = -1) As wybor_tw
        Dim w As New wybor_tw With {.SzukanyTwSymbol = symbol, .SzukanyTwNazwa = nazwa, .NowyTowarCena = cena, .NowyTowarVatId = 100002,
                                    .NowyTowarOpis = "opis z pliku", .NowyTowarUwagi = "uwagi z pliku", .NowyTowarCzyUstawCenaKartotekowa = True, .MagazynId = Program().OSF.MagazynId()}
        w.Show()
        Application.DoEvents()
        Return w
    End Function

    Public Function Pole(w As Form) As TextBox
        Return Kontrolka(Of TextBox)(w, "tx_GTNazwa")
    End Function

    Public Function Lista(w As Form) As ListBox
        Return Kontrolka(Of ListBox)(w, "sb_symbol_ins")
    End Function

    ''' <summary>
    ''' The symbols of the suggestions shown, none when the list is hidden.
    ''' </summary>
    Public Function Podpowiedzi(w As Form) As String()
        Return If(Lista(w).Visible, Lista(w).Items.Cast(Of Object).Select(Function(x) CStr(x).Split(" "c)(0)).ToArray(), {})
    End Function

    Public Sub Pisz(w As wybor_tw, tekst As String)
        For Each c As Char In tekst
            w.GTIns.InstynktKeyPress(Pole(w), New KeyPressEventArgs(c))
            Pole(w).AppendText(c)
        Next
    End Sub

    Public Sub Klawisz(w As wybor_tw, k As Keys)
        w.GTIns.InstynktKeyDown(Pole(w), New KeyEventArgs(k))
    End Sub

    ''' <summary>
    ''' Once the ERP window titled tytul is open, akcja fills it in and its button przycisk closes it.
    ''' </summary>
    Public Sub WOknie(tytul As String, akcja As Action(Of Form), Optional przycisk As String = "Zamknij")
        Gdy(Function(f) f.Text = tytul,
            Sub(f)
                akcja(f)
                Kontrolka(Of Button)(f, przycisk).PerformClick()
            End Sub)
    End Sub
End Module
