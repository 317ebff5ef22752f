' Type-ahead product picker attached to a name TextBox and a symbol Label. As the user types, a
' stored procedure supplies matches that are shown in a floating ListBox under the field. Enter or
' a click resolves the chosen symbol against a cached product table, fills the field and label,
' and raises a preliminary or a final selection event. Function keys either open InsERT product
' windows on a worker thread, with the UI still pumping messages, or raise events for the host to
' handle. Init must run first and sets Linited, which every handler checks; Zakoncz detaches the
' handlers again.
Option Explicit On
Imports System.Data.SqlClient


Public Class GT_TwInstynkt

    ''' <summary>
    ''' Set True after a preliminary Enter so that InstynktEnter puts focus back in the name field.
    ''' Cleared by a final Enter, or when focus leaves for a control other than the dropdown.
    ''' </summary>
    Private zostan As Boolean = False

    ''' <summary>
    ''' Rows shown in the dropdown, kept in the same order as the ListBox items, so
    ''' ZatwierdzWyborTowaruPoEnter can index it with SelectedIndex.
    ''' </summary>
    Private LDtI As New DataTable

    ''' <summary>
    ''' Cache of unblocked products filled by ZaladujTowary; every symbol lookup uses it. It is
    ''' reloaded after F2, F4 and Insert so that a product just added or edited in the ERP can be
    ''' found.
    ''' </summary>
    Private LTwTowary As New DataTable

    ''' <summary>
    ''' The fields down to CzyUstawCeneKartotekowa are copied only onto a product created by
    ''' SferaWykonaj(4). Empty strings, a VatId &lt;= 0 and a price &lt;= 0 are skipped, and the
    ''' price is written only when CzyUstawCeneKartotekowa is True.
    ''' </summary>
    Public NazwaNowegoTowaru As String = ""

    Public SymbolNowegoTowaru As String = ""

    Public EANNowegoTowaru As String = ""

    Public VatIdNowegoTowaru As Integer = -1

    Public UwagiNowegoTowaru As String = ""

    Public OpisNowegoTowaru As String = ""

    Public CenaNowegoTowaru As Decimal = -1

    Public CzyUstawCeneKartotekowa As Boolean = False



    ''' <summary>
    ''' Dropdown created by Init and added to the top-level control. Its name "sb_symbol_ins" is
    ''' what InstynktLeave compares the focused control's name with.
    ''' </summary>
    Private Lsb_symbol_ins As ListBox = Nothing
    Protected Lsb_Nazwa As TextBox = Nothing
    Protected Lsb_Symbol As Label = Nothing
    Private LMyConn As SqlConnection = Nothing
    Private Ltip As ToolTip = Nothing
    ''' <summary>
    ''' Mode handed from SferaWykonaj to oTw_wyswietl on the worker thread; it also selects the
    ''' cleanup done once the window closes.
    ''' </summary>
    Private LTwParCoWyswietlic As Integer = -1
    Private LoTw As InsERT.Towar = Nothing
    Private LoTwl As InsERT.TowaryLista = Nothing
    ''' <summary>
    ''' These search defaults are sent to the stored procedure in Instynkt; Init overwrites each one
    ''' whose dok_Parametr column is not null.
    ''' </summary>
    Private Linsx_count As Integer = 20
    Private Linsx_sort As Boolean = True
    Private Linsx_and As Boolean = False
    Private Linsx_rezerwacje As Boolean = False
    Private Linsx_bezZerowych As Boolean = False
    Private Linsx_MagazynId As Integer = -1
    ''' <summary>
    ''' Id of the product last matched by wpisz_dane_tw, or -1 when there is none.
    ''' </summary>
    Private LtwIdWybr As Integer = -1
    ''' <summary>
    ''' Symbol of the current product; the F3/F4/code-9 actions and both Enter events use it.
    ''' </summary>
    Private LtwSymbol As String = ""

    Public ReadOnly Property TwId_Wybranego As Integer
        Get
            Return LtwIdWybr
        End Get
    End Property


    ''' <summary>
    ''' Used in Instynkt to read the list box's window style bits, so the height can allow for a
    ''' vertical scroll bar.
    ''' </summary>
    Private Declare Function GetWindowLongA Lib "user32.dll" (ByVal hwnd As IntPtr, ByVal nIndex As Integer) As IntPtr
    Private Const GWL_STYLE As Integer = (-16)
    Private Const WS_VSCROLL As Integer = &H200000

    ''' <summary>
    ''' Set only when Init has loaded the product cache; until then every handler and wpisz_dane_tw
    ''' does nothing.
    ''' </summary>
    Private Linited As Boolean = False

    ''' <summary>
    ''' The Sfera helpers below read from these in the order LoMELRATRA, LoGeGT, LoNav. The getters
    ''' return the last one that is set, while the setters act on every one that is set.
    ''' </summary>
    Dim LoMELRATRA As InsERT.Subiekt = Nothing
    Dim LoGeGT As InsERT.Gestor = Nothing
    Dim LoNav As InsERT.Navireo = Nothing
    Dim LSferaInited As Boolean = False

    Public Sub New()
        Linited = False
        LtwIdWybr = -1
    End Sub

    ''' <summary>
    ''' Detaches the handlers and disposes the dropdown, returning True. While ZajetaSfera is set,
    ''' it shows a tip and returns False unless WymusZamkniecie is passed. It also returns False
    ''' when Init never succeeded.
    ''' </summary>
    Public Function Zakoncz(Optional WymusZamkniecie As Boolean = False) As Boolean
        Dim lRet As Boolean = False
        If Linited Then
            If (Not _ZajetaSfera) Or WymusZamkniecie Then
                RemoveHandler Lsb_Nazwa.KeyPress, AddressOf InstynktKeyPress
                RemoveHandler Lsb_Nazwa.KeyDown, AddressOf InstynktKeyDown
                RemoveHandler Lsb_Nazwa.Leave, AddressOf InstynktLeave
                RemoveHandler Lsb_Nazwa.Enter, AddressOf InstynktEnter
                RemoveHandler Lsb_symbol_ins.MouseClick, AddressOf InstynktClick
                Lsb_symbol_ins.Dispose()
                lRet = True
            Else
                TipShowUni(Lsb_Nazwa, Ltip, "Zamknij okno podglądu towarów", True, 1.5)
            End If
        End If
        Return lRet
    End Function

    ''' <summary>
    ''' Each overload stores a non-null object and turns on both ERP flags; a Nothing argument
    ''' changes nothing. Calling several overloads keeps every object that was passed.
    ''' </summary>
    Public Sub InitSfera(oMELRATRA As InsERT.Subiekt)
        If (Not oMELRATRA Is Nothing) Then
            LoMELRATRA = oMELRATRA
            _UzywajSfery = True
            _UzywajSferyF2 = True
            LSferaInited = True
        End If
    End Sub

    Public Sub InitSfera(oNav As InsERT.Navireo)
        If (Not oNav Is Nothing) Then
            LoNav = oNav
            _UzywajSfery = True
            _UzywajSferyF2 = True
            LSferaInited = True
        End If
    End Sub

    Public Sub InitSfera(oGeGT As InsERT.Gestor)
        If (Not oGeGT Is Nothing) Then
            LoGeGT = oGeGT
            _UzywajSfery = True
            _UzywajSferyF2 = True
            LSferaInited = True
        End If
    End Sub

    ''' <summary>
    ''' Set by the Wykonaj_Po_* actions while an ERP window or event handler is running, so Zakoncz
    ''' refuses to detach in the middle of it.
    ''' </summary>
    Private _ZajetaSfera As Boolean
    Public Property ZajetaSfera() As Boolean
        Get
            Return _ZajetaSfera
        End Get
        Set(ByVal value As Boolean)
            _ZajetaSfera = value
        End Set
    End Property
    Private _UzywajSfery As Boolean = False
    Public Property UzywajSfery() As Boolean
        Get
            Return _UzywajSfery
        End Get
        Set(ByVal value As Boolean)
            _UzywajSfery = value
        End Set
    End Property

    ''' <summary>
    ''' F2 uses the ERP browser only when both this and UzywajSfery are True; F3, F4, code 9 and
    ''' Insert check only UzywajSfery.
    ''' </summary>
    Private _UzywajSferyF2 As Boolean = False
    Public Property UzywajSferyF2() As Boolean
        Get
            Return _UzywajSferyF2
        End Get
        Set(ByVal value As Boolean)
            _UzywajSferyF2 = value
        End Set
    End Property

    ''' <summary>
    ''' When True, a preliminary Enter also returns focus to the name field.
    ''' </summary>
    Private _ZostawanWPoluPoWstepnymEnter As Boolean = True
    Public Property ZostawanWPoluPoWstepnymEnter() As Boolean
        Get
            Return _ZostawanWPoluPoWstepnymEnter
        End Get
        Set(ByVal value As Boolean)
            _ZostawanWPoluPoWstepnymEnter = value
        End Set
    End Property

    ''' <summary>
    ''' Dropdown width in pixels; Init overwrites it with its InstynktSzerokosc argument.
    ''' </summary>
    Private _rozmiar_instynkt_szerokosc As Integer = 500
    Public Property rozmiar_instynkt_szerokosc() As Integer
        Get
            Return _rozmiar_instynkt_szerokosc
        End Get
        Set(ByVal value As Integer)
            _rozmiar_instynkt_szerokosc = value
        End Set
    End Property
    ''' <summary>
    ''' Maximum number of rows sized into the dropdown before it scrolls; Init overwrites it.
    ''' </summary>
    Private _ilosc_pozycji_instynkt As Integer = 10
    Public Property ilosc_pozycji_instynkt() As Integer
        Get
            Return _ilosc_pozycji_instynkt
        End Get
        Set(ByVal value As Integer)
            _ilosc_pozycji_instynkt = value
        End Set
    End Property


    ''' <summary>
    ''' Final selection: raised when Enter confirms a product whose symbol and field text were
    ''' already in place.
    ''' </summary>
    Public Event PoWybraniuTwEnter(ByVal oTwSymbol As String, ByVal oTwId As Integer)

    ''' <summary>
    ''' Preliminary selection: raised when Enter changes the field, or after F2, F4 or Insert
    ''' returns a known symbol.
    ''' </summary>
    Public Event PoWstepnymWybraniuTwEnter(ByVal oTwSymbol As String, ByVal oTwId As Integer)

    ''' <summary>
    ''' ByRef lets the host handler return a chosen symbol, which KeyDown then looks up and applies
    ''' like an ERP result; PoF4 and PoInsert work the same way.
    ''' </summary>
    Public Event PoF2(ByRef oTwSymbol As String)

    Public Event PoF3(ByVal oTwSymbol As String)

    Public Event PoF4(ByRef oTwSymbol As String)

    Public Event PoCtrlI(ByVal oTwSymbol As String)

    Public Event PoInsert(ByRef oTwSymbol As String)

    ''' <summary>
    ''' Binds the picker to the field, builds the dropdown and tooltip, attaches handlers and loads
    ''' the product cache. The TextBox must already sit on a form, because TopLevelControl is used
    ''' without a check.
    ''' </summary>
    Public Sub Init(ByVal NazwaTw_TextBox As System.Windows.Forms.TextBox, ByVal SymbolTw_Label As System.Windows.Forms.Label, ByVal MagazynId As Integer, ByVal SqlConn As SqlClient.SqlConnection, ByVal GT_TypDokumentu As GTTypDok, Optional InstynktSzerokosc As Integer = 500, Optional InstynktIloscPoz As Integer = 10, Optional NieKasujZastanegoTowaru As Boolean = False)
        Dim DtDokp As New DataTable
        ' The enum value becomes the dkp_Typ number used in the parameter query.
        Dim lTyp As Integer = GT_TypDokumentu
        Me.rozmiar_instynkt_szerokosc = InstynktSzerokosc
        Me.ilosc_pozycji_instynkt = InstynktIloscPoz
        LMyConn = SqlConn
        Lsb_Nazwa = NazwaTw_TextBox
        Lsb_Symbol = SymbolTw_Label
        Lsb_symbol_ins = New ListBox
        Lsb_symbol_ins.Name = "sb_symbol_ins"
        Lsb_symbol_ins.Visible = False
        Lsb_symbol_ins.Items.Clear()
        Lsb_symbol_ins.MultiColumn = False
        Lsb_symbol_ins.Sorted = False
        Lsb_symbol_ins.ScrollAlwaysVisible = False

        ' With NieKasujZastanegoTowaru the field keeps its contents, and the current symbol is
        ' taken from the label, so the function keys act on a product that was already chosen.
        If (Not NieKasujZastanegoTowaru) Then
            Lsb_Nazwa.Text = ""
            Lsb_Symbol.Text = ""
            LtwSymbol = ""
        Else
            LtwSymbol = Lsb_Symbol.Text
        End If
        Lsb_symbol_ins.Visible = False
        Lsb_symbol_ins.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Lsb_symbol_ins.Enabled = True
        Lsb_symbol_ins.FormattingEnabled = True
        Lsb_symbol_ins.SelectionMode = SelectionMode.One

        Ltip = New ToolTip
        Ltip.IsBalloon = True
        Ltip.UseAnimation = True
        Ltip.UseFading = True

        Me.Linsx_MagazynId = MagazynId
        ' Hosting the list on the top-level control lets it float over sibling controls; Instynkt
        ' positions it in that control's coordinates.
        NazwaTw_TextBox.TopLevelControl.Controls.Add(Lsb_symbol_ins)

        ' Each handler is removed before it is added, so calling Init again does not attach it
        ' twice.
        RemoveHandler Lsb_Nazwa.KeyPress, AddressOf InstynktKeyPress
        AddHandler Lsb_Nazwa.KeyPress, AddressOf InstynktKeyPress
        RemoveHandler Lsb_Nazwa.KeyDown, AddressOf InstynktKeyDown
        AddHandler Lsb_Nazwa.KeyDown, AddressOf InstynktKeyDown
        RemoveHandler Lsb_Nazwa.Leave, AddressOf InstynktLeave
        AddHandler Lsb_Nazwa.Leave, AddressOf InstynktLeave
        RemoveHandler Lsb_Nazwa.Enter, AddressOf InstynktEnter
        AddHandler Lsb_Nazwa.Enter, AddressOf InstynktEnter
        RemoveHandler Lsb_symbol_ins.MouseClick, AddressOf Me.InstynktClick
        AddHandler Lsb_symbol_ins.MouseClick, AddressOf Me.InstynktClick

        ' Linited stays False if the cache query fails, which leaves the whole picker inert.
        If ZaladujTowary() Then

            ' Reads the first row for this document type and subtype 0. If the query fails or
            ' finds no rows, every search default is kept.
            If (sql_Select(LMyConn, True, DtDokp, "SELECT dkp_InsxTwSortuj, dkp_InsxTwWarunekAnd, dkp_InsxLiczbaPozTw, dkp_InsxTwBezZerowych, dkp_InsxTwRezerwacje FROM dbo.dok_Parametr WHERE dkp_Typ=" & (lTyp).ToString & " AND dkp_Podtyp=0", "Błąd odczytu parametrów instynktu", Nothing, 1500, Nothing) AndAlso DtDokp.Rows.Count >= 1) Then
                If (Not IsDBNull(DtDokp.Rows(0)("dkp_InsxTwSortuj"))) Then
                    Linsx_sort = CBool(DtDokp.Rows(0)("dkp_InsxTwSortuj"))
                End If
                If (Not IsDBNull(DtDokp.Rows(0)("dkp_InsxTwWarunekAnd"))) Then
                    Linsx_and = CBool(DtDokp.Rows(0)("dkp_InsxTwWarunekAnd"))
                End If
                If (Not IsDBNull(DtDokp.Rows(0)("dkp_InsxLiczbaPozTw"))) Then
                    Linsx_count = CInt(DtDokp.Rows(0)("dkp_InsxLiczbaPozTw"))
                End If
                If (Not IsDBNull(DtDokp.Rows(0)("dkp_InsxTwRezerwacje"))) Then
                    Linsx_rezerwacje = CBool(DtDokp.Rows(0)("dkp_InsxTwRezerwacje"))
                End If
                If (Not IsDBNull(DtDokp.Rows(0)("dkp_InsxTwBezZerowych"))) Then
                    Linsx_bezZerowych = CBool(DtDokp.Rows(0)("dkp_InsxTwBezZerowych"))
                End If
            End If
            Linited = True
        End If


    End Sub

    ''' <summary>
    ''' Refreshes the dropdown for the predicted field text. Empty text or an empty result hides and
    ''' clears the list. A failed query leaves the list as it was.
    ''' </summary>
    Private Sub Instynkt(ByVal InstVal As String)

        Dim DTx1 As New DataTable
        If Linited Then
            If InstVal.Length > 0 Then

                ' The search text is trimmed, and the options come from the Init parameters. Note
                ' the inversion: @stzero gets "0" when zero-stock products are to be left out.
                If (sql_Select(LMyConn, True, DTx1, "EXEC dbo.spxTwEwid_Select @search = " & (str2sqlQuot(InstVal.Trim(), False) & " , @count = " & (Linsx_count).ToString() & " , @magId = " & (Linsx_MagazynId).ToString() & " , @stzero=" & IIf(Linsx_bezZerowych, "0", "1") & " , @rezerw=" & IIf(Linsx_rezerwacje, "1", "0") & " , @warand=" & IIf(Linsx_and, "1", "0")), "Błąd odczytu danych instynktu", Nothing, 1500, Nothing)) Then
                    If (DTx1.Rows.Count > 0) Then

                        ' Sorted by name when the parameter asks for it, otherwise by the
                        ' procedure's Rank column. The sorted view is copied into LDtI so that row
                        ' indexes match the list items added below.
                        If Linsx_sort Then
                            DTx1.DefaultView.Sort = "tw_nazwa"
                        Else
                            DTx1.DefaultView.Sort = "Rank"
                        End If

                        LDtI.Clear()
                        LDtI.Rows.Clear()
                        LDtI.Columns.Clear()
                        LDtI = DTx1.DefaultView.ToTable()

                        Lsb_symbol_ins.Visible = True
                        Dim Xp As Point = ControlXYRelativeTopMost(Lsb_Nazwa)
                        Lsb_symbol_ins.Location = New Point(Xp.X, Xp.Y + Lsb_Nazwa.Size.Height)
                        Dim i As Integer
                        Dim handle As IntPtr
                        Try
                            ' The style is read only to test WS_VSCROLL; if the call fails the
                            ' handle is zero, which counts as no scroll bar.
                            handle = GetWindowLongA(Lsb_symbol_ins.Handle, GWL_STYLE)        'Get the window style.
                        Catch ex As Exception
                            handle = IntPtr.Zero
                        End Try

                        ' Height is visible rows times ItemHeight, plus 2.2 rows when the scroll
                        ' bar style is set, otherwise one row. Example: 25 results, 10 allowed
                        ' rows and ItemHeight 13 give 130 + 28.6, which CInt rounds to 159; with
                        ' no scroll bar it is 130 + 13 = 143.
                        Lsb_symbol_ins.Size = New Size(Me.rozmiar_instynkt_szerokosc, CInt(IIf(LDtI.Rows.Count > Me.ilosc_pozycji_instynkt, Me.ilosc_pozycji_instynkt, LDtI.Rows.Count) * Lsb_symbol_ins.ItemHeight + IIf((CLng(handle) And WS_VSCROLL) <> 0, 2.2 * Lsb_symbol_ins.ItemHeight, Lsb_symbol_ins.ItemHeight)))
                        Lsb_symbol_ins.BringToFront()
                        Lsb_symbol_ins.Items.Clear()
                        For i = 0 To LDtI.Rows.Count - 1
                            Lsb_symbol_ins.Items.Add(LDtI.Rows(i)("tw_Desc"))
                        Next i
                        ' The first match is preselected, so Enter straight away picks it.
                        Lsb_symbol_ins.SelectedIndex = 0
                    Else
                        LDtI.Rows.Clear()
                        Lsb_symbol_ins.Items.Clear()
                        Lsb_symbol_ins.Visible = False
                    End If
                End If
            Else
                LDtI.Rows.Clear()
                Lsb_symbol_ins.Items.Clear()
                Lsb_symbol_ins.Visible = False

            End If
            DTx1.Dispose()

        End If
    End Sub


    ''' <summary>
    ''' KeyPress fires before the TextBox applies the key, so the text that will result is predicted
    ''' and searched for. Example: "mle" plus 'k' searches "mlek"; Backspace on "mlek" with nothing
    ''' selected searches "mle".
    ''' </summary>
    Public Sub InstynktKeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        Dim Kod As Integer
        If (Linited) Then
            Kod = Asc(e.KeyChar)
            ' And binds tighter than Or, so this accepts characters from space to 254 except the
            ' apostrophe (39), and always accepts backspace.
            If (Kod >= CInt(Keys.Space) And (Kod < 255)) And (Not Kod = 39) Or (Kod = CInt(Keys.Back)) Then
                Dim lTekst As String = Lsb_Nazwa.Text.Trim
                If Kod = CInt(Keys.Back) Then
                    If lTekst.Length > 0 Then
                        If Lsb_Nazwa.SelectedText.Length > 0 Then
                            lTekst = Lsb_Nazwa.Text.Replace(Lsb_Nazwa.SelectedText, "")
                        Else
                            lTekst = Left(Lsb_Nazwa.Text.Trim, Lsb_Nazwa.Text.Trim.Length - 1)
                        End If
                    Else
                        lTekst = ""
                    End If
                Else
                    lTekst = Lsb_Nazwa.Text & e.KeyChar.ToString
                End If
                ' The label is hidden while typing because the shown symbol no longer matches the
                ' text.
                If (Not Lsb_Symbol Is Nothing) Then
                    Lsb_Symbol.Visible = False
                End If
                Instynkt(lTekst)
            End If
            ' Character code 9 runs the informator action, but only when the list is closed and
            ' the current symbol exists in the cache.
            If Kod = 9 Then
                If Lsb_symbol_ins.Visible = True Then
                    TipShowUni(Lsb_Nazwa, Ltip, "Nie ma wybranego towaru", True, 1.5)
                Else
                    If TowaryFindSymbol(LTwTowary, LtwSymbol) Then
                        Wykonaj_Po_Ctrl_I()
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Follows ActiveControl down through nested containers to the innermost focused control. A
    ''' control that is not a container is returned as it is, and the result may be Nothing when a
    ''' container has no active control.
    ''' </summary>
    Public Function FindFocussedControl(ctr As Control) As Control
        Dim container As ContainerControl = TryCast(ctr, ContainerControl)
        While container IsNot Nothing
            ctr = container.ActiveControl
            container = TryCast(ctr, ContainerControl)
        End While
        Return ctr
    End Function

    ''' <summary>
    ''' Closes the list when focus moves anywhere except the dropdown itself. Clicking the list
    ''' therefore keeps its rows, so InstynktClick can still read them. Exceptions are ignored.
    ''' </summary>
    Public Sub InstynktLeave(ByVal sender As Object, ByVal e As System.EventArgs)
        If Linited Then
            Try
                If (Not FindFocussedControl(Lsb_Nazwa.TopLevelControl) Is Nothing) Then
                    If String.Compare(FindFocussedControl(Lsb_Nazwa.TopLevelControl).Name, "sb_symbol_ins") <> 0 Then
                        zostan = False
                        Lsb_symbol_ins.Visible = False
                        Lsb_symbol_ins.Items.Clear()

                        LDtI.Clear()
                    End If

                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' After a preliminary Enter, focus is pulled back into the field; otherwise any leftover list
    ''' is closed.
    ''' </summary>
    Public Sub InstynktEnter(ByVal sender As Object, ByVal e As System.EventArgs)
        If Linited Then
            If zostan Then
                Lsb_Nazwa.Focus()
            Else
                Lsb_symbol_ins.Visible = False
                LDtI.Clear()
                Lsb_symbol_ins.Items.Clear()
            End If
        End If
    End Sub

    ''' <summary>
    ''' A mouse click confirms the highlighted row, the same as Enter.
    ''' </summary>
    Public Sub InstynktClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        ZatwierdzWyborTowaruPoEnter()
    End Sub

    Private Sub Wykonaj_Po_Enter()

        RaiseEvent PoWybraniuTwEnter(LtwSymbol, LtwIdWybr)
    End Sub

    Private Sub Wykonaj_Po_Enter_Wstepne()

        RaiseEvent PoWstepnymWybraniuTwEnter(LtwSymbol, LtwIdWybr)
    End Sub

    ''' <summary>
    ''' Returns the symbol chosen in the ERP browser, or the one the PoF2 handler writes into its
    ''' ByRef argument; "" means nothing was chosen.
    ''' </summary>
    Private Function Wykonaj_Po_F2() As String
        Dim lret As String = ""
        Try
            Me.ZajetaSfera = True
            If (Me.UzywajSfery AndAlso Me.UzywajSferyF2 AndAlso LSferaInited) Then
                lret = SferaWykonaj(3)
            Else
                lret = ""
                RaiseEvent PoF2(lret)
            End If
            Me.ZajetaSfera = False
        Catch ex As Exception
            blad("Błąd wyboru towaru", Nothing, Nothing, Nothing)
            lret = ""
        End Try
        Return lret
    End Function

    Private Function SferaStatusOkna() As Boolean
        Dim lret As Boolean = False
        If LSferaInited Then
            If (Not LoMELRATRA Is Nothing) Then lret = LoMELRATRA.Okno.Widoczne
            If (Not LoGeGT Is Nothing) Then lret = LoGeGT.Okno.Widoczne
            If (Not LoNav Is Nothing) Then lret = LoNav.Okno.Widoczne
        End If
        Return lret
    End Function
    Private Sub SferaOknoAktywuj()
        If LSferaInited Then
            If (Not LoMELRATRA Is Nothing) Then LoMELRATRA.Okno.Aktywuj()
            If (Not LoGeGT Is Nothing) Then LoGeGT.Okno.Aktywuj()
            If (Not LoNav Is Nothing) Then LoNav.Okno.Aktywuj()
        End If
    End Sub

    ''' <summary>
    ''' -99999 when no ERP object is set; SferaWykonaj then skips AppActivate because it is not
    ''' positive.
    ''' </summary>
    Private Function SferaProcesId() As Integer
        Dim lret As Integer = -99999
        If LSferaInited Then
            If (Not LoMELRATRA Is Nothing) Then lret = LoMELRATRA.IdentyfikatorProcesu
            If (Not LoGeGT Is Nothing) Then lret = LoGeGT.IdentyfikatorProcesu
            If (Not LoNav Is Nothing) Then lret = LoNav.IdentyfikatorProcesu
        End If
        Return lret
    End Function
    Private Sub SferaStatusOknaUstaw(ByVal OknoWidoczne As Boolean)
        If LSferaInited Then
            If (Not LoMELRATRA Is Nothing) Then LoMELRATRA.Okno.Widoczne = OknoWidoczne
            If (Not LoGeGT Is Nothing) Then LoGeGT.Okno.Widoczne = OknoWidoczne
            If (Not LoNav Is Nothing) Then LoNav.Okno.Widoczne = OknoWidoczne
        End If
    End Sub

    ''' <summary>
    ''' 0 - towar info, 1 - towar edycja, 2 - informator
    ''' </summary>
    Public Function SferaWykonaj(ByVal WyborOpcji As Integer) As String
        ' Shows an ERP window modally from the caller's point of view, returning a symbol for
        ' modes 1, 3 and 4 (and the unchanged symbol for 0).
        Dim lForm As System.Windows.Forms.Form = Nothing
        Dim LThr_Wyswietl As System.Threading.Thread
        Dim jvss_Windowstatus_przed_wywolaniem As Boolean
        Dim jvss_ProcesId As Integer
        Dim lret As String = ""
        Dim lWybranyTwId As Integer = -1
        Dim zlTwId As Integer
        Dim LPole As String = ""
        ' Options 0, 1 and 2 read the current product, so they run only when its symbol exists
        ' in the ERP; otherwise "" is returned and no window is shown. The product browser (3)
        ' and a new product (4) run whatever the field holds.
        If WyborOpcji >= 3 OrElse TwManager.Istnieje(LtwSymbol) Then
            Try
                ' Briefly makes the ERP window visible and activates it and its process so the
                ' dialog opens in front, then hides it again. The earlier visibility is restored
                ' at the end. Failures here are ignored so the dialog still opens.
                jvss_Windowstatus_przed_wywolaniem = SferaStatusOkna()
                SferaStatusOknaUstaw(True)
                System.Windows.Forms.Application.DoEvents()
                SferaOknoAktywuj()
                System.Windows.Forms.Application.DoEvents()
                jvss_ProcesId = SferaProcesId()
                If jvss_ProcesId > 0 Then AppActivate(jvss_ProcesId)
                System.Windows.Forms.Application.DoEvents()
                SferaStatusOknaUstaw(False)
            Catch ex As Exception
            End Try

            LTwParCoWyswietlic = WyborOpcji
            Select Case WyborOpcji
                Case 0, 1, 2
                    LoTw = TwManager.WczytajTowar(LtwSymbol)
                Case 3
                    ' Browser over all kinds, any group and any feature, with single selection.
                    LoTwl = TwManager.Wybierz
                    LoTwl.FiltrRodzaj = InsERT.FiltrTowarRodzajEnum.gtaFiltrTowarRodzajWszystkie
                    LoTwl.FiltrGrupa = InsERT.FiltrElementEnum.gtaFiltrElementDowolny
                    LoTwl.FiltrCecha = InsERT.FiltrElementEnum.gtaFiltrElementDowolny
                    LoTwl.MultiSelekcja = False
                Case 4
                    LoTw = Nothing
                    Try
                        LoTw = TwManager.DodajTowar()
                        ' A new product is shown in edit mode, even when a field below fails, so the
                        ' symbol is returned from the case 1 branch once the user has saved it, and
                        ' the product is closed there.
                        LTwParCoWyswietlic = 1
                        LPole = "Nazwa"
                        If (Not String.IsNullOrEmpty(NazwaNowegoTowaru)) Then
                            ' Each value is cut to the length the code allows: 50 for the name, 20
                            ' for symbol and barcode, 255 for notes and description.
                            LoTw.Nazwa = Left(NazwaNowegoTowaru, 50)
                        End If
                        LPole = "Symbol"
                        If (Not String.IsNullOrEmpty(SymbolNowegoTowaru)) Then
                            LoTw.Symbol = Left(SymbolNowegoTowaru, 20)
                        End If
                        If (Not String.IsNullOrEmpty(EANNowegoTowaru)) Then
                            zlTwId = -1
                            ' Returns the id of a product that already carries this code, or -1
                            ' when twp_KodUnikalny is 0 and codes need not be unique. Example:
                            ' with the flag set and the code on product 57, zlTwId is 57 and the
                            ' code is not written; with the flag at 0 it is -1 and the code is
                            ' written.
                            sql_Select_Value(Form1.Myconn.SqlConn, True, zlTwId, "SELECT CASE WHEN twp_KodUnikalny=0 THEN -1 ELSE kk_IdTowar END as kk_IdTowar FROM (SELECT tw_id as kk_IdTowar, tw_PodstKodKresk as kk_Kod FROM dbo.tw__Towar UNION SELECT kk_IdTowar, kk_Kod FROM dbo.tw_KodKreskowy) K INNER JOIN tw_Parametr ON 1=1 WHERE twp_KodUnikalny=0 OR kk_Kod=" & str2sqlQuot(EANNowegoTowaru, False), "kk_IdTowar", Nothing, Nothing, 1500)
                            If zlTwId > 0 Then
                                blad("Kod kreskowy: " & EANNowegoTowaru & " występuje na innym towarze. Nie zostanie wpisany", Nothing, Nothing, Nothing)
                            Else
                                LPole = "Kod Kreskowy"
                                If (Not String.IsNullOrEmpty(EANNowegoTowaru)) Then
                                    LoTw.KodyKreskowe.Podstawowy = Left(EANNowegoTowaru, 20)
                                End If
                            End If

                        End If
                        LPole = "Stawka VAT"
                        If (VatIdNowegoTowaru > 0) Then
                            LoTw.SprzedazVatId = VatIdNowegoTowaru
                        End If
                        LPole = "Uwagi"
                        If (Not String.IsNullOrEmpty(UwagiNowegoTowaru)) Then
                            LoTw.Uwagi = Left(UwagiNowegoTowaru, 255)
                        End If

                        LPole = "Opis"
                        If (Not String.IsNullOrEmpty(OpisNowegoTowaru)) Then
                            LoTw.Opis = Left(OpisNowegoTowaru, 255)
                        End If

                        LPole = "Cena Kartotekowa"
                        If CenaNowegoTowaru > 0 AndAlso CzyUstawCeneKartotekowa Then
                            LoTw.CenaKartotekowa = CenaNowegoTowaru
                        End If

                    Catch ex As Exception
                        blad("Błąd dodania nowego towaru. Problem z: " & LPole, ex, Nothing, Nothing)
                    End Try
                    ' DodajTowar failed, so there is no window to show and "" is returned.
                    If (LoTw Is Nothing) Then Return ""
            End Select
            ' The ERP window runs on a background thread while this thread sleeps in 100 ms steps
            ' and pumps messages, so the form keeps painting. The method continues only after the
            ' window closes and the thread stops; oTw_wyswietl catches its own errors, so the
            ' thread always ends.
            LThr_Wyswietl = New System.Threading.Thread(AddressOf oTw_wyswietl)
            LThr_Wyswietl.IsBackground = True
            LThr_Wyswietl.Start()

            While LThr_Wyswietl.ThreadState <> Threading.ThreadState.Stopped
                System.Threading.Thread.Sleep(100)
                System.Windows.Forms.Application.DoEvents()
            End While
            ' The calling form is brought back on top and focus returns to the name field before
            ' the result is read.
            If Not Lsb_Nazwa Is Nothing AndAlso Not Lsb_Nazwa.TopLevelControl Is Nothing Then
                Try
                    lForm = TryCast(Lsb_Nazwa.TopLevelControl, Form)
                    If (Not lForm Is Nothing) Then
                        MeTopMost(lForm)
                        Lsb_Nazwa.Focus()
                        System.Windows.Forms.Application.DoEvents()
                    End If
                Catch ex As Exception
                End Try
            End If

            Select Case LTwParCoWyswietlic
                Case 0
                    lret = LtwSymbol
                    LoTw.Zamknij()
                    If System.Runtime.InteropServices.Marshal.IsComObject(LoTw) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(LoTw)
                    LoTw = Nothing

                ' Also reached by a new product (mode 4). A symbol comes back only when the
                ' product has both an id and a symbol that are not DBNull.
                Case 1
                    If (Not IsDBNull(LoTw.Identyfikator)) AndAlso (Not IsDBNull(LoTw.Symbol)) Then lret = CStr(LoTw.Symbol)
                    LoTw.Zamknij()
                    If System.Runtime.InteropServices.Marshal.IsComObject(LoTw) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(LoTw)
                    LoTw = Nothing

                Case 2
                    LoTw.Zamknij()
                    If System.Runtime.InteropServices.Marshal.IsComObject(LoTw) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(LoTw)
                    LoTw = Nothing

                Case 3
                    ' MultiSelekcja is off, so at most one product is expected. lWybranyTwId stays
                    ' -1 when nothing was chosen, and "" is returned.
                    For Each lTw As Object In LoTwl.ZaznaczoneTowary
                        LoTw = CType(lTw, InsERT.Towar)
                        lWybranyTwId = CInt(LoTw.Identyfikator)
                    Next
                    If lWybranyTwId >= 0 AndAlso (Not IsDBNull(LoTw.Symbol)) AndAlso (Not IsDBNull(LoTw.Identyfikator)) Then
                        lret = CStr(LoTw.Symbol)
                        LoTw.Zamknij()
                        If System.Runtime.InteropServices.Marshal.IsComObject(LoTw) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(LoTw)
                        LoTw = Nothing
                    End If
                    If System.Runtime.InteropServices.Marshal.IsComObject(LoTwl) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(LoTwl)
                    LoTwl = Nothing
            End Select

            ' Restores the visibility recorded before the call and raises the form again.
            SferaStatusOknaUstaw(jvss_Windowstatus_przed_wywolaniem)
            System.Windows.Forms.Application.DoEvents()
            If Not lForm Is Nothing Then
                MeTopMost(lForm)
            End If
        End If
        Return lret
    End Function

    ''' <summary>
    ''' Needs a current symbol. It opens the ERP product view (mode 0) or raises PoF3; the result is
    ''' not used.
    ''' </summary>
    Private Sub Wykonaj_Po_F3()
        Try
            If Not String.IsNullOrEmpty(LtwSymbol) Then
                Me.ZajetaSfera = True
                If (Me.UzywajSfery AndAlso LSferaInited) Then
                    SferaWykonaj(0)
                Else
                    RaiseEvent PoF3(LtwSymbol)
                End If
                Me.ZajetaSfera = False
            Else
                TipShowUni(Lsb_Symbol, Ltip, "Nie ma towaru o takim kodzie", True, 1.5)
                System.Windows.Forms.Application.DoEvents()
            End If
        Catch ex As Exception
            blad("Bład wywołania informatora towaru", Nothing, Nothing, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the current product for editing in the ERP (mode 1), or passes its symbol to PoF4 by
    ''' reference. The returned symbol is re-applied by KeyDown.
    ''' </summary>
    Private Function Wykonaj_Po_F4() As String
        Dim lret As String = ""
        Try
            If Not String.IsNullOrEmpty(LtwSymbol) Then
                Me.ZajetaSfera = True
                If (Me.UzywajSfery AndAlso LSferaInited) Then
                    lret = SferaWykonaj(1)
                Else
                    lret = LtwSymbol
                    RaiseEvent PoF4(lret)
                End If
                Me.ZajetaSfera = False
            Else
                TipShowUni(Lsb_Symbol, Ltip, "Nie ma towaru o takim kodzie", True, 1.5)
                System.Windows.Forms.Application.DoEvents()
            End If
        Catch ex As Exception
            blad("Bład edycji towaru", Nothing, Nothing, Nothing)
            lret = ""
        End Try
        Return lret
    End Function


    ''' <summary>
    ''' Runs on the worker thread started by SferaWykonaj. Mode 4 never arrives here because
    ''' SferaWykonaj has already changed it to 1.
    ''' </summary>
    Public Sub oTw_wyswietl()
        Try
            Select Case LTwParCoWyswietlic
                Case 0
                    LoTw.Wyswietl(True)
                Case 1
                    LoTw.Wyswietl(False)
                Case 2
                    LoTw.WyswietlInformatorOTowarze()
                Case 3
                    LoTwl.Wyswietl()
            End Select
        Catch ex As Exception
            blad("Błąd: ", ex, Nothing, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Needs a current symbol. It opens the ERP informator (mode 2) or raises PoCtrlI.
    ''' </summary>
    Private Sub Wykonaj_Po_Ctrl_I()
        Try
            If Not String.IsNullOrEmpty(LtwSymbol) Then
                Me.ZajetaSfera = True
                If (Me.UzywajSfery AndAlso LSferaInited) Then
                    SferaWykonaj(2)
                Else
                    RaiseEvent PoCtrlI(LtwSymbol)
                End If
                Me.ZajetaSfera = False
            Else
                TipShowUni(Lsb_Symbol, Ltip, "Nie ma towaru o takim kodzie", True, 1.5)
                System.Windows.Forms.Application.DoEvents()
            End If
        Catch ex As Exception
            blad("Bład wywołania informatora towaru", Nothing, Nothing, Nothing)
        End Try

    End Sub

    ''' <summary>
    ''' The ERP adds a new product (mode 4), or the PoInsert handler may write the symbol of a
    ''' product it created into lret, which starts as "".
    ''' </summary>
    Private Function Wykonaj_Po_Insert() As String
        Dim lret As String = ""
        Try
            Me.ZajetaSfera = True
            If (Me.UzywajSfery AndAlso LSferaInited) Then
                lret = SferaWykonaj(4)
            Else
                RaiseEvent PoInsert(lret)
            End If
            Me.ZajetaSfera = False
        Catch ex As Exception
            blad("Bład edycji towaru", Nothing, Nothing, Nothing)
            lret = ""
        End Try
        Return lret
    End Function

    ''' <summary>
    ''' Nothing when no InitSfera call stored an object, so callers check LSferaInited first.
    ''' </summary>
    Private Function TwManager() As InsERT.TowaryManager
        Dim lret As InsERT.TowaryManager = Nothing
        If LSferaInited Then
            If (Not LoMELRATRA Is Nothing) Then lret = LoMELRATRA.TowaryManager
            If (Not LoGeGT Is Nothing) Then lret = LoGeGT.TowaryManager
            If (Not LoNav Is Nothing) Then lret = LoNav.TowaryManager
        End If
        Return lret
    End Function

    ''' <summary>
    ''' Loads id, symbol, name and kind of every unblocked product, sorted by symbol, into
    ''' LTwTowary; it returns whether the query succeeded.
    ''' </summary>
    Private Function ZaladujTowary() As Boolean
        Return sql_Select(LMyConn, True, LTwTowary, "Select tw_id, tw_symbol, tw_nazwa, tw_rodzaj FROM dbo.tw__towar WHERE tw_Zablokowany=0 ORDER BY tw_Symbol", "Błąd odczytu danych towarów", Nothing, 1500, Nothing)
    End Function

    ''' <summary>
    ''' True when at least one cached row has exactly this symbol.
    ''' </summary>
    Private Function TowaryFindSymbol(ByVal DtLocal As DataTable, ByVal SymbolTowaru As String) As Boolean
        Dim rows() As DataRow
        rows = DtLocal.Select("tw_symbol=" & str2sqlQuot(SymbolTowaru, True))
        Return ((Not rows Is Nothing) AndAlso rows.Length > 0)
    End Function

    ''' <summary>
    ''' KeyData includes modifiers, so only the bare keys match. F3 and F4 are refused with a tip
    ''' while the list is open, and need the current symbol to be in the cache. F2, F4 and Insert
    ''' re-apply a returned symbol after reloading the cache, so a product just created or edited is
    ''' found.
    ''' </summary>
    Public Sub InstynktKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)

        Dim lTowSym As String

        If Linited Then
            If e.KeyData = Keys.F3 Then
                If Lsb_symbol_ins.Visible = True Then
                    TipShowUni(Lsb_Nazwa, Ltip, "Nie ma wybranego towaru", True, 1.5)
                Else
                    If TowaryFindSymbol(LTwTowary, LtwSymbol) Then
                        Wykonaj_Po_F3()
                    End If
                End If
            End If
            If e.KeyData = Keys.F4 Then
                If Lsb_symbol_ins.Visible = True Then
                    TipShowUni(Lsb_Nazwa, Ltip, "Nie ma wybranego towaru", True, 1.5)
                Else
                    If TowaryFindSymbol(LTwTowary, LtwSymbol) Then
                        lTowSym = Wykonaj_Po_F4()
                        If Not String.IsNullOrEmpty(lTowSym) AndAlso ZaladujTowary() Then
                            If wpisz_dane_tw(lTowSym) Then
                                Wykonaj_Po_Enter_Wstepne()
                            End If
                        End If
                    End If
                End If

            End If
            ' The list is closed before the ERP window opens, and Exit Sub stops the remaining key
            ' checks.
            If e.KeyData = Keys.F2 Then
                Lsb_symbol_ins.Visible = False
                Lsb_symbol_ins.Items.Clear()

                lTowSym = Wykonaj_Po_F2()
                If Not String.IsNullOrEmpty(lTowSym) AndAlso ZaladujTowary() Then
                    If wpisz_dane_tw(lTowSym) Then
                        Wykonaj_Po_Enter_Wstepne()
                    End If
                End If
                Exit Sub
            End If
            If e.KeyData = Keys.Insert Then
                Lsb_symbol_ins.Visible = False
                Lsb_symbol_ins.Items.Clear()

                lTowSym = Wykonaj_Po_Insert()
                If Not String.IsNullOrEmpty(lTowSym) AndAlso ZaladujTowary() Then
                    If wpisz_dane_tw(lTowSym) Then
                        Wykonaj_Po_Enter_Wstepne()
                    End If
                End If
                Exit Sub
            End If

            If e.KeyData = Keys.Enter Then
                ZatwierdzWyborTowaruPoEnter()
            End If

            ' Escape forgets the symbol and closes the list but leaves the typed text in place.
            If e.KeyData = Keys.Escape Then
                LtwSymbol = ""
                If (Not Lsb_Symbol Is Nothing) Then
                    Lsb_Symbol.Text = ""
                    Lsb_Symbol.Visible = False
                End If
                Lsb_symbol_ins.Visible = False
                LDtI.Clear()
            End If
            ' SuppressKeyPress keeps the arrow keys from reaching the TextBox while they move the
            ' list selection.
            If e.KeyData = Keys.Up AndAlso Lsb_symbol_ins.Visible = True Then
                If Lsb_symbol_ins.SelectedIndex > 0 Then
                    Lsb_symbol_ins.SelectedIndex = Lsb_symbol_ins.SelectedIndex - 1
                End If
                e.SuppressKeyPress = True
            End If

            If e.KeyData = Keys.Down AndAlso Lsb_symbol_ins.Visible = True Then
                If Lsb_symbol_ins.SelectedIndex < (Lsb_symbol_ins.Items.Count - 1) Then
                    Lsb_symbol_ins.SelectedIndex = Lsb_symbol_ins.SelectedIndex + 1
                End If
                e.SuppressKeyPress = True
            End If

        End If

    End Sub

    ''' <summary>
    ''' The numeric value is sent as dkp_Typ in Init's parameter query.
    ''' </summary>
    Public Enum GTTypDok As Integer
        FZ = 1
        FS = 2
        RZ = 3
        RS = 4
        KFZ = 5
        KFS = 6
        MM = 9
        PZ = 10
        WZ = 11
        PW = 12
        RW = 13
        ZW = 14
        ZD = 15
        ZK = 16
        KP = 17
        KW = 18
        PA = 21
        TS = 51
        FWN = 56
        FWO = 57
    End Enum

    ''' <summary>
    ''' Takes the symbol from the highlighted row when the list is open, otherwise the current
    ''' symbol, and applies it. If neither the field text nor the symbol changed, the choice is
    ''' final; otherwise it is preliminary and zostan is set. Example: typing "mle" and pressing
    ''' Enter replaces the text with the product name (preliminary); a second Enter finds both
    ''' unchanged (final).
    ''' </summary>
    Public Sub ZatwierdzWyborTowaruPoEnter()
        If Linited Then
            Dim lTekst_kopia As String = Lsb_Nazwa.Text
            Dim lTowSym_kopia As String = LtwSymbol
            Dim lTowSym As String
            If Lsb_symbol_ins.Visible = False Then
                lTowSym = LtwSymbol
            Else
                lTowSym = LDtI.Rows(Lsb_symbol_ins.SelectedIndex)("tw_symbol").ToString
            End If
            If (wpisz_dane_tw(lTowSym)) Then

                Lsb_symbol_ins.Visible = False
                Lsb_symbol_ins.Items.Clear()

                LDtI.Clear()
                If lTekst_kopia = Lsb_Nazwa.Text And lTowSym_kopia = lTowSym Then
                    Wykonaj_Po_Enter()
                    zostan = False
                Else
                    Wykonaj_Po_Enter_Wstepne()
                    zostan = True

                    If ZostawanWPoluPoWstepnymEnter Then Lsb_Nazwa.Focus()
                End If

                System.Windows.Forms.Application.DoEvents()
            Else
                System.Windows.Forms.Application.DoEvents()
                ' The failed symbol is appended to the tip text.
                TipShowUni(Lsb_Nazwa, Ltip, "Nie ma towaru o takim kodzie" & lTowSym, True, 1.5)
            End If
        End If
    End Sub


    ''' <summary>
    ''' Looks the symbol up in the cache and, on a match, sets the id, the field text, the current
    ''' symbol and the visible label. It returns False if the id or name is null, though the symbol
    ''' is still stored. With no match it clears the field and label and resets the id to -1, but
    ''' leaves LtwSymbol as it was.
    ''' </summary>
    Public Function wpisz_dane_tw(ByVal SzukanySymbolTw As String) As Boolean
        Dim lret As Boolean = True
        If (Not Linited) Then
            lret = False
            LtwIdWybr = -1
        Else
            Dim jvbd_dtTwWszystkie_rows() As DataRow

            jvbd_dtTwWszystkie_rows = LTwTowary.Select("tw_symbol=" & str2sqlQuot(SzukanySymbolTw, True))

            If Not jvbd_dtTwWszystkie_rows Is Nothing AndAlso jvbd_dtTwWszystkie_rows.Length > 0 Then
                If (Not IsDBNull(jvbd_dtTwWszystkie_rows(0).Item("tw_id"))) AndAlso (Not jvbd_dtTwWszystkie_rows(0).Item("tw_id") Is Nothing) Then
                    LtwIdWybr = CInt(jvbd_dtTwWszystkie_rows(0).Item("tw_id"))
                Else
                    lret = False
                End If
                If lret AndAlso (Not IsDBNull(jvbd_dtTwWszystkie_rows(0).Item("tw_nazwa"))) AndAlso (Not jvbd_dtTwWszystkie_rows(0).Item("tw_nazwa") Is Nothing) Then
                    Lsb_Nazwa.Text = CStr(jvbd_dtTwWszystkie_rows(0).Item("tw_nazwa"))
                Else
                    lret = False
                End If
                LtwSymbol = SzukanySymbolTw
                If (Not Lsb_Symbol Is Nothing) Then
                    Lsb_Symbol.Text = SzukanySymbolTw
                    Lsb_Symbol.Visible = True

                End If
            Else
                Lsb_Nazwa.Text = ""


                If (Not Lsb_Symbol Is Nothing) Then
                    Lsb_Symbol.Text = ""

                End If
                lret = False
                LtwIdWybr = -1
            End If
        End If
        Return lret
    End Function

End Class
