''' <summary>
''' Minute series from the hourly ones: global irradiance from each hour's clearness (ktmin_gen2), then
''' its diffuse part (diffuse_dirint). Runs after Chain_algorithms.Calculate and uses its random numbers.
''' </summary>
Public Module mngen

    ''' <summary>
    ''' bemi: for each hour with bew > 0, the minute clearness is the hour's times 1 + 0.5 (1 - hour's)
    ''' times an AR(1) series (lag 0.9, unit spread), kept in 0-1; the hour's minutes are then scaled so
    ''' that their mean is bew. -999 where the sun is below the horizon or the hour has no bew.
    ''' </summary>
    Public Sub ktmin_gen2()
        Dim z As Double = 0
        Dim gm(59) As Double
        For d As Integer = 0 To 364
            For h As Integer = 0 To 23
                For mi As Integer = 0 To 59
                    bemi(d, h * 60 + mi) = -999
                Next
                If bew(d, h) <= 0 Then Continue For
                Dim kth As Double = bew(d, h) / G0(d + 1, h + 0.5)
                Dim sum As Double = 0
                For mi As Integer = 0 To 59
                    z = AR(z, 0.9, 1)
                    gm(mi) = Math.Min(1, Math.Max(0, kth * (1 + 0.5 * (1 - kth) * z))) * G0(d + 1, h + (mi + 0.5) / 60)
                    sum += gm(mi)
                Next
                For mi As Integer = 0 To 59
                    If SinElevation(d + 1, h + (mi + 0.5) / 60) > 0 Then bemi(d, h * 60 + mi) = CSng(gm(mi) * bew(d, h) * 60 / sum)
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' ghmi: bemi, or 0 where none was generated. dhmi: ghmi less the beam horizontal, which comes from
    ''' the beam normal of Maxwell's DISC correlation with the Kasten-Young air mass, kept in 0-ghmi.
    ''' </summary>
    Public Sub diffuse_dirint()
        For d As Integer = 0 To 364
            For t As Integer = 0 To 1439
                ghmi(d, t) = If(bemi(d, t) > -999, bemi(d, t), 0)
                dhmi(d, t) = 0
                If ghmi(d, t) <= 0 Then Continue For
                Dim sinel As Double = SinElevation(d + 1, (t + 0.5) / 60)
                Dim kt As Double = ghmi(d, t) / G0(d + 1, (t + 0.5) / 60)
                Dim am As Double = 1 / (sinel + 0.50572 * (6.07995 + Math.Asin(sinel) * 180 / Math.PI) ^ -1.6364)
                Dim a, b, c As Double
                If kt <= 0.6 Then
                    a = 0.512 - 1.56 * kt + 2.286 * kt ^ 2 - 2.222 * kt ^ 3
                    b = 0.37 + 0.962 * kt
                    c = -0.28 + 0.932 * kt - 2.048 * kt ^ 2
                Else
                    a = -5.743 + 21.77 * kt - 27.49 * kt ^ 2 + 11.56 * kt ^ 3
                    b = 41.4 - 118.5 * kt + 66.05 * kt ^ 2 + 31.9 * kt ^ 3
                    c = -47.01 + 184.2 * kt - 222.0 * kt ^ 2 + 73.81 * kt ^ 3
                End If
                Dim knc As Double = 0.866 - 0.122 * am + 0.0121 * am ^ 2 - 0.000653 * am ^ 3 + 0.000014 * am ^ 4
                Dim beam As Double = (knc - (a + b * Math.Exp(c * am))) * Extraterrestrial(d + 1) * sinel
                dhmi(d, t) = ghmi(d, t) - CSng(Math.Min(ghmi(d, t), Math.Max(0, beam)))
            Next
        Next
    End Sub

End Module
