Imports Xunit
Imports renberix

' The library keeps its state in module globals: no two tests may run at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class MeteoTests

    Private Shared ReadOnly Data As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data") & "/"

    ''' <summary>The yearly mean temperature (column 12, row 7) of a site near Zürich.</summary>
    Private Shared Function YearTemperature(ByVal alt As Single, ByVal beginnP As Short) As Single
        Return mnd_module1.get_meteo_m(47.38, 8.57, alt, 1, 0, beginnP, 2005, Data).fd(7, 12)
    End Function

    <Fact>
    Public Sub MissingDatabaseGivesStatus12()
        Assert.Equal(12.0F, mnd_module1.get_meteo_m(47.38, 8.57, 556, 1, 0, 1990, 2005, "nowhere/").fd(0, 14))
    End Sub

    <Fact>
    Public Sub SiteFarFromEveryStationGivesStatus3()
        Assert.Equal(3.0F, mnd_module1.get_meteo_m(10, -50, 100, 1, 0, 1990, 2005, Data).fd(0, 14))
    End Sub

    <Fact>
    Public Sub MonthlyTableWithoutTheStationsRowsIsNoSuccess()
        Dim folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "renberix-tests-rowless") & "/"
        IO.Directory.CreateDirectory(folder)
        IO.File.Copy(Data & "stn2005v.mdb", folder & "stn2005v.mdb", True)
        IO.File.WriteAllText(folder & "dat2005pwv.mdb", IO.File.ReadLines(Data & "dat2005pwv.mdb").First())
        Dim status As Single = mnd_module1.get_meteo_m(47.38, 8.57, 556, 1, 0, 1990, 2005, folder).fd(0, 14)
        IO.Directory.Delete(folder, True)
        Assert.Equal(-999.0F, status)
    End Sub

    <Fact>
    Public Sub PeriodSetsAndAltitudeChangeTheTemperature()
        Dim t As Single = YearTemperature(556, 1961)
        Assert.NotEqual(t, YearTemperature(556, 1996))
        ' -0.0065 K/m over 2000 m
        Assert.Equal(t - 13.0, YearTemperature(2556, 1961), 1)
    End Sub

    <Fact>
    Public Sub StationWithoutAValueIsLeftOut()
        ' Strasbourg has no gh1 (yn_gh1 0, the value -999): the site's irradiance comes from the others.
        Dim rec As mnd_class1.f15_14s = mnd_module1.get_meteo_m(48.55, 7.64, 150, 1, 0, 1961, 2005, Data)
        Assert.Equal(0.0F, rec.fd(0, 14))
        Assert.InRange(rec.fd(0, 12), 100, 150)
    End Sub

    <Fact>
    Public Sub AltitudeAndZoneAreFoundFromTheCoordinates()
        Dim given As mnd_class1.f8762_14s = mnd_module1.get_meteo_h(47.38, 8.57, 556, 1, 0, 1990, 2005, Data)
        Dim found As mnd_class1.f8762_14s = mnd_module1.get_meteo_h(47.38, 8.57, -999, -13, 0, 1990, 2005, Data)
        For j As Integer = 0 To 8759
            Assert.Equal(given.fd(0, j), found.fd(0, j))
            Assert.Equal(given.fd(7, j), found.fd(7, j))
        Next
    End Sub

    <Fact>
    Public Sub HourlySeriesAverageToTheMonthlyValues()
        Dim months As mnd_class1.f15_14s = mnd_module1.get_meteo_m(47.38, 8.57, 556, 1, 0, 1990, 2005, Data)
        Dim hours As mnd_class1.f8762_14s = mnd_module1.get_meteo_h(47.38, 8.57, 556, 1, 0, 1990, 2005, Data)
        Dim first As Integer = 0
        For m As Integer = 0 To 11
            Dim n As Integer = DateTime.DaysInMonth(2005, m + 1) * 24
            For Each row In {0, 5, 7}
                Dim sum As Double = 0
                For j As Integer = first To first + n - 1
                    sum += hours.fd(row, j)
                Next
                ' Row 5, precipitation, is the month's sum; the others are means.
                Assert.Equal(months.fd(row, m), If(row = 5, sum, sum / n), 1)
            Next
            first += n
        Next
    End Sub

    <Fact>
    Public Sub MinutesOfAnHourAverageToTheHourAndKeepTheDiffuseWithinGlobal()
        Dim hours As mnd_class1.f8762_14s = mnd_module1.get_meteo_h(47.38, 8.57, 556, 1, 0, 1990, 2005, Data)
        Dim minutes As mnd_class1.f525602_14s = mnd_module1.get_meteo_min(47.38, 8.57, 556, 1, 0, 1990, 2005, Data)
        Assert.Equal(0.0F, minutes.fd(0, 525601))
        ' 12:00 to 13:00 on 16 July (day 196)
        Dim sum As Double = 0
        For mi As Integer = 0 To 59
            Dim j As Integer = (196 * 24 + 12) * 60 + mi
            sum += minutes.fd(0, j)
            Assert.InRange(minutes.fd(10, j), 0, minutes.fd(0, j))
            Assert.Equal(minutes.fd(0, j), minutes.fd(9, j) + minutes.fd(10, j), 2)
        Next
        Assert.Equal(hours.fd(0, 196 * 24 + 12), sum / 60, 1)
        ' A minute's wind direction is that of the neighbouring hour on its side of the half hour.
        Assert.Equal(hours.fd(1, 196 * 24 + 11), minutes.fd(1, (196 * 24 + 12) * 60 + 15))
        Assert.Equal(hours.fd(1, 196 * 24 + 13), minutes.fd(1, (196 * 24 + 12) * 60 + 45))
        ' The interpolation runs on across midnight: the step into a new day is the step before it.
        For j As Integer = 1440 To 525599 Step 1440
            Dim stepIn As Double = minutes.fd(13, j) - minutes.fd(13, j - 1)
            Assert.InRange(Math.Abs(stepIn - (minutes.fd(13, j - 1) - minutes.fd(13, j - 2))), 0, 0.01)
        Next
    End Sub

End Class
