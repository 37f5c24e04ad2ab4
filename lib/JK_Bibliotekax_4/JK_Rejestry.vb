Imports Microsoft.Win32

''' <summary>
''' The program's values in the registry: HKEY_CURRENT_USER\Software\JK_Bibliotekax_4\(product name).
''' </summary>
Public Module JK_Rejestry
    ''' <summary>
    ''' CreateSubKey opens the key and creates it when it is missing, so the first read on a new
    ''' machine finds an empty key rather than Nothing. Each caller disposes the key it gets.
    ''' </summary>
    Private Function Klucz() As RegistryKey
        Return Registry.CurrentUser.CreateSubKey("Software\JK_Bibliotekax_4\" & Application.ProductName)
    End Function

    Public Sub Rejestr_Zapisz(ByVal Nazwa As String, ByVal Wartosc As Object, ByVal Parametr As Boolean)
        Using _Klucz As RegistryKey = Klucz()
            _Klucz.SetValue(Nazwa, CStr(Wartosc))
        End Using
    End Sub

    ''' <summary>The stored value, or "" when the name is not stored.</summary>
    Public Function Rejestr_Odczytaj(ByVal Nazwa As String, ByVal Parametr As Boolean) As Object
        Using _Klucz As RegistryKey = Klucz()
            Return _Klucz.GetValue(Nazwa, "")
        End Using
    End Function

    ''' <summary>
    ''' Unlike Rejestr_Odczytaj, this tells a name stored as "" apart from one never stored, which
    ''' AddNew relies on to store a default only once.
    ''' </summary>
    Public Function Rejestr_Czy_jest(ByVal Nazwa As String, ByVal Parametr As Boolean) As Boolean
        Using _Klucz As RegistryKey = Klucz()
            Return _Klucz.GetValue(Nazwa) IsNot Nothing
        End Using
    End Function
End Module
