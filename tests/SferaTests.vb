''' <summary>
''' GT_SferaGT's session calls against the ERP API stand-in, and the rules they rest on.
''' </summary>
<Collection("Program")>
Public Class SferaTests
    ''' <summary>
    ''' Each call reads the shared connection settings again, so a test can change the copy it gets
    ''' without handing those changes to later calls.
    ''' </summary>
    Private Function Polaczenie() As Wspolne_RALSAZA.StructBazaSQL_NonCOM
        Return Program().Myconn
    End Function

    ''' <summary>
    ''' One session from start to close. WersjaGT 7400 matches the stored version "1.74", which the
    ''' subscription test restores after each run. A subscription count of 0 applies at that
    ''' version. UstawMagazyn(0) is refused and UstawMagazyn(2) is accepted. After ZamknijSfera,
    ''' UstawMagazyn returns False instead of throwing, and the shared SQL connection stays open.
    ''' </summary>
    <Fact>
    Public Sub Wywolania_sesji()
        Dim s As New GT_SferaGT
        Assert.True(s.SferaStart(Polaczenie(), InsERT.ProduktEnum.gtaProduktSubiekt, Nothing, False))
        Assert.Equal(7400, s.WersjaGT)
        Assert.Equal("Przedsiębiorstwo Handlowe Żuraw Sp. z o.o.", s.PodmiotNazwa())
        Assert.Equal(0, s.AbonamentLiczbaDni())
        Assert.Equal(1, s.OperatorId())
        Assert.Equal(1, s.MagazynId())
        Assert.True(s.UstawMagazyn(2))
        Assert.Equal(2, s.MagazynId())
        Assert.False(s.UstawMagazyn(0))
        s.SetActiveWindowsSfera(True)
        Assert.True(s.oMELRATRA.Okno.Widoczne)
        s.SferaAppActivate()
        s.SetActiveWindowsSfera(False)
        Assert.False(s.oMELRATRA.Okno.Widoczne)
        s.ZamknijSfera(False)
        Assert.False(s.UstawMagazyn(1))
        Assert.Equal(ConnectionState.Open, Polaczenie().SqlConn.State)
    End Sub

    ''' <summary>
    ''' Each mask has one character per manager, in the order of the array below: "1" when the
    ''' getter returns an object, "0" when it returns Nothing. For example, Rewizor "10000111" means
    ''' KhManager, FinManager, WycBankManager and DkrManager exist and the other four are Nothing.
    ''' </summary>
    <Fact>
    Public Sub Menedzery_kazdego_produktu()
        Dim oczekiwane As New Dictionary(Of String, String) From {
            {"Subiekt", "11101110"}, {"Rewizor", "10000111"}, {"Gratyfikant", "00000000"}, {"Gestor", "11010000"}, {"Navireo", "11111111"}}
        For Each produkt In oczekiwane
            Dim c As Wspolne_RALSAZA.StructBazaSQL_NonCOM = Polaczenie()
            ' The Navireo run also sets GTUserHasloOdkodowaneOK, because a Navireo start without
            ' it is refused. It parses the Subiekt member, since no "gtaProduktNavireo" name is
            ' built.
            c.Navireo = produkt.Key = "Navireo"
            c.GTUserHasloOdkodowaneOK = c.Navireo
            Dim s As New GT_SferaGT
            Assert.True(s.SferaStart(c, CType([Enum].Parse(GetType(InsERT.ProduktEnum), "gtaProdukt" & If(c.Navireo, "Subiekt", produkt.Key)), InsERT.ProduktEnum), Nothing, False))
            Dim menedzery As Object() = {s.KhManager(), s.TwManager(), s.InwentaryzacjaManager(), s.SzansaSprzedManager(), s.DokManager(), s.FinManager(), s.WycBankManager(), s.DkrManager()}
            Assert.Equal(produkt.Value, String.Concat(menedzery.Select(Function(m) If(m Is Nothing, "0", "1"))))
            s.ZamknijSfera(False)
        Next
    End Sub

    ''' <summary>
    ''' Each case changes one setting on fresh settings, except the last, which builds on the
    ''' Navireo case. StartsWith only fixes the start of OstatniKomunikatBledu, so details after it
    ''' may vary. A refused start must leave oMELRATRA and oNav as Nothing.
    ''' </summary>
    <Fact>
    Public Sub SferaStart_odmawia_z_powodem()
        Dim przypadki As New List(Of Tuple(Of Wspolne_RALSAZA.StructBazaSQL_NonCOM, String))
        Dim c As Wspolne_RALSAZA.StructBazaSQL_NonCOM = Polaczenie()
        c.GTUserId = 0
        przypadki.Add(Tuple.Create(c, "Brak wymaganych danych do uruchomienia Sfery"))
        c = Polaczenie()
        c.GTUserNazwiskoImie = "Nieznany"
        przypadki.Add(Tuple.Create(c, "Nie wybrano podmiotu mającego uruchomioną Sferę GT"))
        c = Polaczenie()
        c.Navireo = True
        przypadki.Add(Tuple.Create(c, "Błądu uruchamiania Sfery Naviero. Brak odkodowanego hasła"))
        ' With the decoded-password flag set, this case gets past the Navireo check and is refused
        ' only for operator id 99, with the ERP's own message appended.
        c.GTUserHasloOdkodowaneOK = True
        c.GTUserId = 99
        przypadki.Add(Tuple.Create(c, "Błąd Sfery uruchamiania Insert. Opis błędu: Nie ma operatora o id 99"))
        For Each p In przypadki
            Dim s As New GT_SferaGT
            Assert.False(s.SferaStart(p.Item1, InsERT.ProduktEnum.gtaProduktSubiekt, Nothing, False))
            Assert.StartsWith(p.Item2, s.OstatniKomunikatBledu)
            Assert.Null(s.oMELRATRA)
            Assert.Null(s.oNav)
        Next
    End Sub

    ''' <summary>
    ''' The version string in extended_properties becomes WersjaGT: "1.71" gives 7100 and text that
    ''' cannot be read gives -1. Both are below 7200, so AbonamentLiczbaDni returns 999999.
    ''' </summary>
    <Fact>
    Public Sub Abonament_tylko_od_wersji_7200()
        Try
            For Each wersja In {"1.71", "nieznana"}
                Sql("UPDATE extended_properties SET value = @v WHERE name = 'wer'", "@v", wersja)
                Dim s As New GT_SferaGT
                Assert.True(s.SferaStart(Polaczenie(), InsERT.ProduktEnum.gtaProduktSubiekt, Nothing, False))
                Assert.Equal(If(wersja = "1.71", 7100, -1), s.WersjaGT)
                Assert.Equal(999999, s.AbonamentLiczbaDni())
                s.ZamknijSfera(False)
            Next
        Finally
            ' Restoring "1.74" matters because the session test expects version 7400.
            Sql("UPDATE extended_properties SET value = @v WHERE name = 'wer'", "@v", "1.74")
        End Try
    End Sub
End Class
