Imports System.Globalization
Imports System.Text

''' <summary>
''' Text as the NF-e fields take it: no accents, no characters outside plain printable text,
''' no markup characters and no line breaks.
''' </summary>
Module Editar_Texto

    Private Const CaracteresNaoAceitos As String = "<>&""'|"

    Public Function Texto_Normal_NFe(ByVal texto) As String
        Dim resultado As New StringBuilder()
        For Each caractere As Char In Convert.ToString(texto).Normalize(NormalizationForm.FormD)
            If CharUnicodeInfo.GetUnicodeCategory(caractere) = UnicodeCategory.NonSpacingMark Then
                Continue For
            End If
            If Char.IsWhiteSpace(caractere) Then
                resultado.Append(" "c)
            ElseIf AscW(caractere) >= 32 AndAlso AscW(caractere) <= 126 AndAlso CaracteresNaoAceitos.IndexOf(caractere) = -1 Then
                resultado.Append(caractere)
            End If
        Next
        Return String.Join(" ", resultado.ToString.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries))
    End Function

    ''' <summary>
    ''' The reply texts stored with the orders follow the same rule.
    ''' </summary>
    Public Function Texto_Normal_BelsaRiaPedido(ByVal texto) As String
        Return Texto_Normal_NFe(texto)
    End Function

    ''' <summary>
    ''' The value's digits with two decimals and no separator, so 12.5 gives "1250".
    ''' </summary>
    Public Function Numero_sem_ponto(ByVal valor) As String
        Return Format(CDbl(valor), "0.00").Replace(",", "").Replace(".", "")
    End Function

End Module
