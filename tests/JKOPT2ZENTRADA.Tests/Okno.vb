''' <summary>
''' Checks the main window's automatic export controls against the saved settings. Changing the
''' checkbox or the interval box writes Automat or Interwal at once, switches the two timers and
''' updates the status text. A newly created window restores these from storage. In demo mode a
''' click exports nothing and turns automatic mode off for good. Each test closes the window with
''' Zamknij and opens a new one, so the restored state cannot come from the old instance.
''' </summary>
Public Class Okno
    <Fact>
    Sub Automatyczny_eksport_wlacza_timery_i_wraca_po_starcie()
        Dim _Form As Form1 = Otworz()
        _Form.CheckBox1.Checked = True
        Assert.True(_Form.Timer1.Enabled AndAlso _Form.Timer2.Enabled)
        Assert.Equal("1", Rejestr_Odczytaj("Automat", False))
        Assert.Equal("Status  - Kojejny eksport za 3600 sekund.", _Form.TSL_Status.Text)
        Zamknij(_Form)
        _Form = New Form1
        _Form.Show()
        Assert.True(_Form.CheckBox1.Checked AndAlso _Form.Timer1.Enabled)
        _Form.CheckBox1.Checked = False
        Assert.False(_Form.Timer1.Enabled OrElse _Form.Timer2.Enabled)
        Assert.Equal("0", Rejestr_Odczytaj("Automat", False))
        Assert.Equal("Status  - oczekiwanie na eksport wstrzymane", _Form.TSL_Status.Text)
        Zamknij(_Form)
    End Sub

    <Fact>
    Sub Interwal_zapisany_wraca_po_starcie_a_status_odlicza()
        Dim _Form As Form1 = Otworz()
        _Form.NumericUpDown1.Value = 20
        Assert.Equal("20", Rejestr_Odczytaj("Interwal", False))
        ' The interval is set in seconds and the timer counts milliseconds, so 20 becomes 20000.
        Assert.Equal(20000, _Form.Timer1.Interval)
        _Form.CheckBox1.Checked = True
        Czekaj(2600)
        ' After about 2.6 seconds of pumping messages, the countdown shows 18 or 19 seconds left,
        ' depending on when the ticks fall.
        Assert.Matches("za 1[89] sekund", _Form.TSL_Status.Text)
        Zamknij(_Form)
        _Form = New Form1
        _Form.Show()
        Assert.Equal(20D, _Form.NumericUpDown1.Value)
        Assert.Equal(20000, _Form.Timer1.Interval)
        Zamknij(_Form)
    End Sub

    <Fact>
    Sub Wersja_demo_nie_eksportuje_i_wylacza_automat_na_stale()
        Dim _Form As Form1 = Otworz()
        Dim Katalog As String = Path.Combine(Path.GetTempPath(), "JK_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Katalog)
        Rejestr_Zapisz("Folder tymczasowy plików eksportu", Katalog, False)
        _Form.CheckBox1.Checked = True
        _Form.Button1.PerformClick()
        ' Unlike Eksport, this test leaves demo as the window starts, so the click must write
        ' nothing into the export folder.
        Assert.Empty(Directory.GetFiles(Katalog))
        Assert.False(_Form.CheckBox1.Checked OrElse _Form.Timer1.Enabled OrElse _Form.Timer2.Enabled)
        Assert.Equal("0", Rejestr_Odczytaj("Automat", False))
        Zamknij(_Form)
        _Form = New Form1
        _Form.Show()
        Assert.False(_Form.CheckBox1.Checked)
        Zamknij(_Form)
    End Sub
End Class
