' Stand-in for the ERP's automation API (namespace InsERT): its product objects. The ERP's
' product windows are not rebuilt; plain windows that the user closes take their place.

Public Class TowaryManager
    Private ReadOnly sesja As Modul

    Friend Sub New(sesja As Modul)
        Me.sesja = sesja
    End Sub

    ''' <summary>
    ''' A String is taken as a symbol, anything else as an id.
    ''' </summary>
    Public Function Istnieje(ByVal towar As Object) As Boolean
        Return sesja.Wartosc("SELECT tw_Id FROM tw__Towar WHERE " & If(TypeOf towar Is String, "tw_Symbol", "tw_Id") & " = @t", "@t", towar) IsNot Nothing
    End Function

    Public Function WczytajTowar(ByVal symbol As Object) As Towar
        Dim tw As New Towar(sesja)
        Using cmd As SqlCommand = sesja.Polecenie("SELECT tw_Id, tw_Symbol, tw_Nazwa, tw_Opis, tw_Uwagi, tw_IdVatSp, tw_CenaKart, tw_PodstKodKresk FROM tw__Towar WHERE tw_Symbol = @s", {"@s", symbol}),
              r As SqlDataReader = cmd.ExecuteReader()
            If Not r.Read() Then Throw New ArgumentException("Nie ma towaru o symbolu " & CStr(symbol))
            tw.Identyfikator = r.GetValue(0)
            tw.Symbol = CStr(r(1))
            tw.Nazwa = CStr(r(2))
            tw.Opis = If(IsDBNull(r(3)), "", CStr(r(3)))
            tw.Uwagi = If(IsDBNull(r(4)), "", CStr(r(4)))
            tw.SprzedazVatId = If(IsDBNull(r(5)), 0, CInt(r(5)))
            tw.CenaKartotekowa = If(IsDBNull(r(6)), 0D, CDec(r(6)))
            tw.KodyKreskowe.Podstawowy = If(IsDBNull(r(7)), "", CStr(r(7)))
        End Using
        Return tw
    End Function

    Public Function DodajTowar() As Towar
        Return New Towar(sesja)
    End Function

    Public Function Wybierz() As TowaryLista
        Return New TowaryLista(sesja)
    End Function
End Class

Public Class KodyKreskowe
    Public Property Podstawowy As String = ""
End Class

''' <summary>
''' A product; Identyfikator is DBNull until it is saved.
''' </summary>
Public Class Towar
    Private ReadOnly sesja As Modul

    Public Property Identyfikator As Object = DBNull.Value
    Public Property Symbol As String = ""
    Public Property Nazwa As String = ""
    Public Property Opis As String = ""
    Public Property Uwagi As String = ""
    Public Property SprzedazVatId As Integer
    Public Property CenaKartotekowa As Decimal
    Public ReadOnly Property KodyKreskowe As New KodyKreskowe

    Friend Sub New(sesja As Modul)
        Me.sesja = sesja
    End Sub

    ''' <summary>
    ''' True: the product card; False: editing, stored when the window is closed with Zapisz.
    ''' </summary>
    Public Sub Wyswietl(ByVal tylkoPodglad As Boolean)
        Dim f As New OknoTowaru(Me, If(tylkoPodglad, "Karta towaru", "Edycja towaru"), Not tylkoPodglad)
        f.ShowDialog()
    End Sub

    Public Sub WyswietlInformatorOTowarze()
        Dim f As New OknoTowaru(Me, "Informator o towarze", False)
        f.Stan.Text = "Stan: " & CStr(sesja.Wartosc("SELECT SUM(st_Stan) FROM tw_Stan WHERE st_TowId = @id", "@id", Identyfikator))
        f.ShowDialog()
    End Sub

    ''' <summary>
    ''' Zamknij has an empty body in this stub, whereas the ERP's Towar.Zamknij closes the loaded
    ''' product object.
    ''' </summary>
    Public Sub Zamknij()
    End Sub

    Friend Sub Zapisz()
        Dim pola() As Object = {"@s", Symbol, "@n", Nazwa, "@o", Opis, "@u", Uwagi, "@v", SprzedazVatId, "@c", CenaKartotekowa, "@k", KodyKreskowe.Podstawowy, "@id", Identyfikator}
        Dim sql As String = If(IsDBNull(Identyfikator),
            "INSERT INTO tw__Towar (tw_Symbol, tw_Nazwa, tw_Opis, tw_Uwagi, tw_IdVatSp, tw_CenaKart, tw_PodstKodKresk, tw_Rodzaj, tw_Zablokowany) VALUES (@s, @n, @o, @u, @v, @c, @k, 1, 0)",
            "UPDATE tw__Towar SET tw_Symbol = @s, tw_Nazwa = @n, tw_Opis = @o, tw_Uwagi = @u, tw_IdVatSp = @v, tw_CenaKart = @c, tw_PodstKodKresk = @k WHERE tw_Id = @id")
        Using cmd As SqlCommand = sesja.Polecenie(sql, pola)
            cmd.ExecuteNonQuery()
        End Using
        Identyfikator = CInt(sesja.Wartosc("SELECT tw_Id FROM tw__Towar WHERE tw_Symbol = @s", "@s", Symbol))
    End Sub
End Class

''' <summary>
''' The ERP's product browser: the unblocked products, of which the user picks one (several
''' with MultiSelekcja) or none.
''' </summary>
Public Class TowaryLista
    Private ReadOnly sesja As Modul

    Public Property FiltrRodzaj As FiltrTowarRodzajEnum
    Public Property FiltrGrupa As FiltrElementEnum
    Public Property FiltrCecha As FiltrElementEnum
    Public Property MultiSelekcja As Boolean
    Public ReadOnly Property ZaznaczoneTowary As New List(Of Towar)

    Friend Sub New(sesja As Modul)
        Me.sesja = sesja
    End Sub

    ''' <summary>
    ''' This stub ignores FiltrRodzaj, FiltrGrupa and FiltrCecha and lists every unblocked product,
    ''' whereas the ERP's product browser applies those filters.
    ''' </summary>
    Public Sub Wyswietl()
        Dim f As New Form With {.Text = "Towary", .Name = "TowaryLista", .Size = New Drawing.Size(500, 400), .StartPosition = FormStartPosition.CenterScreen}
        Dim lista As New ListBox With {.Dock = DockStyle.Fill, .SelectionMode = If(MultiSelekcja, SelectionMode.MultiExtended, SelectionMode.One)}
        Dim wybierz As New Button With {.Text = "Wybierz", .Name = "Wybierz", .Dock = DockStyle.Bottom, .DialogResult = DialogResult.OK}
        Dim symbole As New List(Of String)
        Using cmd As SqlCommand = sesja.Polecenie("SELECT tw_Symbol, tw_Nazwa FROM tw__Towar WHERE tw_Zablokowany = 0 ORDER BY tw_Nazwa", {}),
              r As SqlDataReader = cmd.ExecuteReader()
            While r.Read()
                symbole.Add(CStr(r(0)))
                lista.Items.Add(CStr(r(0)) & " - " & CStr(r(1)))
            End While
        End Using
        f.Controls.Add(lista)
        f.Controls.Add(wybierz)
        f.AcceptButton = wybierz
        If f.ShowDialog() = DialogResult.OK Then
            For Each i As Integer In lista.SelectedIndices
                ZaznaczoneTowary.Add(New TowaryManager(sesja).WczytajTowar(symbole(i)))
            Next
        End If
        f.Dispose()
    End Sub
End Class

''' <summary>
''' The product card, the informator and the edit window; only the edit window has Zapisz.
''' </summary>
Friend Class OknoTowaru
    Inherits Form

    Friend ReadOnly Symbol As New TextBox With {.Name = "Symbol", .Dock = DockStyle.Top}
    Friend ReadOnly Nazwa As New TextBox With {.Name = "Nazwa", .Dock = DockStyle.Top}
    Friend ReadOnly Stan As New Label With {.Name = "Stan", .Dock = DockStyle.Top}

    Friend Sub New(tw As Towar, tytul As String, edycja As Boolean)
        Text = tytul
        Name = "OknoTowaru"
        StartPosition = FormStartPosition.CenterScreen
        Symbol.Text = tw.Symbol
        Nazwa.Text = tw.Nazwa
        Symbol.ReadOnly = Not edycja
        Nazwa.ReadOnly = Not edycja
        Controls.AddRange({Stan, Nazwa, Symbol})
        Dim zamknij As New Button With {.Text = If(edycja, "Zapisz", "Zamknij"), .Name = "Zamknij", .Dock = DockStyle.Bottom}
        AddHandler zamknij.Click,
            Sub()
                Try
                    If edycja Then
                        tw.Symbol = Symbol.Text
                        tw.Nazwa = Nazwa.Text
                        tw.Zapisz()
                    End If
                    Close()
                Catch ex As Exception
                    MessageBox.Show(ex.Message, Text)
                End Try
            End Sub
        Controls.Add(zamknij)
        If edycja Then
            Dim anuluj As New Button With {.Text = "Anuluj", .Name = "Anuluj", .Dock = DockStyle.Bottom, .DialogResult = DialogResult.Cancel}
            Controls.Add(anuluj)
            CancelButton = anuluj
        End If
    End Sub
End Class
