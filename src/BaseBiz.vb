' The maker's DB.Base.BIZ library, written anew with only the member this page calls.
Namespace Global.DB.Base.BIZ
    Public Class BaseBiz
        'a western date ("2026/03/05", "2026-3-5 10:00") becomes ROC "115/03/05"; any other text comes back unchanged
        Public Shared Function WDateToCDate(ByVal parDate As String) As String
            Dim myMatch As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(parDate & "", "^\s*(\d{4})[/-](\d{1,2})[/-](\d{1,2})(\s.*)?$")
            If Not myMatch.Success OrElse CInt(myMatch.Groups(1).Value) <= 1911 Then Return parDate
            Return (CInt(myMatch.Groups(1).Value) - 1911).ToString("000") & "/" & myMatch.Groups(2).Value.PadLeft(2, "0"c) & "/" & myMatch.Groups(3).Value.PadLeft(2, "0"c)
        End Function
    End Class
End Namespace
