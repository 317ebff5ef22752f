Imports System.Configuration
Imports System.Globalization
Imports System.IO

''' <summary>
''' The main window: starts the ERP session from the settings and matches the positions of a
''' file to the ERP's products, the unknown ones through wybor_tw.
''' </summary>
Public Class Form1
    Public Myconn As Wspolne_RALSAZA.StructBazaSQL_NonCOM
    Public OSF As New GT_SferaGT
    Private CenaKartotekowa As Boolean

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim ust As Specialized.NameValueCollection = ConfigurationManager.AppSettings
        Dim haslo As String = ust("OperatorHaslo")
        Myconn.SqlSrv = ust("SqlSerwer")
        Myconn.SqlBaza = ust("SqlBaza")
        Myconn.WinAuth = CBool(ust("WinAuth"))
        Myconn.SqlLogin = ust("SqlLogin")
        Myconn.SqlHaslo = ust("SqlHaslo")
        Myconn.GTUserId = CInt(ust("OperatorId"))
        Myconn.GTUserNazwiskoImie = ust("OperatorNazwa")
        Myconn.Navireo = CBool(ust("Navireo"))
        Myconn.GTUserHaslo = haslo
        Myconn.GTUserHasloOdkodowane = If(Myconn.Navireo, haslo, "")
        Myconn.GTUserHasloOdkodowaneOK = Myconn.Navireo AndAlso Not String.IsNullOrEmpty(haslo)
        CenaKartotekowa = CBool(ust("NowyTowarCenaKartotekowa"))
        Dim cs As New SqlClient.SqlConnectionStringBuilder With {.DataSource = Myconn.SqlSrv, .InitialCatalog = Myconn.SqlBaza, .IntegratedSecurity = Myconn.WinAuth}
        If Not Myconn.WinAuth Then
            cs.UserID = Myconn.SqlLogin
            cs.Password = Myconn.SqlHaslo
        End If
        Myconn.SqlConn = New SqlClient.SqlConnection(cs.ConnectionString)
        Try
            Myconn.SqlConn.Open()
            bt_importuj.Enabled = OSF.SferaStart(Myconn, InsERT.ProduktEnum.gtaProduktSubiekt, Me)
        Catch ex As Exception
            Wspolne_RALSAZA.blad("Błąd połączenia z bazą danych. ", ex, Myconn.SqlConn, Myconn.SqlBaza)
        End Try
    End Sub

    ''' <summary>
    ''' Asks for a file only while bt_importuj is enabled, which Form1_Load ties to the result of
    ''' OSF.SferaStart.
    ''' </summary>
    Private Sub bt_importuj_Click(sender As Object, e As EventArgs) Handles bt_importuj.Click
        If ofd_plik.ShowDialog(Me) = DialogResult.OK Then
            Importuj(ofd_plik.FileName)
        End If
    End Sub

    ''' <summary>
    ''' Each line is symbol;nazwa;cena;vat_id;opis;uwagi, the last three optional, the price with
    ''' a dot or a comma.
    ''' </summary>
    Public Sub Importuj(ByVal Plik As String)
        ' Clears the list first, so it shows only the positions of the file being imported.
        lv_pozycje.Items.Clear()
        For Each linia As String In File.ReadAllLines(Plik)
            ' Lines that are empty or hold only whitespace are skipped.
            If linia.Trim() = "" Then Continue For
            ' Appending five semicolons makes sure p(0) to p(5) exist even when the optional
            ' fields are missing: "A1;Pen" becomes "A1;Pen;;;;;", which splits into seven parts,
            ' with p(2) to p(5) empty.
            Dim p() As String = (linia & ";;;;;").Split(";"c)
            Dim cena As Decimal = -1
            Dim vatId As Integer = -1
            Dim twId As Integer = -1
            Dim twSymbol As String = ""
            Dim twNazwa As String = ""
            ' The comma is turned into a dot before parsing with the invariant culture, so "12,50"
            ' gives 12.5. "1,234.50" becomes "1.234.50", which does not parse. A failed TryParse
            ' sets cena to 0 rather than leaving it at -1, and vatId likewise.
            Decimal.TryParse(p(2).Replace(",", "."), NumberStyles.Number, CultureInfo.InvariantCulture, cena)
            Integer.TryParse(p(3), vatId)
            ' A product whose symbol matches p(0) exactly is taken directly. Its id, symbol and
            ' name are copied, and then the object is closed.
            If OSF.TwManager.Istnieje(p(0)) Then
                Dim tw As InsERT.Towar = OSF.TwManager.WczytajTowar(p(0))
                twId = CInt(tw.Identyfikator)
                twSymbol = tw.Symbol
                twNazwa = tw.Nazwa
                tw.Zamknij()
            Else
                ' For an unknown symbol, wybor_tw gets the searched symbol and name, plus the
                ' price, VAT id, description, notes, card-price flag and warehouse id for creating
                ' a new product.
                Using wybor As New wybor_tw With {.SzukanyTwSymbol = p(0), .SzukanyTwNazwa = p(1), .NowyTowarCena = cena, .NowyTowarVatId = vatId,
                                                  .NowyTowarOpis = p(4), .NowyTowarUwagi = p(5), .NowyTowarCzyUstawCenaKartotekowa = CenaKartotekowa, .MagazynId = OSF.MagazynId()}
                    wybor.ShowDialog(Me)
                    ' The dialog's results are read however it was closed.
                    twId = wybor.ZnalezionyTwId
                    twSymbol = wybor.ZnalezionyTwSymbol
                    twNazwa = wybor.ZnalezionyTwNazwa
                End Using
            End If
            ' The row shows the file's symbol and name beside the matched symbol, name and id. An
            ' id that is not above zero is shown as "nie dopasowano".
            lv_pozycje.Items.Add(New ListViewItem({p(0), p(1), twSymbol, twNazwa, If(twId > 0, twId.ToString(), "nie dopasowano")}))
        Next
    End Sub

    Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Ends the ERP session started in Form1_Load when the window closes.
        OSF.ZamknijSfera()
    End Sub
End Class
