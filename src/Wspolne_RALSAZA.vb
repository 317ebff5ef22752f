Imports System.Data.SqlClient
Imports System.Text.RegularExpressions

''' <summary>
''' Helpers shared by GT_SferaGT, GT_TwInstynkt and wybor_tw: connection data, SQL reads, error
''' messages and small window helpers.
''' </summary>
Public Module Wspolne_RALSAZA

    ''' <summary>
    ''' Connection data of the ERP's SQL database and of the operator who starts its session.
    ''' </summary>
    Public Structure StructBazaSQL_NonCOM
        Public SqlConn As SqlClient.SqlConnection
        Public SqlSrv As String
        Public SqlBaza As String
        Public WinAuth As Boolean
        Public SqlLogin As String
        Public SqlHaslo As String
        Public GTUserId As Integer
        Public GTUserNazwiskoImie As String
        Public GTUserHaslo As String
        Public GTUserHasloOdkodowane As String
        Public GTUserHasloOdkodowaneOK As Boolean
        Public Navireo As Boolean
    End Structure

    ''' <summary>
    ''' "1.72" gives 7200 and "1.72 SP1" gives 7201; text that cannot be read gives 0.
    ''' </summary>
    Public Function WersjaGT(ByVal opis As String) As Integer
        Dim m As Match = Regex.Match(If(opis, ""), "^\s*\d+\.(\d+)(?:\s*SP\s*(\d+))?", RegexOptions.IgnoreCase)
        If Not m.Success Then Return 0
        Return CInt(m.Groups(1).Value) * 100 + If(m.Groups(2).Success, CInt(m.Groups(2).Value), 0)
    End Function

    ''' <summary>
    ''' Fills Tabela with the rows of the SQL text. Returns False on failure, showing the error
    ''' when PokazBlad is set.
    ''' </summary>
    Public Function sql_Select(ByVal Conn As SqlConnection, ByVal PokazBlad As Boolean, ByRef Tabela As DataTable, ByVal Sql As String,
                               ByVal KomunikatBledu As String, ByVal Transakcja As SqlTransaction, ByVal Timeout As Integer,
                               ByVal Parametry As SqlParameter()) As Boolean
        Try
            If Conn.State = ConnectionState.Closed Then Conn.Open()
            Using cmd As New SqlCommand(Sql, Conn, Transakcja)
                cmd.CommandTimeout = Timeout
                If Parametry IsNot Nothing Then cmd.Parameters.AddRange(Parametry)
                Using da As New SqlDataAdapter(cmd)
                    Tabela.Clear()
                    da.Fill(Tabela)
                End Using
            End Using
            Return True
        Catch ex As Exception
            If PokazBlad Then blad(If(KomunikatBledu, "Błąd odczytu danych"), ex, Conn, Nothing)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Puts the column Kolumna of the first row into Wartosc. Returns False on failure or when
    ''' there is no row, showing the error when PokazBlad is set.
    ''' </summary>
    Public Function sql_Select_Value(ByVal Conn As SqlConnection, ByVal PokazBlad As Boolean, ByRef Wartosc As Object, ByVal Sql As String,
                                     ByVal Kolumna As String, ByVal KomunikatBledu As String, ByVal Transakcja As SqlTransaction,
                                     ByVal Timeout As Integer) As Boolean
        Dim tb As New DataTable
        If Not sql_Select(Conn, PokazBlad, tb, Sql, KomunikatBledu, Transakcja, Timeout, Nothing) OrElse tb.Rows.Count = 0 Then Return False
        Wartosc = tb.Rows(0)(Kolumna)
        Return True
    End Function

    Public Sub ZamknijSQL(ByVal Conn As SqlConnection)
        If Conn IsNot Nothing AndAlso Conn.State <> ConnectionState.Closed Then Conn.Close()
    End Sub

    Public Sub blad(ByVal Tekst As String, ByVal ex As Exception, ByVal Conn As SqlConnection, ByVal Baza As String)
        MessageBox.Show(If(ex Is Nothing, Tekst, blad_opis(Tekst, ex, Conn, Baza, True, False)), "Błąd", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

    ''' <summary>
    ''' The prefix, then the exception's message and its stack when asked for, then the server
    ''' and the database where given.
    ''' </summary>
    Public Function blad_opis(ByVal Prefiks As String, ByVal ex As Exception, ByVal Conn As SqlConnection, ByVal Baza As String,
                              ByVal DodajOpisWyjatku As Boolean, ByVal DodajStos As Boolean) As String
        Dim opis As String = Prefiks
        If ex IsNot Nothing AndAlso DodajOpisWyjatku Then opis &= ex.Message
        If ex IsNot Nothing AndAlso DodajStos Then opis &= vbCrLf & ex.StackTrace
        If Conn IsNot Nothing Then opis &= vbCrLf & "Serwer: " & Conn.DataSource
        If Not String.IsNullOrEmpty(Baza) Then opis &= vbCrLf & "Baza: " & Baza
        Return opis
    End Function

    Public Sub MeTopMost(ByVal Forma As Form)
        If Forma Is Nothing Then Return
        Forma.BringToFront()
        Forma.Activate()
    End Sub

    Public Sub TipShowUni(ByVal Kontrolka As Control, ByVal Tip As ToolTip, ByVal Tekst As String, ByVal Balon As Boolean, ByVal Sekundy As Double)
        Tip.IsBalloon = Balon
        Tip.Show(Tekst, Kontrolka, 0, Kontrolka.Height, CInt(Sekundy * 1000))
    End Sub

    ''' <summary>
    ''' The text as a quoted SQL string literal, quotes doubled; N-prefixed for the server,
    ''' plain for DataTable.Select.
    ''' </summary>
    Public Function str2sqlQuot(ByVal Tekst As String, ByVal DlaDataTable As Boolean) As String
        Return If(DlaDataTable, "'", "N'") & If(Tekst, "").Replace("'", "''") & "'"
    End Function

    ''' <summary>
    ''' The control's position in the client area of its top-level form.
    ''' </summary>
    Public Function ControlXYRelativeTopMost(ByVal Kontrolka As Control) As Point
        Return Kontrolka.TopLevelControl.PointToClient(Kontrolka.Parent.PointToScreen(Kontrolka.Location))
    End Function

End Module
