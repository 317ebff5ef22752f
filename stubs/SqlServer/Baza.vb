' Stand-in for Microsoft SQL Server: the database in SQLite, attached again as dbo and sys so
' that the ERP's qualified names run unchanged, and the ERP's search procedure spxTwEwid_Select.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

''' <summary>
''' One result set: column names, rows (Nothing for NULL) and the TDS type of each column.
''' </summary>
Friend Class Wynik
    Public ReadOnly Kolumny As New List(Of String)
    Public ReadOnly Wiersze As New List(Of Object())

    ''' <summary>
    ''' Text when any value is text, else a fraction when any is one, else an integer.
    ''' </summary>
    Public Function Typy() As Integer()
        Dim t(Kolumny.Count - 1) As Integer
        For i As Integer = 0 To t.Length - 1
            Dim kol As Integer = i
            Dim wartosci = Wiersze.Select(Function(w) w(kol)).Where(Function(v) v IsNot Nothing).ToList()
            If wartosci.Count = 0 OrElse wartosci.Any(Function(v) TypeOf v Is String OrElse TypeOf v Is Byte()) Then
                t(i) = Tds.NVarChar
            ElseIf wartosci.Any(Function(v) TypeOf v Is Double) Then
                t(i) = Tds.Float8
            ElseIf wartosci.Any(Function(v) CLng(v) > Integer.MaxValue OrElse CLng(v) < Integer.MinValue) Then
                t(i) = Tds.Int8
            Else
                t(i) = Tds.Int4
            End If
        Next
        Return t
    End Function
End Class

