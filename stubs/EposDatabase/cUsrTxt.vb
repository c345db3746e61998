' Stand-in for the maker's EposDatabase library, which cannot be had: user texts, written from
' its callers. A text's #1, #2 ... are replaced by the arguments in order.
Public Class cUsrTxt
    Public Shared Function Txt(ByVal szText As String, ByVal ParamArray arrArgs() As String) As String
        For i As Integer = arrArgs.Length To 1 Step -1
            szText = szText.Replace("#" & i, arrArgs(i - 1))
        Next
        Return szText
    End Function
End Class
