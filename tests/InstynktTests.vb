''' <summary>
''' The rules of the type-ahead search and of a new product, from dok_Parametr and the data.
''' </summary>
<Collection("Program")>
Public Class InstynktTests
    Implements IDisposable

    ''' <summary>
    ''' xunit disposes the class after each test, so every test starts from these type-ahead
    ''' settings; Podpowiedzi changes only the columns a call names, and the rest keep these values.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Sql("UPDATE dok_Parametr SET dkp_InsxTwSortuj = 1, dkp_InsxTwWarunekAnd = 0, dkp_InsxLiczbaPozTw = 20, dkp_InsxTwBezZerowych = 0, dkp_InsxTwRezerwacje = 0")
    End Sub

    ''' <summary>
    ''' The UPDATE has no WHERE, so it changes every row of dok_Parametr. The result is the shown
    ''' symbols joined by commas, or "" when the list is hidden.
    ''' </summary>
    Private Function Podpowiedzi(parametry As String, tekst As String) As String
        Sql("UPDATE dok_Parametr SET " & parametry)
        Using w As wybor_tw = Wybor()
            Pisz(w, tekst)
            Return String.Join(",", Dopasowanie.Podpowiedzi(w))
        End Using
    End Function

    <Fact>
    Public Sub Podpowiedzi_wedlug_parametrow_dokumentu()
        ' Sorted by rank or by name, after the procedure has cut the list at dkp_InsxLiczbaPozTw.
        Assert.Equal("TASMA-IZ,LINKA-5", Podpowiedzi("dkp_InsxTwSortuj = 0, dkp_InsxLiczbaPozTw = 2", "ta"))
        Assert.Equal("LINKA-5,TASMA-IZ", Podpowiedzi("dkp_InsxTwSortuj = 1, dkp_InsxLiczbaPozTw = 2", "ta"))
        ' Without zero stock, and then less reservations.
        Assert.Equal("SRUBA-M6,SRUBA-M8", Podpowiedzi("dkp_InsxTwBezZerowych = 1", "śruba"))
        Assert.Equal("SRUBA-M6", Podpowiedzi("dkp_InsxTwBezZerowych = 1, dkp_InsxTwRezerwacje = 1", "śruba"))
        ' No linka has stock, so once zero-stock products are left out the list is hidden and the
        ' result is "".
        Assert.Equal("", Podpowiedzi("dkp_InsxTwBezZerowych = 1", "linka"))
        ' Every word, or any of them.
        Assert.Equal("SRUBA-M8", Podpowiedzi("dkp_InsxTwBezZerowych = 0, dkp_InsxTwRezerwacje = 0, dkp_InsxTwWarunekAnd = 1", "śruba m8"))
        Assert.Equal("SRUBA-M6,SRUBA-M8", Podpowiedzi("dkp_InsxTwWarunekAnd = 0", "śruba m8"))
    End Sub

    <Fact>
    Public Sub Nowy_towar_przyciete_pola_i_kod_kreskowy_tylko_unikalny()
        ' The symbol has 25 characters and the name 60; the dialog is expected to cut them to 20
        ' and 50.
        Using w As wybor_tw = Wybor(New String("S"c, 25), New String("n"c, 60))
            Dim pola As String = Nothing
            w.GTIns.EANNowegoTowaru = "5901234123457"
            ' Both handlers are set before Klawisz because the Insert key opens the message and
            ' the edit window they act on.
            ZamknijKomunikat()
            WOknie("Edycja towaru", Sub(f) pola = Kontrolka(Of TextBox)(f, "Symbol").Text & "|" & Kontrolka(Of TextBox)(f, "Nazwa").Text)
            Klawisz(w, Keys.Insert)
            Assert.Equal("Kod kreskowy: 5901234123457 występuje na innym towarze. Nie zostanie wpisany", OstatniKomunikat)
            Assert.Equal(New String("S"c, 20) & "|" & New String("n"c, 50), pola)
            ' The product is still saved, but with an empty barcode, because the given barcode
            ' already belongs to another product.
            Assert.Equal("", Sql("SELECT tw_PodstKodKresk FROM tw__Towar WHERE tw_Symbol = @s", "@s", New String("S"c, 20)))
            w.GTIns.SymbolNowegoTowaru = "EAN-NOWY"
            w.GTIns.EANNowegoTowaru = "5907777777777"
            ' This time the edit window is closed unchanged.
            WOknie("Edycja towaru", Sub(f) f.Text = f.Text)
            Klawisz(w, Keys.Insert)
            Assert.Equal("5907777777777", Sql("SELECT tw_PodstKodKresk FROM tw__Towar WHERE tw_Symbol = @s", "@s", "EAN-NOWY"))
        End Using
    End Sub
End Class
