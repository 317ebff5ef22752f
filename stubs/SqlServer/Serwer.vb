' Stand-in for Microsoft SQL Server: a small TDS server on 127.0.0.1 that speaks as much of the
' protocol (MS-TDS) as System.Data.SqlClient needs and carries the SQL out in SQLite.
' Usage: SqlServer PORT DATABASE_FILE  (the database is named after the file, without extension)
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Module Serwer
    Private baza As Baza
    Private nazwaBazy As String

    Sub Main(args As String())
        nazwaBazy = Path.GetFileNameWithoutExtension(args(1))
        baza = New Baza(args(1))
        ' Listens on the loopback address only, and every client gets the one database named on
        ' the command line, whereas SQL Server can listen on other addresses and serve many
        ' databases.
        Dim nasluch As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        nasluch.Start()
        Console.WriteLine("SQL Server stand-in: 127.0.0.1," & args(0) & " database " & nazwaBazy)
        Do
            Dim klient As TcpClient = nasluch.AcceptTcpClient()
            Dim watek As New Thread(Sub() Obsluz(klient)) With {.IsBackground = True}
            watek.Start()
        Loop
    End Sub

    Private Sub Obsluz(klient As TcpClient)
        Try
            Using strumien As NetworkStream = klient.GetStream()
                Do
                    Dim typ As Byte
                    Dim dane As Byte() = CzytajPakiet(strumien, typ)
                    If dane Is Nothing Then Exit Do
                    Dim odp As New Odpowiedz
                    Select Case typ
                        Case &H12 : Prelogin(odp)
                        Case &H10 : Login(dane, odp)
                        Case &H1 : Wsad(Encoding.Unicode.GetString(dane).Substring(Naglowki(dane) \ 2), Nothing, odp, False)
                        Case &H3 : Rpc(dane, odp)
                        Case &H6 : odp.Done(&H20, 0)
                        Case Else : Exit Do
                    End Select
                    odp.Wyslij(strumien)
                Loop
            End Using
        Catch ex As IOException
        End Try
    End Sub

    ''' <summary>
    ''' The payload of one message (all its packets), or Nothing when the client has gone.
    ''' </summary>
    Private Function CzytajPakiet(s As Stream, ByRef typ As Byte) As Byte()
        Dim wynik As New MemoryStream
        Do
            Dim nagl As Byte() = Czytaj(s, 8)
            If nagl Is Nothing Then Return Nothing
            typ = nagl(0)
            Dim dlugosc As Integer = nagl(2) * 256 + nagl(3)
            Dim dane As Byte() = Czytaj(s, dlugosc - 8)
            If dane Is Nothing Then Return Nothing
            wynik.Write(dane, 0, dane.Length)
            If (nagl(1) And 1) = 1 Then Return wynik.ToArray()
        Loop
    End Function

    Private Function Czytaj(s As Stream, n As Integer) As Byte()
        Dim b(n - 1) As Byte
        Dim przeczytane As Integer = 0
        While przeczytane < n
            Dim r As Integer = s.Read(b, przeczytane, n - przeczytane)
            If r = 0 Then Return Nothing
            przeczytane += r
        End While
        Return b
    End Function

    ''' <summary>
    ''' The length of the ALL_HEADERS block that starts SQL batches and RPC requests.
    ''' </summary>
    Private Function Naglowki(dane As Byte()) As Integer
        Return BitConverter.ToInt32(dane, 0)
    End Function

    Private Sub Prelogin(odp As Odpowiedz)
        ' VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS, then their data.
        odp.Bajty(0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 0, 4, 0, 34, 0, 1, &HFF,
                  15, 0, 7, 208, 0, 0, 2, 0, 0)
    End Sub

    ''' <summary>
    ''' Any login is accepted because the user name and password are never checked, whereas SQL
    ''' Server refuses a login with wrong credentials.
    ''' </summary>
    Private Sub Login(dane As Byte(), odp As Odpowiedz)
        Dim ib As Integer = BitConverter.ToUInt16(dane, 68)
        Dim cch As Integer = BitConverter.ToUInt16(dane, 70)
        Dim wybrana As String = Encoding.Unicode.GetString(dane, ib, cch * 2)
        If wybrana <> "" AndAlso Not String.Equals(wybrana, nazwaBazy, StringComparison.OrdinalIgnoreCase) Then
            odp.Blad(4060, "Cannot open database """ & wybrana & """ requested by the login. The login failed.")
            odp.Done(&H2, 0)
            Return
        End If
        Dim ack As New Odpowiedz
        ack.Bajty(1, &H74, 0, 0, 4)
        ack.BVarchar("Microsoft SQL Server")
        ack.Bajty(15, 0, 7, 208)
        odp.Bajty(&HAD)
        odp.Krotki(ack.Dlugosc)
        odp.Dopisz(ack)
        odp.ZmianaSrodowiska(1, nazwaBazy, "master")
        odp.Bajty(&HE3, 8, 0, 7, 5, 9, 4, 208, 0, 52, 0)
        odp.ZmianaSrodowiska(4, "4096", "4096")
        odp.Done(0, 0)
    End Sub

    ''' <summary>
    ''' sp_executesql: the statement, then its parameters bound by name.
    ''' </summary>
    Private Sub Rpc(dane As Byte(), odp As Odpowiedz)
        Dim r As New BinaryReader(New MemoryStream(dane))
        r.BaseStream.Position = Naglowki(dane)
        Dim dlugoscNazwy As Integer = r.ReadUInt16()
        Dim procedura As String = If(dlugoscNazwy = &HFFFF, "#" & r.ReadUInt16(), Encoding.Unicode.GetString(r.ReadBytes(dlugoscNazwy * 2)))
        r.ReadUInt16()
        Dim parametry As New Dictionary(Of String, Object)
        Dim sql As String = Nothing
        While r.BaseStream.Position < r.BaseStream.Length
            Dim nazwa As String = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
            r.ReadByte()
            Dim wartosc As Object = Tds.CzytajWartosc(r)
            If sql Is Nothing Then
                sql = CStr(wartosc)
            ElseIf nazwa <> "" AndAlso nazwa <> "@params" Then
                parametry(nazwa) = wartosc
            End If
        End While
        ' Only sp_executesql is run, called by name or by procedure number 10, whereas SQL Server
        ' runs any stored procedure that exists.
        If procedura <> "#10" AndAlso Not procedura.EndsWith("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            odp.Blad(2812, "Could not find stored procedure '" & procedura & "'.")
            odp.Done(&H2, 0)
            Return
        End If
        Wsad(sql, parametry, odp, True)
    End Sub

    Private Sub Wsad(sql As String, parametry As Dictionary(Of String, Object), odp As Odpowiedz, wProcedurze As Boolean)
        Try
            Dim wyniki As List(Of Wynik) = Nothing
            Dim zmienione As Integer = baza.Wykonaj(sql, parametry, wyniki)
            For Each w As Wynik In wyniki
                odp.Wynik(w)
                odp.Done(If(wProcedurze, &HFF, &HFD), &H11, w.Wiersze.Count)
            Next
            If wProcedurze Then
                odp.Bajty(&H79, 0, 0, 0, 0)
                odp.Done(&HFE, If(zmienione >= 0, &H10, 0), Math.Max(zmienione, 0))
            Else
                odp.Done(If(zmienione >= 0, &H10, 0), Math.Max(zmienione, 0))
            End If
        Catch ex As Exception
            ' Every failure goes out as error 50000 with the exception's message, not with SQL
            ' Server's own error number and text.
            odp.Blad(50000, ex.Message)
            odp.Done(If(wProcedurze, &HFE, &HFD), &H2, 0)
        End Try
    End Sub
End Module

''' <summary>
''' A reply being built: TDS tokens, sent as packets of type 4.
''' </summary>
Friend Class Odpowiedz
    Private ReadOnly bufor As New MemoryStream
    Private ReadOnly w As New BinaryWriter(bufor)

    Public ReadOnly Property Dlugosc As Integer
        Get
            Return CInt(bufor.Length)
        End Get
    End Property

    Public Sub Bajty(ParamArray b() As Byte)
        w.Write(b)
    End Sub

    Public Sub Krotki(v As Integer)
        w.Write(CUShort(v))
    End Sub

    Public Sub Dopisz(inna As Odpowiedz)
        w.Write(inna.bufor.ToArray())
    End Sub

    Public Sub BVarchar(s As String)
        w.Write(CByte(s.Length))
        w.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    Public Sub UsVarchar(s As String)
        w.Write(CUShort(s.Length))
        w.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    Public Sub ZmianaSrodowiska(typ As Byte, nowa As String, stara As String)
        w.Write(CByte(&HE3))
        w.Write(CUShort(3 + 2 * (nowa.Length + stara.Length)))
        w.Write(typ)
        BVarchar(nowa)
        BVarchar(stara)
    End Sub

    Public Sub Done(status As Integer, ile As Long)
        Done(&HFD, status, ile)
    End Sub

    ''' <summary>
    ''' A DONE token; a count without MORE is of changed rows (an UPDATE), else of selected rows.
    ''' </summary>
    Public Sub Done(token As Byte, status As Integer, ile As Long)
        w.Write(token)
        w.Write(CUShort(status))
        w.Write(CUShort(If(status = &H10, &HC5, &HC1)))
        w.Write(ile)
    End Sub

    Public Sub Blad(numer As Integer, tekst As String)
        Dim b As New Odpowiedz
        b.w.Write(numer)
        b.Bajty(1, 16)
        b.UsVarchar(tekst)
        b.BVarchar("SqlServer")
        b.BVarchar("")
        b.w.Write(1)
        w.Write(CByte(&HAA))
        Krotki(b.Dlugosc)
        Dopisz(b)
    End Sub

    ''' <summary>
    ''' COLMETADATA, then a ROW for each row.
    ''' </summary>
    Public Sub Wynik(wynik As Wynik)
        Dim typy As Integer() = wynik.Typy()
        w.Write(CByte(&H81))
        Krotki(wynik.Kolumny.Count)
        For i As Integer = 0 To wynik.Kolumny.Count - 1
            w.Write(0)
            Krotki(&H9)
            Tds.PiszTyp(w, typy(i))
            BVarchar(wynik.Kolumny(i))
        Next
        For Each wiersz As Object() In wynik.Wiersze
            w.Write(CByte(&HD1))
            For i As Integer = 0 To wiersz.Length - 1
                Tds.PiszWartosc(w, typy(i), wiersz(i))
            Next
        Next
    End Sub

    Public Sub Wyslij(s As Stream)
        Dim dane As Byte() = bufor.ToArray()
        Dim poz As Integer = 0
        Dim nr As Byte = 1
        Do
            Dim ile As Integer = Math.Min(4088, dane.Length - poz)
            Dim dl As Integer = ile + 8
            ' Every packet of every connection carries the same server process id, 51, whereas SQL
            ' Server gives each session its own.
            Dim nagl As Byte() = {4, CByte(If(poz + ile >= dane.Length, 1, 0)), CByte(dl \ 256), CByte(dl Mod 256), 0, 51, nr, 0}
            s.Write(nagl, 0, 8)
            s.Write(dane, poz, ile)
            poz += ile
            nr = CByte((nr + 1) Mod 256)
        Loop While poz < dane.Length
        s.Flush()
    End Sub
End Class
