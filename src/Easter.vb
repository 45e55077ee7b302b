''' <summary>
''' Computes the Gregorian date of Easter Sunday for a given year using only integer arithmetic, the
''' anonymous Gregorian computus.
''' </summary>
Public NotInheritable Class Easter
    Private Sub New()
    End Sub
    Shared Function GetEasterDate(ByVal Year As Integer) As Date
        Dim a, b, c, d, e, m, n, day, month As Integer

        a = Year Mod 19
        b = Year \ 100
        c = Year Mod 100
        d = b \ 4
        e = b Mod 4
        m = (b + 8) \ 25
        n = (b - m + 1) \ 3
        day = (19 * a + b - d - n + 15) Mod 30
        Dim p As Integer = c \ 4
        Dim q As Integer = c Mod 4
        Dim r As Integer = (32 + 2 * e + 2 * p - day - q) Mod 7
        Dim s As Integer = (a + 11 * day + 22 * r) \ 451
        ' One shared term yields both month and day: for 2024 it is 123, so month is 123 \ 31 = 3
        ' and day is 123 Mod 31 + 1 = 31.
        month = (day + r - 7 * s + 114) \ 31
        day = (day + r - 7 * s + 114) Mod 31 + 1

        GetEasterDate = DateSerial(Year, month, day)
    End Function

End Class
