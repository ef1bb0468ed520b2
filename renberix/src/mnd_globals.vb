''' <summary>
''' State shared by mnd_module1 and the calculation chain, with the site and calendar helpers.
''' Monthly arrays hold months 0-11 and the year at 12; hourly arrays hold days 0-364 and, at day 365,
''' a copy of day 0.
''' </summary>
Public Module mnd_globals

    Public datadir, outputdir, SName As String
    Public yearx As Short
    Public SIndex, SIndexProv As Integer
    Public STyp, STypProv, lokalProv, Period_Adaption, Period_AdaptionR As Short
    Public latitude, longitude, altitude, IZzoneProv, IZZone As Single
    ''' <summary>False: the diffuse series come from dh and DhMonth. Dkh and dhhmonth are never filled.</summary>
    Public SHF As Boolean
    Public Param(12) As Short
    Public dpm, dofy As Integer

    ''' <summary>First day index of month 1-12 in a common (0) and a leap (1) year.</summary>
    Public tnr(,) As Short = {{0, 0}, {0, 0}, {31, 31}, {59, 60}, {90, 91}, {120, 121}, {151, 152},
                              {181, 182}, {212, 213}, {243, 244}, {273, 274}, {304, 305}, {334, 335}}
    ''' <summary>1 where the year of month 1-12 is a leap year.</summary>
    Public sy(12) As Short

    ''' <summary>The site's monthly global irradiance from the stations, the input of the generator.</summary>
    Public ghi(12) As Single
    Public bgi(12), ddi(12), ffi(12), ppi(12), rri(12), tti(12), rhi(12) As Single
    Public bkmonth(12), DhMonth(12), dhhmonth(12), ghlumm(12), irumon(12), irdmon(12) As Single

    Public bew(365, 23), dd(365, 23), ff(365, 23), ppt(365, 23), prs(365, 23), ta(365, 23), tatp(365, 23) As Single
    Public rh(365, 23), bkz(365, 23), dh(365, 23), Dkh(365, 23), ghlum(365, 23), iru(365, 23), ird(365, 23) As Single

    Public bemi(364, 1439), ghmi(364, 1439), dhmi(364, 1439) As Single

    ''' <summary>The time zone, in hours east, from the longitude.</summary>
    Public Sub calc_timezone()
        IZZone = CSng(Math.Round(longitude / 15.0))
    End Sub

    ''' <summary>Loads the station given by SIndex, if any, and the leap-year flags of yearx.</summary>
    Public Sub set_location_params()
        Call read_wmonr()
        For m As Integer = 1 To 12
            sy(m) = If(DateTime.IsLeapYear(yearx), 1S, 0S)
        Next
    End Sub

    ''' <summary>Relative humidity in % from dew point and air temperature (Magnus formula), at most 100.</summary>
    Public Function rhcalc(ByVal td As Single, ByVal ta As Single) As Single
        Return CSng(Math.Min(100.0, 100.0 * Magnus(td) / Magnus(ta)))
    End Function

    ''' <summary>Saturation vapour pressure in hPa over water at t °C.</summary>
    Friend Function Magnus(ByVal t As Double) As Double
        Return 6.112 * Math.Exp(17.62 * t / (243.12 + t))
    End Function

End Module