Friend Class Baza
    Private ReadOnly conn As SqliteConnection

    Public Sub New(plik As String)
        Dim nowa As Boolean = Not File.Exists(plik)
        conn = New SqliteConnection("Data Source=" & plik)
        conn.Open()
        If nowa Then Polecenie(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "baza.sql"))).ExecuteNonQuery()
        Polecenie("ATTACH DATABASE @p AS dbo; ATTACH DATABASE @p AS sys", "@p", plik).ExecuteNonQuery()
    End Sub

    Private Function Polecenie(sql As String, ParamArray parametry() As Object) As SqliteCommand
        Dim cmd As SqliteCommand = conn.CreateCommand()
        cmd.CommandText = sql
        For i As Integer = 0 To parametry.Length - 2 Step 2
            Dim v As Object = parametry(i + 1)
            cmd.Parameters.AddWithValue(CStr(parametry(i)), If(v Is Nothing, DBNull.Value, If(TypeOf v Is Decimal, CDbl(v), v)))
        Next
        Return cmd
    End Function

    ''' <summary>
    ''' Runs the SQL text and returns the rows it changed (-1 when it changes none) and its
    ''' result sets.
    ''' </summary>
    Public Function Wykonaj(sql As String, parametry As Dictionary(Of String, Object), ByRef wyniki As List(Of Wynik)) As Integer
        wyniki = New List(Of Wynik)
        SyncLock conn
            Dim exec As Match = Regex.Match(sql, "^\s*EXEC(?:UTE)?\s+(?:dbo\.)?spxTwEwid_Select\b(.*)$", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
            If exec.Success Then
                wyniki.Add(SzukajTowarow(exec.Groups(1).Value))
                Return -1
            End If
            Dim lista As New List(Of Object)
            If parametry IsNot Nothing Then
                For Each p As KeyValuePair(Of String, Object) In parametry
                    lista.Add(p.Key)
                    lista.Add(p.Value)
                Next
            End If
            Using cmd As SqliteCommand = Polecenie(BezPrefiksuN(sql), lista.ToArray()), r As SqliteDataReader = cmd.ExecuteReader()
                Do
                    If r.FieldCount > 0 Then wyniki.Add(Czytaj(r))
                Loop While r.NextResult()
                Return r.RecordsAffected
            End Using
        End SyncLock
    End Function

    Private Shared Function Czytaj(r As SqliteDataReader) As Wynik
        Dim w As New Wynik
        For i As Integer = 0 To r.FieldCount - 1
            w.Kolumny.Add(r.GetName(i))
        Next
        While r.Read()
            Dim wiersz(r.FieldCount - 1) As Object
            For i As Integer = 0 To r.FieldCount - 1
                wiersz(i) = If(r.IsDBNull(i), Nothing, r.GetValue(i))
            Next
            w.Wiersze.Add(wiersz)
        End While
        Return w
    End Function

    ''' <summary>
    ''' SQLite has no N'...' literals: the N before a quote outside a literal is dropped.
    ''' </summary>
    Private Shared Function BezPrefiksuN(sql As String) As String
        Dim sb As New StringBuilder
        Dim wLiterale As Boolean = False
        For i As Integer = 0 To sql.Length - 1
            Dim c As Char = sql(i)
            If c = "'"c Then wLiterale = Not wLiterale
            If Not wLiterale AndAlso (c = "N"c OrElse c = "n"c) AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "'"c AndAlso
               (i = 0 OrElse Not (Char.IsLetterOrDigit(sql(i - 1)) OrElse "_@#$".Contains(sql(i - 1)))) Then Continue For
            sb.Append(c)
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' dbo.spxTwEwid_Select: unblocked products whose name or symbol holds every word of
    ''' @search (@warand = 1) or any of them (0); with @stzero = 0 only those with stock in
    ''' warehouse @magId, less reservations with @rezerw = 1; the best @count by Rank.
    ''' </summary>
    Private Function SzukajTowarow(argumenty As String) As Wynik
        Dim p As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each m As Match In Regex.Matches(argumenty, "@(\w+)\s*=\s*(N?'(?:[^']|'')*'|-?\d+(?:\.\d+)?)", RegexOptions.IgnoreCase)
            Dim v As String = m.Groups(2).Value
            p(m.Groups(1).Value) = If(v.EndsWith("'"), v.Substring(v.IndexOf("'"c) + 1, v.Length - v.IndexOf("'"c) - 2).Replace("''", "'"), v)
        Next
        Dim szukane As String = p("search").Trim().ToUpperInvariant()
        Dim slowa As String() = szukane.Split({" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
        Dim trafione As New List(Of Object())
        Using cmd As SqliteCommand = Polecenie("SELECT t.tw_Symbol, t.tw_Nazwa FROM tw__Towar t WHERE t.tw_Zablokowany = 0 AND (@stzero <> 0 OR EXISTS (SELECT 1 FROM tw_Stan s " &
                                               "WHERE s.st_TowId = t.tw_Id AND s.st_MagId = @magId AND s.st_Stan - CASE WHEN @rezerw <> 0 THEN s.st_StanRez ELSE 0 END > 0))",
                                               "@stzero", CInt(p("stzero")), "@magId", CInt(p("magId")), "@rezerw", CInt(p("rezerw"))),
              r As SqliteDataReader = cmd.ExecuteReader()
            While r.Read()
                Dim symbol As String = r.GetString(0), nazwa As String = r.GetString(1)
                Dim s As String = symbol.ToUpperInvariant(), n As String = nazwa.ToUpperInvariant()
                Dim ile As Integer = slowa.Count(Function(slowo) n.Contains(slowo) OrElse s.Contains(slowo))
                If ile = 0 OrElse (p("warand") <> "0" AndAlso ile < slowa.Length) Then Continue While
                Dim rank As Integer = If(n.StartsWith(szukane), 0, If(s.StartsWith(szukane), 1, If(n.Contains(szukane) OrElse s.Contains(szukane), 2, 3)))
                trafione.Add({nazwa, rank, symbol & " - " & nazwa, symbol})
            End While
        End Using
        Dim w As New Wynik
        w.Kolumny.AddRange({"tw_nazwa", "Rank", "tw_Desc", "tw_symbol"})
        w.Wiersze.AddRange(trafione.OrderBy(Function(t) CInt(t(1))).ThenBy(Function(t) CStr(t(0)), StringComparer.Ordinal).Take(CInt(p("count"))))
        Return w
    End Function
End Class
