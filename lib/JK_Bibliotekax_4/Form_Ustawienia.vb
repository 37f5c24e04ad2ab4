Imports JK_Bibliotekax_4.JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy

''' <summary>
''' The settings editor: each registered setting in its group's tab, a Combo one as a drop-down of
''' its items; Zapisz stores every value.
''' </summary>
Public Class Form_Ustawienia
    Inherits Form

    ''' <summary>
    ''' Every editor made below, in setting order. Zapisz writes each editor's Text under its Name,
    ''' which is the setting's name.
    ''' </summary>
    Private ReadOnly _Pola As New List(Of Control)

    Public Sub New()
        Text = "Ustawienia"
        ClientSize = New Size(640, 480)
        Dim _Zakladki As New TabControl With {.Dock = DockStyle.Fill}
        For Each _Par In MyApp_Par_Dodatkowe.Lista
            ' Settings with an empty group share the Ogólne tab. The group name is both the tab's
            ' key and its text, so ContainsKey finds the tab for that group's later settings.
            Dim _Grupa As String = If(_Par.Grupa = "", "Ogólne", _Par.Grupa)
            If Not _Zakladki.TabPages.ContainsKey(_Grupa) Then
                _Zakladki.TabPages.Add(_Grupa, _Grupa)
                _Zakladki.TabPages(_Grupa).Controls.Add(
                    New TableLayoutPanel With {.Dock = DockStyle.Fill, .AutoScroll = True, .ColumnCount = 2})
            End If
            Dim _Pole As Control
            If _Par.Typ = MyApp_Par_Dodatkowe_Enum_Typ_Elementow.Combo Then
                Dim _Combo As New ComboBox
                _Combo.Items.AddRange(_Par.Elementy)
                _Pole = _Combo
            Else
                _Pole = New TextBox
            End If
            _Pole.Name = _Par.Nazwa
            ' A name that was never stored reads as "", which gives an empty editor. A Combo keeps
            ' its editable default style, so a stored value that is not among its items still
            ' shows.
            _Pole.Text = Rejestr_Odczytaj(_Par.Nazwa, False)
            _Pole.Width = 380
            _Pola.Add(_Pole)
            _Zakladki.TabPages(_Grupa).Controls(0).Controls.AddRange(
                {New Label With {.Text = _Par.Nazwa, .AutoSize = True}, _Pole})
        Next
        Dim _Zapisz As New Button With {.Name = "Zapisz", .Text = "Zapisz", .Dock = DockStyle.Bottom, .DialogResult = DialogResult.OK}
        AddHandler _Zapisz.Click, Sub() _Pola.ForEach(Sub(p) Rejestr_Zapisz(p.Name, p.Text, False))
        Controls.Add(_Zakladki)
        ' The button is added after the Fill tab control, so docking puts the button along the
        ' bottom first and the tabs fill the rest. Values are saved only through this button.
        Controls.Add(_Zapisz)
    End Sub
End Class
