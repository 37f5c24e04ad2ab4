''' <summary>The status window: one line for every step the program reports.</summary>
Public Module Module_Form_Status
    Public _Form_Status As Form_Status

    Public Function Form_Status_Okno() As Form_Status
        If _Form_Status Is Nothing OrElse _Form_Status.IsDisposed Then _Form_Status = New Form_Status
        Return _Form_Status
    End Function

    ''' <summary>Adds the line; a leading #C or #P is a marker, not text.</summary>
    Public Sub Form_Status_Dodaj_Opis(ByVal Opis As String, ByVal Parametr As Boolean, ByVal Parametr2 As String,
                                      ByVal Parametr3 As Boolean, ByVal Parametr4 As Boolean)
        If Opis.StartsWith("#C") OrElse Opis.StartsWith("#P") Then Opis = Opis.Substring(2)
        Dim _Lista As ListBox = Form_Status_Okno().LB_Opis
        _Lista.Items.Add(Format(Now, "HH:mm:ss") & "  " & Opis)
        _Lista.TopIndex = _Lista.Items.Count - 1
    End Sub
End Module

Public Class Form_Status
    Inherits Form

    Public ReadOnly LB_Opis As New ListBox With {.Dock = DockStyle.Fill, .HorizontalScrollbar = True}

    Public Sub New()
        Text = "Status"
        ClientSize = New Size(600, 300)
        Controls.Add(LB_Opis)
    End Sub

    ' Closing only hides the window, so its lines stay.
    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            Hide()
        End If
        MyBase.OnFormClosing(e)
    End Sub
End Class
