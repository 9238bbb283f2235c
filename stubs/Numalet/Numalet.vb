' Stand-in for the Numalet library (amount in Spanish words for the invoice footer), which no
' package registry serves. Only ToCardinal, the member the builders call, is written; the words
' come from Humanizer.
Imports System.Globalization
Imports Humanizer

Public Class Numalet

    ''' <summary>
    ''' Returns the amount in Spanish words with the centavos as NN/100, for example "1160.50" gives
    ''' "mil ciento sesenta pesos 50/100 M.N.". The callers pass the Total attribute text, which is
    ''' "" when the attribute is absent: text that is not a number gives "".
    ''' </summary>
    Public Shared Function ToCardinal(ByVal numero As String) As String
        Dim importe As Decimal
        If Not Decimal.TryParse(numero, NumberStyles.Number, CultureInfo.InvariantCulture, importe) Then
            Return ""
        End If
        importe = Math.Round(importe, 2, MidpointRounding.AwayFromZero)
        Dim enteros As Long = CLng(Math.Truncate(importe))
        Dim centavos As Integer = CInt((importe - enteros) * 100)
        ' The abbreviated form ("un", "veintiún") is the one that goes before a masculine noun.
        Dim letras As String = enteros.ToWords(WordForm.Abbreviation, New CultureInfo("es"))
        ' Whole millions take "de" before the noun: "un millón de pesos".
        If letras.EndsWith("millón") OrElse letras.EndsWith("millones") Then letras &= " de"
        Return letras & If(enteros = 1, " peso ", " pesos ") & centavos.ToString("00") & "/100 M.N."
    End Function

End Class
