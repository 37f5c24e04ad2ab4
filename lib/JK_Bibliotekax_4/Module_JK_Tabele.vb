Imports System.Data.SqlClient

''' <summary>
''' The connection to the SQL Server database, made from the server, database, login and password
''' kept in the registry, and the queries run on it.
''' </summary>
Public Module Module_JK_Tabele
    Public _Wspolpraca_Z_Optima As Boolean
    Public _Sprawdzac_Wersje As Boolean
    ''' <summary>
    ''' The one connection that Tabela_Select and Tabela_WykonajPolecenie both use. It stays Nothing
    ''' until Ustal_Connection opens it, and it is then left open.
    ''' </summary>
    Public _Polaczenie As SqlConnection

    ''' <summary>
    ''' The registry names of the four connection settings. The builder reads them by index 0 to 3,
    ''' and Form_Polaczenie shows them in this order and masks index 3 as the password, so the order
    ''' must stay as it is.
    ''' </summary>
    Friend ReadOnly Pola_Polaczenia As String() = {"SQL Serwer", "SQL Baza", "SQL Użytkownik", "SQL Hasło"}

    ''' <summary>
    ''' Opens the connection; when that fails it asks for the connection's settings, saves them and
    ''' tries again. Sets _Form.Tag True on success and False when the user cancels.
    ''' </summary>
    Public Sub Ustal_Connection(ByVal _Form As Form, ByVal Parametr As Boolean, ByVal Moduly As String, ByVal Parametr2 As Boolean)
        ' Each pass rebuilds the connection text from the registry. An OK in the dialog has just
        ' saved new values, so the next pass tries those, and the loop ends only on success or a
        ' cancel.
        Do
            ' The ConnectTimeout of 5 seconds keeps each failed attempt short before the dialog
            ' comes back. A setting that was never stored reads as "", which leaves that builder
            ' property empty.
            Dim _Builder As New SqlConnectionStringBuilder With {
                .DataSource = Rejestr_Odczytaj(Pola_Polaczenia(0), False),
                .InitialCatalog = Rejestr_Odczytaj(Pola_Polaczenia(1), False),
                .UserID = Rejestr_Odczytaj(Pola_Polaczenia(2), False),
                .Password = Rejestr_Odczytaj(Pola_Polaczenia(3), False),
                .ConnectTimeout = 5}
            Try
                Dim _Nowe As New SqlConnection(_Builder.ConnectionString)
                _Nowe.Open()
                ' The shared connection is replaced only after Open succeeds, so a failed attempt
                ' never leaves it pointing at an unopened connection.
                _Polaczenie = _Nowe
                ' Tag carries the result back to the caller: True here, or False when the user
                ' cancels.
                _Form.Tag = True
                Exit Sub
            Catch ex As Exception
                ' The dialog shows the exception's message above the four fields, and each field
                ' is refilled from the registry.
                Using _Dialog As New Form_Polaczenie(ex.Message)
                    If _Dialog.ShowDialog() <> DialogResult.OK Then
                        _Form.Tag = False
                        Exit Sub
                    End If
                End Using
            End Try
        Loop
    End Sub

    Public Function Tabela_Select(ByVal Pola As String, ByVal Tabela As String, ByVal Warunek As String, ByVal Sortowanie As String,
                                  ByVal Parametr As Boolean, ByVal Parametr2 As Integer) As DataTable
        ' The query text is built by joining strings, and an empty Warunek or Sortowanie leaves
        ' out its clause. For example, Pola "*", Tabela "T", Warunek "Id = 1" and Sortowanie ""
        ' give "SELECT * FROM T WHERE Id = 1".
        Dim _SQL As String = "SELECT " & Pola & " FROM " & Tabela
        If Warunek <> "" Then _SQL &= " WHERE " & Warunek
        If Sortowanie <> "" Then _SQL &= " ORDER BY " & Sortowanie
        Dim _Dt As New DataTable
        ' Fill needs _Polaczenie to be set, so Ustal_Connection must run first.
        Using _Adapter As New SqlDataAdapter(_SQL, _Polaczenie)
            _Adapter.Fill(_Dt)
        End Using
        Return _Dt
    End Function

    Public Sub Tabela_WykonajPolecenie(ByVal _SQL As String, ByVal Parametr As Boolean, ByVal Parametr2 As Integer)
        ' ExecuteNonQuery runs on the shared connection as it stands, so it needs that connection
        ' already open.
        Using _Polecenie As New SqlCommand(_SQL, _Polaczenie)
            _Polecenie.ExecuteNonQuery()
        End Using
    End Sub
End Module

''' <summary>Asks for the connection's settings and saves them on OK.</summary>
Public Class Form_Polaczenie
    Inherits Form

    Private ReadOnly _Pola As New List(Of TextBox)

    Public Sub New(ByVal Blad As String)
        Text = "Połączenie z bazą danych"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(380, 200)
        Controls.Add(New Label With {.Text = Blad, .Location = New Point(10, 8), .Size = New Size(360, 30)})
        ' Each setting's row sits 28 pixels below the last one. The four text boxes start at 42,
        ' 70, 98 and 126, so the last one ends above the buttons at 165.
        For i As Integer = 0 To Pola_Polaczenia.Length - 1
            Controls.Add(New Label With {.Text = Pola_Polaczenia(i), .Location = New Point(10, 45 + i * 28), .AutoSize = True})
            ' The text box's Name is the registry name, so the OK handler saves each value back
            ' under its own setting.
            Dim _Pole As New TextBox With {.Name = Pola_Polaczenia(i), .Text = Rejestr_Odczytaj(Pola_Polaczenia(i), False),
                .Location = New Point(130, 42 + i * 28), .Width = 240, .UseSystemPasswordChar = (i = 3)}
            _Pola.Add(_Pole)
            Controls.Add(_Pole)
        Next
        Dim _OK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(210, 165)}
        Dim _Anuluj As New Button With {.Text = "Anuluj", .DialogResult = DialogResult.Cancel, .Location = New Point(295, 165)}
        ' OK stores all four values before the dialog closes with OK, which makes Ustal_Connection
        ' try again. Anuluj, or Esc through CancelButton, closes with Cancel and saves nothing.
        AddHandler _OK.Click, Sub() _Pola.ForEach(Sub(p) Rejestr_Zapisz(p.Name, p.Text, False))
        Controls.AddRange({_OK, _Anuluj})
        AcceptButton = _OK
        CancelButton = _Anuluj
    End Sub
End Class
