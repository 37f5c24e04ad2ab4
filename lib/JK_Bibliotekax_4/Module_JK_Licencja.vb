' STAND-IN: the maker's licence check cannot be had here. This module stands in for it and
' always answers demo; no key, setting or date turns that off.
Public Module Module_JK_Licencja
    Public ReadOnly _Czy_Wersja_Demo As Boolean = True
    Public ReadOnly _Licencja_Wersja As String = "DEMO"

    Public Function JK_Czy_Demo() As Boolean
        Return True
    End Function
End Module
