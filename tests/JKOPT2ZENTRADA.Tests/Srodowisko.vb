Imports System.Text

''' <summary>
''' What the tests share: the connection to the SQL Server stand-in and the FTP server that
''' tests/run.sh starts, and an export run from the window as a user runs it.
''' </summary>
Module Srodowisko
    Public ReadOnly Ftp As String = If(Environment.GetEnvironmentVariable("JK_FTP"), "ftp://127.0.0.1:2121")
    Public ReadOnly Ftp_Katalog As String = Environment.GetEnvironmentVariable("JK_FTP_KATALOG")

    Sub Polacz()
        Rejestr_Zapisz("SQL Serwer", If(Environment.GetEnvironmentVariable("JK_SQL"), "127.0.0.1,14330"), False)
        Rejestr_Zapisz("SQL Baza", "CDN", False)
        Rejestr_Zapisz("SQL Użytkownik", "sa", False)
        Rejestr_Zapisz("SQL Hasło", "x", False)
        Rejestr_Zapisz("Automat", "0", False)
        Rejestr_Zapisz("Interwal", "3600", False)
    End Sub

    Function Otworz() As Form1
        Polacz()
        Dim _Form As New Form1
        _Form.Show()
        Application.DoEvents()
        Return _Form
    End Function

    Sub Zamknij(ByVal _Form As Form1)
        ' Mono's NotifyIcon(IContainer) does not join the container, so Form1's Dispose does not
        ' reach it, and its finalizer fails when the tests' domain unloads.
        _Form.NotifyIcon1.Dispose()
        _Form.Close()
        _Form.Dispose()
    End Sub

    ''' <summary>Runs the timers and the window's messages for the time given.</summary>
    Sub Czekaj(ByVal Milisekundy As Integer)
        Dim Koniec As Date = Now.AddMilliseconds(Milisekundy)
        Do While Now < Koniec
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
    End Sub

    Function Status() As List(Of String)
        Return Module_Form_Status.Form_Status_Okno().LB_Opis.Items.Cast(Of String).ToList()
    End Function

    Class Eksport
        Public Katalog As String = Path.Combine(Path.GetTempPath(), "JK_" & Guid.NewGuid().ToString("N"))
        Public Zdalny As String = Path.Combine(Ftp_Katalog, Path.GetFileName(Katalog))
        Public Wiersze As String()
        Public Log As String
        Public Status As List(Of String)
        Public Timery As Boolean

        Sub New(ByVal ParamArray Ustawienia As String())
            Me.New(Nothing, Ustawienia)
        End Sub

        ''' <summary>
        ''' Starts the window, sets the settings (name, value, ...), passes the licence check as
        ''' a test may (demo False), hands the window to Przed_Kliknieciem and clicks "Eksportuj teraz".
        ''' </summary>
        Sub New(ByVal Przed_Kliknieciem As Action(Of Form1), ByVal ParamArray Ustawienia As String())
            Directory.CreateDirectory(Katalog)
            Directory.CreateDirectory(Zdalny)
            Dim _Form As Form1 = Otworz()
            Dim Wartosci As String() = {"Folder tymczasowy plików eksportu", Katalog,
                "Adres FTP pliki", Ftp, "Użytkownik FTP pliki", "jk", "Hasło FTP pliki", "haslo", "Katalog FTP pliki", Path.GetFileName(Katalog),
                "Adres FTP zdjęcia", Ftp, "Użytkownik FTP zdjęcia", "jk", "Hasło FTP zdjęcia", "haslo", "Katalog FTP zdjęcia", Path.GetFileName(Katalog),
                "Adres HTTP zdjęcia", "http://sklep.example", "Katalog HTTP zdjęcia", "zdjecia",
                "Foto z atrybutow - 1 lub z linkow - 2", "2", "Eksportuj tylko towary oraz zestawy z usług <Tak/Nie>", "Tak", "ESklepId", "1"}
            Wartosci = Wartosci.Concat(Ustawienia).ToArray()
            For i As Integer = 0 To Wartosci.Length - 1 Step 2
                Rejestr_Zapisz(Wartosci(i), Wartosci(i + 1), False)
            Next
            Dim Poczatek As Integer = Srodowisko.Status().Count
            _Form.demo = False
            If Przed_Kliknieciem IsNot Nothing Then Przed_Kliknieciem(_Form)
            _Form.Button1.PerformClick()
            Timery = _Form.Timer1.Enabled AndAlso _Form.Timer2.Enabled
            Zamknij(_Form)
            Status = Srodowisko.Status().Skip(Poczatek).ToList()
            Log = File.ReadAllText(Directory.GetFiles(Katalog, "LOG_Cennik_*.csv").Single())
            If File.Exists(Path.Combine(Katalog, "Cennik.csv")) Then
                Wiersze = File.ReadAllLines(Path.Combine(Katalog, "Cennik.csv"), Encoding.GetEncoding(1250))
            End If
        End Sub

        ''' <summary>The fields of the row whose first two fields are Poczatek.</summary>
        Function Wiersz(ByVal Poczatek As String) As String()
            Return Wiersze.Select(AddressOf Pola).Single(Function(p) String.Join(";", p.Take(2)) = Poczatek)
        End Function

        Function Plik_Ftp(ByVal Nazwa As String) As Byte()
            Return File.ReadAllBytes(Path.Combine(Zdalny, Nazwa))
        End Function
    End Class

    ''' <summary>The fields of a CSV line: a quoted field keeps its semicolons and loses its quotes.</summary>
    Function Pola(ByVal Wiersz As String) As String()
        Return RegularExpressions.Regex.Split(Wiersz, ";(?=(?:[^""]*""[^""]*"")*[^""]*$)").Select(
            Function(p) If(p.StartsWith(""""), p.Substring(1, p.Length - 2).Replace("""""", """"), p)).ToArray()
    End Function

    Function Dane_Binarne(ByVal Nr As Byte) As Byte()
        Return {&HFF, &HD8, &HFF, &HE0, 0, &H10, &H4A, &H46, &H49, &H46, Nr}
    End Function
End Module
