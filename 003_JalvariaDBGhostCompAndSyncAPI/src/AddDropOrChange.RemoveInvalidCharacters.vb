' Rewrites a string so that each character coded 0–255 other than an ASCII digit or letter becomes
' its decimal character code.
Imports Jalvaria.DBGhost.Common
Imports Jalvaria.DBGhost.CompAndSyncAPI.Data
Imports Jalvaria.DBGhost.Features

Partial Class AddDropOrChange

    Private Function RemoveInvalidCharacters2(ByVal input As String, ByVal start As Integer, ByVal fin As Integer) As String
        Dim c As Integer
        For c = start To fin
            If input.Contains(CStr(Chr(c))) Then
                ' Replacements insert only digits, which fall outside every range, so later passes
                ' never rewrite them; e.g. "a-b" becomes "a45b".
                input = input.Replace(CStr(Chr(c)), c.ToString)
            End If
        Next
        Return input
    End Function

    Private Function RemoveInvalidCharacters(ByVal input As String) As String
        ' The four ranges leave out 48–57, 65–90 and 97–122, the ASCII digits and letters.
        input = RemoveInvalidCharacters2(input, 0, 47)
        input = RemoveInvalidCharacters2(input, 58, 64)
        input = RemoveInvalidCharacters2(input, 91, 96)
        input = RemoveInvalidCharacters2(input, 123, 255)

        Return input
    End Function

End Class
