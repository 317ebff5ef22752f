Imports System.Data.SqlClient

''' <summary>
''' The program's own product list: a modal window of the products of one kind, from which the
''' user picks (Enter, double click or OK) or cancels (Escape or Cancel).
''' </summary>
Public Class GT_TwList
    Inherits Form

    Public Enum RodzajTowarowEnum
        Wszystkie = 0
    End Enum

    Public Structure StrTwResult
        Public twSymbol As String
    End Structure

    Private ReadOnly lv_towary As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .HideSelection = False}

    ''' <summary>
    ''' Returns the picked products, an empty list when none. TylkoNiezablokowane leaves out
    ''' blocked products, WyborWielu lets several be picked, the Pokaz* flags choose the columns,
    ''' Filtr keeps the names that contain it, Ikona is the window's icon and NazwaOkna its name.
    ''' </summary>
    Public Shared Function GTTwListInit(ByVal Wlasciciel As Form, ByVal Conn As SqlConnection, ByVal Rodzaj As RodzajTowarowEnum,
                                        ByVal TylkoNiezablokowane As Boolean, ByVal WyborWielu As Boolean, ByVal PokazSymbol As Boolean,
                                        ByVal PokazNazwe As Boolean, ByVal PokazRodzaj As Boolean, ByVal PokazId As Boolean,
                                        ByVal Filtr As String, ByVal Ikona As Icon, ByVal NazwaOkna As String) As List(Of StrTwResult)
        Dim wynik As New List(Of StrTwResult)
        Dim dt As New DataTable
        Dim parametry() As SqlParameter = {New SqlParameter("@rodzaj", CInt(Rodzaj)), New SqlParameter("@zablokowane", If(TylkoNiezablokowane, 0, 1)), New SqlParameter("@filtr", "%" & Filtr & "%")}
        If Not sql_Select(Conn, True, dt, "SELECT tw_Id, tw_Symbol, tw_Nazwa, tw_Rodzaj FROM dbo.tw__Towar WHERE (@rodzaj = 0 OR tw_Rodzaj = @rodzaj) AND tw_Zablokowany <= @zablokowane AND tw_Nazwa LIKE @filtr ORDER BY tw_Nazwa", "Błąd odczytu listy towarów", Nothing, 1500, parametry) Then Return wynik
        Using f As New GT_TwList With {.Name = NazwaOkna, .Text = "Towary", .Size = New Size(600, 400), .StartPosition = FormStartPosition.CenterParent}
            If Ikona IsNot Nothing Then f.Icon = Ikona
            f.lv_towary.MultiSelect = WyborWielu
            For Each kolumna As String In {If(PokazSymbol, "Symbol", ""), If(PokazNazwe, "Nazwa", ""), If(PokazRodzaj, "Rodzaj", ""), If(PokazId, "Id", "")}
                f.lv_towary.Columns.Add(kolumna, If(kolumna = "", 0, If(kolumna = "Nazwa", 300, 90)))
            Next
            For Each w As DataRow In dt.Rows
                f.lv_towary.Items.Add(New ListViewItem({CStr(w("tw_Symbol")), CStr(w("tw_Nazwa")), CStr(w("tw_Rodzaj")), CStr(w("tw_Id"))}))
            Next
            Dim bt_ok As New Button With {.Text = "&OK", .Name = "bt_ok", .DialogResult = DialogResult.OK, .Dock = DockStyle.Bottom}
            Dim bt_anuluj As New Button With {.Text = "&Anuluj", .Name = "bt_anuluj", .DialogResult = DialogResult.Cancel, .Dock = DockStyle.Bottom}
            f.Controls.AddRange({f.lv_towary, bt_ok, bt_anuluj})
            f.AcceptButton = bt_ok
            f.CancelButton = bt_anuluj
            AddHandler f.lv_towary.DoubleClick, Sub() f.DialogResult = DialogResult.OK
            If f.ShowDialog(Wlasciciel) = DialogResult.OK Then
                For Each w As ListViewItem In f.lv_towary.SelectedItems
                    wynik.Add(New StrTwResult With {.twSymbol = w.Text})
                Next
            End If
        End Using
        Return wynik
    End Function
End Class
