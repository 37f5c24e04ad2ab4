Imports System.Globalization

Public Class Eksport_Cennika
    Private Const Naglowek As String = "portal_krajowy;nazwa_produktu;krotki_opis_produktu;pelen_opis_produktu;marka;numer_produktu;zdjecie;waluta;stawka_podatku;cena_netto_za_sztuke;cena_od_ilosci_ilosc1;cena_od_ilosci_cena1;cena_od_ilosci_ilosc2;cena_od_ilosci_cena2;cena_od_ilosci_ilosc3;cena_od_ilosci_cena3;ilosc_sztuk_w_opakowaniu;czas_dostawy;aktywny_do;waga;oferta_specjalna;shop_grupa_produktowID1;shop_grupa_produktowID2;shop_grupa_produktowID3;isTradeSafe;sugerowana_cena_odsprzedazy;minimalny_zakup_opakowan;dostepna_ilosc_opakowan;zdjecie2;zdjecie3;kod_kreskowy_ean"
    ''' <summary>
    ''' Numbers in the CSV follow the current culture's decimal separator, so expected prices are
    ''' built with it rather than with a fixed comma or dot.
    ''' </summary>
    Private ReadOnly Przecinek As String = CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator

    <Fact>
    Sub Cennik_ma_wiersz_na_towar_i_jezyk_log_status_i_kopie_na_FTP()
        Dim e As New Eksport()
        Assert.Equal(Naglowek, e.Wiersze(0))
        ' Rows are compared only by language code and name, sorted ordinally so the check does not
        ' depend on export order. The same Polish set name appears in two rows.
        Assert.Equal({"DE;Gelbe Tasse", "FR;Tasse jaune", "PL;Komplet śniadaniowy", "PL;Komplet śniadaniowy", "PL;Kubek żółty", "PL;Zestaw ""Duo"""},
                     e.Wiersze.Skip(1).Select(Function(w) String.Join(";", Pola(w).Take(2))).OrderBy(Function(w) w, StringComparer.Ordinal).ToArray())
        ' Every line, header included, has 31 fields once Pola keeps quoted semicolons inside
        ' their field.
        Assert.All(e.Wiersze, Sub(w) Assert.Equal(31, Pola(w).Length))
        Dim Kubek As String() = e.Wiersz("PL;Kubek żółty")
        ' Indices follow the header: 4 marka, 5 numer_produktu, 7 waluta, 8 stawka_podatku, 9
        ' cena_netto_za_sztuke. Tax and price carry two decimals.
        Assert.Equal({"Porcelana Ćmielów", "KUBEK", "PLN", "23" & Przecinek & "00", "12" & Przecinek & "50"}, {Kubek(4), Kubek(5), Kubek(7), Kubek(8), Kubek(9)})
        ' Field 27, dostepna_ilosc_opakowan, carries four decimals for a single item, so a stock
        ' of 12 is written as 12, separator, 0000.
        Assert.Equal("12" & Przecinek & "0000", Kubek(27))
        Assert.Equal("5901234123457", Kubek(30))
        Dim Duo As String() = e.Wiersz("PL;Zestaw ""Duo""")
        ' The short description contains a semicolon, so it is quoted in the file, and Pola hands
        ' it back unquoted.
        Assert.Equal({"Kubek; talerz", "DUO", "5901234123488"}, {Duo(2), Duo(5), Duo(30)})
        ' The copy on the FTP server must be byte-identical to the local Cennik.csv.
        Assert.Equal(File.ReadAllBytes(Path.Combine(e.Katalog, "Cennik.csv")), e.Plik_Ftp("Cennik.csv"))
        Assert.Contains("Zakończono eksport cennika.Eksport przebiegł pomyślnie.", e.Log)
        ' Substring(10) skips the first ten characters the status window puts before each message.
        Assert.Equal("Rozpoczynam eksport cennika...", e.Status.First().Substring(10))
        Assert.Contains(e.Status, Function(s) s.EndsWith("Zakończono eksport cennika.Eksport przebiegł pomyślnie."))
    End Sub

    <Fact>
    Sub Filtr_towarow_pomija_usluge_tylko_przy_Tak()
        ' The filter setting defaults to Tak, so the row with product number MONTAZ is left out.
        ' Setting it to Nie brings that row back.
        Assert.DoesNotContain(New Eksport().Wiersze, Function(w) w.Contains(";MONTAZ;"))
        Assert.Contains(New Eksport("Eksportuj tylko towary oraz zestawy z usług <Tak/Nie>", "Nie").Wiersze, Function(w) w.Contains(";MONTAZ;"))
    End Sub

    <Fact>
    Sub Zdjecia_z_linkow_trzy_pierwsze_z_bazy_i_z_pliku()
        Dim e As New Eksport()
        ' With the link source (setting 2) the first three images are uploaded as KUBEK_1 to
        ' KUBEK_3. The second comes from a file on disk and the others from stored bytes, and no
        ' fourth image is uploaded.
        Assert.Equal(Dane_Binarne(1), e.Plik_Ftp("KUBEK_1.jpg"))
        Assert.Equal(File.ReadAllBytes("stubs/foto_plik.jpg"), e.Plik_Ftp("KUBEK_2.jpg"))
        Assert.Equal(Dane_Binarne(2), e.Plik_Ftp("KUBEK_3.jpg"))
        Assert.False(File.Exists(Path.Combine(e.Zdalny, "KUBEK_4.jpg")))
        Dim Kubek As String() = e.Wiersz("FR;Tasse jaune")
        ' The three image addresses fill zdjecie, zdjecie2 and zdjecie3, each made of the HTTP
        ' address, the HTTP folder and the uploaded file name.
        Assert.Equal({"http://sklep.example/zdjecia/KUBEK_1.jpg", "http://sklep.example/zdjecia/KUBEK_2.jpg", "http://sklep.example/zdjecia/KUBEK_3.jpg"},
                     {Kubek(6), Kubek(28), Kubek(29)})
    End Sub

    <Fact>
    Sub Zdjecia_z_atrybutu_FOTO()
        ' Source 1 reads images from an attribute. The attribute code is given as " foto", with a
        ' leading space and in lower case, yet the image is still found.
        Dim e As New Eksport("Foto z atrybutow - 1 lub z linkow - 2", "1", "Kod atrybutu FOTO", " foto")
        Assert.Equal(Dane_Binarne(3), e.Plik_Ftp("KUBEK_1.jpg"))
        Assert.False(File.Exists(Path.Combine(e.Zdalny, "KUBEK_2.jpg")))
        Dim Kubek As String() = e.Wiersz("PL;Kubek żółty")
        ' The mug has one attribute image, so zdjecie2 and zdjecie3 stay empty.
        Assert.Equal({"http://sklep.example/zdjecia/KUBEK_1.jpg", "", ""}, {Kubek(6), Kubek(28), Kubek(29)})
        Assert.Equal(Dane_Binarne(4), e.Plik_Ftp("zestaw_KOMPLET_1.jpg"))
    End Sub

    <Fact>
    Sub Zestaw_liczy_cale_zestawy_ze_stanu_skladnikow()
        Dim e As New Eksport()
        ' A set's field 27 is the number of whole sets its components' stock allows, 3 here. It is
        ' written as a plain integer, unlike the four-decimal stock of a single item.
        Dim Zestaw As String() = Pola(e.Wiersze.Single(Function(w) w.Contains(";zestaw_KOMPLET;")))
        Assert.Equal({"Komplet; kubek i dwa talerze", "3"}, {Zestaw(3), Zestaw(27)})
        ' The set with code zestaw_DUO gets no row at all.
        Assert.DoesNotContain(e.Wiersze, Function(w) w.Contains(";zestaw_DUO;"))
        Assert.Equal("http://sklep.example/zdjecia/zestaw_KOMPLET_1.jpg", Zestaw(6))
        Assert.Equal(Dane_Binarne(4), e.Plik_Ftp("zestaw_KOMPLET_1.jpg"))
    End Sub

    <Fact>
    Sub Odmowa_FTP_zostawia_wiersze_i_zapisuje_blad()
        ' With wrong passwords for both FTP targets, the CSV is still written locally with all
        ' seven lines, nothing reaches the server, and the log and status report errors instead of
        ' stopping.
        Dim e As New Eksport("Hasło FTP pliki", "zle", "Hasło FTP zdjęcia", "zle")
        Assert.Equal(7, e.Wiersze.Length)
        Assert.False(File.Exists(Path.Combine(e.Zdalny, "Cennik.csv")))
        Assert.Contains("Zakończono eksport cennika.Eksport z błędami!", e.Log)
        Assert.Contains(e.Status, Function(s) s.Contains("Zakończono eksport zdjęcia towaru (Linki).Eksport z błędami!"))
    End Sub

    <Fact>
    Sub Blad_w_wierszach_konczy_eksport_bledem_a_automat_trwa()
        ' With ESklepId 2 the export ends with an error. Automatic mode was checked before the
        ' click, and both timers keep running afterwards.
        Dim e As New Eksport(Sub(f) f.CheckBox1.Checked = True, "ESklepId", "2")
        Assert.Contains("Zakończono eksport danych.Eksport z błędami!", e.Log)
        Assert.True(e.Timery)
    End Sub

    <Fact>
    Sub Klikniecie_w_trakcie_eksportu_nie_zaczyna_drugiego()
        ' The handler clicks the export button once more, only the first time the status shows a
        ' product being exported, which is in the middle of a run. The log must still contain a
        ' single start.
        Dim e As New Eksport(Sub(f)
                                 Dim Klik As Boolean = False
                                 AddHandler f.TSL_Status.TextChanged,
                                     Sub()
                                         If Klik OrElse Not f.TSL_Status.Text.StartsWith("Eksportuję towar") Then Exit Sub
                                         Klik = True
                                         f.Button1.PerformClick()
                                     End Sub
                             End Sub)
        Assert.Single(Text.RegularExpressions.Regex.Matches(e.Log, "Rozpoczynam eksport cennika"))
        Assert.Contains("Zakończono eksport cennika.Eksport przebiegł pomyślnie.", e.Log)
    End Sub

    <Fact>
    Sub Brak_wierszy_konczy_bez_cennika()

        ' ESklepId 99 selects no rows, so no Cennik.csv is written and Wiersze stays Nothing. The
        ' log and the last status line still report that there is no data.
        Dim e As New Eksport("ESklepId", "99")
        Assert.Null(e.Wiersze)
        Assert.Contains("Brak danych do eksportu.", e.Log)
        Assert.EndsWith("Brak danych do eksportu.", e.Status.Last())
    End Sub
End Class
