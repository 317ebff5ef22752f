' Stand-in for Microsoft SQL Server: the TDS data types it reads from parameters and writes in
' results (integers, text, numbers with a fraction, NULL).
Imports System.IO
Imports System.Text

Friend Module Tds
    Public Const Int4 As Integer = 1
    Public Const Int8 As Integer = 2
    Public Const Float8 As Integer = 3
    Public Const NVarChar As Integer = 4

    Public Sub PiszTyp(w As BinaryWriter, typ As Integer)
        Select Case typ
            Case Int4 : w.Write(New Byte() {&H26, 4})
            Case Int8 : w.Write(New Byte() {&H26, 8})
            Case Float8 : w.Write(New Byte() {&H6D, 8})
            ' Every column that is not an integer or a float goes out as nvarchar with one fixed
            ' collation, whereas SQL Server describes each column with its own type.
            Case Else : w.Write(New Byte() {&HE7, &H40, &H1F, 9, 4, 208, 0, 52})
        End Select
    End Sub

    Public Sub PiszWartosc(w As BinaryWriter, typ As Integer, v As Object)
        If v Is Nothing Then
            w.Write(If(typ = NVarChar, New Byte() {&HFF, &HFF}, New Byte() {0}))
            Return
        End If
        Select Case typ
            Case Int4 : w.Write(CByte(4)) : w.Write(CInt(v))
            Case Int8 : w.Write(CByte(8)) : w.Write(CLng(v))
            Case Float8 : w.Write(CByte(8)) : w.Write(CDbl(v))
            Case Else
                Dim b As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(v, Globalization.CultureInfo.InvariantCulture))
                w.Write(CUShort(b.Length))
                w.Write(b)
        End Select
    End Sub

    ''' <summary>
    ''' One RPC parameter: its TYPE_INFO, then its value (Nothing for NULL).
    ''' </summary>
    Public Function CzytajWartosc(r As BinaryReader) As Object
        Dim typ As Byte = r.ReadByte()
        Select Case typ
            Case &H26, &H68, &H6D, &H6E
                r.ReadByte()
                Dim b As Byte() = r.ReadBytes(r.ReadByte())
                If b.Length = 0 Then Return Nothing
                Select Case typ
                    Case &H68 : Return b(0) <> 0
                    Case &H6D : Return If(b.Length = 4, CDbl(BitConverter.ToSingle(b, 0)), BitConverter.ToDouble(b, 0))
                    Case &H6E : Return If(b.Length = 4, BitConverter.ToInt32(b, 0), (CLng(BitConverter.ToInt32(b, 0)) << 32) + BitConverter.ToUInt32(b, 4)) / 10000D
                    Case Else : Return If(b.Length = 8, BitConverter.ToInt64(b, 0), If(b.Length = 4, BitConverter.ToInt32(b, 0), If(b.Length = 2, BitConverter.ToInt16(b, 0), b(0))))
                End Select
            Case &H6A, &H6C
                r.ReadBytes(1)
                r.ReadByte()
                Dim skala As Byte = r.ReadByte()
                Dim dl As Integer = r.ReadByte()
                If dl = 0 Then Return Nothing
                Dim znak As Byte = r.ReadByte()
                Dim b(15) As Byte
                r.ReadBytes(dl - 1).CopyTo(b, 0)
                Return New Decimal(BitConverter.ToInt32(b, 0), BitConverter.ToInt32(b, 4), BitConverter.ToInt32(b, 8), znak = 0, skala)
            Case &HE7, &HA7, &HEF, &HAF
                Dim max As Integer = r.ReadUInt16()
                r.ReadBytes(5)
                Dim dane As Byte()
                If max = &HFFFF Then
                    If r.ReadUInt64() = UInt64.MaxValue Then Return Nothing
                    Dim ms As New MemoryStream
                    Do
                        Dim kawalek As Integer = r.ReadInt32()
                        If kawalek = 0 Then Exit Do
                        ms.Write(r.ReadBytes(kawalek), 0, kawalek)
                    Loop
                    dane = ms.ToArray()
                Else
                    Dim dl As Integer = r.ReadUInt16()
                    If dl = &HFFFF Then Return Nothing
                    dane = r.ReadBytes(dl)
                End If
                Return If(typ = &HE7 OrElse typ = &HEF, Encoding.Unicode.GetString(dane), Encoding.Latin1.GetString(dane))
            Case &H63, &H23
                r.ReadInt32()
                r.ReadBytes(5)
                Dim wskaznik As Integer = r.ReadByte()
                If wskaznik = 0 Then Return Nothing
                r.ReadBytes(wskaznik + 8)
                Dim dane As Byte() = r.ReadBytes(r.ReadInt32())
                Return If(typ = &H63, Encoding.Unicode.GetString(dane), Encoding.Latin1.GetString(dane))
        End Select
        ' Parameter types outside this list, such as date, time and binary, throw here, whereas
        ' SQL Server accepts them.
        Throw New NotSupportedException("Typ parametru 0x" & typ.ToString("X2") & " nie jest obsługiwany")
    End Function
End Module
