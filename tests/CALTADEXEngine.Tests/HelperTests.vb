Imports System.IO

''' <summary>
''' Helpers that need no database: holidays, paging text, zips, rounding and coordinates.
''' </summary>
Public Class HelperTests

    ''' <summary>
    ''' The expected Easter Sundays come from Easter.GetEasterDate, and the holidays object built
    ''' from a mid-year day gives that year's national list. The 2025 list must hold twelve days. In
    ''' each year Easter Monday is the day after that year's computed Easter, so the 2025 Easter
    ''' Monday must not appear in the 2026 list.
    ''' </summary>
    <Fact>
    Public Sub EasterAndItalianHolidaysForTwoYears()
        Assert.Equal(New Date(2025, 4, 20), Easter.GetEasterDate(2025))
        Assert.Equal(New Date(2026, 4, 5), Easter.GetEasterDate(2026))
        Dim h2025 = New holidays(New Date(2025, 7, 1)).nationalItalianHoliday
        Dim h2026 = New holidays(New Date(2026, 7, 1)).nationalItalianHoliday
        Assert.Equal(12, h2025.Count)
        Assert.Contains(New Date(2025, 4, 21), h2025)
        Assert.Contains(New Date(2026, 4, 6), h2026)
        Assert.Contains(New Date(2026, 12, 26), h2026)
        Assert.DoesNotContain(New Date(2026, 4, 21), h2026)
    End Sub

    <Fact>
    Public Sub AddPaginationWrapsTheQueryInBothForms()
        Dim page As New WCF.PaginationClass With {.Page = 3, .PageSize = 20}
        ' For page 3 of 20 rows the wanted rows are 41 to 60. Here they are written as the
        ' expression ((3 - 1) * 20 )+ 1 AND 3*20, so the database works out the bounds. The query
        ' is wrapped in a CTE named tblOriginal, and its rows are numbered by ROW_NUMBER over the
        ' given order.
        Dim paged = GlobalFunctions.AddPagination("select * from T", " ORDER BY Name", page)
        Assert.StartsWith("with tblOriginal as (select * from T)", paged)
        Assert.Contains("ROW_NUMBER() OVER( ORDER BY Name) AS NumRiga", paged)
        Assert.EndsWith("WHERE NumRiga BETWEEN (((3 - 1) * 20 )+ 1) AND 3*20", paged)
        ' A blank order returns the query as it is; page 0 keeps every row numbered.
        Assert.Equal("select * from T", GlobalFunctions.AddPagination("select * from T", " ", page))
        Assert.DoesNotContain("WHERE", GlobalFunctions.AddPagination("select * from T", " ORDER BY Name", New WCF.PaginationClass))

        ' The last two arguments replace the head of the outer select and add a join after the
        ' numbered table. In this form the bounds come out as literals: page 2 of 50 gives 51 to
        ' 100, not the expression form above.
        Dim custom = GlobalFunctions.AddPagination("select * from T", " ORDER BY Name", New WCF.PaginationClass With {.Page = 2, .PageSize = 50}, "DISTINCT tblnumerata.* from", " LEFT JOIN X ON 1 = 1 ")
        Assert.Contains(" select DISTINCT tblnumerata.* from (select tblOriginal.*", custom)
        Assert.EndsWith("LEFT JOIN X ON 1 = 1  WHERE NumRiga BETWEEN 51 AND 100", custom)
    End Sub

    <Fact>
    Public Sub ZipRoundTripThroughUnZipAndUnZipGeo()
        Dim dir = Directory.CreateTempSubdirectory("zip").FullName
        ' Streams and entry names are paired by position. One name is upper case so the lookup
        ' below can test case.
        Dim zipped = GlobalFunctions.CreateZipFromMemoryStream(
            {New MemoryStream(Text.Encoding.UTF8.GetBytes("first")), New MemoryStream(Text.Encoding.UTF8.GetBytes("second"))},
            {"a.txt", "B.txt"})
        Dim path = IO.Path.Combine(dir, "pack.zip")
        File.WriteAllBytes(path, zipped.ToArray())

        ' The entry lookup ignores case, so "b.TXT" finds "B.txt". An absent name gives an empty
        ' stream rather than an error.
        Assert.Equal("second", New StreamReader(GlobalFunctions.UnZip(path, "b.TXT")).ReadToEnd())
        Assert.Equal(0, GlobalFunctions.UnZip(path, "missing.txt").Length)
        ' Given a path, UnZipGeo joins the content of every entry in archive order: "first" then
        ' "second".
        Assert.Equal("firstsecond", New StreamReader(GlobalFunctions.UnZipGeo(path)).ReadToEnd())

        ' A zip inside a zip, as a KMZ attachment is stored: the stream form opens the inner one.
        Dim inner = GlobalFunctions.CreateZipFromMemoryStream({New MemoryStream(Text.Encoding.UTF8.GetBytes("<kml/>"))}, {"doc.kml"})
        ' The stream overload is applied twice. The first call yields the inner archive's bytes,
        ' and the second yields the kml text inside it.
        Dim outer = GlobalFunctions.UnZipGeo(GlobalFunctions.CreateZipFromMemoryStream({inner}, {"site.kmz"}))
        Assert.Equal("<kml/>", New StreamReader(GlobalFunctions.UnZipGeo(outer)).ReadToEnd())
    End Sub

    <Fact>
    Public Sub MinutesAndPercentagesRound()
        ' 90 s is 1.5 minutes and 150 s is 2.5 minutes, yet both give 2. So halves go to the even
        ' neighbour, not always up.
        Assert.Equal(2, GlobalFunctions.GetTotalMinuteFromSeconds(90))
        Assert.Equal(2, GlobalFunctions.GetTotalMinuteFromSeconds(150))
        ' ChangeScalePercentage(value, total, scale) gives value/total on that scale. 30 of 40 on
        ' 100 is 75. 1 of 3 on 100.02 is exactly 33.34. 1 of 200 on a scale of 1 is 0.005, which
        ' is returned as 0.01.
        Assert.Equal(75.0, GlobalFunctions.ChangeScalePercentage(30, 40, 100))
        Assert.Equal(33.34, GlobalFunctions.ChangeScalePercentage(1, 3, 100.02))
        Assert.Equal(0.01, GlobalFunctions.ChangeScalePercentage(1, 200, 1))
    End Sub

End Class
