''' <summary>
''' A dialog that finds an existing product for a searched name and symbol, and returns the chosen
''' product's id, symbol and name in the Znaleziony fields. The caller fills the Szukany, NowyTowar
''' and MagazynId fields before the form loads, and the load handler passes them to GTIns. A
''' preliminary Enter event from GTIns records a tentative selection, which the OK button later
''' confirms. A final Enter event confirms the selection and closes the form in one step. Cancel
''' clears the result fields.
''' </summary>
Public Class wybor_tw
    Public SzukanyTwSymbol As String = ""
    Public SzukanyTwNazwa As String = ""
    Public NowyTowarVatId As Integer = -1
    Public NowyTowarOpis As String = ""
    Public NowyTowarUwagi As String = ""
    ''' <summary>
    ''' -1 means no price is given. Only values above zero reach GTIns or appear in lb_Cena.
    ''' </summary>
    Public NowyTowarCena As Decimal = -1
    Public NowyTowarCzyUstawCenaKartotekowa As Boolean = False
    Public MagazynId As Integer = -1
    ''' <summary>
    ''' -1 with empty symbol and name means no product was selected. A caller checks this after the
    ''' form closes.
    ''' </summary>
    Public ZnalezionyTwId As Integer = -1
    Public ZnalezionyTwSymbol As String = ""
    Public ZnalezionyTwNazwa As String = ""
    Public WithEvents GTIns As New GT_TwInstynkt

    Private Sub wybor_tw_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        lb_nazwaTW.Text = SzukanyTwNazwa
        lb_symbolTW.Text = SzukanyTwSymbol
        ' Init runs before InitSfera and before the new-product fields are set. The Sfera object
        ' is chosen by the Navireo connection flag.
        GTIns.Init(tx_GTNazwa, lb_GTSymbol, MagazynId, Form1.Myconn.SqlConn, GT_TwInstynkt.GTTypDok.FS, tx_GTNazwa.Width, 10, False)
        If Form1.Myconn.Navireo Then
            GTIns.InitSfera(Form1.OSF.oNav)
        Else
            GTIns.InitSfera(Form1.OSF.oMELRATRA)
        End If
        GTIns.NazwaNowegoTowaru = SzukanyTwNazwa
        GTIns.SymbolNowegoTowaru = SzukanyTwSymbol
        GTIns.UzywajSferyF2 = True
        GTIns.EANNowegoTowaru = ""
        ' Only positive ids and prices and non-empty texts overwrite what GTIns already holds.
        If NowyTowarVatId > 0 Then
            GTIns.VatIdNowegoTowaru = NowyTowarVatId
        End If
        If Not String.IsNullOrEmpty(NowyTowarOpis) Then
            GTIns.OpisNowegoTowaru = NowyTowarOpis
        End If
        If Not String.IsNullOrEmpty(NowyTowarUwagi) Then
            GTIns.UwagiNowegoTowaru = NowyTowarUwagi
        End If
        If NowyTowarCena > 0 Then
            GTIns.CenaNowegoTowaru = NowyTowarCena
        End If
        GTIns.CzyUstawCeneKartotekowa = NowyTowarCzyUstawCenaKartotekowa
        If NowyTowarCena <= 0 Then
            lb_Cena.Visible = False
            lb_CenaOp.Visible = False
        Else
            ' The spaces in the format are literal, so 1234.5 becomes "1 234" plus the culture's
            ' decimal separator and "50". Trim removes the unused leading positions.
            lb_Cena.Text = NowyTowarCena.ToString("### ### ### ### ##0.00").Trim
        End If
    End Sub

    Private Sub bt_ok_Click(sender As Object, e As EventArgs) Handles bt_ok.Click
        ' Uses the id stored by PoWstepnymEnter and checks again that the product exists before
        ' the form closes.
        If ZnalezionyTwId > 0 AndAlso Form1.OSF.TwManager.Istnieje(ZnalezionyTwId) Then
            If GTIns.Zakoncz(False) Then
                Me.Close()
            End If
        Else
            Wspolne_RALSAZA.TipShowUni(tx_GTNazwa, ToolTip1, "Nie ma takiego towaru", True, 1.5D)
        End If

    End Sub

    ''' <summary>
    ''' Final selection. The form closes only when Zakoncz returns True. lb_zatwierdz is hidden on
    ''' every path.
    ''' </summary>
    Public Sub PoEnter(oTwSymbol As String, twId_Wybranego As Integer) Handles GTIns.PoWybraniuTwEnter
        If twId_Wybranego > 0 AndAlso Form1.OSF.TwManager.Istnieje(twId_Wybranego) Then
            ZnalezionyTwId = twId_Wybranego
            ZnalezionyTwNazwa = tx_GTNazwa.Text
            ZnalezionyTwSymbol = oTwSymbol
            If GTIns.Zakoncz(False) Then
                Me.Close()
            End If
        Else
            Wspolne_RALSAZA.TipShowUni(tx_GTNazwa, ToolTip1, "Nie ma takiego towaru", True, 1.5D)
        End If
        lb_zatwierdz.Visible = False
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Stores the tentative selection, or clears it when the id is invalid, so that bt_ok validates
    ''' the current state.
    ''' </summary>
    Public Sub PoWstepnymEnter(oTwSymbol As String, twId_Wybranego As Integer) Handles GTIns.PoWstepnymWybraniuTwEnter
        If twId_Wybranego > 0 AndAlso Form1.OSF.TwManager.Istnieje(twId_Wybranego) Then
            ZnalezionyTwId = twId_Wybranego
            ZnalezionyTwNazwa = tx_GTNazwa.Text
            ZnalezionyTwSymbol = oTwSymbol
        Else
            ZnalezionyTwId = -1
            ZnalezionyTwNazwa = ""
            ZnalezionyTwSymbol = ""
        End If
        lb_zatwierdz.Visible = True
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Hands the symbol of the first item picked in the product list back through oTwSymbol.
    ''' Nothing picked, or an error, yields an empty string.
    ''' </summary>
    Public Sub PoF2(ByRef oTwSymbol As String) Handles GTIns.PoF2
        Dim wyr As String = ""
        Try
            Dim wynik As List(Of GT_TwList.StrTwResult) = GT_TwList.GTTwListInit(Me, Form1.Myconn.SqlConn, GT_TwList.RodzajTowarowEnum.Wszystkie, True, False, True, True, True, True, "", Nothing, "RalsaZaTwLista")
            If wynik.Count >= 1 Then
                wyr = wynik(0).twSymbol
            End If
        Catch ex As Exception
            Wspolne_RALSAZA.blad("Błąd wyboru towaru", Nothing, Nothing, Nothing)
            wyr = ""
        End Try
        oTwSymbol = wyr
    End Sub

    Private Sub bt_anuluj_Click(sender As Object, e As EventArgs) Handles bt_anuluj.Click
        ' The results are cleared only if Zakoncz succeeds. A refused cancel keeps the earlier
        ' selection.
        If GTIns.Zakoncz(False) Then
            ZnalezionyTwId = -1
            ZnalezionyTwNazwa = ""
            ZnalezionyTwSymbol = ""
            Me.Close()
        End If
    End Sub
End Class
