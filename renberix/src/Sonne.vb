''' <summary>
''' Calendar of yearx and the sun's position at the site. Day n counts from 1 on 1 January; time t is
''' local standard time in hours (zone IZzoneProv), so an hour's middle is h + 0.5.
''' </summary>
Public Module Sonne

    Private Const Rad As Double = Math.PI / 180.0

    ''' <summary>Days of month m + 1 (m = 0-11) in yearx.</summary>
    Public Function DaysPerMonth(ByVal m As Integer) As Integer
        Return DateTime.DaysInMonth(yearx, m + 1)
    End Function

    ''' <summary>Solar declination in degrees.</summary>
    Public Function Declination(ByVal n As Integer) As Double
        Return 23.45 * Math.Sin(Rad * 360.0 * (284 + n) / 365.0)
    End Function

    ''' <summary>Equation of time in minutes.</summary>
    Public Function EquationOfTime(ByVal n As Integer) As Double
        Dim b As Double = Rad * 360.0 * (n - 81) / 364.0
        Return 9.87 * Math.Sin(2 * b) - 7.53 * Math.Cos(b) - 1.5 * Math.Sin(b)
    End Function

    ''' <summary>Apparent solar time in hours at the site's longitude.</summary>
    Public Function SolarTime(ByVal n As Integer, ByVal t As Double) As Double
        Return t + (4.0 * (longitude - 15.0 * IZzoneProv) + EquationOfTime(n)) / 60.0
    End Function

    ''' <summary>Sine of the solar elevation; negative below the horizon.</summary>
    Public Function SinElevation(ByVal n As Integer, ByVal t As Double) As Double
        Dim decl As Double = Rad * Declination(n)
        Dim omega As Double = Rad * 15.0 * (SolarTime(n, t) - 12.0)
        Dim phi As Double = Rad * latitude
        Return Math.Sin(phi) * Math.Sin(decl) + Math.Cos(phi) * Math.Cos(decl) * Math.Cos(omega)
    End Function

    ''' <summary>Extraterrestrial irradiance normal to the beam, W/m².</summary>
    Public Function Extraterrestrial(ByVal n As Integer) As Double
        Return 1367.0 * (1.0 + 0.033 * Math.Cos(Rad * 360.0 * n / 365.0))
    End Function

    ''' <summary>Extraterrestrial irradiance on the horizontal, W/m²; 0 with the sun below the horizon.</summary>
    Public Function G0(ByVal n As Integer, ByVal t As Double) As Double
        Return Extraterrestrial(n) * Math.Max(0.0, SinElevation(n, t))
    End Function

End Module
