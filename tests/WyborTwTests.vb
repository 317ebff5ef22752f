''' <summary>
''' The matching dialog: type-ahead, choosing, and the ERP's product windows.
''' </summary>
<Collection("Program")>
Public Class WyborTwTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test and then calls Dispose, so every test gets its own
    ''' dialog, and this method disposes it.
    ''' </summary>
    Private w As wybor_tw

    Public Sub Dispose() Implements IDisposable.Dispose
        If w IsNot Nothing AndAlso Not w.IsDisposed Then w.Dispose()
    End Sub

    ''' <summary>
    ''' Typing "ta" lists these four suggestions in this order. Two Downs and one Up end on index 1.
    ''' Escape hides the list without choosing, so lb_GTSymbol stays empty.
    ''' </summary>
    <Fact>
    Public Sub Podpowiedzi_strzalki_i_Escape()
        w = Wybor()
        Pisz(w, "ta")
        Assert.Equal({"LINKA-5", "PILA-300", "TASMA-IZ", "WIERT-5"}, Podpowiedzi(w))
        Klawisz(w, Keys.Down)
        Klawisz(w, Keys.Down)
        Klawisz(w, Keys.Up)
        Assert.Equal(1, Lista(w).SelectedIndex)
        Klawisz(w, Keys.Escape)
        Assert.False(Lista(w).Visible)
        Assert.Equal("", Kontrolka(Of Label)(w, "lb_GTSymbol").Text)
    End Sub

    ''' <summary>
    ''' The first Enter only copies the suggestion into the field and shows lb_zatwierdz. The second
    ''' Enter confirms, hides the dialog and fills ZnalezionyTwId, ZnalezionyTwSymbol and
    ''' ZnalezionyTwNazwa.
    ''' </summary>
    <Fact>
    Public Sub Enter_wypelnia_pole_drugi_Enter_zatwierdza()
        w = Wybor()
        Pisz(w, "klucz")
        Klawisz(w, Keys.Enter)
        Assert.Equal("Klucz płaski 10 mm", Pole(w).Text)
        Assert.True(Kontrolka(Of Label)(w, "lb_zatwierdz").Visible)
        Assert.True(w.Visible)
        Klawisz(w, Keys.Enter)
        Assert.False(w.Visible)
        Assert.Equal({"5", "KLUCZ-10", "Klucz płaski 10 mm"}, {CStr(w.ZnalezionyTwId), w.ZnalezionyTwSymbol, w.ZnalezionyTwNazwa})
    End Sub

    ''' <summary>
    ''' A left click in the suggestion list takes that suggestion as Enter does. OK then confirms it
    ''' with id 6.
    ''' </summary>
    <Fact>
    Public Sub Klik_w_podpowiedz_i_OK()
        w = Wybor()
        Pisz(w, "młot")
        w.GTIns.InstynktClick(Lista(w), New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
        Assert.Equal("Młotek ślusarski 500 g", Pole(w).Text)
        Kontrolka(Of Button)(w, "bt_ok").PerformClick()
        Assert.False(w.Visible)
        Assert.Equal(6, w.ZnalezionyTwId)
    End Sub

    ''' <summary>
    ''' OK without a matched product leaves the dialog open. Anuluj closes it and keeps
    ''' ZnalezionyTwId at -1.
    ''' </summary>
    <Fact>
    Public Sub OK_bez_towaru_zostaje_Anuluj_zamyka_bez_wyboru()
        w = Wybor()
        Pisz(w, "nie ma takiego")
        Kontrolka(Of Button)(w, "bt_ok").PerformClick()
        Assert.True(w.Visible)
        Kontrolka(Of Button)(w, "bt_anuluj").PerformClick()
        Assert.False(w.Visible)
        Assert.Equal(-1, w.ZnalezionyTwId)
    End Sub

    ''' <summary>
    ''' The KLUCZ-10 choice made first must not survive. Moving tw_Id 7 to 107 leaves PILA-300 in
    ''' the suggestions and on the label, but OK then finds nothing, so the dialog stays open with
    ''' -1. The Finally block restores id 7 for other tests.
    ''' </summary>
    <Fact>
    Public Sub Wstepny_Enter_towaru_ktorego_nie_ma_w_ERP_kasuje_wczesniejszy_wybor()
        w = Wybor()
        Pisz(w, "klucz")
        Klawisz(w, Keys.Enter)
        Sql("UPDATE tw__Towar SET tw_Id = 107 WHERE tw_Id = 7")
        Try
            Pole(w).Clear()
            Pisz(w, "piła")
            Assert.Equal({"PILA-300"}, Podpowiedzi(w))
            Klawisz(w, Keys.Enter)
            Assert.Equal("PILA-300", Kontrolka(Of Label)(w, "lb_GTSymbol").Text)
            Kontrolka(Of Button)(w, "bt_ok").PerformClick()
            Assert.True(w.Visible)
            Assert.Equal(-1, w.ZnalezionyTwId)
        Finally
            Sql("UPDATE tw__Towar SET tw_Id = 7 WHERE tw_Id = 107")
        End Try
    End Sub

    ''' <summary>
    ''' An unknown symbol returns False and clears the field, the label and TwId_Wybranego to -1,
    ''' rather than keeping the NAKR-M6 found just before.
    ''' </summary>
    <Fact>
    Public Sub Nieznany_symbol_czysci_pole()
        w = Wybor()
        Assert.True(w.GTIns.wpisz_dane_tw("NAKR-M6"))
        Assert.False(w.GTIns.wpisz_dane_tw("NIE-MA"))
        Assert.Equal("", Pole(w).Text)
        Assert.Equal("", Kontrolka(Of Label)(w, "lb_GTSymbol").Text)
        Assert.Equal(-1, w.GTIns.TwId_Wybranego)
    End Sub

    ''' <summary>
    ''' The handler is registered before F2 is pressed, because the ERP window opens during the key
    ''' handling. With an empty field, F2 shows the full "Towary" list, where index 3 is MLOT-500.
    ''' </summary>
    <Fact>
    Public Sub F2_lista_towarow_ERP_przy_pustym_polu()
        w = Wybor()
        WOknie("Towary", Sub(f) f.Controls.OfType(Of ListBox)().First().SelectedIndex = 3, "Wybierz")
        Klawisz(w, Keys.F2)
        Assert.Equal("Młotek ślusarski 500 g", Pole(w).Text)
        Assert.Equal("MLOT-500", Kontrolka(Of Label)(w, "lb_GTSymbol").Text)
    End Sub

    ''' <summary>
    ''' With UzywajSfery off, F2 opens the program's own RalsaZaTwLista form instead of the ERP
    ''' list, and its bt_ok returns the selected item.
    ''' </summary>
    <Fact>
    Public Sub F2_bez_sesji_lista_programu_GT_TwList()
        w = Wybor()
        w.GTIns.UzywajSfery = False
        Gdy(Function(f) f.Name = "RalsaZaTwLista",
            Sub(f)
                f.Controls.OfType(Of ListView)().First().Items.Cast(Of ListViewItem).First(Function(i) i.Text = "KLEJ-WIK").Selected = True
                Kontrolka(Of Button)(f, "bt_ok").PerformClick()
            End Sub)
        Klawisz(w, Keys.F2)
        Assert.Equal("Klej wikol 250 g", Pole(w).Text)
    End Sub

    ''' <summary>
    ''' F3 opens the product card, and a key press of character 9 (Ctrl+I) opens the informator.
    ''' Both show the product chosen before. ZajetaSfera must be False once both windows have
    ''' closed.
    ''' </summary>
    <Fact>
    Public Sub F3_karta_i_CtrlI_informator()
        w = Wybor()
        w.GTIns.wpisz_dane_tw("MLOT-500")
        Dim karta As String = Nothing, informator As String = Nothing
        WOknie("Karta towaru", Sub(f) karta = Kontrolka(Of TextBox)(f, "Nazwa").Text)
        Klawisz(w, Keys.F3)
        WOknie("Informator o towarze", Sub(f) informator = Kontrolka(Of Label)(f, "Stan").Text)
        w.GTIns.InstynktKeyPress(Pole(w), New KeyPressEventArgs(ChrW(9)))
        Assert.Equal("Młotek ślusarski 500 g", karta)
        Assert.Equal("Stan: 2", informator)
        Assert.False(w.GTIns.ZajetaSfera)
    End Sub

    ''' <summary>
    ''' A name changed in the ERP edit window comes back into the field after "Zamknij", and the
    ''' dialog again waits for confirmation.
    ''' </summary>
    <Fact>
    Public Sub F4_edycja_w_ERP_wraca_do_pola()
        w = Wybor()
        w.GTIns.wpisz_dane_tw("WIERT-5")
        WOknie("Edycja towaru", Sub(f) Kontrolka(Of TextBox)(f, "Nazwa").Text = "Wiertło do stali 5 mm HSS", "Zamknij")
        Klawisz(w, Keys.F4)
        Assert.Equal("Wiertło do stali 5 mm HSS", Pole(w).Text)
        Assert.True(Kontrolka(Of Label)(w, "lb_zatwierdz").Visible)
    End Sub

    ''' <summary>
    ''' Insert opens the ERP edit window prefilled from the file item given to Wybor. The row saved
    ''' in tw__Towar must carry the file's price, VAT rate id, description and notes.
    ''' </summary>
    <Fact>
    Public Sub Insert_nowy_towar_z_pozycji_pliku()
        w = Wybor("NOWY-1", "Nowy towar z pliku", 12.5D)
        Dim symbol As String = Nothing
        WOknie("Edycja towaru", Sub(f) symbol = Kontrolka(Of TextBox)(f, "Symbol").Text)
        Klawisz(w, Keys.Insert)
        Assert.Equal("NOWY-1", symbol)
        Assert.Equal("Nowy towar z pliku", Pole(w).Text)
        Assert.Equal("12.5|100002|opis z pliku|uwagi z pliku", Sql("SELECT CAST(tw_CenaKart AS NVARCHAR) || '|' || tw_IdVatSp || '|' || tw_Opis || '|' || tw_Uwagi FROM tw__Towar WHERE tw_Symbol = @s", "@s", "NOWY-1"))
    End Sub
End Class
