Namespace Global.ToolsFun
    Public Class WebDateFun
        ''' <summary>
        ''' The Gregorian date "yyyy/MM/dd" of a Minguo ("113/5/31") or Gregorian ("2024/3/5") date
        ''' text. A year and month alone take the day from day: 1 the month's first, 31 its last,
        ''' 0 none, which gives "". A text that is no date gives "".
        ''' </summary>
        Public Shared Function StrToDate(ByVal text As String, ByVal day As Integer) As String
            Dim parts() As String = (text & "").Trim().Split("/"c, "-"c)
            Dim y, m, d As Integer
            If parts.Length < 2 OrElse parts.Length > 3 OrElse Not Integer.TryParse(parts(0), y) OrElse Not Integer.TryParse(parts(1), m) Then Return ""
            If y < 1000 Then y += 1911
            If y < 1 OrElse y > 9999 OrElse m < 1 OrElse m > 12 Then Return ""
            If parts.Length = 3 Then
                If Not Integer.TryParse(parts(2), d) Then Return ""
            ElseIf day = 1 Then
                d = 1
            ElseIf day = 31 Then
                d = Date.DaysInMonth(y, m)
            Else
                Return ""
            End If
            If d < 1 OrElse d > Date.DaysInMonth(y, m) Then Return ""
            Return New Date(y, m, d).ToString("yyyy/MM/dd", Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' The Minguo year of the date text (the first date of a "start,end" text); with an empty
        ''' text, the working year that the session holds.
        ''' </summary>
        Public Shared Function GetWorkCYear(ByVal text As String) As Integer
            If (text & "") = "" Then Return Val(HttpContext.Current.Session("Default_Year") & "")
            Return Val(StrToDate(text.Split(","c)(0), 1)) - 1911
        End Function
    End Class
End Namespace
