Public Module JK_Struktury
    ''' <summary>
    ''' The program's registered settings, shown by the settings editor in their groups.
    ''' </summary>
    Public Class MyApp_Par_Dodatkowe_Class
        Public ReadOnly Lista As New List(Of Par_Dodatkowy)

        Public Class Par_Dodatkowy
            Public Enum MyApp_Par_Dodatkowe_Enum_Typ_Elementow
                Tekst
                Combo
            End Enum

            Public Nazwa As String
            Public Grupa As String
            Public Typ As MyApp_Par_Dodatkowe_Enum_Typ_Elementow
            Public Elementy As String()
        End Class

        ''' <summary>
        ''' Registers a setting; one not yet stored gets its default stored.
        ''' </summary>
        Public Sub AddNew(ByVal Nazwa As String, ByVal Domyslna As String, Optional ByVal Grupa As String = "",
                          Optional ByVal Typ As Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow = Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.Tekst,
                          Optional ByVal Elementy As String() = Nothing)
            If Not Rejestr_Czy_jest(Nazwa, False) Then Rejestr_Zapisz(Nazwa, Domyslna, False)
            Lista.RemoveAll(Function(p) p.Nazwa = Nazwa)
            Lista.Add(New Par_Dodatkowy With {.Nazwa = Nazwa, .Grupa = Grupa, .Typ = Typ, .Elementy = Elementy})
        End Sub
    End Class
End Module

Public Module JK_Module1
    Public MyApp_Par_Dodatkowe As New MyApp_Par_Dodatkowe_Class
End Module
