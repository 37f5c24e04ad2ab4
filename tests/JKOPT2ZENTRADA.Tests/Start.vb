''' <summary>
''' Covers window start-up on the database, the connection dialog after a failure, and the settings
''' editor. A successful start sets the form's Tag to True and creates JK_Dostepne_TWR when it is
''' absent. After the object is deleted, the next two opens must each find exactly one copy. Without
''' a licence the title carries the DEMO marker and automatic export starts paused.
''' </summary>
Public Class Start
    <Fact>
    Sub Okno_startuje_na_bazie_i_zaklada_funkcje_raz()
        Dim _Form As Form1 = Otworz()
        Assert.True(_Form.Tag)
        Tabela_WykonajPolecenie("DELETE FROM sys.objects WHERE name = 'JK_Dostepne_TWR'", False, 0)
        Zamknij(_Form)
        For Each Raz As Integer In {1, 2}
            _Form = Otworz()
            Assert.Equal(1, Tabela_Select("*", "sys.objects", "object_id = OBJECT_ID(N'[dbo].[JK_Dostepne_TWR]')", "", False, 0).Rows.Count)
            Assert.Matches("^Eksport Optima => ZENTRADA \(CSV\) \[DEMO ver\.[\d.]+\]$", _Form.Text)
            Assert.Equal("Status  - oczekiwanie na eksport wstrzymane", _Form.TSL_Status.Text)
            Zamknij(_Form)
        Next
    End Sub

    <Fact>
    Sub Nieudane_polaczenie_i_Anuluj_daje_Tag_False()
        Polacz()
        Rejestr_Zapisz("SQL Serwer", "127.0.0.1,1", False)
        Dim _Form As New Form
        Dim _Timer As New Timer With {.Interval = 200}
        ' The timer cancels any open connection dialog while Ustal_Connection waits in it. With an
        ' unreachable server the form's Tag ends False, and the bad address stays in the settings.
        AddHandler _Timer.Tick, Sub() Application.OpenForms.OfType(Of Form_Polaczenie).ToList().ForEach(Sub(d) d.DialogResult = DialogResult.Cancel)
        _Timer.Start()
        Module_JK_Tabele.Ustal_Connection(_Form, True, "KB;KP", True)
        _Timer.Dispose()
        Assert.False(_Form.Tag)
        Assert.Equal("127.0.0.1,1", Rejestr_Odczytaj("SQL Serwer", False))
        Polacz()
    End Sub

    <Fact>
    Sub Edytor_ustawien_zapisuje_zmieniona_wartosc()
        Dim _Form As Form1 = Otworz()
        Dim Combo As Boolean
        Dim _Timer As New Timer With {.Interval = 200}
        AddHandler _Timer.Tick,
            Sub()
                For Each _Edytor As Form_Ustawienia In Application.OpenForms.OfType(Of Form_Ustawienia).ToList()
                    ' The editor shows a Tak/Nie setting as a combo box, and each control is found
                    ' by its setting name.
                    Combo = TypeOf _Edytor.Controls.Find("FTP pliki active <Tak/Nie>", True).Single() Is ComboBox
                    _Edytor.Controls.Find("Katalog FTP pliki", True).Single().Text = "cennik/nowy"
                    CType(_Edytor.Controls.Find("Zapisz", True).Single(), Button).PerformClick()
                Next
            End Sub
        _Timer.Start()
        CType(_Form._Form_Opcje.Items(0), ToolStripMenuItem).PerformClick()
        _Timer.Dispose()
        Zamknij(_Form)
        Assert.True(Combo)
        Assert.Equal("cennik/nowy", Rejestr_Odczytaj("Katalog FTP pliki", False))
    End Sub
End Class
