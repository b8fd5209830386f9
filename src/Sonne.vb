Option Strict Off
Option Explicit On

Imports System.Math

''' <summary>
''' Calendar and solar geometry: month names and lengths, declination, equation of time, sun
''' position for an hour or a moment of the day and the incidence on the plane set by SetPlane.
''' </summary>
Module Sonne

    'Zeitgleichung in Stunden und Tag des Jahres aus SetDay
    Dim eqt As Single
    Dim sday As Short
    ''' <summary>Cosine of the angle between the sun and the normal of the plane (SetHour/Sonnenwinkel with tilt).</summary>
    Public cosinc As Single

    Public Sub Monatsname_dll()
        Dim en() As String = {"January", "February", "March", "April", "May", "June", "July", "August", "September", "October", "November", "December"}
        Dim de() As String = {"Januar", "Februar", "März", "April", "Mai", "Juni", "Juli", "August", "September", "Oktober", "November", "Dezember"}
        For m As Short = 0 To 11
            monname(m) = en(m).Substring(0, 3)
            monname1(m + 1) = en(m)
            monname2(m + 1) = de(m)
        Next
        monname(12) = "Year"
    End Sub

    Public Sub DayNrofMonth_dll()
        Dim ndays() As Short = {31, 28, 31, 30, 31, 30, 31, 31, 30, 31, 30, 31}
        For leap As Short = 0 To 1
            tnr(1, leap) = 0
            For m As Short = 1 To 12
                tnr(m + 1, leap) = tnr(m, leap) + ndays(m - 1) + If(m = 2, leap, 0)
            Next
        Next
    End Sub

    ''' <summary>Days of month m (0-11), a leap year when sy(m+1) = 1.</summary>
    Public Function DaysPerMonth(ByVal m As Short) As Short
        Return tnr(m + 2, sy(m + 1)) - tnr(m + 1, sy(m + 1))
    End Function

    ''' <summary>Declination, sunset hour angle and equation of time of day dofy (0-based).</summary>
    Public Sub SetDay(ByVal dofy As Short)
        Dim b As Double = TWOPI * dofy / 365
        Dim dec As Double = 0.006918 - 0.399912 * Cos(b) + 0.070257 * Sin(b) - 0.006758 * Cos(2 * b) + 0.000907 * Sin(2 * b) - 0.002697 * Cos(3 * b) + 0.00148 * Sin(3 * b)
        sday = dofy
        d = dec
        sindec = Sin(dec)
        cosdec = Cos(dec)
        CosPhiSinDec = cosphi * sindec
        sinPhicosDec = sinphi * cosdec
        ws = Acos(Max(-1.0, Min(1.0, -tanphi * Tan(dec))))
        eqt = 229.18 * (0.000075 + 0.001868 * Cos(b) - 0.032077 * Sin(b) - 0.014615 * Cos(2 * b) - 0.04089 * Sin(2 * b)) / 60
    End Sub

    ' Wahre Sonnenzeit zur Uhrzeit t (lokal 0: Sonnenzeit, 1: Zonenzeit, 2: Zonenzeit mit Sommerzeit)
    Private Function SolarTime(ByVal t As Double) As Double
        If lokal = 0 Then Return t
        If lokal = 2 And sday >= tnr(3, sy(3)) + 29 And sday < tnr(10, sy(10)) + 26 Then t -= 1
        Return t + (longitude - 15 * IZZone) / 15 + eqt
    End Function

    ' Sonnenstand zur wahren Sonnenzeit tsol
    Private Sub SunAt(ByVal tsol As Double, ByVal tilt As Boolean)
        Dim w As Double = (tsol - 12) * 15 * DGTORD
        ts = tsol
        sinhs = sinphi * sindec + cosphi * cosdec * Cos(w)
        hs = Asin(Max(-1.0, Min(1.0, sinhs))) * RDTODG
        cosHs = Cos(hs * DGTORD)
        Azs = Atan2(cosdec * Sin(w) * cosphi, sinhs * sinphi - sindec) * RDTODG
        Zs = 90 - hs
        If hs > 0 Then
            airmass = 1 / (sinhs + 0.50572 * (hs + 6.07995) ^ -1.6364)
        Else
            airmass = 40
        End If
        am = airmass
        If tilt Then cosinc = sinhs * cosflneig + cosHs * sinflneig * Cos(Azs * DGTORD - flazi)
    End Sub

    ''' <summary>
    ''' Sun at the middle of the sunlit part of hour hi..hi+1; sunpart is the sunlit fraction of
    ''' the hour. tilt also gives the incidence on the plane (cosinc).
    ''' </summary>
    Public Sub SetHour(ByVal hi As Short, ByVal tilt As Boolean)
        Dim t1 As Double = SolarTime(hi)
        Dim half As Double = ws * RDTODG / 15
        Dim a As Double = Max(t1, 12 - half)
        Dim b As Double = Min(t1 + 1, 12 + half)
        If ws >= PI - 0.000001 Then
            sunpart = 1
            SunAt(t1 + 0.5, tilt)
        ElseIf b > a Then
            sunpart = b - a
            SunAt((a + b) / 2, tilt)
        Else
            sunpart = 0
            SunAt(t1 + 0.5, tilt)
        End If
    End Sub

    ''' <summary>Sun angles at decimal clock hour t of the day set by SetDay.</summary>
    Public Sub Sonnenwinkel(ByVal t As Double, ByVal tilt As Boolean)
        SunAt(SolarTime(t), tilt)
    End Sub

    ''' <summary>Extraterrestrial normal irradiance of day dofy in W/m2.</summary>
    Public Function I0(ByVal dofy As Short) As Single
        Return SK * (1 + 0.0334 * Cos(RDPERDAY * dofy - 0.049))
    End Function

End Module
