' STAND-IN for SQL Server, the ERP database host, which cannot be had here. It listens on
' 127.0.0.1 at the port given and speaks enough TDS for System.Data.SqlClient: pre-login without
' encryption, login (any login is taken), SQL batches, result sets and errors. Every batch runs on
' SQLite in the database file given (see Sql.vb for what is rewritten); a missing file is created
' from the seed script.
' Usage: mono SqlServerStub.exe PORT DATABASE_FILE SEED_SCRIPT
Imports System.Net
Imports System.Net.Sockets
Imports Mono.Data.Sqlite

Module Tds
    Private Const Rozmiar_Pakietu As Integer = 4096
    ' Latin1_General_CI_AS
    Private ReadOnly Kolacja As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Sub Main(ByVal args As String())
        If Not File.Exists(args(1)) Then
            Using _Baza As SqliteConnection = Sql.Otworz(args(1)), _Seed As New SqliteCommand(File.ReadAllText(args(2)), _Baza)
                _Seed.ExecuteNonQuery()
            End Using
        End If
        Dim _Nasluch As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        _Nasluch.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1," & args(0) & ", database " & args(1))
        Do
            Dim _Klient As TcpClient = _Nasluch.AcceptTcpClient()
            Dim _Watek As New Threading.Thread(Sub() Obsluz(_Klient, args(1))) With {.IsBackground = True}
            _Watek.Start()
        Loop
    End Sub

    Private Sub Obsluz(ByVal _Klient As TcpClient, ByVal Plik As String)
        Using _Baza As SqliteConnection = Sql.Otworz(Plik), _Strumien As NetworkStream = _Klient.GetStream()
            Dim Typ As Byte, Dane As Byte() = Nothing
            Do While Czytaj(_Strumien, Typ, Dane)
                Select Case Typ
                    Case &H12 ' PRELOGIN: VERSION and ENCRYPTION = not supported
                        Wyslij(_Strumien, New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 14, 0, 0, 0, 0, 0, 2})
                    Case &H10 ' LOGIN7
                        Wyslij(_Strumien, Logowanie())
                    Case &H1 ' SQL batch: ALL_HEADERS, then the text in UTF-16
                        Dim Naglowki As Integer = BitConverter.ToInt32(Dane, 0)
                        Wyslij(_Strumien, Wsad(_Baza, Encoding.Unicode.GetString(Dane, Naglowki, Dane.Length - Naglowki)))
                    Case &H6 ' attention
                        Dim w As New BinaryWriter(New MemoryStream)
                        Koniec(w, &H20, 0)
                        Wyslij(_Strumien, Bajty(w))
                End Select
            Loop
        End Using
    End Sub

    ' One message: the packets up to the one with the end-of-message status bit.
    Private Function Czytaj(ByVal s As Stream, ByRef Typ As Byte, ByRef Dane As Byte()) As Boolean
        Dim _Wiadomosc As New MemoryStream, Naglowek(7) As Byte
        Do
            If Not Wczytaj(s, Naglowek) Then Return False
            Typ = Naglowek(0)
            Dim _Pakiet(Naglowek(2) * 256 + Naglowek(3) - 9) As Byte
            If Not Wczytaj(s, _Pakiet) Then Return False
            _Wiadomosc.Write(_Pakiet, 0, _Pakiet.Length)
        Loop Until (Naglowek(1) And 1) = 1
        Dane = _Wiadomosc.ToArray()
        Return True
    End Function

    Private Function Wczytaj(ByVal s As Stream, ByVal Bufor As Byte()) As Boolean
        Dim Poz As Integer = 0
        Do While Poz < Bufor.Length
            Dim n As Integer = s.Read(Bufor, Poz, Bufor.Length - Poz)
            If n = 0 Then Return False
            Poz += n
        Loop
        Return True
    End Function

    ' A tabular result (type 4), in packets of the negotiated size.
    Private Sub Wyslij(ByVal s As Stream, ByVal Dane As Byte())
        Dim Poz As Integer = 0, Nr As Integer = 1
        Do
            Dim n As Integer = Math.Min(Rozmiar_Pakietu - 8, Dane.Length - Poz)
            s.Write(New Byte() {4, If(Poz + n = Dane.Length, 1, 0), (n + 8) >> 8, (n + 8) And 255, 0, 0, Nr Mod 256, 0}, 0, 8)
            s.Write(Dane, Poz, n)
            Poz += n
            Nr += 1
        Loop While Poz < Dane.Length
    End Sub

    Private Function Bajty(ByVal w As BinaryWriter) As Byte()
        Return CType(w.BaseStream, MemoryStream).ToArray()
    End Function

    Private Sub Tekst_B(ByVal w As BinaryWriter, ByVal Tekst As String)
        w.Write(CByte(Tekst.Length))
        w.Write(Encoding.Unicode.GetBytes(Tekst))
    End Sub

    ' A token with a two-byte length before its body.
    Private Sub Token(ByVal w As BinaryWriter, ByVal Typ As Byte, ByVal Tresc As Action(Of BinaryWriter))
        Dim t As New BinaryWriter(New MemoryStream)
        Tresc(t)
        w.Write(Typ)
        w.Write(CUShort(t.BaseStream.Length))
        w.Write(Bajty(t))
    End Sub

    Private Sub Koniec(ByVal w As BinaryWriter, ByVal Status As UShort, ByVal Ile As Long, Optional ByVal Polecenie As UShort = 0)
        w.Write(CByte(&HFD))
        w.Write(Status)
        w.Write(Polecenie)
        w.Write(Ile)
    End Sub

    Private Function Logowanie() As Byte()
        Dim w As New BinaryWriter(New MemoryStream)
        Token(w, &HE3, Sub(t)
                           ' The database change always reports CDN, whatever database the login
                           ' named, whereas SQL Server reports the database it actually switched
                           ' to.
                           t.Write(CByte(1)) : Tekst_B(t, "CDN") : Tekst_B(t, "master")
                       End Sub)
        Token(w, &HE3, Sub(t)
                           t.Write(CByte(7)) : t.Write(CByte(5)) : t.Write(Kolacja) : t.Write(CByte(0))
                       End Sub)
        Token(w, &HE3, Sub(t)
                           ' The packet size is always 4096, whatever size the client asked for in
                           ' its login, and this stub's own packets use that size too. SQL Server
                           ' instead agrees to the size the client requests.
                           t.Write(CByte(4)) : Tekst_B(t, Rozmiar_Pakietu.ToString) : Tekst_B(t, Rozmiar_Pakietu.ToString)
                       End Sub)
        Token(w, &HAD, Sub(t)
                           t.Write(CByte(1)) : t.Write(New Byte() {&H74, 0, 0, 4}) : Tekst_B(t, "SqlServerStub")
                           t.Write(New Byte() {14, 0, 0, 0})
                       End Sub)
        Koniec(w, 0, 0)
        Return Bajty(w)
    End Function

    ' The batch's result: a result set, a row count, or the error as SQL Server sends it.
    Private Function Wsad(ByVal _Baza As SqliteConnection, ByVal Tekst As String) As Byte()
        Dim w As New BinaryWriter(New MemoryStream)
        Try
            Using _Polecenie As SqliteCommand = Sql.Polecenie(_Baza, Tekst), _Czytnik As SqliteDataReader = _Polecenie.ExecuteReader()
                If _Czytnik.FieldCount = 0 Then
                    Koniec(w, &H10, Math.Max(_Czytnik.RecordsAffected, 0), &HC3)
                Else
                    Wynik(w, _Czytnik, _Polecenie.CommandText, _Baza)
                End If
            End Using
        Catch ex As Exception
            w = New BinaryWriter(New MemoryStream)
            Token(w, &HAA, Sub(t)
                               ' Every failure is sent with the same error number, state and
                               ' class, whatever SQLite reported. SQL Server sends the number and
                               ' class of the specific error.
                               t.Write(50000) : t.Write(CByte(1)) : t.Write(CByte(16))
                               t.Write(CUShort(ex.Message.Length)) : t.Write(Encoding.Unicode.GetBytes(ex.Message))
                               Tekst_B(t, "SqlServerStub") : Tekst_B(t, "") : t.Write(1)
                           End Sub)
            Koniec(w, 2, 0)
        End Try
        Return Bajty(w)
    End Function

    Private Enum Typ_Kolumny
        Int
        BigInt
        Float
        [Decimal]
        NVarChar
        VarBinary
    End Enum

    Private Sub Wynik(ByVal w As BinaryWriter, ByVal r As SqliteDataReader, ByVal Tekst As String, ByVal _Baza As SqliteConnection)
        Dim Wiersze As New List(Of Object())
        Do While r.Read()
            Dim Wiersz(r.FieldCount - 1) As Object
            r.GetValues(Wiersz)
            Wiersze.Add(Wiersz)
        Loop
        Dim Pozycje As Dictionary(Of String, String) = Sql.Pozycje_Listy(Tekst), _Kolumny As Dictionary(Of String, String()) = Sql.Kolumny(_Baza)
        Dim Typy(r.FieldCount - 1) As Typ_Kolumny, Skale(r.FieldCount - 1) As Byte, Precyzje(r.FieldCount - 1) As Byte
        w.Write(CByte(&H81))
        w.Write(CUShort(r.FieldCount))
        For i As Integer = 0 To r.FieldCount - 1
            Dim Wartosci As New List(Of Object)
            For Each Wiersz As Object() In Wiersze
                If Not IsDBNull(Wiersz(i)) Then Wartosci.Add(Wiersz(i))
            Next
            ' Column types are inferred from the returned values rather than from declared types,
            ' so a column whose values are all null goes out as nvarchar. SQL Server would send
            ' the column's declared or derived type.
            Dim Calkowite As Boolean = Wartosci.TrueForAll(Function(v) Type.GetTypeCode(v.GetType()) >= TypeCode.SByte AndAlso Type.GetTypeCode(v.GetType()) <= TypeCode.UInt64)
            Dim Liczby As Boolean = Wartosci.TrueForAll(Function(v) Type.GetTypeCode(v.GetType()) >= TypeCode.SByte AndAlso Type.GetTypeCode(v.GetType()) <= TypeCode.Decimal)
            Dim Dziesietny As Match = Nothing
            If Liczby Then Dziesietny = Sql.Typ_Dziesietny(_Kolumny, r.GetName(i), If(Pozycje.ContainsKey(r.GetName(i)), Pozycje(r.GetName(i)), ""))
            If Dziesietny IsNot Nothing Then
                Typy(i) = Typ_Kolumny.Decimal
                Precyzje(i) = CByte(Dziesietny.Groups(1).Value)
                Skale(i) = CByte(Dziesietny.Groups(2).Value)
            ElseIf Wartosci.Count > 0 AndAlso Calkowite Then
                Typy(i) = If(Wartosci.TrueForAll(Function(v) CLng(v) >= Integer.MinValue AndAlso CLng(v) <= Integer.MaxValue), Typ_Kolumny.Int, Typ_Kolumny.BigInt)
            ElseIf Wartosci.Count > 0 AndAlso Liczby Then
                Typy(i) = Typ_Kolumny.Float
            ElseIf Wartosci.Count > 0 AndAlso Wartosci.TrueForAll(Function(v) TypeOf v Is Byte()) Then
                Typy(i) = Typ_Kolumny.VarBinary
            Else
                Typy(i) = Typ_Kolumny.NVarChar
            End If
            w.Write(0) ' user type
            w.Write(CUShort(1)) ' nullable
            Select Case Typy(i)
                Case Typ_Kolumny.Int, Typ_Kolumny.BigInt
                    w.Write(New Byte() {&H26, If(Typy(i) = Typ_Kolumny.Int, 4, 8)})
                Case Typ_Kolumny.Float
                    w.Write(New Byte() {&H6D, 8})
                Case Typ_Kolumny.Decimal
                    w.Write(New Byte() {&H6A, 17, Precyzje(i), Skale(i)})
                Case Typ_Kolumny.NVarChar
                    w.Write(New Byte() {&HE7, &HFF, &HFF})
                    w.Write(Kolacja)
                Case Typ_Kolumny.VarBinary
                    w.Write(New Byte() {&HA5, &HFF, &HFF})
            End Select
            Tekst_B(w, r.GetName(i))
        Next
        For Each Wiersz As Object() In Wiersze
            w.Write(CByte(&HD1))
            For i As Integer = 0 To Wiersz.Length - 1
                Dim v As Object = Wiersz(i)
                Select Case Typy(i)
                    Case Typ_Kolumny.Int, Typ_Kolumny.BigInt, Typ_Kolumny.Float, Typ_Kolumny.Decimal
                        If IsDBNull(v) Then
                            w.Write(CByte(0))
                        ElseIf Typy(i) = Typ_Kolumny.Int Then
                            w.Write(CByte(4)) : w.Write(CInt(v))
                        ElseIf Typy(i) = Typ_Kolumny.BigInt Then
                            w.Write(CByte(8)) : w.Write(CLng(v))
                        ElseIf Typy(i) = Typ_Kolumny.Float Then
                            w.Write(CByte(8)) : w.Write(CDbl(v))
                        Else
                            Dim Bity As Integer() = Decimal.GetBits(Decimal.Truncate(Decimal.Round(Math.Abs(CDec(v)) * CDec(10 ^ Skale(i)))))
                            w.Write(CByte(17)) : w.Write(CByte(If(CDec(v) < 0, 0, 1)))
                            w.Write(Bity(0)) : w.Write(Bity(1)) : w.Write(Bity(2)) : w.Write(0)
                        End If
                    Case Else ' PLP: total length, one chunk, terminator
                        If IsDBNull(v) Then
                            w.Write(ULong.MaxValue)
                        Else
                            Dim b As Byte() = If(Typy(i) = Typ_Kolumny.VarBinary, CType(v, Byte()), Encoding.Unicode.GetBytes(CStr(v)))
                            w.Write(CLng(b.Length))
                            If b.Length > 0 Then w.Write(b.Length) : w.Write(b)
                            w.Write(0)
                        End If
                End Select
            Next
        Next
        Koniec(w, &H10, Wiersze.Count, &HC1)
    End Sub
End Module
