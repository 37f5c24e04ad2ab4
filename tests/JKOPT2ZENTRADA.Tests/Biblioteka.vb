<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test uses a setting name with a fresh GUID, so the store never holds a value for it before
''' the test starts. Tests here share saved settings, which is why the assembly attribute turns off
''' parallel test runs.
''' </summary>
Public Class Biblioteka
    <Fact>
    Sub Ustawienie_dostaje_domyslna_wartosc_tylko_gdy_nie_jest_zapisane()
        Dim Nazwa As String = "Test " & Guid.NewGuid().ToString
        Assert.False(Rejestr_Czy_jest(Nazwa, False))
        JK_Module1.MyApp_Par_Dodatkowe.AddNew(Nazwa, "Nie", "Grupa", JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.Combo, {"Tak", "Nie"})
        Assert.Equal("Nie", Rejestr_Odczytaj(Nazwa, False))
        ' Once a value is saved, a second AddNew with the same name must keep that value and must
        ' not add a second list entry, as the Single check below requires.
        Rejestr_Zapisz(Nazwa, "Tak", False)
        JK_Module1.MyApp_Par_Dodatkowe.AddNew(Nazwa, "Nie", "Grupa", JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.Combo, {"Tak", "Nie"})
        Assert.Equal("Tak", Rejestr_Odczytaj(Nazwa, False))
        Assert.Single(JK_Module1.MyApp_Par_Dodatkowe.Lista, Function(p) p.Nazwa = Nazwa)
    End Sub

    <Fact>
    Sub JK_LastChar_konczy_tekst_znakiem_raz()
        Assert.Equal("ftp://127.0.0.1/", JK_LastChar("ftp://127.0.0.1", "/"))
        Assert.Equal("zdjecia/", JK_LastChar("zdjecia/", "/"))
        ' An empty input stays empty rather than becoming just the separator.
        Assert.Equal("", JK_LastChar("", "/"))
    End Sub

    <Fact>
    Sub JK_MIN_daje_mniejsza()
        Assert.Equal(3D, JK_MIN(7, 3))
        Assert.Equal(-1D, JK_MIN(-1, 2))
    End Sub
End Class
