Public Class StartTests
    <Fact>
    Public Sub Start_czyta_ustawienia_i_uruchamia_sesje()
        Dim f As Form1 = Program()
        Assert.True(Kontrolka(Of Button)(f, "bt_importuj").Enabled)
        Assert.NotNull(f.OSF.oMELRATRA)
        Assert.Equal("Przedsiębiorstwo Handlowe Żuraw Sp. z o.o.", f.OSF.PodmiotNazwa())
    End Sub
End Class
