' Adds IsNumeric, which is true when Decimal.TryParse accepts the string in the current culture.
Imports System.Runtime.CompilerServices

Module StringExtensions
    <Extension()> Public Function IsNumeric(input As String) As Boolean
        Dim number As Decimal = 0
        Return Decimal.TryParse(input, number)
    End Function
End Module
