Namespace Global.ToolsFun
    Public Class StrFun
        ''' <summary>
        ''' The leading integer of the value's text as C's atoi reads it: leading blanks, an optional
        ''' sign, then digits up to the first other character; 0 when there are none.
        ''' </summary>
        Public Shared Function atoi(ByVal value As Object) As Integer
            Dim m As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(value & "", "^\s*[+-]?\d+")
            If Not m.Success Then Return 0
            Return Integer.Parse(m.Value.Trim())
        End Function
    End Class
End Namespace
