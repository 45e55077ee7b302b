Imports System.Globalization

''' <summary>
''' An angle in decimal degrees shown as degrees, minutes and seconds with its hemisphere letter.
''' </summary>
Public Class GeoAngle

    Private degrees As Double

    Public Shared Function FromDouble(angleInDegrees As Double) As GeoAngle
        Return New GeoAngle With {.degrees = angleInDegrees}
    End Function

    ''' <summary>
    ''' format "NS" (latitude: N or S) or "WE" (longitude: E or W): 45.5 with "NS" gives
    ''' 45° 30' 0.00" N, and -45.5 gives 45° 30' 0.00" S.
    ''' </summary>
    Public Overloads Function ToString(format As String) As String
        Dim totalSeconds As Double = Math.Round(Math.Abs(degrees) * 3600, 2)
        Dim d As Integer = Math.Floor(totalSeconds / 3600)
        Dim m As Integer = Math.Floor((totalSeconds - d * 3600) / 60)
        Dim s As Double = totalSeconds - d * 3600 - m * 60
        Dim hemisphere As String = If(format.ToUpper.Contains("N"), If(degrees < 0, "S", "N"), If(degrees < 0, "W", "E"))
        Return String.Format(CultureInfo.InvariantCulture, "{0}° {1}' {2:0.00}"" {3}", d, m, s, hemisphere)
    End Function

End Class
