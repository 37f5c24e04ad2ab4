' Runs a scheduled export of e-shop products from the database into a semicolon-separated price
' list, Cennik.csv, and uploads it over FTP together with up to three photos per product. The
' constructor registers the parameters the export reads, connects to the database and makes sure
' the stock function dbo.JK_Dostepne_TWR exists. Load then restores the interval and the auto-run
' flag from the registry. Timer1 starts an export, and Timer2 counts the shared __czas field down
' for the status bar; Button1 runs the same Timer1_Tick path on demand. Eksportuj_Dane builds one
' SELECT from the parameter expressions, writes a CSV line per kept row, uploads the photos and
' the file, and logs each step to a timestamped log file.
Imports JK_Bibliotekax_4.JK_Module1
Imports JK_Bibliotekax_4.JK_Struktury
Imports JK_Bibliotekax_4.JK_Rejestry

''' <summary>
''' The form owns the whole workflow. NumericUpDown1 holds the interval in seconds and CheckBox1 the
''' auto-run switch, while the status strip, the tray icon and Form_Status_Dodaj_Opis report
''' progress.
''' </summary>
Public Class Form1
    ''' <summary>
    ''' Seconds left until the next scheduled export, as shown in TSL_Status. It is reset to
    ''' NumericUpDown1.Value on load, on a change of the checkbox or the interval, and after an
    ''' export; Timer2 decrements it.
    ''' </summary>
    Public __czas As Int64
    ''' <summary>
    ''' Load overwrites this from the licence module. While it stays True, Timer1_Tick asks
    ''' JK_Czy_Demo again on every run; once that returns False, later runs skip the check.
    ''' </summary>
    Public demo As Boolean = True
    ''' <summary>
    ''' True while the form is constructed and loaded. Setting CheckBox1.Checked and
    ''' NumericUpDown1.Value in Load raises their change events, and this flag makes those handlers
    ''' return at once. Without it they would write the values just read back to the registry and
    ''' touch the timers. Load clears it only after both controls have been set.
    ''' </summary>
    Public _load As Boolean = True

    ''' <summary>
    ''' Each AddNew pairs a parameter name with a default value, and optionally a group, an element
    ''' type and allowed values. Eksportuj_Dane later reads the values by exactly these names, so
    ''' renaming a parameter here requires the same change there. After registration the form
    ''' connects to the database and then runs Funkcje_SQL, which queries through the same table
    ''' module.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

        ' This FTP pliki group (address, user, password, active flag, directory) is read only for
        ' the final upload of Cennik.csv. The FTP zdjęcia group further down is read for every
        ' photo.
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("Adres FTP pliki", "ftp://ftp.files-host.example", "Ustawienia FTP")

        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("Użytkownik FTP pliki", "xxx", "Ustawienia FTP")
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("Hasło FTP pliki", "xxx", "Ustawienia FTP")
        ' Combo parameters take an element type and a list of allowed values. Eksportuj_Dane
        ' compares this value with "TAK" after ToUpper, so "Tak" turns FtpWebRequest.UsePassive
        ' off and "Nie" leaves passive mode on.
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("FTP pliki active <Tak/Nie>", "Nie", "Ustawienia FTP",
                                                               JK_Bibliotekax_4.JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy _
                                                                   .MyApp_Par_Dodatkowe_Enum_Typ_Elementow.Combo,
                                                               {"Tak", "Nie"})

        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("Katalog FTP pliki", "xxx", "Ustawienia FTP")

        ' Each photo gets two names built the same way. The FTP address, the FTP directory and the
        ' product code give the upload target. The HTTP address, the HTTP directory and the same
        ' code give the URL written into the CSV.
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("Adres HTTP zdjęcia", "http://shop-images.example/catalog/",
                                                               "Ustawienia FTP")
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("Adres FTP zdjęcia", "ftp://ftp.files-host.example",
                                                               "Ustawienia FTP")
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("Użytkownik FTP zdjęcia", "xxx", "Ustawienia FTP")
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("Hasło FTP zdjęcia", "xxx", "Ustawienia FTP")
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("FTP zdjęcia active <Tak/Nie>", "Nie", "Ustawienia FTP",
                                                               JK_Bibliotekax_4.JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy _
                                                                   .MyApp_Par_Dodatkowe_Enum_Typ_Elementow.Combo,
                                                               {"Tak", "Nie"})

        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("Katalog FTP zdjęcia", "xxx", "Ustawienia FTP")

        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("Katalog HTTP zdjęcia", "zen_zdjecia/", "Ustawienia FTP")

        ' Registered without a group. The default "2" takes the links branch of Eksportuj_Dane.
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("Foto z atrybutow - 1 lub z linkow - 2", "2", "",
                                                               JK_Bibliotekax_4.JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy _
                                                                   .MyApp_Par_Dodatkowe_Enum_Typ_Elementow.Combo,
                                                               {"1", "2"})
        ' The attribute branch compares this with CDN.DefAtrybuty.DeA_Kod after ToUpper and Trim,
        ' with single quotes doubled so that the value stays one SQL string literal.
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("Kod atrybutu FOTO", "FOTO")

        ' Both the log file of each run and the generated Cennik.csv are created in this folder.
        ' The CSV is written here first and then read back for the upload.
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("Folder tymczasowy plików eksportu", "c:\xxx")
        'portal_krajowy
        'pl, de czy fr
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("portal_krajowy",
                                                               "(case TwrJ_JezykID when 1 then 'PL' when 3 then 'DE' when 5 then 'FR' else '??' end)")
        ' Inserted verbatim into "TwrJ_JezykID in (...)" of the export WHERE clause, so it must be
        ' a comma-separated list of integer IDs. Each listed language gives its own row per
        ' product, and the portal_krajowy expression above maps the IDs 1, 3 and 5 to PL, DE and
        ' FR.
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("języki (ID) do importu oddzielone przecinkiem", "1,3,5")

        'nazwa_produktu
        'max 50 znaków, dowolny tekst
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("nazwa_produktu", "substring(TwrJ_NazwaHTML,1,50)")

        'krotki_opis_produktu
        'opis max 50 znaków, dowolny tekst
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("krotki_opis_produktu", "substring(TwrJ_OpisKrotki,1,50)")

        'pelen_opis_produktu
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("pelen_opis_produktu", "TwrJ_Opis")

        ' Every column parameter is an SQL expression evaluated against the joined row.
        ' Eksportuj_Dane wraps each one in parentheses, so a full SELECT like this runs as a
        ' scalar subquery correlated on Twr_MrkID and must return at most one row.
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("marka", "select Mrk_Nazwa from cdn.Marki where Mrk_MrkId = Twr_MrkID")
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("numer_produktu", "Twr_Kod")

        ' Literal values need SQL quoting inside the parameter: "'PLN'" becomes the string PLN in
        ' every row, whereas an unquoted word would be read as a column name.
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("waluta", "'PLN'")
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("stawka_podatku", "Twr_Stawka")
        ' Reads price number 1 from CDN.TwrCeny for the current product. Using another price means
        ' changing TwC_TwCNumer in this expression or in the parameter's value. A subquery
        ' returning more than one row for a product makes the whole export SELECT fail.
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("cena_netto_za_sztuke",
                                                               "select TwC_Wartosc from cdn.TwrCeny where TwC_TwCNumer = 1 and TwC_TwrID = Twr_TwrId ")

        ' The default "''" yields an empty string, so the tiered-price columns stay present in the
        ' CSV but empty.
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("cena_od_ilosci_ilosc1", "''")
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("cena_od_ilosci_cena1", "''")
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("cena_od_ilosci_ilosc2", "''")
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("cena_od_ilosci_cena2", "''")
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("cena_od_ilosci_ilosc3", "''")
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("cena_od_ilosci_cena3", "''")

        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("ilosc_sztuk_w_opakowaniu", "1")
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("czas_dostawy", "1")
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("aktywny_do", "''")

        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("waga", "Twr_WagaKG")
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("oferta_specjalna", "0")
        ' The first two group IDs come from existing columns, the e-shop group number and the
        ' brand ID. The third defaults to empty.
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("shop_grupa_produktowID1", "Twes_TwGGIDNumer")
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("shop_grupa_produktowID2", "Twr_MrkID")
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("shop_grupa_produktowID3", "''")
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("isTradeSafe", "''")
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("sugerowana_cena_odsprzedazy", "''")

        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("minimalny_zakup_opakowan", "1")
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("kod_kreskowy_ean", "Twr_EAN")

        ' Numeric ID of the e-shop whose shared products are exported. It is concatenated unquoted
        ' into the WHERE clause, so a non-numeric value is read as SQL rather than as a number.
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("ESklepId", "1")

        ' With "Tak", only rows whose Twr_Typ is 1 get their own CSV line; any other value writes
        ' every row. Zestawy_Towaru is called for every row either way.
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("Eksportuj tylko towary oraz zestawy z usług <Tak/Nie>", "Tak", "",
                                                               JK_Bibliotekax_4.JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy _
                                                                   .MyApp_Par_Dodatkowe_Enum_Typ_Elementow.Combo,
                                                               {"Tak", "Nie"})

        ' Both library flags are set before Ustal_Connection is called, so the connection setup
        ' runs with the version-check flag off.
        JK_Bibliotekax_4.Module_JK_Tabele._Wspolpraca_Z_Optima = True
        JK_Bibliotekax_4.Module_JK_Tabele._Sprawdzac_Wersje = False
        JK_Bibliotekax_4.Module_JK_Tabele.Ustal_Connection(Me, True, "KB;KP", True)
        ' When the form's Tag is False after Ustal_Connection, End stops the whole process at
        ' once. In that case Funkcje_SQL and Load never run.
        If Me.Tag = False Then End

        ' Runs on every start, but creates the stock function only when it is missing.
        Funkcje_SQL()
    End Sub

    ''' <summary>
    ''' Creates dbo.JK_Dostepne_TWR, an inline table-valued function giving per-warehouse stock for
    ''' one product at a date. The dostepna_ilosc_opakowan column of the export depends on it.
    ''' CREATE runs only when the object is absent, so editing the SQL text below does not change a
    ''' database where the function already exists. That database keeps its old definition until the
    ''' function is dropped.
    ''' </summary>
    Sub Funkcje_SQL()
        Dim _SQL As String = ""
        Dim _Dt As DataTable = Nothing

        'Sprawdzenie - funkcja JK_Dostepne_TWR
        _Dt = JK_Bibliotekax_4.Module_JK_Tabele.Tabela_Select("*", "sys.objects",
                                                  "object_id = OBJECT_ID(N'[dbo].[JK_Dostepne_TWR]') AND type in (N'FN', N'IF', N'TF', N'FS', N'FT')", "", False, 0)
        ' sys.objects is filtered by the object name and by the function type codes (scalar,
        ' inline, table-valued and both CLR kinds). A function of any of these kinds with this
        ' name counts as present, and the CREATE is skipped.
        If _Dt.Rows.Count = 0 Then
            ' CREATE FUNCTION must be the first statement of its batch, so the text is sent alone
            ' through Tabela_WykonajPolecenie. @Data arrives as varchar and is converted inside
            ' with style 102 (yyyy.mm.dd).
            _SQL = "CREATE FUNCTION [dbo].[JK_Dostepne_TWR](@Data varchar(50), @Twr_ID int) " & vbCrLf
            _SQL &= "RETURNS TABLE " & vbCrLf
            _SQL &= "AS" & vbCrLf
            _SQL &= "RETURN " & vbCrLf
            _SQL &= "(" & vbCrLf
            _SQL &=
                "SELECT  CDN.Towary.Twr_TwrId as Twr_TwrId, Magazyny.Mag_MagId as Mag_MagId, CDN.Towary.Twr_Kod as Twr_Kod, CDN.TwrIlosci.TwI_Ilosc - CDN.TwrIlosci.TwI_Rezerwacje AS TwI_Dostepne, CDN.TwrIlosci.TwI_Ilosc as TwI_Ilosc, CDN.TwrIlosci.TwI_Braki as TwI_Braki, CDN.TwrIlosci.TwI_Rezerwacje as TwI_Rezerwacje, CDN.TwrIlosci.TwI_Zamowienia as TwI_Zamowienia, Magazyny.Mag_Symbol as Mag_Symbol" &
                vbCrLf
            ' OSTSTANY picks, per product and warehouse, the latest TwI_Data not later than @Data;
            ' joining back on product, warehouse and that date keeps the stock row valid at @Data.
            ' Example: rows dated day 1 (Ilosc 10, Rezerwacje 2) and day 5 (Ilosc 7, Rezerwacje
            ' 1), with @Data on day 6, keep only day 5. That gives TwI_Dostepne = 7 - 1 = 6.
            _SQL &=
                "FROM         CDN.TwrIlosci INNER JOIN (SELECT TwrIlosci_1.TwI_TwrId AS IDTOWARU, TwrIlosci_1.TwI_MagId AS MAGID, MAX(TwrIlosci_1.TwI_Data) AS OSTDATA FROM CDN.TwrIlosci AS TwrIlosci_1 INNER JOIN CDN.Magazyny AS Magazyny_1 ON Magazyny_1.Mag_MagId = TwrIlosci_1.TwI_MagId WHERE (TwrIlosci_1.TwI_Data <= CONVERT(DATETIME, @Data, 102)) GROUP BY TwrIlosci_1.TwI_TwrId, TwrIlosci_1.TwI_MagId) AS OSTSTANY ON OSTSTANY.IDTOWARU = CDN.TwrIlosci.TwI_TwrId AND OSTSTANY.OSTDATA = CDN.TwrIlosci.TwI_Data AND OSTSTANY.MAGID = CDN.TwrIlosci.TwI_MagId INNER JOIN CDN.Magazyny AS Magazyny ON Magazyny.Mag_MagId = CDN.TwrIlosci.TwI_MagId INNER JOIN CDN.Towary ON CDN.TwrIlosci.TwI_TwrId = CDN.Towary.Twr_TwrId" &
                vbCrLf
            ' The product filter applies after the per-warehouse grouping, so the result holds one
            ' row per warehouse of that product. The export sums these rows.
            _SQL &= "WHERE TwI_TwrId=@Twr_ID" & vbCrLf
            _SQL &= ")" & vbCrLf
            JK_Bibliotekax_4.Module_JK_Tabele.Tabela_WykonajPolecenie(_SQL, False, 0)
        End If
    End Sub

    ''' <summary>
    ''' Restores the schedule from the registry and arms the timers. The registry values are applied
    ''' while _load is still True, so the change events raised by assigning the controls are
    ''' ignored. _load is cleared just before the final timer and status setup.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        SS_Dolny.Visible = True
        SS_Gorny.Visible = True
        ' Only the initial licence state. Timer1_Tick may refresh it later through JK_Czy_Demo.
        demo = JK_Bibliotekax_4.Module_JK_Licencja._Czy_Wersja_Demo
        ' Rewrites "Parametry2" on every start with a value derived from the current time plus a
        ' fixed suffix, passed twice through JK_Kr.
        JK_Bibliotekax_4.JK_Rejestry.Rejestr_Zapisz("Parametry2",
                                                    JK_Bibliotekax_4.Module_JK_Funkcje.JK_Kr(
                                                        JK_Bibliotekax_4.Module_JK_Funkcje.JK_Kr(
                                                            Now.ToString & 12345, True, ""), True, ""), False)
        Me.Text = "Eksport Optima => ZENTRADA (CSV) [" & JK_Bibliotekax_4.Module_JK_Licencja._Licencja_Wersja & " ver." &
                  My.Application.Info.Version.ToString & "]"

        ' On the first run the interval defaults to 3600 seconds, one hour.
        If JK_Bibliotekax_4.JK_Rejestry.Rejestr_Czy_jest("Interwal", False) = False Then
            JK_Bibliotekax_4.JK_Rejestry.Rejestr_Zapisz("Interwal", "3600", False)
        End If
        ' Assigning Value raises ValueChanged, which returns early because _load is still True.
        ' The stored number must lie within the control's Minimum to Maximum range, or
        ' NumericUpDown throws on this assignment.
        NumericUpDown1.Value = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Interwal", False)
        ' Timer intervals are in milliseconds, so 3600 seconds gives 3,600,000 ms.
        Timer1.Interval = NumericUpDown1.Value * 1000
        __czas = NumericUpDown1.Value
        ' Enabled here and set again a few lines below to the checkbox state, once the Automat
        ' flag has been read.
        Timer1.Enabled = True

        ' CheckBox1_CheckedChanged stores Automat as 1 or 0, and only 1 checks the box. When the
        ' key is absent, the checkbox keeps its designer state.
        If JK_Bibliotekax_4.JK_Rejestry.Rejestr_Czy_jest("Automat", False) = True Then _
            Me.CheckBox1.Checked = IIf(JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Automat", False) = 1, True, False)
        _load = False
        ' Both timers follow the checkbox: Timer1 fires the export after the interval, and Timer2
        ' drives the displayed countdown.
        Timer1.Enabled = CheckBox1.Checked
        Timer2.Enabled = CheckBox1.Checked
        __czas = NumericUpDown1.Value
        TSL_Status.Visible = True
        ' __czas holds the full interval here, so with the default the status ends in "za 3600
        ' sekund.".
        TSL_Status.Text = "Status " & IIf(CheckBox1.Checked = True,
                                          " - Kojejny eksport za " & __czas & " sekund.",
                                          " - oczekiwanie na eksport wstrzymane")
    End Sub

    ''' <summary>
    ''' Turning auto-run on or off restarts the countdown from the full interval. It also persists
    ''' the choice as Automat 1 or 0, which Load reads back on the next start.
    ''' </summary>
    Private Sub CheckBox1_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles CheckBox1.CheckedChanged
        ' Ignored during Load, so restoring the checkbox from the registry neither writes it back
        ' nor enables the timers early.
        If _load = True Then Exit Sub

        Timer1.Enabled = CheckBox1.Checked
        Timer2.Enabled = CheckBox1.Checked
        JK_Bibliotekax_4.JK_Rejestry.Rejestr_Zapisz("Automat", IIf(CheckBox1.Checked = True, 1, 0), False)
        __czas = NumericUpDown1.Value
        TSL_Status.Visible = True
        TSL_Status.Text = "Status " & IIf(CheckBox1.Checked = True,
                                          " - Kojejny eksport za " & __czas & " sekund.",
                                          " - oczekiwanie na eksport wstrzymane")

    End Sub

    ''' <summary>
    ''' Applies a new interval at once and persists it as Interwal. __czas is reset to the new
    ''' value, so the displayed countdown starts over.
    ''' </summary>
    Private Sub NumericUpDown1_ValueChanged(sender As System.Object, e As System.EventArgs) Handles NumericUpDown1.ValueChanged
        If _load = True Then Exit Sub

        ' For example, 600 in the control gives an interval of 600,000 ms.
        Timer1.Interval = NumericUpDown1.Value * 1000
        __czas = NumericUpDown1.Value
        JK_Bibliotekax_4.JK_Rejestry.Rejestr_Zapisz("Interwal", NumericUpDown1.Value.ToString, False)
    End Sub

    ''' <summary>
    ''' A manual run reuses Timer1_Tick, so it passes the same demo check and afterwards re-arms
    ''' both timers from CheckBox1. When auto-run is on, a manual run also restarts the countdown.
    ''' </summary>
    Private Sub Button1_Click(sender As System.Object, e As System.EventArgs) Handles Button1.Click
        Timer1_Tick(sender, e)
    End Sub

    ''' <summary>
    ''' Only a display countdown: it shows the current __czas and then decrements it. It never
    ''' starts an export; that is Timer1's job, and the two timers are enabled and disabled
    ''' together.
    ''' </summary>
    Private Sub Timer2_Tick(sender As System.Object, e As System.EventArgs) Handles Timer2.Tick
        TSL_Status.Visible = True
        TSL_Status.Text = "Status " & IIf(CheckBox1.Checked = True,
                                          " - Kojejny eksport za " & __czas & " sekund.",
                                          " - oczekiwanie na eksport wstrzymane")
        ' Decremented after display, so the first tick after a reset still shows the full
        ' interval.
        __czas -= 1
    End Sub

    ''' <summary>
    ''' Runs one export cycle: stop both timers, check the licence, run Eksportuj_Dane, then re-arm
    ''' the timers according to CheckBox1. Button1 also calls it directly.
    ''' </summary>
    Private Sub Timer1_Tick(sender As System.Object, e As System.EventArgs) Handles Timer1.Tick
        ' Kept so that a run blocked by the demo check can restore the status text unchanged.
        Dim _status As String = TSL_Status.Text
        Me.Refresh()
        ' Both timers are stopped for the whole run. The run calls DoEvents many times, and a
        ' pending Tick would otherwise start a second export inside the first. For the same reason
        ' Button1 is disabled while the export below runs.
        Timer1.Enabled = False
        Timer2.Enabled = False

        'jeżeli wersja demo
        If demo Then
            ' Refreshed from JK_Czy_Demo on each run while still in demo. Once it returns False,
            ' later runs skip this block.
            demo = JK_Bibliotekax_4.Module_JK_Licencja.JK_Czy_Demo
            If demo Then
                TSL_Status.Text = _status
                ' Unchecking the box raises CheckedChanged with _load already False. That handler
                ' writes Automat = 0 to the registry, so auto-run also stays off on the next
                ' start.
                CheckBox1.Checked = False
                Timer1.Enabled = CheckBox1.Checked
                Timer2.Enabled = CheckBox1.Checked
                Exit Sub
            End If
        End If

        If Not demo Then
            Timer1.Enabled = False
            Timer2.Enabled = False
            Button1.Enabled = False
            ' Finally re-enables Button1 even when Eksportuj_Dane throws. The exception still
            ' leaves Timer1_Tick, skipping the timer re-arming below.
            Try
                Eksportuj_Dane()
            Finally
                Button1.Enabled = True
            End Try
        End If

        ' Re-arming after the export means the next scheduled run comes one full interval after
        ' this run finishes, not after it started.
        Timer1.Enabled = Me.CheckBox1.Checked
        Timer2.Enabled = Me.CheckBox1.Checked
        If CheckBox1.Checked Then __czas = NumericUpDown1.Value
        TSL_Status.Visible = True
        TSL_Status.Text = "Status " & IIf(CheckBox1.Checked = True,
                                          " - Kojejny eksport za " & __czas & " sekund.",
                                          " - oczekiwanie na eksport wstrzymane")
    End Sub

    ''' <summary>
    ''' Builds the export query, writes Cennik.csv with one line per kept row, uploads photos per
    ''' row and finally uploads the CSV. Each step is reported three ways: tray balloon, log file
    ''' and Form_Status_Dodaj_Opis. Wynik starts as success and is overwritten by the first error.
    ''' It is never reset, so later completion messages in the same run carry that error text.
    ''' </summary>
    Private Sub Eksportuj_Dane()
        Dim _Nazwa As String = "Cennik"

        ' The temporary folder comes from the "Folder tymczasowy plików eksportu" parameter; both
        ' the log and the CSV are created in it.
        Dim _katalog As String =
                JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Folder tymczasowy plików eksportu", False)
        If InStrRev(_katalog, "\", -1) <> 1 Then _katalog &= "\"
        ' Each run gets its own log file, LOG_Cennik_ followed by the start time as
        ' yyyyMMdd_HHmmss. Runs therefore keep separate logs unless two start within the same
        ' second.
        Dim _Plik_LOG As IO.TextWriter = New IO.StreamWriter(
            _katalog & "LOG_" & _Nazwa & "_" & Format(Now(), "yyyyMMdd_HHmmss") & ".csv")

        Me.Refresh()

        ' Balloon timeouts are in milliseconds: 1500 for progress messages and 150000 for error
        ' messages in the Catch blocks.
        NotifyIcon1.ShowBalloonTip(1500, Me.Text, "Rozpoczynam eksport cennika...", ToolTipIcon.Info)
        _Plik_LOG.WriteLine(Format(Now(), "yyyy-MM-dd HH:mm:ss") & " ; " & "Rozpoczynam eksport cennika...")
        JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("Rozpoczynam eksport cennika...", False, "", False, False)

        TSL_Status.Text = "Eksportuję ..."
        TSL_Status.Visible = True
        ' Timer1 is already off when this is called from Timer1_Tick; this line keeps it off for
        ' any other caller.
        Timer1.Enabled = False


        ' True for every setting except "1", and True selects the links branch (DaneBinarneLinki).
        ' Only "1" selects the attribute branch in the Else below.
        Dim foto_linki As Boolean = IIf(JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj(
            "Foto z atrybutow - 1 lub z linkow - 2", False).ToString.Trim = "1", False, True)
        '--------------------------------------------------------------------------------------
        Dim SQLk As String
        ' The select list starts with *, so every column of the joined tables stays available in
        ' each row next to the computed columns below. That includes Twr_TwrID, Twr_Kod and
        ' Twr_Typ, which the loop reads.
        SQLk = " * , "
        ' Each parameter value is pasted in as "(<expression>) as [<name>],", so it must be a
        ' valid SQL expression or scalar subquery over the joined tables. With the default for
        ' nazwa_produktu this gives "(substring(TwrJ_NazwaHTML,1,50)) as [nazwa_produktu],". The
        ' bracketed alias is the name the CSV loop reads with rw(...), so the two must match.
        SQLk = SQLk & "(" & JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("portal_krajowy", False).ToString & ") as [portal_krajowy],"
        SQLk = SQLk & "(" & JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("nazwa_produktu", False).ToString & ") as [nazwa_produktu],"
        SQLk = SQLk & "(" & JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("krotki_opis_produktu", False).ToString & ") as [krotki_opis_produktu],"
        SQLk = SQLk & "(" & JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("pelen_opis_produktu", False).ToString & ") as [pelen_opis_produktu],"
        SQLk = SQLk & "(" & JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("marka", False).ToString & ") as [marka],"
        SQLk = SQLk & "(" & JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("numer_produktu", False).ToString & ") as [numer_produktu],"
        SQLk = SQLk & "(" & JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("waluta", False).ToString & ") as [waluta],"
        SQLk = SQLk & "(" & JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("stawka_podatku", False).ToString & ") as [stawka_podatku],"
        SQLk = SQLk & "(" & JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("cena_netto_za_sztuke", False).ToString & ") as [cena_netto_za_sztuke],"
        SQLk = SQLk & "(" & JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("cena_od_ilosci_ilosc1", False).ToString & ") as [cena_od_ilosci_ilosc1],"
        SQLk = SQLk & "(" & JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("cena_od_ilosci_cena1", False).ToString & ") as [cena_od_ilosci_cena1],"
        SQLk = SQLk & "(" & JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("cena_od_ilosci_ilosc2", False).ToString & ") as [cena_od_ilosci_ilosc2],"
        SQLk = SQLk & "(" & JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("cena_od_ilosci_cena2", False).ToString & ") as [cena_od_ilosci_cena2],"
        SQLk = SQLk & "(" & JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("cena_od_ilosci_ilosc3", False).ToString & ") as [cena_od_ilosci_ilosc3],"
        SQLk = SQLk & "(" & JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("cena_od_ilosci_cena3", False).ToString & ") as [cena_od_ilosci_cena3],"
        SQLk = SQLk & "(" & JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("ilosc_sztuk_w_opakowaniu", False).ToString & ") as [ilosc_sztuk_w_opakowaniu],"
        SQLk = SQLk & "(" & JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("czas_dostawy", False).ToString & ") as [czas_dostawy],"
        SQLk = SQLk & "(" & JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("aktywny_do", False).ToString & ") as [aktywny_do],"
        SQLk = SQLk & "(" & JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("waga", False).ToString & ") as [waga],"
        SQLk = SQLk & "(" & JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("oferta_specjalna", False).ToString & ") as [oferta_specjalna],"
        SQLk = SQLk & "(" & JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("shop_grupa_produktowID1", False).ToString & ") as [shop_grupa_produktowID1],"
        SQLk = SQLk & "(" & JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("shop_grupa_produktowID2", False).ToString & ") as [shop_grupa_produktowID2],"
        SQLk = SQLk & "(" & JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("shop_grupa_produktowID3", False).ToString & ") as [shop_grupa_produktowID3],"
        SQLk = SQLk & "(" & JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("isTradeSafe", False).ToString & ") as [isTradeSafe],"
        SQLk = SQLk & "(" & JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("sugerowana_cena_odsprzedazy", False).ToString & ") as [sugerowana_cena_odsprzedazy],"
        SQLk = SQLk & "(" & JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("minimalny_zakup_opakowan", False).ToString & ") as [minimalny_zakup_opakowan],"
        ' Unlike the other columns, this one is fixed and needs dbo.JK_Dostepne_TWR, which
        ' Funkcje_SQL creates at startup. As a scalar subquery it must give one row per product,
        ' so the function's rows, one per warehouse, are summed. With no rows the column is NULL,
        ' because isnull applies only inside returned rows.
        SQLk = SQLk & "(SELECT sum(isnull(twi_dostepne,0)) FROM [dbo].[JK_Dostepne_TWR] (getdate(), Twr_TwrID)) as [dostepna_ilosc_opakowan],"
        ' Last expression of the list, hence no trailing comma. A column added after it needs a
        ' comma here.
        SQLk = SQLk & "(" & JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("kod_kreskowy_ean", False).ToString & ") as [kod_kreskowy_ean]"
        '--------------------------------------------------------------------------------------
        Dim SQLz As String
        ' Joins products shared with the e-shop to their per-language descriptions. The RIGHT
        ' OUTER JOIN would keep language rows without an e-shop record, but the WHERE conditions
        ' on Twes_Udostepnij and Twes_ESklepId are not true for their NULLs. Only products present
        ' in the chosen e-shop remain, once per matching language row.
        SQLz =
            "CDN.TwrESklep INNER JOIN CDN.Towary ON CDN.TwrESklep.Twes_TwrID = CDN.Towary.Twr_TwrId RIGHT OUTER JOIN CDN.TwrJezykObcy ON CDN.TwrESklep.Twes_TwrID = CDN.TwrJezykObcy.TwrJ_TwrID AND  CDN.TwrESklep.Twes_ESklepId = CDN.TwrJezykObcy.TwrJ_eSklepID"

        Dim SQLw As String
        ' Only products marked as shared (Twes_Udostepnij = 1) in the e-shop given by ESklepId.
        ' With the default "1" this reads Twes_ESklepId = 1.
        SQLw = "  (CDN.TwrESklep.Twes_Udostepnij = 1) AND (CDN.TwrESklep.Twes_ESklepId = " &
               JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("ESklepId", False).ToString & ")"
        ' Example: the default "1,3,5" appends "and TwrJ_JezykID in (1,3,5)". A product described
        ' in all three languages then yields three rows, with portal_krajowy PL, DE and FR.
        SQLw = SQLw & " and TwrJ_JezykID in (" & JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj(
            "języki (ID) do importu oddzielone przecinkiem", False).ToString.Trim & ") "

        ' One query returns every exported row. The photo queries run later, per product, inside
        ' the loop.
        Dim dtK As DataTable = JK_Bibliotekax_4.Module_JK_Tabele.Tabela_Select(SQLk, SQLz, SQLw, "", False, 0)


        Me.Refresh()
        Dim Wynik As String
        ' With no rows, no CSV or photo is written or uploaded and only the no-data message is
        ' logged. A Cennik.csv from an earlier run stays in the folder unchanged.
        If dtK.Rows.Count > 0 Then
            Wynik = "Eksport przebiegł pomyślnie."

            Dim _Plik As IO.TextWriter = Nothing
            Try
                ' Overwrites Cennik.csv (append False) in Windows code page 1250, so Polish
                ' characters in names and descriptions are stored as single bytes of that code
                ' page.
                _Plik = New IO.StreamWriter(_katalog & _Nazwa & ".csv", False,
                                                                 System.Text.Encoding.GetEncoding(1250))
                ' Header of 31 semicolon-separated columns. The line built below writes the same
                ' 31 fields in the same order, with the photo columns zdjecie, zdjecie2 and
                ' zdjecie3 at positions 7, 29 and 30. A column change has to be made in both
                ' places.
                _Plik.WriteLine(
                    "portal_krajowy;nazwa_produktu;krotki_opis_produktu;pelen_opis_produktu;marka;numer_produktu;zdjecie;waluta;stawka_podatku;cena_netto_za_sztuke;cena_od_ilosci_ilosc1;cena_od_ilosci_cena1;cena_od_ilosci_ilosc2;cena_od_ilosci_cena2;cena_od_ilosci_ilosc3;cena_od_ilosci_cena3;ilosc_sztuk_w_opakowaniu;czas_dostawy;aktywny_do;waga;oferta_specjalna;shop_grupa_produktowID1;shop_grupa_produktowID2;shop_grupa_produktowID3;isTradeSafe;sugerowana_cena_odsprzedazy;minimalny_zakup_opakowan;dostepna_ilosc_opakowan;zdjecie2;zdjecie3;kod_kreskowy_ean")
                'zdjecie
                Dim _cpy_foto As String
                ' One pass per query row. The type filter decides only whether the row gets its
                ' own CSV line. Zestawy_Towaru runs after it for every row with the same open CSV
                ' and log writers, so lines it writes follow the product's own line.
                For Each rw As DataRow In dtK.Rows
                    ' Keeps the row when the option is "TAK" (after Trim and ToUpper) and Twr_Typ
                    ' is 1, or whenever the option is anything else. VB's And and Or evaluate both
                    ' sides, so Twr_Typ is read from every row, and the option is read twice per
                    ' row.
                    If (JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj(
                        "Eksportuj tylko towary oraz zestawy z usług <Tak/Nie>", False).ToString.Trim.ToUpper = "TAK" And
                        rw.Item("Twr_Typ") = 1) Or
                       (JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj(
                           "Eksportuj tylko towary oraz zestawy z usług <Tak/Nie>", False).ToString.Trim.ToUpper <> "TAK") Then

                        TSL_Status.Text = "Eksportuję towar " & rw("Twr_Kod")
                        NotifyIcon1.ShowBalloonTip(1500, Me.Text,
                                                   "Rozpoczynam eksport danych..." & vbNewLine & vbNewLine &
                                                   "Eksportuję towar " & rw("Twr_Kod"), ToolTipIcon.Info)
                        _Plik_LOG.WriteLine(Format(Now(), "yyyy-MM-dd HH:mm:ss") & " ; " & "Eksportuję towar " &
                                           rw("Twr_Kod"))
                        JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis(
                            "Eksportuję towar " & rw("Twr_Kod"), False, "", False, False)
                        ' DoEvents keeps the status strip, the balloons and the form responsive
                        ' during the long loop.
                        My.Application.DoEvents()


                        '----------------------------------
                        _cpy_foto = ""

                        ' Values are concatenated as returned. VB string concatenation turns a
                        ' DBNull into an empty string, so a NULL column gives an empty field.
                        _cpy_foto = _cpy_foto & rw("portal_krajowy") & ";"
                        ' Only the three free-text description columns go through Pole_CSV; the
                        ' other fields, including marka, are written as returned.
                        _cpy_foto = _cpy_foto & Pole_CSV(rw("nazwa_produktu")) & ";"
                        _cpy_foto = _cpy_foto & Pole_CSV(rw("krotki_opis_produktu")) & ";"
                        _cpy_foto = _cpy_foto & Pole_CSV(rw("pelen_opis_produktu")) & ";"
                        _cpy_foto = _cpy_foto & rw("marka") & ";"
                        _cpy_foto = _cpy_foto & rw("numer_produktu") & ";"
                        ' Placeholder for the first photo URL. The photo loop replaces it, and a
                        ' placeholder still left is blanked before the line is written.
                        _cpy_foto = _cpy_foto & "(zdjecie)" & ";"
                        _cpy_foto = _cpy_foto & rw("waluta") & ";"
                        _cpy_foto = _cpy_foto & rw("stawka_podatku") & ";"
                        _cpy_foto = _cpy_foto & rw("cena_netto_za_sztuke") & ";"
                        _cpy_foto = _cpy_foto & rw("cena_od_ilosci_ilosc1") & ";"
                        _cpy_foto = _cpy_foto & rw("cena_od_ilosci_cena1") & ";"
                        _cpy_foto = _cpy_foto & rw("cena_od_ilosci_ilosc2") & ";"
                        _cpy_foto = _cpy_foto & rw("cena_od_ilosci_cena2") & ";"
                        _cpy_foto = _cpy_foto & rw("cena_od_ilosci_ilosc3") & ";"
                        _cpy_foto = _cpy_foto & rw("cena_od_ilosci_cena3") & ";"
                        _cpy_foto = _cpy_foto & rw("ilosc_sztuk_w_opakowaniu") & ";"
                        _cpy_foto = _cpy_foto & rw("czas_dostawy") & ";"
                        _cpy_foto = _cpy_foto & rw("aktywny_do") & ";"
                        _cpy_foto = _cpy_foto & rw("waga") & ";"
                        _cpy_foto = _cpy_foto & rw("oferta_specjalna") & ";"
                        _cpy_foto = _cpy_foto & rw("shop_grupa_produktowID1") & ";"
                        _cpy_foto = _cpy_foto & rw("shop_grupa_produktowID2") & ";"
                        _cpy_foto = _cpy_foto & rw("shop_grupa_produktowID3") & ";"
                        _cpy_foto = _cpy_foto & rw("isTradeSafe") & ";"
                        _cpy_foto = _cpy_foto & rw("sugerowana_cena_odsprzedazy") & ";"
                        _cpy_foto = _cpy_foto & rw("minimalny_zakup_opakowan") & ";"
                        _cpy_foto = _cpy_foto & rw("dostepna_ilosc_opakowan") & ";"
                        _cpy_foto = _cpy_foto & "(zdjecie2);"
                        _cpy_foto = _cpy_foto & "(zdjecie3);"
                        ' Last field, so no trailing semicolon.
                        _cpy_foto = _cpy_foto & rw("kod_kreskowy_ean")
                        ' Both branches upload up to three images named <Twr_Kod>_1.jpg, _2.jpg
                        ' and _3.jpg. They differ only in where the bytes come from.
                        If foto_linki Then
                            Try
                                TSL_Status.Text = "Eksportuję zdjęcia towaru (Linki)" & rw("Twr_Kod")
                                ' Link rows for this product, ordered by DBL_Lp, so the first
                                ' three links become photos 1 to 3. The RIGHT OUTER JOIN keeps
                                ' links whose file is not stored in the database; for those
                                ' DAB_Wartosc is NULL and DBL_Sciezka holds the file path.
                                Dim _dt_2 As DataTable = JK_Bibliotekax_4.Module_JK_Tabele.Tabela_Select(
                                    "CDN.DaneBinarneLinki.DBL_WBazie, CDN.DaneBinarneLinki.DBL_NazwaPliku, CDN.DaneBinarneLinki.DBL_Sciezka, CDN.DaneBinarne.DAB_Wartosc",
                                    "CDN.DaneBinarne RIGHT OUTER JOIN CDN.DaneBinarneLinki ON CDN.DaneBinarne.DAB_DABID = CDN.DaneBinarneLinki.DBL_DabId",
                                    "(CDN.DaneBinarneLinki.DBL_TwrID = " & rw("Twr_TwrID") & ")", "DBL_Lp", False, 0)

                                ' Index k picks the photo slot in the Select Case below: 0, 1 and
                                ' 2 map to _1, _2 and _3.jpg and to the columns zdjecie, zdjecie2
                                ' and zdjecie3.
                                For k As Integer = 0 To JK_Bibliotekax_4.Module_JK_Funkcje.JK_MIN(_dt_2.Rows.Count - 1, 2)
                                    NotifyIcon1.ShowBalloonTip(1500, Me.Text,
                                                               "Rozpoczynam eksport zdjęcia towaru (Linki) ..." &
                                                               vbNewLine & vbNewLine &
                                                               "Eksportuję zdjęcia towaru (Linki) " & rw("Twr_Kod") &
                                                               " => " & _dt_2.Rows.Item(k).Item("DBL_NazwaPliku").ToString,
                                                               ToolTipIcon.Info)
                                    _Plik_LOG.WriteLine(
                                        Format(Now(), "yyyy-MM-dd HH:mm:ss") & " ; " &
                                        "Eksportuję zdjęcia towaru (Linki) " &
                                        rw("Twr_Kod") &
                                        " => " & _dt_2.Rows.Item(k).Item("DBL_NazwaPliku").ToString)
                                    JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis(
                                        "Eksportuję zdjęcia towaru (Linki) " &
                                        rw("Twr_Kod") &
                                        " => " & _dt_2.Rows.Item(k).Item("DBL_NazwaPliku").ToString, False, "", False, False)
                                    My.Application.DoEvents()


                                    Dim plik_cpy As String = ""
                                    Dim plik_Http As String = ""
                                    ' Example: product code ABC at k = 1 uploads to the FTP
                                    ' address, the FTP directory and "ABC_2.jpg". The HTTP
                                    ' address, the HTTP directory and "ABC_2.jpg" replace
                                    ' (zdjecie2). The target name comes from the code and slot,
                                    ' not from the original file name.
                                    Select Case k
                                        Case 0
                                            plik_cpy =
                                                JK_Bibliotekax_4.Module_JK_Funkcje.JK_LastChar(
                                                    JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj(
                                                        "Adres FTP zdjęcia", False), "/") &
                                                JK_Bibliotekax_4.Module_JK_Funkcje.JK_LastChar(
                                                    JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj(
                                                        "Katalog FTP zdjęcia", False), "/") &
                                                rw("Twr_Kod") &
                                                "_1.jpg"
                                            plik_Http =
                                                JK_Bibliotekax_4.Module_JK_Funkcje.JK_LastChar(
                                                    JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj(
                                                        "Adres HTTP zdjęcia", False), "/") &
                                                JK_Bibliotekax_4.Module_JK_Funkcje.JK_LastChar(
                                                    JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj(
                                                        "Katalog HTTP zdjęcia", False), "/") &
                                                rw("Twr_Kod") &
                                                "_1.jpg"
                                            _cpy_foto = _cpy_foto.Replace("(zdjecie)", plik_Http)
                                        Case 1
                                            plik_cpy =
                                                JK_Bibliotekax_4.Module_JK_Funkcje.JK_LastChar(
                                                    JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj(
                                                        "Adres FTP zdjęcia", False), "/") &
                                                JK_Bibliotekax_4.Module_JK_Funkcje.JK_LastChar(
                                                    JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj(
                                                        "Katalog FTP zdjęcia", False), "/") &
                                                rw("Twr_Kod") &
                                                "_2.jpg"
                                            plik_Http =
                                                JK_Bibliotekax_4.Module_JK_Funkcje.JK_LastChar(
                                                    JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj(
                                                        "Adres HTTP zdjęcia", False), "/") &
                                                JK_Bibliotekax_4.Module_JK_Funkcje.JK_LastChar(
                                                    JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj(
                                                        "Katalog HTTP zdjęcia", False), "/") &
                                                rw("Twr_Kod") &
                                                "_2.jpg"
                                            _cpy_foto = _cpy_foto.Replace("(zdjecie2)", plik_Http)
                                        Case 2
                                            plik_cpy =
                                                JK_Bibliotekax_4.Module_JK_Funkcje.JK_LastChar(
                                                    JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj(
                                                        "Adres FTP zdjęcia", False), "/") &
                                                JK_Bibliotekax_4.Module_JK_Funkcje.JK_LastChar(
                                                    JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj(
                                                        "Katalog FTP zdjęcia", False), "/") &
                                                rw("Twr_Kod") &
                                                "_3.jpg"
                                            plik_Http =
                                                JK_Bibliotekax_4.Module_JK_Funkcje.JK_LastChar(
                                                    JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj(
                                                        "Adres HTTP zdjęcia", False), "/") &
                                                JK_Bibliotekax_4.Module_JK_Funkcje.JK_LastChar(
                                                    JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj(
                                                        "Katalog HTTP zdjęcia", False), "/") &
                                                rw("Twr_Kod") &
                                                "_3.jpg"
                                            _cpy_foto = _cpy_foto.Replace("(zdjecie3)", plik_Http)
                                    End Select
                                    ' Get the object used to communicate with the server.
                                    Dim _Request As System.Net.FtpWebRequest =
                                            CType(System.Net.WebRequest.Create(plik_cpy), System.Net.FtpWebRequest)
                                    ' Credentials come from the photo FTP parameters and are read
                                    ' again for every image.
                                    _Request.Credentials =
                                        New System.Net.NetworkCredential(
                                            JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj(
                                                "Użytkownik FTP zdjęcia", False).ToString,
                                            JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj(
                                                "Hasło FTP zdjęcia", False).ToString)
                                    _Request.Method = System.Net.WebRequestMethods.Ftp.UploadFile
                                    ' FtpWebRequest.Timeout is in milliseconds, so this is 10
                                    ' seconds. A timeout raises an exception that ends this
                                    ' product's photos through the Catch below.
                                    _Request.Timeout = 10000
                                    ' Nothing bypasses any default proxy, so the request connects
                                    ' to the server directly.
                                    _Request.Proxy = Nothing
                                    ' "TAK" (ToUpper, no Trim) requests active mode by turning
                                    ' passive off. Every other value, including an empty one,
                                    ' keeps passive mode.
                                    _Request.UsePassive =
                                        IIf(JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj(
                                            "FTP zdjęcia active <Tak/Nie>", False).ToString.ToUpper = "TAK", False,
                                            True)
                                    Dim fileContents As Byte()
                                    ' With DBL_WBazie = 1 the bytes come from DAB_Wartosc in the
                                    ' database. Otherwise the file at DBL_Sciezka is read from
                                    ' disk or network.
                                    If _dt_2.Rows.Item(k).Item("DBL_WBazie") = 1 Then
                                        fileContents = CType(_dt_2.Rows.Item(k)("DAB_Wartosc"), Byte())
                                    Else
                                        fileContents _
                                            = System.IO.File.ReadAllBytes(_dt_2.Rows.Item(k).Item("DBL_Sciezka").ToString)
                                    End If

                                    'przekazanie pliku na serwer
                                    Dim _Requestream As System.IO.Stream = _Request.GetRequestStream
                                    ' The upload consists of the bytes written to the request
                                    ' stream. The stream is closed and disposed before the next
                                    ' image is sent.
                                    _Requestream.Write(fileContents, 0, fileContents.Length)
                                    _Requestream.Close()
                                    _Requestream.Dispose()

                                    NotifyIcon1.ShowBalloonTip(1500, Me.Text,
                                                               "Zakończono eksport zdjęcia towaru (Linki)." &
                                                               vbNewLine & vbNewLine & Wynik, ToolTipIcon.Info)
                                    _Plik_LOG.WriteLine(
                                        Format(Now(), "yyyy-MM-dd HH:mm:ss") & " ; " &
                                        "Zakończono eksport zdjęcia towaru (Linki)." & Wynik)
                                    JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis(
                                        "Zakończono eksport zdjęcia towaru (Linki)." & Wynik, False, "", False, False)
                                    My.Application.DoEvents()
                                Next
                            Catch ex As Exception
                                ' A failure on any image stops only the remaining images of this
                                ' product. The CSV line is still written and the loop continues
                                ' with the next product. Wynik keeps this error text for the rest
                                ' of the run.
                                Wynik = "Eksport z błędami!" & vbNewLine & ex.Message
                                NotifyIcon1.ShowBalloonTip(150000, Me.Text,
                                                           "Zakończono eksport zdjęcia towaru (Linki)." &
                                                           vbNewLine & vbNewLine & Wynik, ToolTipIcon.Info)
                                _Plik_LOG.WriteLine(
                                    Format(Now(), "yyyy-MM-dd HH:mm:ss") & " ; " & "Zakończono eksport zdjęcia towaru (Linki)." & Wynik)
                                JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis(
                                    "#CZakończono eksport zdjęcia towaru (Linki)." & Wynik, False, "", False, False)
                            End Try

                        Else
                            ' Attribute branch: every photo comes from the database, so no file
                            ' path is read.
                            Try
                                TSL_Status.Text = "Eksportuję zdjęcia towaru (Atrybuty)" & rw("Twr_Kod")
                                ' Binary attribute values of this product whose definition code
                                ' equals the "Kod atrybutu FOTO" parameter (default FOTO). The
                                ' ordering argument is empty here, unlike "DBL_Lp" in the links
                                ' branch, so the server's row order decides which attributes
                                ' become photos 1, 2 and 3.
                                Dim _dt_2 As DataTable = JK_Bibliotekax_4.Module_JK_Tabele.Tabela_Select(
                                    "DAB_Wartosc, DAB_NazwaPliku",
                                    "CDN.TwrAtrybuty INNER JOIN CDN.DaneBinarne ON CDN.TwrAtrybuty.TwA_DABID = CDN.DaneBinarne.DAB_DABID INNER JOIN CDN.DefAtrybuty ON CDN.TwrAtrybuty.TwA_DeAId = CDN.DefAtrybuty.DeA_DeAId",
                                    "(CDN.TwrAtrybuty.TwA_TwrId = " & rw("Twr_TwrID") &
                                    ") AND (CDN.DefAtrybuty.DeA_Kod = '" &
                                    JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Kod atrybutu FOTO", False).ToString.ToUpper.Trim.Replace("'", "''") &
                                    "')", "", False, 0
                                    )
                                ' Same slot mapping as in the links branch.
                                For k As Integer = 0 To JK_Bibliotekax_4.Module_JK_Funkcje.JK_MIN(_dt_2.Rows.Count - 1, 2)
                                    NotifyIcon1.ShowBalloonTip(1500, Me.Text,
                                                               "Rozpoczynam eksport zdjęcia towaru (Atrybuty) ..." &
                                                               vbNewLine & vbNewLine &
                                                               "Eksportuję zdjęcia towaru (Atrybuty) " & rw("Twr_Kod") &
                                                               " => " & _dt_2.Rows.Item(k).Item("DAB_NazwaPliku").ToString,
                                                               ToolTipIcon.Info)
                                    _Plik_LOG.WriteLine(
                                        Format(Now(), "yyyy-MM-dd HH:mm:ss") & " ; " &
                                        "Eksportuję zdjęcia towaru (Atrybuty) " &
                                        rw("Twr_Kod") &
                                        " => " & _dt_2.Rows.Item(k).Item("DAB_NazwaPliku").ToString)
                                    JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis(
                                        "Eksportuję zdjęcia towaru (Atrybuty) " &
                                        rw("Twr_Kod") &
                                        " => " & _dt_2.Rows.Item(k).Item("DAB_NazwaPliku").ToString, False, "", False, False)
                                    My.Application.DoEvents()


                                    Dim plik_cpy As String = ""
                                    Dim plik_Http As String = ""
                                    Select Case k
                                        Case 0
                                            plik_cpy =
                                                JK_Bibliotekax_4.Module_JK_Funkcje.JK_LastChar(
                                                    JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj(
                                                        "Adres FTP zdjęcia", False), "/") &
                                                JK_Bibliotekax_4.Module_JK_Funkcje.JK_LastChar(
                                                    JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj(
                                                        "Katalog FTP zdjęcia", False), "/") &
                                                rw("Twr_Kod") &
                                                "_1.jpg"
                                            plik_Http =
                                                JK_Bibliotekax_4.Module_JK_Funkcje.JK_LastChar(
                                                    JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj(
                                                        "Adres HTTP zdjęcia", False), "/") &
                                                JK_Bibliotekax_4.Module_JK_Funkcje.JK_LastChar(
                                                    JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj(
                                                        "Katalog HTTP zdjęcia", False), "/") &
                                                rw("Twr_Kod") &
                                                "_1.jpg"
                                            _cpy_foto = _cpy_foto.Replace("(zdjecie)", plik_Http)
                                        Case 1
                                            plik_cpy =
                                                JK_Bibliotekax_4.Module_JK_Funkcje.JK_LastChar(
                                                    JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj(
                                                        "Adres FTP zdjęcia", False), "/") &
                                                JK_Bibliotekax_4.Module_JK_Funkcje.JK_LastChar(
                                                    JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj(
                                                        "Katalog FTP zdjęcia", False), "/") &
                                                rw("Twr_Kod") &
                                                "_2.jpg"
                                            plik_Http =
                                                JK_Bibliotekax_4.Module_JK_Funkcje.JK_LastChar(
                                                    JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj(
                                                        "Adres HTTP zdjęcia", False), "/") &
                                                JK_Bibliotekax_4.Module_JK_Funkcje.JK_LastChar(
                                                    JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj(
                                                        "Katalog HTTP zdjęcia", False), "/") &
                                                rw("Twr_Kod") &
                                                "_2.jpg"
                                            _cpy_foto = _cpy_foto.Replace("(zdjecie2)", plik_Http)
                                        Case 2
                                            plik_cpy =
                                                JK_Bibliotekax_4.Module_JK_Funkcje.JK_LastChar(
                                                    JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj(
                                                        "Adres FTP zdjęcia", False), "/") &
                                                JK_Bibliotekax_4.Module_JK_Funkcje.JK_LastChar(
                                                    JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj(
                                                        "Katalog FTP zdjęcia", False), "/") &
                                                rw("Twr_Kod") &
                                                "_3.jpg"
                                            plik_Http =
                                                JK_Bibliotekax_4.Module_JK_Funkcje.JK_LastChar(
                                                    JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj(
                                                        "Adres HTTP zdjęcia", False), "/") &
                                                JK_Bibliotekax_4.Module_JK_Funkcje.JK_LastChar(
                                                    JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj(
                                                        "Katalog HTTP zdjęcia", False), "/") &
                                                rw("Twr_Kod") &
                                                "_3.jpg"
                                            _cpy_foto = _cpy_foto.Replace("(zdjecie3)", plik_Http)
                                    End Select
                                    ' Get the object used to communicate with the server.
                                    Dim _Request As System.Net.FtpWebRequest =
                                            CType(System.Net.WebRequest.Create(plik_cpy), System.Net.FtpWebRequest)
                                    _Request.Credentials =
                                        New System.Net.NetworkCredential(
                                            JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj(
                                                "Użytkownik FTP zdjęcia", False).ToString,
                                            JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj(
                                                "Hasło FTP zdjęcia", False).ToString)
                                    _Request.Method = System.Net.WebRequestMethods.Ftp.UploadFile
                                    _Request.Timeout = 10000
                                    _Request.Proxy = Nothing
                                    _Request.UsePassive =
                                        IIf(JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj(
                                            "FTP zdjęcia active <Tak/Nie>", False).ToString.ToUpper = "TAK", False,
                                            True)
                                    ' Cast straight to a byte array. The inner join to
                                    ' CDN.DaneBinarne means each row here has a binary record.
                                    Dim fileContents As Byte() = CType(_dt_2.Rows.Item(k)("DAB_Wartosc"), Byte())
                                    'przekazanie pliku na serwer
                                    Dim _Requestream As System.IO.Stream = _Request.GetRequestStream
                                    _Requestream.Write(fileContents, 0, fileContents.Length)
                                    _Requestream.Close()
                                    _Requestream.Dispose()

                                    NotifyIcon1.ShowBalloonTip(1500, Me.Text,
                                                               "Zakończono eksport zdjęcia towaru (Atrybuty)." &
                                                               vbNewLine & vbNewLine & Wynik, ToolTipIcon.Info)
                                    _Plik_LOG.WriteLine(
                                        Format(Now(), "yyyy-MM-dd HH:mm:ss") & " ; " &
                                        "Zakończono eksport zdjęcia towaru (Atrybuty)." & Wynik)
                                    JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis(
                                        "Zakończono eksport zdjęcia towaru (Atrybuty)." & Wynik, False, "", False, False)
                                    My.Application.DoEvents()
                                Next
                            Catch ex As Exception
                                ' Same handling as the links branch: the product's CSV line is
                                ' still written after an image error.
                                Wynik = "Eksport z błędami!" & vbNewLine & ex.Message
                                NotifyIcon1.ShowBalloonTip(150000, Me.Text,
                                                           "Zakończono eksport zdjęcia towaru (Atrybuty)." &
                                                           vbNewLine & vbNewLine & Wynik, ToolTipIcon.Info)
                                _Plik_LOG.WriteLine(
                                    Format(Now(), "yyyy-MM-dd HH:mm:ss") & " ; " & "Zakończono eksport zdjęcia towaru (Atrybuty)." & Wynik)
                                JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis(
                                    "#CZakończono eksport zdjęcia towaru (Atrybuty)." & Wynik, False, "", False, False)
                            End Try
                        End If

                        ' Placeholders are still left when the product has fewer than three
                        ' images, or when an upload error stopped the loop before that slot. They
                        ' become empty columns.
                        _cpy_foto = _cpy_foto.Replace("(zdjecie)", "")
                        _cpy_foto = _cpy_foto.Replace("(zdjecie2)", "")
                        _cpy_foto = _cpy_foto.Replace("(zdjecie3)", "")

                        ' One line per kept row. The field count stays 31 because each placeholder
                        ' is replaced, by a URL or by an empty string.
                        _Plik.WriteLine(_cpy_foto)
                    End If

                    '--- zestawy
                    Zestawy_Towaru(Me, _Plik, "", foto_linki, _Plik_LOG, rw)
                Next
                ' The CSV is flushed and closed before it is read back for the upload, so
                ' ReadAllBytes sees the whole file. Setting it to Nothing keeps the outer Catch
                ' from closing it again.
                _Plik.Flush()
                _Plik.Close()
                _Plik = Nothing
                ' Upload errors are caught here, apart from the writing errors of the outer Try. A
                ' failed upload therefore still leaves the finished Cennik.csv in the temporary
                ' folder.
                Try


                    ' Remote name: the files FTP address, the files FTP directory and
                    ' "Cennik.csv", joined with the same JK_LastChar pattern as the photo names.
                    Dim _File_FTP As String = JK_Bibliotekax_4.Module_JK_Funkcje.JK_LastChar(
                            JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Adres FTP pliki", False), "/") &
                        JK_Bibliotekax_4.Module_JK_Funkcje.JK_LastChar(
                            JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj(
                                "Katalog FTP pliki", False), "/") &
                        _Nazwa & ".csv"
                    Dim File_Local As String = _katalog & _Nazwa & ".csv"

                    ' Get the object used to communicate with the server.
                    Dim _Request1 As System.Net.FtpWebRequest = CType(System.Net.WebRequest.Create(_File_FTP),
                                                                      System.Net.FtpWebRequest)
                    _Request1.Credentials =
                        New System.Net.NetworkCredential(
                            JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Użytkownik FTP pliki", False).ToString,
                            JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Hasło FTP pliki", False).ToString)
                    _Request1.Method = System.Net.WebRequestMethods.Ftp.UploadFile
                    _Request1.Timeout = 10000
                    _Request1.Proxy = Nothing
                    ' Uses the active/passive setting of the files group, not the photo one; "TAK"
                    ' selects active mode.
                    _Request1.UsePassive =
                        IIf(
                            JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("FTP pliki active <Tak/Nie>", False).ToString.ToUpper =
                            "TAK",
                            False, True)
                    'przekazanie pliku na serwer
                    Dim fileContents As Byte() = System.IO.File.ReadAllBytes(File_Local)
                    ' The whole file is sent in a single write from memory.
                    Dim _Requestream As System.IO.Stream = _Request1.GetRequestStream
                    _Requestream.Write(fileContents, 0, fileContents.Length)
                    _Requestream.Close()
                    _Requestream.Dispose()

                    ' Reported as completion, but the appended Wynik includes any earlier photo
                    ' error of this run.
                    NotifyIcon1.ShowBalloonTip(1500, Me.Text, "Zakończono eksport cennika." & vbNewLine & vbNewLine & Wynik,
                                               ToolTipIcon.Info)
                    _Plik_LOG.WriteLine(
                        Format(Now(), "yyyy-MM-dd HH:mm:ss") & " ; " & "Zakończono eksport cennika." & Wynik)
                    JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("Zakończono eksport cennika." & Wynik,
                                                                               False, "", False, False)
                Catch ex As Exception
                    Wynik = "Eksport z błędami!" & vbNewLine & ex.Message
                    NotifyIcon1.ShowBalloonTip(150000, Me.Text,
                                               "Zakończono eksport cennika." & vbNewLine & vbNewLine & Wynik,
                                               ToolTipIcon.Info)
                    _Plik_LOG.WriteLine(
                        Format(Now(), "yyyy-MM-dd HH:mm:ss") & " ; " & "Zakończono eksport cennika." & Wynik)
                    JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis(
                        "#CZakończono eksport cennika." & Wynik, False, "", False, False)
                End Try
            Catch ex As Exception
                ' An error while creating or writing the CSV, reading a row field or running
                ' Zestawy_Towaru ends the whole export. The remaining rows are skipped and nothing
                ' is uploaded.
                Wynik = "Eksport z błędami!" & vbNewLine & ex.Message
                ' _Plik is Nothing when the failure came before the writer was created, so only an
                ' open writer is closed here. The partial Cennik.csv stays on disk.
                If _Plik IsNot Nothing Then _Plik.Close()

                NotifyIcon1.ShowBalloonTip(150000, Me.Text,
                                           "Zakończono eksport danych." & vbNewLine & vbNewLine & Wynik,
                                           ToolTipIcon.Info)
                _Plik_LOG.WriteLine(Format(Now(), "yyyy-MM-dd HH:mm:ss") & " ; " & "Zakończono eksport danych." & Wynik)
                JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#CZakończono eksport danych." & Wynik,
                                                                           False, "", False, False)
            End Try
        Else
            NotifyIcon1.ShowBalloonTip(1500, Me.Text, "Brak danych do eksportu.", ToolTipIcon.Info)
            _Plik_LOG.WriteLine(Format(Now(), "yyyy-MM-dd HH:mm:ss") & " ; " & "Brak danych do eksportu.")
            JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#PBrak danych do eksportu.", False, "", False, False)
        End If


        ' Every path that reaches this point closes the log, including runs with caught errors, so
        ' the log is complete when the method returns.
        _Plik_LOG.Flush()
        _Plik_LOG.Close()
        _Plik_LOG = Nothing


        ' Timer1 is re-armed here and again by Timer1_Tick after this returns. Timer2 is re-armed
        ' only there.
        Timer1.Enabled = Me.CheckBox1.Checked
        If CheckBox1.Checked Then __czas = NumericUpDown1.Value
        TSL_Status.Visible = True
        TSL_Status.Text = "Status " & IIf(CheckBox1.Checked = True,
                                          " - Kojejny eksport za " & __czas & " sekund.",
                                          " - oczekiwanie na eksport wstrzymane")
    End Sub
End Class
