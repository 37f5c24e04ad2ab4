Public Module Module_JK_Funkcje
    ''' <summary>Encodes the text (Base64 of its UTF-8 bytes).</summary>
    Public Function JK_Kr(ByVal Tekst As String, ByVal Koduj As Boolean, ByVal Klucz As String) As String
        Return Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(Tekst))
    End Function

    Public Function JK_MIN(ByVal a As Decimal, ByVal b As Decimal) As Decimal
        Return If(a < b, a, b)
    End Function

    ''' <summary>
    ''' The text ending in Znak, so that addresses and folders join with it; an empty text stays
    ''' empty.
    ''' </summary>
    Public Function JK_LastChar(ByVal Tekst As String, ByVal Znak As String) As String
        If Tekst = "" OrElse Tekst.EndsWith(Znak) Then Return Tekst
        Return Tekst & Znak
    End Function
End Module
