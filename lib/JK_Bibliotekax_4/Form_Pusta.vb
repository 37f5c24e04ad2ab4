''' <summary>
''' The base window: a top status strip with the Opcje menu (_Form_Opcje) that opens the settings
''' editor and the status window, and a bottom status strip with the status label.
''' </summary>
Public Class Form_Pusta
    Inherits Form

    Public ReadOnly SS_Gorny As New StatusStrip With {.Dock = DockStyle.Top}
    Public ReadOnly SS_Dolny As New StatusStrip With {.Dock = DockStyle.Bottom}
    Public ReadOnly TSL_Status As New ToolStripStatusLabel
    Public ReadOnly _Form_Opcje As New ContextMenuStrip

    Public Sub New()
        _Form_Opcje.Items.Add("Ustawienia", Nothing, Sub() Pokaz_Ustawienia())
        _Form_Opcje.Items.Add("Status", Nothing, Sub() Form_Status_Okno().Show())
        SS_Gorny.Items.Add(New ToolStripDropDownButton("Opcje") With {.DropDown = _Form_Opcje})
        SS_Dolny.Items.Add(TSL_Status)
        Controls.Add(SS_Gorny)
        Controls.Add(SS_Dolny)
    End Sub

    Public Sub Pokaz_Ustawienia()
        Using _Ustawienia As New Form_Ustawienia
            _Ustawienia.ShowDialog(Me)
        End Using
    End Sub
End Class
