Imports System.Data.OleDb

''' <summary>
''' The calculation chain: the site's monthly climate from the nearest stations, the hourly series
''' generated from it, then the monthly and yearly values of those series. A failure is thrown as a
''' status code: "2" a database cannot be read, "3" no station within 1000 km has a value.
''' </summary>
Public Module Chain_algorithms

    Private Const StationsSql As String = "SELECT * FROM mn60_stations WHERE [STypdb] = ? OR [STypdb] = ?"
    Private Const Sigma As Double = 0.0000000567

    ''' <summary>The random numbers of the chain and of mngen, seeded with yearx, so a run repeats.</summary>
    Friend rnd As Random

    Public Sub Calculate()
        Dim site(,) As Double = SiteClimate()
        Call Generate(site)
        Call MonthlyValues()
    End Sub

    ''' <summary>
    ''' Monthly ta, gh, ff, dd, rr, td and rd (rows 0-6) at the site: for each, the weighted mean of the
    ''' up to 4 nearest stations within 1000 km that have it (weights 1 / d², d in km, at least 1), ta
    ''' and td moved to the site's altitude; dd is the nearest station's. Also fills ghi.
    ''' </summary>
    Private Function SiteClimate() As Double(,)
        Dim p As String = CStr(Period_Adaption + 1)
        Dim names() As String = {"ta" & p, "gh" & CStr(Period_AdaptionR + 1), "ff" & p, "dd", "rr" & p, "td" & p, "rd"}
        Dim stations, monthly As List(Of Double())
        Try
            stations = ReadRows("stn2005v.mdb", StationsSql, {"wmonr", "lat", "lon", "alt"}.Concat(names.Select(Function(c) "yn_" & c)).ToArray(), 3, 10)
            monthly = ReadRows("dat2005pwv.mdb", "SELECT * FROM mn60_monthly", {"wmonr", "month"}.Concat(names).ToArray())
        Catch ex As Exception
            Throw New Exception("2")
        End Try

        Dim rows As New Dictionary(Of Double, Double())
        For Each r In monthly
            rows(r(0) * 100 + r(1)) = r
        Next

        Dim site(6, 11) As Double
        For k As Integer = 0 To 6
            Dim near As List(Of Double()) = Nearest(stations, k)
            If near.Count = 0 Then Throw New Exception("3")
            For m As Integer = 0 To 11
                Dim wsum As Double = 0
                For Each s In near
                    Dim w As Double = 1 / Math.Max(1.0, Distance(latitude, longitude, s(1), s(2))) ^ 2
                    Dim v As Double = rows(s(0) * 100 + m + 1)(2 + k)
                    If k = 0 Or k = 5 Then v -= 0.0065 * (altitude - s(3))
                    site(k, m) += w * v
                    wsum += w
                Next
                site(k, m) /= wsum
            Next
        Next

        Dim sum, days As Double
        For m As Integer = 0 To 11
            ghi(m) = CSng(site(1, m))
            sum += ghi(m) * DaysPerMonth(m)
            days += DaysPerMonth(m)
        Next
        ghi(12) = CSng(sum / days)
        Return site
    End Function

    ''' <summary>The stations within 1000 km whose yn_ flag k is 1, nearest first: 4, or 1 for dd (k = 3).</summary>
    Private Function Nearest(ByVal stations As List(Of Double()), ByVal k As Integer) As List(Of Double())
        Return stations.Where(Function(s) s(4 + k) = 1 And Distance(latitude, longitude, s(1), s(2)) <= 1000).
            OrderBy(Function(s) Distance(latitude, longitude, s(1), s(2))).Take(If(k = 3, 1, 4)).ToList()
    End Function

    ''' <summary>The hourly series of every day from the site's monthly climate.</summary>
    Private Sub Generate(ByVal site(,) As Double)
        Dim p0 As Double = 1013.25 * (1 - 0.0065 * altitude / 288.15) ^ 5.255
        Dim ka, tanom, fanom As Double
        rnd = New Random(yearx)

        For m As Integer = 0 To 11
            Dim n As Integer = DaysPerMonth(m)
            Dim d0 As Integer = tnr(m + 1, sy(m + 1))
            Dim g(n - 1, 23), kt(n - 1), tday(n - 1) As Double
            Dim gsum As Double = 0
            For d As Integer = 0 To n - 1
                For h As Integer = 0 To 23
                    g(d, h) = G0(d0 + d + 1, h + 0.5)
                    gsum += g(d, h)
                Next
            Next
            Dim Kt_m As Double = ghi(m) * n * 24 / gsum

            For d As Integer = 0 To n - 1
                ka = AR(ka, 0.3, 0.1)
                tanom = AR(tanom, 0.7, 2)
                fanom = AR(fanom, 0.7, 1)
                kt(d) = Math.Min(0.8, Math.Max(0.02, Kt_m + ka))
                tday(d) = tanom
                For h As Integer = 0 To 23
                    bew(d0 + d, h) = CSng(kt(d) * g(d, h))
                    ta(d0 + d, h) = CSng(site(0, m) + tanom + (4 + 12 * kt(d)) / 2 * Math.Cos(2 * Math.PI * (h + 0.5 - 15) / 24))
                    ff(d0 + d, h) = CSng(site(2, m) * Math.Exp(0.4 * fanom) * (1 + 0.3 * Math.Cos(2 * Math.PI * (h + 0.5 - 14) / 24)))
                    dd(d0 + d, h) = CSng(((site(3, m) + 30 * Gauss()) Mod 360 + 360) Mod 360)
                    prs(d0 + d, h) = CSng(p0 + 20 * (kt(d) - Kt_m))
                Next
            Next
            Call Fit(bew, d0, n, ghi(m), False)
            Call Fit(ta, d0, n, site(0, m), True)
            Call Fit(ff, d0, n, site(2, m), False)

            ' The month's precipitation falls on its rd days of lowest kt, in proportion to 1 - kt.
            Dim wet As List(Of Integer) = Enumerable.Range(0, n).OrderBy(Function(d) kt(d)).Take(Math.Max(1, Math.Min(n, CInt(site(6, m))))).ToList()
            Dim share As Double = wet.Sum(Function(d) 1 - kt(d))

            For d As Integer = 0 To n - 1
                Dim cloud As Double = Math.Min(1, Math.Max(0, 1 - kt(d) / 0.75))
                Dim rain As Double = If(wet.Contains(d), site(4, m) * (1 - kt(d)) / share / 24, 0)
                Dim i As Integer = d0 + d
                For h As Integer = 0 To 23
                    dh(i, h) = If(g(d, h) > 0, CSng(Erbs(bew(i, h) / g(d, h)) * bew(i, h)), 0)
                    bkz(i, h) = bew(i, h) - dh(i, h)
                    ghlum(i, h) = 100 * bkz(i, h) + 120 * dh(i, h)
                    tatp(i, h) = CSng(Math.Min(site(5, m) + tday(d), ta(i, h)))
                    rh(i, h) = rhcalc(tatp(i, h), ta(i, h))
                    ppt(i, h) = CSng(rain)
                    Dim t As Double = ta(i, h) + 273.15
                    Dim eps0 As Double = 1.24 * (Magnus(tatp(i, h)) / t) ^ (1 / 7)
                    ird(i, h) = CSng((cloud + (1 - cloud) * eps0) * Sigma * t ^ 4)
                    iru(i, h) = CSng(-0.97 * Sigma * t ^ 4)
                Next
            Next
        Next

        For Each a In {bew, dd, ff, ppt, prs, ta, tatp, rh, bkz, dh, ghlum, iru, ird}
            For h As Integer = 0 To 23
                a(365, h) = a(0, h)
            Next
        Next
    End Sub

    ''' <summary>Moves (shift) or scales the n days from d0 on so that their hourly mean is target.</summary>
    Private Sub Fit(ByVal a(,) As Single, ByVal d0 As Integer, ByVal n As Integer, ByVal target As Double, ByVal shift As Boolean)
        Dim sum As Double = 0
        For d As Integer = d0 To d0 + n - 1
            For h As Integer = 0 To 23
                sum += a(d, h)
            Next
        Next
        Dim mean As Double = sum / (n * 24)
        For d As Integer = d0 To d0 + n - 1
            For h As Integer = 0 To 23
                a(d, h) = CSng(If(shift, a(d, h) + target - mean, a(d, h) * target / mean))
            Next
        Next
    End Sub

    ''' <summary>Diffuse fraction from the hour's clearness (Erbs).</summary>
    Private Function Erbs(ByVal k As Double) As Double
        If k <= 0.22 Then Return 1 - 0.09 * k
        If k <= 0.8 Then Return 0.9511 - 0.1604 * k + 4.388 * k ^ 2 - 16.638 * k ^ 3 + 12.336 * k ^ 4
        Return 0.165
    End Function

    ''' <summary>Monthly (0-11) and yearly (12) means of the hourly series; the sum for precipitation.</summary>
    Private Sub MonthlyValues()
        Dim hourly = {bew, bkz, dh, ghlum, iru, ird, ta, ff, prs, rh, ppt}
        Dim means = {bgi, bkmonth, DhMonth, ghlumm, irumon, irdmon, tti, ffi, rri, rhi, ppi}
        Dim xs(12), ys(12), sums(12), hours(12) As Double
        For k As Integer = 0 To hourly.Length - 1
            Array.Clear(sums, 0, 13)
            For m As Integer = 0 To 11
                Dim d0 As Integer = tnr(m + 1, sy(m + 1))
                For d As Integer = d0 To d0 + DaysPerMonth(m) - 1
                    For h As Integer = 0 To 23
                        For Each i In {m, 12}
                            sums(i) += hourly(k)(d, h)
                            If k = 0 Then
                                hours(i) += 1
                                xs(i) += ff(d, h) * Math.Cos(dd(d, h) * Math.PI / 180)
                                ys(i) += ff(d, h) * Math.Sin(dd(d, h) * Math.PI / 180)
                            End If
                        Next
                    Next
                Next
            Next
            For i As Integer = 0 To 12
                means(k)(i) = CSng(If(hourly(k) Is ppt, sums(i), sums(i) / hours(i)))
            Next
        Next
        For i As Integer = 0 To 12
            ' Direction of the resultant wind vector, in (0, 360].
            Dim a As Double = Math.Atan2(ys(i), xs(i)) * 180 / Math.PI
            ddi(i) = CSng(If(a <= 0, a + 360, a))
        Next
    End Sub

    ''' <summary>A normal deviate (Box-Muller).</summary>
    Friend Function Gauss() As Double
        Return Math.Sqrt(-2 * Math.Log(1 - rnd.NextDouble())) * Math.Cos(2 * Math.PI * rnd.NextDouble())
    End Function

    ''' <summary>The next value of an AR(1) series of the given lag and spread.</summary>
    Friend Function AR(ByVal prev As Double, ByVal lag As Double, ByVal spread As Double) As Double
        Return lag * prev + spread * Math.Sqrt(1 - lag * lag) * Gauss()
    End Function

    ''' <summary>Altitude of the station of type 3 or 10 nearest to the point.</summary>
    Public Function Get_Altitude(ByVal lat As Single, ByVal lon As Single) As Single
        Return CSng(ReadRows("stn2005v.mdb", StationsSql, {"lat", "lon", "alt"}, 3, 10).
            OrderBy(Function(s) Distance(lat, lon, s(0), s(1))).First()(2))
    End Function

    ''' <summary>Great-circle distance in km.</summary>
    Private Function Distance(ByVal lat1 As Double, ByVal lon1 As Double, ByVal lat2 As Double, ByVal lon2 As Double) As Double
        Const r As Double = Math.PI / 180
        Dim a As Double = Math.Sin((lat2 - lat1) * r / 2) ^ 2 + Math.Cos(lat1 * r) * Math.Cos(lat2 * r) * Math.Sin((lon2 - lon1) * r / 2) ^ 2
        Return 2 * 6371 * Math.Asin(Math.Sqrt(a))
    End Function

    ''' <summary>The named columns of every row that the SQL selects, its "?" taking the values in order.</summary>
    Private Function ReadRows(ByVal db As String, ByVal sql As String, ByVal cols() As String, ByVal ParamArray values() As Object) As List(Of Double())
        Dim rows As New List(Of Double())
        Dim connection As New OleDbConnection("Provider=Microsoft.Jet.OleDb.4.0;Data Source=" & datadir & db)
        connection.Open()
        Try
            Dim command As New OleDbCommand(sql, connection)
            For Each v In values
                command.Parameters.AddWithValue("?", v)
            Next
            Dim reader As OleDbDataReader = command.ExecuteReader()
            While reader.Read()
                rows.Add(cols.Select(Function(c) CDbl(reader(c))).ToArray())
            End While
        Finally
            connection.Close()
        End Try
        Return rows
    End Function

End Module
