' Part of the SQL Server stand-in: turns the program's T-SQL into SQLite's. Rewritten are only what
' the program's SQL uses and SQLite lacks: N'...' literals, ISNULL(a, b), GETDATE(),
' CONVERT(DATETIME, x, 102), the schemas CDN, dbo and sys (all tables are in the one SQLite file;
' sys.objects is its table objects), OBJECT_ID(N'[dbo].[name]'), and inline table-valued functions:
' CREATE FUNCTION ... RETURNS TABLE AS RETURN (select) is kept in objects, and a call
' [dbo].[name] (args) is replaced by that select with each @parameter replaced by its argument.
Imports Mono.Data.Sqlite

Module Sql
    Private Const Opcje As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
    Private ReadOnly Dziesietny As New Regex("^(?:decimal|numeric)\((\d+),\s*(\d+)\)$", Opcje)

    ' Each table also has a view T__f, under which the tables of a function's select are named, so
    ' that a column of the calling query, named as its table's, is not hidden by them.
    Function Otworz(ByVal Plik As String) As SqliteConnection
        Dim _Baza As New SqliteConnection("Data Source=" & Plik)
        _Baza.Open()
        For Each Tabela As String In Tabele(_Baza)
            Using _Widok As New SqliteCommand("CREATE TEMP VIEW IF NOT EXISTS [" & Tabela & "__f] AS SELECT * FROM main.[" & Tabela & "]", _Baza)
                _Widok.ExecuteNonQuery()
            End Using
        Next
        Return _Baza
    End Function

    Private Function Tabele(ByVal _Baza As SqliteConnection) As List(Of String)
        Dim Wynik As New List(Of String)
        Using _Polecenie As New SqliteCommand("SELECT name FROM sqlite_master WHERE type = 'table'", _Baza),
              r As SqliteDataReader = _Polecenie.ExecuteReader()
            Do While r.Read()
                Wynik.Add(r.GetString(0))
            Loop
        End Using
        Return Wynik
    End Function

    ' Column name: {table, declared type}; a name found in several tables keeps no table.
    Function Kolumny(ByVal _Baza As SqliteConnection) As Dictionary(Of String, String())
        Dim Wynik As New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase)
        Using _Polecenie As New SqliteCommand("SELECT m.name, p.name, p.type FROM sqlite_master m JOIN pragma_table_info(m.name) p WHERE m.type = 'table'", _Baza),
              r As SqliteDataReader = _Polecenie.ExecuteReader()
            Do While r.Read()
                Wynik(r.GetString(1)) = {If(Wynik.ContainsKey(r.GetString(1)), "", r.GetString(0)), r.GetString(2)}
            Loop
        End Using
        Return Wynik
    End Function

    Function Polecenie(ByVal _Baza As SqliteConnection, ByVal Tekst As String) As SqliteCommand
        Dim Funkcja As Match = Regex.Match(Tekst, "^\s*CREATE\s+FUNCTION\s+(?:\[?dbo\]?\.)?\[?(\w+)\]?\s*\((.*?)\)\s*RETURNS\s+TABLE\s+AS\s+RETURN\s*\((.*)\)\s*$", Opcje)
        If Funkcja.Success Then
            Dim _Zapis As New SqliteCommand("INSERT INTO objects (name, type, params, definition) VALUES (@name, 'IF', @params, @definition)", _Baza)
            _Zapis.Parameters.AddWithValue("@name", Funkcja.Groups(1).Value)
            _Zapis.Parameters.AddWithValue("@params", String.Join(",", Regex.Matches(Funkcja.Groups(2).Value, "@\w+").Cast(Of Match).Select(Function(p) p.Value)))
            _Zapis.Parameters.AddWithValue("@definition", Funkcja.Groups(3).Value)
            Return _Zapis
        End If
        Tekst = Wstaw_Funkcje(_Baza, Tekst)
        Tekst = Regex.Replace(Tekst, "OBJECT_ID\s*\(\s*N?'(?:\[?\w+\]?\.)?\[?(\w+)\]?'\s*\)", "(SELECT object_id FROM objects WHERE name = '$1')", Opcje)
        Tekst = Regex.Replace(Tekst, "\[?\b(cdn|dbo|sys)\b\]?\.", "", Opcje)
        Tekst = Regex.Replace(Tekst, "\bN'", "'", Opcje)
        Tekst = Regex.Replace(Tekst, "\bisnull\s*\(", "ifnull(", Opcje)
        Tekst = Regex.Replace(Tekst, "CONVERT\s*\(\s*DATETIME\s*,\s*(.+?)\s*,\s*102\s*\)", "($1)", Opcje)
        Tekst = Regex.Replace(Tekst, "\bgetdate\s*\(\s*\)", "datetime('now','localtime')", Opcje)
        Return New SqliteCommand(Tekst, _Baza)
    End Function

    Private Function Wstaw_Funkcje(ByVal _Baza As SqliteConnection, ByVal Tekst As String) As String
        Dim Funkcje As New List(Of String())
        Using _Odczyt As New SqliteCommand("SELECT name, params, definition FROM objects WHERE type = 'IF'", _Baza),
              r As SqliteDataReader = _Odczyt.ExecuteReader()
            Do While r.Read()
                Funkcje.Add({r.GetString(0), r.GetString(1), r.GetString(2)})
            Loop
        End Using
        If Funkcje.Count = 0 Then Return Tekst
        Dim _Kolumny As Dictionary(Of String, String()) = Kolumny(_Baza), _Tabele As List(Of String) = Tabele(_Baza)
        For Each Funkcja As String() In Funkcje
            Dim Wywolanie As New Regex("(?:\[?dbo\]?\.)?\[?\b" & Funkcja(0) & "\b\]?\s*\(", Opcje)
            Dim m As Match = Wywolanie.Match(Tekst)
            Do While m.Success
                Dim Argumenty As List(Of String) = Podziel(Tekst, m.Index + m.Length, ")"c)
                Dim Koniec As Integer = m.Index + m.Length + Argumenty.Sum(Function(a) a.Length + 1)
                Dim Cialo As String = Funkcja(2)
                For Each Tabela As String In _Tabele
                    Cialo = Regex.Replace(Cialo, "\b" & Tabela & "\b", Tabela & "__f", Opcje)
                Next
                Dim Parametry As String() = Funkcja(1).Split(","c)
                For j As Integer = 0 To Parametry.Length - 1
                    ' A bare column of the calling query is named as its table's.
                    Dim Argument As String = Regex.Replace(Argumenty(j), "(?<![\w.@\]])\b([A-Za-z_]\w*)\b(?!\s*[\w.(\[])",
                        Function(k) If(_Kolumny.ContainsKey(k.Value) AndAlso _Kolumny(k.Value)(0) <> "", _Kolumny(k.Value)(0) & "." & k.Value, k.Value))
                    Cialo = Regex.Replace(Cialo, Parametry(j) & "\b", Function(p) "(" & Argument & ")", Opcje)
                Next
                Tekst = Tekst.Substring(0, m.Index) & "(" & Cialo & ")" & Tekst.Substring(Koniec)
                m = Wywolanie.Match(Tekst, m.Index + Cialo.Length + 2)
            Loop
        Next
        Return Tekst
    End Function

    ' The text from Poczatek up to the Znak that closes it (or a top-level FROM for Znak " "c),
    ' split at its top-level commas; quotes and brackets are skipped.
    Function Podziel(ByVal Tekst As String, ByVal Poczatek As Integer, ByVal Znak As Char) As List(Of String)
        Dim Czesci As New List(Of String), Glebokosc As Integer = 0, i As Integer = Poczatek
        Do While i >= 0 AndAlso i < Tekst.Length
            Dim c As Char = Tekst(i)
            If c = "'"c Then
                i = Tekst.IndexOf("'"c, i + 1)
            ElseIf c = "["c Then
                i = Tekst.IndexOf("]"c, i + 1)
            ElseIf c = "("c Then
                Glebokosc += 1
            ElseIf Glebokosc = 0 AndAlso (c = ","c OrElse If(Znak = " "c, Regex.IsMatch(Tekst.Substring(i - 1, Math.Min(6, Tekst.Length - i + 1)), "^\Wfrom\b", Opcje), c = Znak)) Then
                Czesci.Add(Tekst.Substring(Poczatek, i - Poczatek))
                Poczatek = i + 1
                If c <> ","c Then Exit Do
            ElseIf c = ")"c Then
                Glebokosc -= 1
            End If
            If i >= 0 Then i += 1
        Loop
        Return Czesci
    End Function

    ' The items of the outer select list by their aliases.
    Function Pozycje_Listy(ByVal Tekst As String) As Dictionary(Of String, String)
        Dim Wynik As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim Select_ As Match = Regex.Match(Tekst, "^\s*select\b", Opcje)
        If Not Select_.Success Then Return Wynik
        For Each Pozycja As String In Podziel(Tekst, Select_.Length, " "c)
            Dim Alias_ As Match = Regex.Match(Pozycja, "^(.*)\s+as\s+\[?(\w+)\]?\s*$", Opcje)
            If Alias_.Success Then Wynik(Alias_.Groups(2).Value) = Alias_.Groups(1).Value
        Next
        Return Wynik
    End Function

    ' SQLite keeps no type for an expression, nor the scale of a decimal: a number column takes
    ' the decimal(p,s) of the column of that name, else of the first decimal column its select
    ' item names, as SQL Server would derive it.
    Function Typ_Dziesietny(ByVal _Kolumny As Dictionary(Of String, String()), ByVal Nazwa As String, ByVal Pozycja As String) As Match
        For Each Slowo As String In {Nazwa}.Concat(Regex.Matches(Pozycja, "\w+").Cast(Of Match).Select(Function(s) s.Value))
            If _Kolumny.ContainsKey(Slowo) AndAlso Dziesietny.IsMatch(_Kolumny(Slowo)(1)) Then Return Dziesietny.Match(_Kolumny(Slowo)(1))
        Next
        Return Nothing
    End Function
End Module
