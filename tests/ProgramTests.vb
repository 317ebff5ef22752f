''' <summary>
''' Form1: the start from the settings, the import of a positions file, the close.
''' </summary>
<Collection("Program")>
Public Class ProgramTests
    <Fact>
    Public Sub Start_czyta_ustawienia_i_uruchamia_sesje()
        Dim f As Form1 = Program()
        Assert.True(Kontrolka(Of Button)(f, "bt_importuj").Enabled)
        Assert.NotNull(f.OSF.oMELRATRA)
        Assert.Equal("Przedsiębiorstwo Handlowe Żuraw Sp. z o.o.", f.OSF.PodmiotNazwa())
    End Sub

    <Fact>
    Public Sub Start_z_nieznanym_operatorem_pokazuje_komunikat_SferaStart()
        ' Closing disposes the default Form1, so the next Program() builds a new one that starts
        ' with the unknown operator.
        Program().Close()
        Ustaw("OperatorNazwa", "Nieznany")
        Try
            ' The handler is set before Program() because the message box appears while the form
            ' starts.
            ZamknijKomunikat()
            Dim f As Form1 = Program()
            Assert.Equal("Nie wybrano podmiotu mającego uruchomioną Sferę GT", OstatniKomunikat)
            Assert.False(Kontrolka(Of Button)(f, "bt_importuj").Enabled)
            f.Close()
        Finally
            ' The known operator is put back even if an assertion failed, so later tests start
            ' their session normally.
            Ustaw("OperatorNazwa", "Szef")
        End Try
    End Sub

    <Fact>
    Public Sub Import_dopasowuje_znane_i_przez_okno_nieznane()
        Dim plik As String = IO.Path.GetTempFileName()
        ' The blank line sits between two known rows, and the prices use both a comma and a dot as
        ' the decimal separator.
        IO.File.WriteAllLines(plik, {"SRUBA-M6;Śruba z pliku;0,35", "", "XYZ-9;Klucz do rur;10.50;100001;opis;uwagi"})
        ' XYZ-9 is not a known product, so Importuj opens the matching dialog. This handler must
        ' exist before that point and picks a product by typing "klucz".
        Gdy(Function(f) TypeOf f Is wybor_tw,
            Sub(f)
                Pisz(CType(f, wybor_tw), "klucz")
                Klawisz(CType(f, wybor_tw), Keys.Enter)
                Klawisz(CType(f, wybor_tw), Keys.Enter)
            End Sub)
        Dim program As Form1 = Pomoc.Program()
        program.Importuj(plik)
        Dim wiersze = Kontrolka(Of ListView)(program, "lv_pozycje").Items.Cast(Of ListViewItem).Select(Function(i) String.Join("|", i.SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(s) s.Text)))
        Assert.Equal({"SRUBA-M6|Śruba z pliku|SRUBA-M6|Śruba M6 ocynkowana|1", "XYZ-9|Klucz do rur|KLUCZ-10|Klucz płaski 10 mm|5"}, wiersze)
    End Sub

    <Fact>
    Public Sub Zamkniecie_konczy_sesje_i_polaczenie()
        Dim f As Form1 = Program()
        f.Close()
        Assert.Equal(ConnectionState.Closed, f.Myconn.SqlConn.State)
        ' After the close, the session object refuses further calls.
        Assert.Throws(Of InvalidOperationException)(Function() f.OSF.oMELRATRA.PodmiotNazwa)
    End Sub
End Class
