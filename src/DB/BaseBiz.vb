Namespace Global.DB.Base.BIZ
    Public Class BaseBiz
        ''' <summary>The Minguo date "yyy/MM/dd" of a Gregorian date text: "2026/3/31" gives "115/03/31".</summary>
        Public Shared Function WDateToCDate(ByVal text As String) As String
            ' ParseExact accepts a one- or two-digit month and day, and a text that is not in that
            ' form throws instead of giving a value.
            Dim d As Date = Date.ParseExact(text, "yyyy/M/d", Globalization.CultureInfo.InvariantCulture)
            ' The Minguo year is the Gregorian year less 1911, with no padding: 2026 gives 115,
            ' but 1915 gives 4.
            Return (d.Year - 1911) & "/" & d.ToString("MM/dd", Globalization.CultureInfo.InvariantCulture)
        End Function

        Public Shared Function ReadFromTextFile(ByVal path As String) As String
            Return System.IO.File.ReadAllText(path)
        End Function
    End Class
End Namespace
