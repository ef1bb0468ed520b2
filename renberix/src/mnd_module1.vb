' Runs a shared calculation chain for one location and repackages its results as fixed-size arrays
' with 14 rows, at monthly, daily, hourly or minute resolution, and also loads one station's
' settings from a database. Each get_meteo_* function fills its array with -999 and checks that
' dat2005pwv.mdb exists under datapath. It then writes the caller's location and period choice
' into module-level state, calls set_location_params and Chain_algorithms.Calculate, and copies or
' aggregates the arrays that calculation leaves behind. The last column of each result carries a
' status code in row 0 and index-12 summary values in rows below it, while the column before it
' holds period years. Since inputs and outputs all travel through shared module state, the steps
' must run in that order and each call replaces the settings left by the previous one.
Imports System.Data.OleDb
Imports System.IO

Public Module mnd_module1

    ''' <summary>
    ''' Period bounds written only by read_wmonr: the T pair comes from the tyear columns or is
    ''' fixed to 1996 and 2005, and the G pair comes from the g1 or g2 columns.
    ''' </summary>
    Private beginnPT, beginnPG, endPT, endPG As Short

    ''' <summary>
    ''' Returns monthly values: columns 0 to 12 take index 0 to 12 of the monthly arrays, column 13
    ''' the period years, and column 14 the status plus the index-12 values. Row 4 is always -999,
    ''' and in column 14 each quantity sits one row lower than in the monthly columns because row 0
    ''' is taken by the status.
    ''' </summary>
    Public Function get_meteo_m(ByVal lat As Single, ByVal lon As Single, ByVal alt As Single, ByVal tzone As Single, ByVal lage As Short, ByVal beginnP As Short, ByVal endP As Short, ByVal datapath As String) As mnd_class1.f15_14s
        Dim i As Long
        Dim j As Long
        Dim month1 As Short
        Dim rec As mnd_class1.f15_14s
        Try
            rec.Initialize()

            ' All 14 by 15 cells start at -999, so any cell not written later keeps that value,
            ' including row 13 of column 14.
            For i = 0 To 13
                For j = 0 To 14
                    rec.fd(i, j) = -999.0F
                Next
            Next

            ' datadir is used as a plain prefix for both database file names, so datapath needs
            ' its trailing separator: the existence check concatenates without adding one.
            datadir = datapath
            outputdir = datadir

            'test if databases are at the requested location
            If File.Exists(datadir & "dat2005pwv.mdb") = False Then
                ' Status 12 marks a missing database file; the array is returned with every data
                ' cell still at -999.
                rec.fd(0, 14) = 12.0F
                Return rec
            End If

            ' The year, station index and name are fixed on every call, whatever the coordinates.
            yearx = 2005
            SIndex = 0
            SName = "tordelio"

            'StationCoordinates
            latitude = lat
            longitude = lon
            altitude = alt
            ' An altitude of -999 or below is treated as absent, and Get_Altitude derives one from
            ' the coordinates.
            If altitude <= -999 Then
                altitude = Get_Altitude(latitude, longitude)
            End If
            ' Offsets below -12 are treated as absent: tzone = -99 makes calc_timezone set IZZone,
            ' which is then copied, while -12 itself is passed through unchanged.
            If tzone >= -12.0 Then
                IZzoneProv = tzone
            Else
                Call calc_timezone()
                IZzoneProv = IZZone
            End If
            lokalProv = lage
            STyp = 5

            SIndexProv = SIndex
            STypProv = STyp

            ' Start years up to 1980 select flag 0 and later years select 1, so beginnP 1961 gives
            ' 0 and 1996 gives 1. Both flags always get the same value here, and the flag later
            ' decides which year pairs land in the period column.
            If beginnP <= 1980 Then
                Period_Adaption = 0
                Period_AdaptionR = 0
            Else
                Period_Adaption = 1
                Period_AdaptionR = 1
            End If

            ' set_location_params has to run after all the shared inputs above are set and before
            ' Calculate.
            Call set_location_params()

            ' Status 0 is written before the calculation, so a run without an exception reports 0.
            rec.fd(0, 14) = 0.0F

            Try
                Call Chain_algorithms.Calculate()

            Catch ex1 As Exception
                ' An exception from the chain stores its message, converted to a number, as the
                ' status; the copying below still runs on whatever the arrays hold.
                rec.fd(0, 14) = Fix(ex1.Message)
            End Try


            j = -1
            ' month1 runs 0 to 12 and j starts at -1, so j always equals month1 and columns 0 to
            ' 12 are filled.
            For month1 = 0 To 12
                j += 1

                rec.fd(0, j) = bgi(month1)
                rec.fd(1, j) = ddi(month1)
                rec.fd(2, j) = ffi(month1)
                ' Row 3 is 97 percent of row 2; for example, 5.0 gives 4.85.
                rec.fd(3, j) = 0.97 * ffi(month1)
                rec.fd(4, j) = -999.0F
                rec.fd(5, j) = ppi(month1)
                rec.fd(6, j) = rri(month1)
                rec.fd(7, j) = tti(month1)
                rec.fd(8, j) = rhi(month1)
                rec.fd(9, j) = bkmonth(month1)
                ' SHF chooses which of the two arrays feeds row 10, and the same switch picks the
                ' summary entry in column 14.
                If SHF = True Then
                    rec.fd(10, j) = dhhmonth(month1)
                Else
                    rec.fd(10, j) = DhMonth(month1)
                End If
                rec.fd(11, j) = ghlumm(month1)
                rec.fd(12, j) = -irumon(month1)
                rec.fd(13, j) = irdmon(month1)
            Next

            ' Rows 0 and 1 of column 13 hold one year pair and rows 2 and 3 another, both fixed by
            ' the period flag.
            If Period_Adaption = 0 Then
                rec.fd(0, 13) = 1961.0F
                rec.fd(1, 13) = 1990.0F
                rec.fd(2, 13) = 1961.0F
                rec.fd(3, 13) = 1990.0F
            Else
                rec.fd(0, 13) = 1996.0F
                rec.fd(1, 13) = 2005.0F
                rec.fd(2, 13) = 1980.0F
                rec.fd(3, 13) = 2000.0F
            End If


            rec.fd(1, 14) = bgi(12)
            rec.fd(2, 14) = ddi(12)
            rec.fd(3, 14) = ffi(12)
            rec.fd(4, 14) = ppi(12)
            rec.fd(5, 14) = rri(12)
            rec.fd(6, 14) = tti(12)
            rec.fd(7, 14) = rhi(12)
            rec.fd(8, 14) = bkmonth(12)
            If SHF = True Then
                rec.fd(9, 14) = dhhmonth(12)
            Else
                rec.fd(9, 14) = DhMonth(12)
            End If
            rec.fd(10, 14) = ghlumm(12)
            rec.fd(11, 14) = -irumon(12)
            rec.fd(12, 14) = irdmon(12)

            Return rec
        Catch ex As Exception
            ' Any other failure, such as a message that Fix cannot read, sets the status back to -999.
            rec.fd(0, 14) = -999.0F
            Return rec
        End Try

    End Function

    ''' <summary>
    ''' Returns daily values built from the hourly arrays. Each day column holds 24-hour means,
    ''' except row 5, which is a 24-hour sum, and row 1, which is a vector-averaged angle. Column
    ''' 365 gets the period years and column 366 the status plus the same index-12 summaries as the
    ''' monthly result.
    ''' </summary>
    Public Function get_meteo_d(ByVal lat As Single, ByVal lon As Single, ByVal alt As Single, ByVal tzone As Single, ByVal lage As Short, ByVal beginnP As Short, ByVal endP As Short, ByVal datapath As String) As mnd_class1.f367_14s
        Dim i As Long
        Dim j As Long
        Dim azimut_d As Single
        Dim Xs, Ys, gh_sum, dh_sum, bkz_sum, ff_sum, ghlum_sum As Single
        Dim ta_sum, iru_sum, ird_sum, ppt_sum, prs_sum, tatp_sum As Single
        Dim month1 As Short
        Dim rec As mnd_class1.f367_14s
        Try
            rec.Initialize()

            For i = 0 To 13
                For j = 0 To 366
                    rec.fd(i, j) = -999.0F
                Next
            Next

            datadir = datapath
            outputdir = datadir

            'test if databases are at the requested location
            If File.Exists(datadir & "dat2005pwv.mdb") = False Then
                ' Same missing-file status as the monthly function, placed in the last column of
                ' this wider array.
                rec.fd(0, 366) = 12.0F
                Return rec
            End If

            yearx = 2005
            SIndex = 0
            SName = "tordelio"

            'StationCoordinates
            latitude = lat
            longitude = lon
            altitude = alt
            If altitude <= -999 Then
                altitude = Get_Altitude(latitude, longitude)
            End If
            If tzone >= -12.0 Then
                IZzoneProv = tzone
            Else
                Call calc_timezone()
                IZzoneProv = IZZone
            End If
            lokalProv = lage
            STyp = 5

            SIndexProv = SIndex
            STypProv = STyp

            If beginnP <= 1980 Then
                Period_Adaption = 0
                Period_AdaptionR = 0
            Else
                Period_Adaption = 1
                Period_AdaptionR = 1
            End If

            Call set_location_params()

            rec.fd(0, 366) = 0.0F

            Try
                Call Chain_algorithms.Calculate()
            Catch ex1 As Exception
                ' Status stays 0 unless the chain throws; the daily averaging below still runs on
                ' whatever the hourly arrays hold.
                rec.fd(0, 366) = Fix(ex1.Message)
            End Try

            j = -1
            ' Days are numbered consecutively across months, so with month lengths summing to 365
            ' the day columns are 0 to 364 and end just before the fixed columns.
            For month1 = 0 To 11
                dpm = Sonne.DaysPerMonth(month1)

                For dofm = 0 To dpm - 1
                    j += 1
                    ' dofy is the row index into the hourly arrays: the day within the month
                    ' offset by a tnr lookup for that month.
                    dofy = dofm + tnr(month1 + 1, sy(month1 + 1))

                    ' Every sum restarts for each day.
                    gh_sum = 0.0F
                    ff_sum = 0.0F
                    azimut_d = 0.0F
                    ghlum_sum = 0.0F
                    Ys = 0.0F
                    Xs = 0.0F
                    ta_sum = 0.0F
                    iru_sum = 0.0F
                    ird_sum = 0.0F
                    bkz_sum = 0.0F
                    dh_sum = 0.0F
                    ppt_sum = 0.0F
                    prs_sum = 0.0F
                    tatp_sum = 0.0F

                    For hi = 0 To 23
                        gh_sum += bew(dofy, hi)
                        ' This raw sum of dd survives only when both vector components are zero
                        ' and ff_sum is not; every other case replaces it below.
                        azimut_d += dd(dofy, hi)
                        ' Each hour adds a vector of length ff at angle dd, converted by
                        ' 0.01745329 (pi/180), so hours with small ff pull the averaged angle less
                        ' than hours with large ff.
                        Ys += (ff(dofy, hi) * System.Math.Sin(dd(dofy, hi) * 0.01745329))
                        Xs += (ff(dofy, hi) * System.Math.Cos(dd(dofy, hi) * 0.01745329))
                        ff_sum += ff(dofy, hi)
                        ppt_sum += ppt(dofy, hi)
                        prs_sum += prs(dofy, hi)
                        ta_sum += ta(dofy, hi)
                        tatp_sum += tatp(dofy, hi)
                        bkz_sum += bkz(dofy, hi)
                        If SHF = True Then
                            dh_sum += Dkh(dofy, hi)
                        Else
                            dh_sum += dh(dofy, hi)
                        End If
                        ghlum_sum += ghlum(dofy, hi)
                        iru_sum += -iru(dofy, hi)
                        ird_sum += ird(dofy, hi)
                    Next

                    rec.fd(0, j) = gh_sum / 24.0F

                    If Ys > 0 Then
                        ' The atan of Xs/Ys is converted to degrees by 57.29577951 (180/pi) and
                        ' measured from 90 or 270 depending on the sign of Ys. For example, Xs = 0
                        ' and Ys = 5 gives 90, Xs = 5 and Ys = 5 gives 45, and Xs = 0 and Ys = -5
                        ' gives 270.
                        azimut_d = 90.0F - (57.29577951 * System.Math.Atan((Xs / Ys)))
                    ElseIf Ys < 0 Then
                        azimut_d = 270.0F - (57.29577951 * System.Math.Atan((Xs / Ys)))
                    ElseIf Xs > 0 Then
                        azimut_d = 360.0F
                    ElseIf Xs < 0 Then
                        azimut_d = 180.0F
                    ElseIf ff_sum = 0 Then
                        azimut_d = 0.0F
                    End If

                    rec.fd(1, j) = azimut_d
                    rec.fd(2, j) = ff_sum / 24.0F
                    rec.fd(3, j) = 0.97 * ff_sum / 24.0
                    rec.fd(4, j) = -999.0F
                    ' Row 5 is the daily total, not a mean.
                    rec.fd(5, j) = ppt_sum
                    rec.fd(6, j) = prs_sum / 24.0F
                    rec.fd(7, j) = ta_sum / 24.0F
                    ' rhcalc receives the daily means of tatp and ta, not a mean of hourly rhcalc
                    ' results.
                    rec.fd(8, j) = rhcalc(tatp_sum / 24.0F, ta_sum / 24.0F)
                    rec.fd(9, j) = bkz_sum / 24.0F
                    rec.fd(10, j) = dh_sum / 24.0F
                    rec.fd(11, j) = ghlum_sum / 24.0F
                    ' iru was negated while summing, so row 12 carries the opposite sign of the
                    ' source array, as in the monthly result.
                    rec.fd(12, j) = iru_sum / 24.0F
                    rec.fd(13, j) = ird_sum / 24.0F
                Next dofm
            Next month1

            ' This column is written after the day loop, so with 365 days no daily value lands
            ' here.
            If Period_Adaption = 0 Then
                rec.fd(0, 365) = 1961.0F
                rec.fd(1, 365) = 1990.0F
                rec.fd(2, 365) = 1961.0F
                rec.fd(3, 365) = 1990.0F
            Else
                rec.fd(0, 365) = 1996.0F
                rec.fd(1, 365) = 2005.0F
                rec.fd(2, 365) = 1980.0F
                rec.fd(3, 365) = 2000.0F
            End If


            rec.fd(1, 366) = bgi(12)
            rec.fd(2, 366) = ddi(12)
            rec.fd(3, 366) = ffi(12)
            rec.fd(4, 366) = ppi(12)
            rec.fd(5, 366) = rri(12)
            rec.fd(6, 366) = tti(12)
            rec.fd(7, 366) = rhi(12)
            rec.fd(8, 366) = bkmonth(12)
            If SHF = True Then
                rec.fd(9, 366) = dhhmonth(12)
            Else
                rec.fd(9, 366) = DhMonth(12)
            End If
            rec.fd(10, 366) = ghlumm(12)
            rec.fd(11, 366) = -irumon(12)
            rec.fd(12, 366) = irdmon(12)

            Return rec

        Catch ex As Exception
            rec.fd(0, 366) = -999.0F
            Return rec
        End Try
    End Function

    ''' <summary>
    ''' Returns one column per hour, copied from the hourly arrays in day order, 24 per day. With
    ''' 365 days, hours fill columns 0 to 8759 (365 times 24 is 8760); column 8760 gets the period
    ''' years and column 8761 the status plus index-12 summaries.
    ''' </summary>
    Public Function get_meteo_h(ByVal lat As Single, ByVal lon As Single, ByVal alt As Single, ByVal tzone As Single, ByVal lage As Short, ByVal beginnP As Short, ByVal endP As Short, ByVal datapath As String) As mnd_class1.f8762_14s
        Dim i As Long
        Dim j As Long
        Dim month1 As Short
        Dim rec As mnd_class1.f8762_14s
        Try
            rec.Initialize()

            For i = 0 To 13
                For j = 0 To 8761
                    rec.fd(i, j) = -999.0F
                Next
            Next

            datadir = datapath
            outputdir = datadir

            'test if databases are at the requested location
            If File.Exists(datadir & "dat2005pwv.mdb") = False Then
                rec.fd(0, 8761) = 12.0F
                Return rec
            End If

            yearx = 2005

            SIndex = 0
            SName = "tordelio"

            'StationCoordinates
            latitude = lat
            longitude = lon
            altitude = alt
            If altitude <= -999 Then
                altitude = Get_Altitude(latitude, longitude)
            End If
            If tzone >= -12.0 Then
                IZzoneProv = tzone
            Else
                Call calc_timezone()
                IZzoneProv = IZZone
            End If
            lokalProv = lage
            STyp = 5

            SIndexProv = SIndex
            STypProv = STyp

            If beginnP <= 1980 Then
                Period_Adaption = 0
                Period_AdaptionR = 0
            Else
                Period_Adaption = 1
                Period_AdaptionR = 1
            End If

            Call set_location_params()

            rec.fd(0, 8761) = 0.0F

            Try
                Call Chain_algorithms.Calculate()
            Catch ex1 As Exception
                rec.fd(0, 8761) = Fix(ex1.Message)
            End Try

            j = -1
            For month1 = 0 To 11
                dpm = Sonne.DaysPerMonth(month1)

                For dofm = 0 To dpm - 1
                    dofy = dofm + tnr(month1 + 1, sy(month1 + 1))
                    For hi = 0 To 23
                        ' j advances once per hour across the whole year; for example, the third
                        ' day of the first month at hour 5 lands in column 2 * 24 + 5 = 53.
                        j += 1
                        rec.fd(0, j) = bew(dofy, hi)
                        rec.fd(1, j) = dd(dofy, hi)
                        rec.fd(2, j) = ff(dofy, hi)
                        rec.fd(3, j) = ff(dofy, hi) * 0.97
                        rec.fd(4, j) = -999.0F
                        rec.fd(5, j) = ppt(dofy, hi)
                        rec.fd(6, j) = prs(dofy, hi)
                        rec.fd(7, j) = ta(dofy, hi)
                        ' Row 8 copies the rh array directly, whereas the daily and minute results
                        ' compute row 8 with rhcalc.
                        rec.fd(8, j) = rh(dofy, hi)
                        rec.fd(9, j) = bkz(dofy, hi)
                        If SHF = True Then
                            rec.fd(10, j) = Dkh(dofy, hi)
                        Else
                            rec.fd(10, j) = dh(dofy, hi)
                        End If
                        rec.fd(11, j) = ghlum(dofy, hi)
                        rec.fd(12, j) = -iru(dofy, hi)
                        rec.fd(13, j) = ird(dofy, hi)
                    Next
                Next dofm
            Next month1

            If Period_Adaption = 0 Then
                rec.fd(0, 8760) = 1961.0F
                rec.fd(1, 8760) = 1990.0F
                rec.fd(2, 8760) = 1961.0F
                rec.fd(3, 8760) = 1990.0F
            Else
                rec.fd(0, 8760) = 1996.0F
                rec.fd(1, 8760) = 2005.0F
                rec.fd(2, 8760) = 1980.0F
                rec.fd(3, 8760) = 2000.0F
            End If


            rec.fd(1, 8761) = bgi(12)
            rec.fd(2, 8761) = ddi(12)
            rec.fd(3, 8761) = ffi(12)
            rec.fd(4, 8761) = ppi(12)
            rec.fd(5, 8761) = rri(12)
            rec.fd(6, 8761) = tti(12)
            rec.fd(7, 8761) = rhi(12)
            rec.fd(8, 8761) = bkmonth(12)
            If SHF = True Then
                rec.fd(9, 8761) = dhhmonth(12)
            Else
                rec.fd(9, 8761) = DhMonth(12)
            End If
            rec.fd(10, 8761) = ghlumm(12)
            rec.fd(11, 8761) = -irumon(12)
            rec.fd(12, 8761) = irdmon(12)

            Return rec

        Catch ex As Exception
            rec.fd(0, 8761) = -999.0F
            Return rec
        End Try
    End Function

    ''' <summary>
    ''' Returns one column per minute. Hourly values are interpolated linearly around each hour's
    ''' midpoint, while rows 0, 9 and 10 come from minute arrays. Column 525600 gets the period
    ''' years and column 525601 the status plus only three summaries.
    ''' </summary>
    Public Function get_meteo_min(ByVal lat As Single, ByVal lon As Single, ByVal alt As Single, ByVal tzone As Single, ByVal lage As Short, ByVal beginnP As Short, ByVal endP As Short, ByVal datapath As String) As mnd_class1.f525602_14s
        Dim i As Long
        Dim j As Long
        Dim ghhm As Single
        Dim ta1, ta2, tatp2, tam, tatpm As Single
        Dim dd2, ff2, bew2, iru2, ird2, ghh2, prs2, ppt1, ppt2 As Single
        Dim prs1, ff1, tatp1, ird1, iru1, ffm As Single
        Dim bew1, dd1, ghh1 As Single
        Dim irum, irdm, prsm, pptm, bewm, ddm As Single
        Dim ldm As Long
        Dim mi As Short
        Dim month1 As Short
        Dim rec As mnd_class1.f525602_14s
        Try
            rec.Initialize()

            For i = 0 To 13
                For j = 0 To 525601
                    rec.fd(i, j) = -999.0F
                Next
            Next

            datadir = datapath
            outputdir = datadir

            'test if databases are at the requested location
            If File.Exists(datadir & "dat2005pwv.mdb") = False Then
                rec.fd(0, 525601) = 12.0F
                Return rec
            End If

            yearx = 2005

            SIndex = 0
            SName = "tordelio"

            'StationCoordinates
            latitude = lat
            longitude = lon
            altitude = alt
            If altitude <= -999 Then
                altitude = Get_Altitude(latitude, longitude)
            End If
            If tzone >= -12.0 Then
                IZzoneProv = tzone
            Else
                Call calc_timezone()
                IZzoneProv = IZZone
            End If
            lokalProv = lage
            STyp = 5

            SIndexProv = SIndex
            STypProv = STyp

            If beginnP <= 1980 Then
                Period_Adaption = 0
                Period_AdaptionR = 0
            Else
                Period_Adaption = 1
                Period_AdaptionR = 1
            End If


            Call set_location_params()
            rec.fd(0, 525601) = 0.0F

            Try
                Call Chain_algorithms.Calculate()
            Catch ex1 As Exception
                rec.fd(0, 525601) = Fix(ex1.Message)
            End Try

            Try
                ' These run after Calculate and before the minute loop that reads bemi, ghmi and
                ' dhmi. A failure in either sets status 4, replacing any status left by Calculate.
                Call mngen.ktmin_gen2()
                Call mngen.diffuse_dirint()
            Catch ex2 As Exception
                rec.fd(0, 525601) = 4.0F
            End Try

            ' ldm counts minutes across the year; with 365 days it ends at 525599, just before the
            ' fixed columns.
            ldm = -1
            For month1 = 0 To 11
                dpm = Sonne.DaysPerMonth(month1)

                For dofm = 0 To dpm - 1
                    dofy = dofm + tnr(month1 + 1, sy(month1 + 1))

                    ' For each hour the previous and next hour's values are gathered first,
                    ' crossing day boundaries where needed, and then 60 minutes are built from
                    ' them.
                    For hi = 0 To 23
                        If hi < 23 Then
                            ta2 = ta(dofy, hi + 1)
                            ff2 = ff(dofy, hi + 1)
                            tatp2 = tatp(dofy, hi + 1)
                            iru2 = iru(dofy, hi + 1)
                            ird2 = ird(dofy, hi + 1)
                            prs2 = prs(dofy, hi + 1)
                            ppt2 = ppt(dofy, hi + 1)
                            bew2 = bew(dofy, hi + 1)
                            dd2 = dd(dofy, hi + 1)
                            ghh2 = ghlum(dofy, hi + 1)
                        Else
                            ' At hour 23, the next-hour values are the next day's hour 0. On day
                            ' 365 or later, the current hour is reused, so the interpolation slope
                            ' is zero.
                            If dofy < 365 Then
                                ta2 = ta(dofy + 1, 0)
                                ff2 = ff(dofy + 1, 0)
                                tatp2 = tatp(dofy + 1, 0)
                                iru2 = iru(dofy + 1, 0)
                                ird2 = ird(dofy + 1, 0)
                                prs2 = prs(dofy + 1, 0)
                                ppt2 = ppt(dofy + 1, 0)
                                bew2 = bew(dofy + 1, 0)
                                dd2 = dd(dofy + 1, 0)
                                ghh2 = ghlum(dofy + 1, 0)
                            Else
                                ta2 = ta(dofy, hi)
                                ff2 = ff(dofy, hi)
                                tatp2 = tatp(dofy, hi)
                                iru2 = iru(dofy, hi)
                                ird2 = ird(dofy, hi)
                                prs2 = prs(dofy, hi)
                                ppt2 = ppt(dofy, hi)
                                bew2 = bew(dofy, hi)
                                dd2 = dd(dofy, hi)
                                ghh2 = ghlum(dofy, hi)
                            End If
                        End If

                        If hi > 0 Then
                            ta1 = ta(dofy, hi - 1)
                            ff1 = ff(dofy, hi - 1)
                            tatp1 = tatp(dofy, hi - 1)
                            iru1 = iru(dofy, hi - 1)
                            ird1 = ird(dofy, hi - 1)
                            prs1 = prs(dofy, hi - 1)
                            ppt1 = ppt(dofy, hi - 1)
                            bew1 = bew(dofy, hi - 1)
                            dd1 = dd(dofy, hi - 1)
                            ghh1 = ghlum(dofy, hi - 1)
                        Else
                            ' At hour 0 the previous values are the prior day's hour 23; on day 0
                            ' the current hour is reused, which makes the first half-hour flat.
                            If dofy > 0 Then
                                ta1 = ta(dofy - 1, 23)
                                ff1 = ff(dofy - 1, 23)
                                tatp1 = tatp(dofy - 1, 23)
                                iru1 = iru(dofy - 1, 23)
                                ird1 = ird(dofy - 1, 23)
                                prs1 = prs(dofy - 1, 23)
                                ppt1 = ppt(dofy - 1, 23)
                                bew1 = bew(dofy - 1, 23)
                                dd1 = dd(dofy - 1, 23)
                                ghh1 = ghlum(dofy - 1, 23)
                            Else
                                ta1 = ta(dofy, hi)
                                ff1 = ff(dofy, hi)
                                tatp1 = tatp(dofy, hi)
                                iru1 = iru(dofy, hi)
                                ird1 = ird(dofy, hi)
                                prs1 = prs(dofy, hi)
                                ppt1 = ppt(dofy, hi)
                                bew1 = bew(dofy, hi)
                                dd1 = dd(dofy, hi)
                                ghh1 = ghlum(dofy, hi)
                            End If
                        End If

                        For mi = 0 To 59
                            ldm += 1
                            ' Each hourly value is placed at minute 30: the second half slopes
                            ' toward the next hour and the first half comes up from the previous
                            ' hour. For example, with previous 8, current 10 and next 12, minute 0
                            ' gives -30/60 * (10 - 8) + 10 = 9, minute 30 gives 10, and minute 45
                            ' gives 15/60 * (12 - 10) + 10 = 10.5.
                            If mi >= 30 Then
                                tam = (mi - 30) / 60 * (ta2 - ta(dofy, hi)) + ta(dofy, hi)
                                ffm = (mi - 30) / 60 * (ff2 - ff(dofy, hi)) + ff(dofy, hi)
                                tatpm = (mi - 30) / 60 * (tatp2 - tatp(dofy, hi)) + tatp(dofy, hi)
                                irum = (mi - 30) / 60 * (iru2 - iru(dofy, hi)) + iru(dofy, hi)
                                irdm = (mi - 30) / 60 * (ird2 - ird(dofy, hi)) + ird(dofy, hi)
                                prsm = (mi - 30) / 60 * (prs2 - prs(dofy, hi)) + prs(dofy, hi)
                                pptm = (mi - 30) / 60 * (ppt2 - ppt(dofy, hi)) + ppt(dofy, hi)
                                bewm = (mi - 30) / 60 * (bew2 - bew(dofy, hi)) + bew(dofy, hi)
                                ghhm = (mi - 30) / 60 * (ghh2 - ghlum(dofy, hi)) + ghlum(dofy, hi)
                                ' The angle is not interpolated: the second half takes the next
                                ' hour's value and the first half the previous hour's, so the
                                ' current hour's own value appears only where a neighbour falls
                                ' back to it.
                                ddm = dd2
                            Else
                                tam = (mi - 30) / 60 * (ta(dofy, hi) - ta1) + ta(dofy, hi)
                                ffm = (mi - 30) / 60 * (ff(dofy, hi) - ff1) + ff(dofy, hi)
                                tatpm = (mi - 30) / 60 * (tatp(dofy, hi) - tatp1) + tatp(dofy, hi)
                                irum = (mi - 30) / 60 * (iru(dofy, hi) - iru1) + iru(dofy, hi)
                                irdm = (mi - 30) / 60 * (ird(dofy, hi) - ird1) + ird(dofy, hi)
                                prsm = (mi - 30) / 60 * (prs(dofy, hi) - prs1) + prs(dofy, hi)
                                pptm = (mi - 30) / 60 * (ppt(dofy, hi) - ppt1) + ppt(dofy, hi)
                                bewm = (mi - 30) / 60 * (bew(dofy, hi) - bew1) + bew(dofy, hi)
                                ghhm = (mi - 30) / 60 * (ghlum(dofy, hi) - ghh1) + ghlum(dofy, hi)
                                ddm = dd1
                            End If
                            ' hi * 60 + mi is the minute of the day; for example, hour 13 minute 5
                            ' is 785. The minute value goes into row 0 only when it is above -999
                            ' and ghmi at that minute is positive; otherwise the interpolated
                            ' hourly value is used.
                            If bemi(dofy, hi * 60 + mi) > -999 And ghmi(dofy, hi * 60 + mi) > 0 Then
                                rec.fd(0, ldm) = bemi(dofy, hi * 60 + mi)
                            Else
                                rec.fd(0, ldm) = bewm
                            End If
                            rec.fd(1, ldm) = ddm
                            rec.fd(2, ldm) = ffm
                            rec.fd(3, ldm) = ffm * 0.97
                            rec.fd(4, ldm) = -999.0F
                            rec.fd(5, ldm) = pptm
                            rec.fd(6, ldm) = prsm
                            rec.fd(7, ldm) = tam
                            ' rhcalc works on this minute's interpolated tatp and ta.
                            rec.fd(8, ldm) = rhcalc(tatpm, tam)
                            ' Row 9 is the difference of the two minute arrays and row 10 the
                            ' second of them, with no SHF switch as used at coarser resolutions.
                            rec.fd(9, ldm) = ghmi(dofy, hi * 60 + mi) - dhmi(dofy, hi * 60 + mi)
                            rec.fd(10, ldm) = dhmi(dofy, hi * 60 + mi)
                            rec.fd(11, ldm) = ghhm
                            rec.fd(12, ldm) = -irum
                            rec.fd(13, ldm) = irdm
                        Next mi
                    Next hi
                Next dofm
            Next month1

            If Period_Adaption = 0 Then
                rec.fd(0, 525600) = 1961.0F
                rec.fd(1, 525600) = 1990.0F
                rec.fd(2, 525600) = 1961.0F
                rec.fd(3, 525600) = 1990.0F
            Else
                rec.fd(0, 525600) = 1996.0F
                rec.fd(1, 525600) = 2005.0F
                rec.fd(2, 525600) = 1980.0F
                rec.fd(3, 525600) = 2000.0F
            End If

            ' Only rows 1 to 3 of the last column get summaries here, from ghi, tti and ffi at
            ' index 12; rows 4 to 13 stay -999.
            rec.fd(1, 525601) = ghi(12)
            rec.fd(2, 525601) = tti(12)
            rec.fd(3, 525601) = ffi(12)
            Return rec

        Catch ex As Exception
            rec.fd(0, 525601) = -999.0F
            Return rec
        End Try
    End Function

    ''' <summary>
    ''' Loads one station's settings into the shared state: name, coordinates, local flag, time
    ''' zone, period years and the 13 Param flags. Rows are chosen by SIndex and limited to STypdb 3
    ''' or 10. Each matching row overwrites the previous one, so the last row read wins, and with no
    ''' match every value keeps what it held before.
    ''' </summary>
    Friend Sub read_wmonr()
        Dim command1 As OleDbCommand
        Dim connection1 As OleDbConnection
        Dim dataReader1 As OleDbDataReader
        Dim SQLstring, dbname, StoreConnection As String

        ' SIndex is concatenated into the SQL text as a number, so the query depends on its string
        ' form.
        SQLstring = "SELECT * FROM mn60_stations WHERE [wmonr] = " & SIndex & " and ([STypdb] = 3 or [STypdb] = 10)"

        ' The station file is opened from datadir, so datadir must already be set when this runs.
        dbname = datadir & "stn2005v.mdb"
        StoreConnection = "Provider=Microsoft.Jet.OleDb.4.0;Data Source=" & dbname
        connection1 = New OleDbConnection(StoreConnection)

        Try
            connection1.Open()
            command1 = New OleDbCommand(SQLstring, connection1)
            dataReader1 = command1.ExecuteReader()
            While dataReader1.Read()
                SName = CStr(dataReader1("snamedb"))
                latitude = CSng(dataReader1("lat"))
                longitude = CSng(dataReader1("lon"))
                altitude = CSng(dataReader1("alt"))
                lokalProv = CShort(dataReader1("lokaldb"))
                ' The stored time zone is negated on reading, so a stored 1 becomes -1.
                IZzoneProv = CSng(-dataReader1("izzonedb"))

                ' Period_Adaption chooses the T years and Period_AdaptionR the G years; both are
                ' only read here, so they must be set before the call.
                If Period_Adaption = 0 Then
                    beginnPT = CShort(dataReader1("tyearbeg"))
                    endPT = CShort(dataReader1("tyearend"))
                Else
                    beginnPT = 1996
                    endPT = 2005
                End If


                If Period_AdaptionR = 0 Then
                    beginnPG = CShort(dataReader1("g1yearbeg"))
                    endPG = CShort(dataReader1("g1yearend"))
                Else
                    beginnPG = CShort(dataReader1("g2yearbeg"))
                    endPG = CShort(dataReader1("g2yearend"))
                End If

                ' Each Param index from 0 to 12 is tied to one fixed column, and this order gives
                ' each index its meaning for every reader of Param.
                Param(0) = CShort(dataReader1("yn_ta1"))
                Param(1) = CShort(dataReader1("yn_gh1"))
                Param(2) = CShort(dataReader1("yn_ff1"))
                Param(3) = CShort(dataReader1("yn_dd"))
                Param(4) = CShort(dataReader1("yn_rr1"))
                Param(5) = CShort(dataReader1("yn_sd"))
                Param(6) = CShort(dataReader1("yn_td1"))
                Param(7) = CShort(dataReader1("yn_rd"))
                Param(8) = CShort(dataReader1("yn_ta2"))
                Param(9) = CShort(dataReader1("yn_gh2"))
                Param(10) = CShort(dataReader1("yn_ff2"))
                Param(11) = CShort(dataReader1("yn_rr2"))
                Param(12) = CShort(dataReader1("yn_td2"))

            End While
            connection1.Close()
        Catch ex As Exception
            connection1.Close()

            ' The connection is closed on failure too, and the error is rethrown as a new
            ' Exception carrying only the message, so the original exception type and stack trace
            ' are not passed on.
            Throw New Exception(ex.Message)
        End Try
    End Sub

End Module
