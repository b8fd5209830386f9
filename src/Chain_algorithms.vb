Option Strict Off
Option Explicit On

Imports System.Math

''' <summary>
''' The generator: one year of hourly values from the site's monthly values (calculate_x), minute
''' values, plane orientation and the adaptation of an imported year.
''' </summary>
Module Chain_algorithms

    ''' <summary>Wraps FlAziDeg into -180..180, keeps FlNeigDeg in 0..90 and sets the plane.</summary>
    Public Sub check_orientation()
        FlAziDeg = ((FlAziDeg + 180) Mod 360 + 360) Mod 360 - 180
        FlNeigDeg = Max(0, Min(90, FlNeigDeg))
        SetPlane(FlNeigDeg, FlAziDeg)
    End Sub

    ''' <summary>Plane of the tilted values: tilt neig and azimuth azi in degrees (south 0, west +).</summary>
    Public Sub SetPlane(ByVal neig As Single, ByVal azi As Single)
        FlNeigDeg = neig
        FlAziDeg = azi
        flazi = azi * DGTORD
        cosflneig = Cos(neig * DGTORD)
        sinflneig = Sin(neig * DGTORD)
        rdiso = (1 + cosflneig) / 2
        rriso = (1 - cosflneig) / 2
    End Sub

    ''' <summary>Relative humidity in % from dew point td and air temperature ta (Magnus formula).</summary>
    Public Function rhcalc(ByVal td As Single, ByVal ta As Single) As Single
        Return 100 * Exp(17.62 * td / (243.12 + td) - 17.62 * ta / (243.12 + ta))
    End Function

    Dim rnd As Random
    Dim minutesdone As Boolean 'dhmi gehoert zu ghmi
    Dim svf As Double 'Himmelssichtfaktor des Horizonts
    ' Sonnenstand je Stunde aus SetHour: sinhs, hs, Azs, cosinc, cosHs, airmass, sunpart
    Dim sun(6, 365, 23) As Single
    ' Klarhimmelsstrahlung und Sonnenstand (sinhs, hs, Azs, cosHs, airmass) je Minute
    Dim gcsmin(365, 1439) As Single
    Dim msun(4, 365, 1439) As Single

    Private Function Gauss() As Double
        Return Sqrt(-2 * Log(1 - rnd.NextDouble())) * Cos(TWOPI * rnd.NextDouble())
    End Function

    Private Sub UseSun(ByVal d As Integer, ByVal h As Integer)
        sinhs = sun(0, d, h) : hs = sun(1, d, h) : Azs = sun(2, d, h) : Sonne.cosinc = sun(3, d, h)
        cosHs = sun(4, d, h) : airmass = sun(5, d, h) : sunpart = sun(6, d, h)
    End Sub

    ' Sonne hinter dem Horizont HHor (Index: Azimut ab Nord)
    Private Function Blocked() As Boolean
        Return sinhs > 0 And hs < HHor(CInt(((Azs + 180) Mod 360 + 360) Mod 360))
    End Function

    ' Summe der Stundenwerte a der Tage d1 bis d2
    Private Function DaySum(ByVal a(,) As Single, ByVal d1 As Integer, ByVal d2 As Integer) As Double
        Dim sum As Double = 0
        For d As Integer = d1 To d2
            For h As Integer = 0 To 23
                sum += a(d, h)
            Next
        Next
        Return sum
    End Function

    ' Wert am Tag d aus Monatswerten v(0-11), linear zwischen den Monatsmitten
    Private Function MidMonth(ByVal v() As Single, ByVal d As Double) As Double
        Dim ly As Short = sy(1)
        Dim n As Double = tnr(13, ly)
        Dim x As Double = d + 0.5
        Dim m1 As Integer = 11
        For m As Integer = 0 To 11
            If (tnr(m + 1, ly) + tnr(m + 2, ly)) / 2 <= x Then m1 = m
        Next
        Dim mid1 As Double = (tnr(m1 + 1, ly) + tnr(m1 + 2, ly)) / 2
        If mid1 > x Then mid1 -= n
        Dim m2 As Integer = (m1 + 1) Mod 12
        Dim mid2 As Double = (tnr(m2 + 1, ly) + tnr(m2 + 2, ly)) / 2
        If mid2 < mid1 Then mid2 += n
        Return v(m1) + (v(m2) - v(m1)) * (x - mid1) / (mid2 - mid1)
    End Function

    ' Globalstrahlung bei klarem Himmel (ESRA) fuer den aktuellen Sonnenstand, Truebung tl
    Private Function ClearSky(ByVal i0 As Double, ByVal tl As Double) As Double
        If sinhs <= 0 Then Return 0
        Dim m As Double = airmass * Exp(-altitude / 8434.5)
        Dim dr As Double
        If m <= 20 Then
            dr = 1 / (6.6296 + 1.7513 * m - 0.1202 * m ^ 2 + 0.0065 * m ^ 3 - 0.00013 * m ^ 4)
        Else
            dr = 1 / (10.4 + 0.718 * m)
        End If
        Dim trd As Double = -0.015843 + 0.030543 * tl + 0.0003797 * tl ^ 2
        Dim a0 As Double = 0.26463 - 0.061581 * tl + 0.0031408 * tl ^ 2
        If a0 * trd < 0.002 Then a0 = 0.002 / trd
        Dim a1 As Double = 2.0402 + 0.018945 * tl - 0.011161 * tl ^ 2
        Dim a2 As Double = -1.3025 + 0.039231 * tl + 0.0085079 * tl ^ 2
        Return i0 * Exp(-0.8662 * tl * m * dr) * sinhs + i0 * trd * Max(0, a0 + a1 * sinhs + a2 * sinhs ^ 2)
    End Function

    ' Diffusanteil der Globalstrahlung g: DISC-Direktmodell (Kern von DIRINT), Erbs bei diffuse_model 4
    Private Function DiffuseOf(ByVal g As Double, ByVal i0 As Double, ByVal part As Double) As Double
        If g <= 0 Or sinhs <= 0 Or part <= 0 Then Return Max(g, 0)
        Dim kt As Double = Min(1, g / (i0 * sinhs * part))
        If diffuse_model = 4 Then
            If kt <= 0.22 Then Return g * (1 - 0.09 * kt)
            If kt <= 0.8 Then Return g * (0.9511 - 0.1604 * kt + 4.388 * kt ^ 2 - 16.638 * kt ^ 3 + 12.336 * kt ^ 4)
            Return g * 0.165
        End If
        Dim m As Double = Min(15, airmass * Exp(-altitude / 8434.5))
        Dim a, b, c As Double
        If kt <= 0.6 Then
            a = 0.512 - 1.56 * kt + 2.286 * kt ^ 2 - 2.222 * kt ^ 3
            b = 0.37 + 0.962 * kt
            c = -0.28 + 0.932 * kt - 2.048 * kt ^ 2
        Else
            a = -5.743 + 21.77 * kt - 27.49 * kt ^ 2 + 11.56 * kt ^ 3
            b = 41.4 - 118.5 * kt + 66.05 * kt ^ 2 + 31.9 * kt ^ 3
            c = -47.01 + 184.2 * kt - 222 * kt ^ 2 + 73.81 * kt ^ 3
        End If
        Dim kn As Double = 0.866 - 0.122 * m + 0.0121 * m ^ 2 - 0.000653 * m ^ 3 + 0.000014 * m ^ 4 - (a + b * Exp(c * m))
        Return g - Min(g, Max(0, i0 * kn) * sinhs * part)
    End Function

    ' Ebene aus SetPlane: Direktnormal bn, Diffus dhx, Global g, Albedo rho; dk erhaelt die Diffusstrahlung der Ebene
    Private Function OnPlane(ByVal bn As Double, ByVal dhx As Double, ByVal g As Double, ByVal rho As Double, ByVal i0 As Double, ByRef dk As Double) As Double
        dk = 0
        If g <= 0 Then Return 0
        Dim cth As Double = If(Blocked(), 0, Max(0, Sonne.cosinc))
        Dim sky As Double
        If Tilt_model = 1 Then 'HDKR
            Dim ai As Double = If(Blocked(), 0, Min(1, bn / i0))
            sky = dhx * ((1 - ai) * rdiso * (1 + Sqrt(Max(0, g - dhx) / g) * Sqrt(rriso) ^ 3) + ai * cth / Max(sinhs, 0.05))
        Else 'Klucher
            Dim f As Double = 1 - (dhx / g) ^ 2
            sky = dhx * rdiso * (1 + f * Sqrt(rriso) ^ 3) * (1 + f * cth ^ 2 * cosHs ^ 3)
        End If
        dk = sky * svf + g * rho * rriso
        Return bn * cth + dk
    End Function

    ' Nachgefuehrte Ebene: Kosinus des Einfallswinkels cth und der Neigung cb, isotroper Himmel
    Private Function Tracked(ByVal bn As Double, ByVal dhx As Double, ByVal g As Double, ByVal rho As Double, ByVal cth As Double, ByVal cb As Double) As Single
        If g <= 0 Then Return 0
        Return If(Blocked(), 0, bn * cth) + dhx * svf * (1 + cb) / 2 + g * rho * (1 - cb) / 2
    End Function

    ' Nachfuehrung um die Achse (ae, an, au) in Ost, Nord, oben: Normale = Sonne senkrecht zur Achse
    Private Function AxisTracked(ByVal bn As Double, ByVal dhx As Double, ByVal g As Double, ByVal rho As Double, ByVal ae As Double, ByVal an As Double, ByVal au As Double) As Single
        Dim p As Double = -cosHs * Sin(Azs * DGTORD) * ae - cosHs * Cos(Azs * DGTORD) * an + sinhs * au
        Dim cth As Double = Sqrt(Max(0, 1 - p * p))
        Return Tracked(bn, dhx, g, rho, cth, If(cth > 0, (sinhs - p * au) / Max(cth, 0.000001), 1))
    End Function

    ''' <summary>Status of a failed run: the number in the exception's message (calculate_x throws 21, 22), 1 when it holds none.</summary>
    Public Function ErrorCode(ByVal ex As Exception) As Single
        Return If(IsNumeric(ex.Message), Fix(ex.Message), 1)
    End Function

    ''' <summary>
    ''' Generates one year (yearx, leap flags sy) of hourly values for the site from its monthly
    ''' values (ghiori/ttiori for STyp 5, else ghi/tti) and turbidity tli; deterministic for one
    ''' RandomSeed. Throws an Exception with a numeric message when the monthly input is missing.
    ''' </summary>
    Public Sub calculate_x()
        Dim gm(), tm() As Single
        If STyp = 5 Then
            gm = ghiori : tm = ttiori
        Else
            gm = ghi : tm = tti
        End If
        If gm(12) <= 0 Or gm.Take(12).Any(Function(v) v < 0) Then Throw New Exception("21")
        If tm.Take(12).Any(Function(v) v <= -99) Then Throw New Exception("22")
        rnd = New Random(RandomSeed)
        Dim ndays As Integer = tnr(13, sy(13))
        SHF = HHor.Any(Function(x) x > 0)
        svf = 0
        For i As Integer = 0 To 359
            svf += Cos(HHor(i) * DGTORD) ^ 2 / 360
        Next
        Dim pres As Double = 1013.25 * (1 - 0.0065 * altitude / 288.15) ^ 5.255
        Dim z As Double

        ' Sonnenstand, extraterrestrische und Klarhimmelsstrahlung, Tagestruebung
        For d As Integer = 0 To ndays - 1
            SetDay(d)
            tl_daily(d) = MidMonth(tli, d)
            If TL_varied Then
                z = 0.7 * z + 0.71 * Gauss()
                tl_daily(d) = Max(1.5, tl_daily(d) * (1 + 0.08 * z))
            End If
            For h As Integer = 0 To 23
                SetHour(h, True)
                sun(0, d, h) = sinhs : sun(1, d, h) = hs : sun(2, d, h) = Azs : sun(3, d, h) = Sonne.cosinc
                sun(4, d, h) = cosHs : sun(5, d, h) = airmass : sun(6, d, h) = sunpart
                ehx(d, h) = If(sinhs > 0, I0(d) * sinhs * sunpart, 0)
                Gcs(d, h) = ClearSky(I0(d), tl_daily(d)) * sunpart
            Next
        Next

        ' Globalstrahlung: Tagesklarheit AR(1) um das Monatsmittel, Stunden AR(1), hoechstens Klarhimmel,
        ' je Monat auf das Monatsmittel skaliert (zuletzt hoechstens extraterrestrisch); STyp 6: Gh und
        ' Bm aus dem Stundenimport
        Dim zh As Double
        z = 0
        For m As Integer = 0 To 11
            Dim d1 As Integer = tnr(m + 1, sy(m + 1))
            Dim d2 As Integer = tnr(m + 2, sy(m + 1)) - 1
            If STyp = 6 Then
                For d As Integer = d1 To d2
                    For h As Integer = 0 To 23
                        Gh(d, h) = gh4(d * 24 + h)
                        Bm(d, h) = bm4(d * 24 + h)
                    Next
                Next
            Else
                Dim target As Double = gm(m) * (d2 - d1 + 1) * 24
                Dim kt As Double = Min(0.8, target / Max(DaySum(ehx, d1, d2), 1))
                For d As Integer = d1 To d2
                    z = 0.3 * z + 0.95 * Gauss()
                    Dim kd As Double = Max(0.05, Min(0.85, kt + 1.3 * kt * (1 - kt) * z))
                    For h As Integer = 0 To 23
                        zh = 0.6 * zh + 0.8 * Gauss()
                        Gh(d, h) = Min(Gcs(d, h), kd * Max(0.2, 1 + 0.15 * zh) * ehx(d, h))
                    Next
                Next
                For it As Integer = 0 To 9
                    Dim sum As Double = DaySum(Gh, d1, d2)
                    If sum <= 0 Then Exit For
                    For d As Integer = d1 To d2
                        For h As Integer = 0 To 23
                            Gh(d, h) *= target / sum
                            Gh(d, h) = Min(Gh(d, h), If(it < 9, Gcs(d, h), ehx(d, h)))
                        Next
                    Next
                Next
            End If

            ' Diffus (gdif), bei Import (STyp 7, dhimp) auf dhi skaliert; Direktnormal und -horizontal
            For d As Integer = d1 To d2
                For h As Integer = 0 To 23
                    UseSun(d, h)
                    gdif(d, h) = DiffuseOf(Gh(d, h), I0(d), sunpart)
                    dh(d, h) = gdif(d, h)
                Next
            Next
            Dim dsum As Double = DaySum(dh, d1, d2)
            For d As Integer = d1 To d2
                For h As Integer = 0 To 23
                    UseSun(d, h)
                    If STyp = 7 And dhimp And dsum > 0 Then dh(d, h) = Min(Gh(d, h), dh(d, h) * dhi(m) * (d2 - d1 + 1) * 24 / dsum)
                    If STyp <> 6 Then Bm(d, h) = If(sinhs > 0.01, Min((Gh(d, h) - dh(d, h)) / Max(sinhs, 0.01), I0(d) * sunpart), 0)
                    BMh(d, h) = Min(Gh(d, h), Bm(d, h) * Max(sinhs, 0))
                    dh(d, h) = Gh(d, h) - BMh(d, h)
                Next
                ktdy(d) = DaySum(Gh, d, d) / Max(DaySum(ehx, d, d), 1)
            Next
        Next

        ' Temperatur: Tagesmittel aus den Monatsmitten + AR(1) + Kopplung an die Klarheit, auf das
        ' Monatsmittel verschoben; Tagesgang (Kosinus) mit dem Maximum um 15 h. Feuchte, Druck, Wind
        Dim za, zf, zd As Double
        For m As Integer = 0 To 11
            Dim d1 As Integer = tnr(m + 1, sy(m + 1))
            Dim d2 As Integer = tnr(m + 2, sy(m + 1)) - 1
            Dim nd As Integer = d2 - d1 + 1
            Dim kmean As Double = 0
            For d As Integer = d1 To d2
                kmean += ktdy(d) / nd
            Next
            Dim tsum As Double = 0
            For d As Integer = d1 To d2
                za = 0.7 * za + 0.71 * Gauss()
                taday(d) = MidMonth(tm, d) + 1.8 * za + 6 * (ktdy(d) - kmean)
                tsum += taday(d)
            Next
            Dim fsum As Double = 0
            For d As Integer = d1 To d2
                taday(d) += tm(m) - tsum / nd
                Dim range As Double = If(STyp = 7 And imp_tdist, tddmax(m) - tddmin(m), 3 + 14 * ktdy(d))
                tamaxday(d) = taday(d) + range / 2
                taminday(d) = taday(d) - range / 2
                zf = 0.6 * zf + 0.8 * Gauss()
                zd = 0.5 * zd + 0.87 * Gauss()
                Dim tdday As Double = tdi(m) + 0.6 * (taday(d) - tm(m)) - 2 * (ktdy(d) - kmean)
                For h As Integer = 0 To 23
                    ta(d, h) = taday(d) + range / 2 * Cos(TWOPI * (h + 0.5 - 15) / 24)
                    tatf(d, h) = ta(d, h) + 273.15
                    td(d, h) = Min(tdday, ta(d, h))
                    rh(d, h) = rhcalc(td(d, h), ta(d, h))
                    Dim e As Double = 6.112 * Exp(17.62 * td(d, h) / (243.12 + td(d, h)))
                    prs(d, h) = pres
                    mx(d, h) = 622 * e / (pres - e)
                    ff(d, h) = Exp(0.35 * zf) * (1 + 0.25 * Cos(TWOPI * (h + 0.5 - 14) / 24))
                    fsum += ff(d, h)
                    dd(d, h) = ((ddi(m) + 30 * zd + 10 * Gauss()) Mod 360 + 360) Mod 360
                    drr(d, h) = CInt(dd(d, h) / 45) Mod 8 + 1
                Next
            Next
            For d As Integer = d1 To d2
                For h As Integer = 0 To 23
                    ff(d, h) *= ffi(m) * nd * 24 / fsum
                    ffx(d, h) = ff(d, h) * (1.5 + 0.2 * rnd.NextDouble())
                Next
            Next
            ' Niederschlag: die rdi(m) truebsten Tage sind nass, Mengen exponentiell, Summe rri(m),
            ' in einem Block von 3 bis 12 Stunden
            Dim days As List(Of Integer) = Enumerable.Range(d1, nd).OrderBy(Function(x) ktdy(x)).ToList()
            Dim nwet As Integer = If(rri(m) > 0, Max(1, Min(nd, rdi(m))), 0)
            Dim amount(nd - 1) As Double
            Dim asum As Double = 0
            For i As Integer = 0 To nwet - 1
                amount(days(i) - d1) = 0.05 - Log(1 - rnd.NextDouble())
                asum += amount(days(i) - d1)
            Next
            For d As Integer = d1 To d2
                For h As Integer = 0 To 23
                    ppt(d, h) = 0
                Next
                If amount(d - d1) > 0 Then
                    Dim len As Integer = rnd.Next(3, 13)
                    Dim start As Integer = rnd.Next(0, 24)
                    For h As Integer = 0 To len - 1
                        ppt(d, (start + h) Mod 24) = amount(d - d1) * rri(m) / asum / len
                    Next
                End If
            Next
        Next

        ' Schnee (cm, Stunde des Jahres): Aufbau aus ppt bei ta <= 1 C, Schmelze nach Gradstunden;
        ' der zweite Durchgang beginnt mit dem Stand am Jahresende. Albedo
        Dim snow As Double = 0
        For pass As Integer = 0 To 1
            snmax = 0
            snowdaysMorning = 0
            For d As Integer = 0 To ndays - 1
                For h As Integer = 0 To 23
                    If ta(d, h) <= 1 Then snow += ppt(d, h) Else snow = Max(0, snow - 0.2 * ta(d, h))
                    snt(d * 24 + h) = snow
                    snmax = Max(snmax, snow)
                Next
                If snt(d * 24 + 7) >= 1 Then snowdaysMorning += 1
                rhody(d) = If(Fix_Albedo > 0, Fix_Albedo, 0.2 + 0.55 * Min(1, snt(d * 24 + 7) / 10))
            Next
        Next

        ' Horizont, Ebenen, Bewoelkung, Sonnenschein, Licht und UV
        Dim cloud(ndays * 24) As Double
        For d As Integer = 0 To ndays - 1
            Dim e0 As Double = I0(d)
            For h As Integer = 0 To 23
                UseSun(d, h)
                Dim rho As Double = rhody(d)
                Dim dk As Double
                albedo(d, h) = rho
                ghhori(d, h) = dh(d, h) * svf
                ghmp(d, h) = If(Blocked(), 0, BMh(d, h)) + ghhori(d, h)
                Gkh(d, h) = OnPlane(Bm(d, h), dh(d, h), Gh(d, h), rho, e0, dk)
                Dkh(d, h) = dk
                If sinhs > 0 Then
                    GkHel(1, d, h) = Tracked(Bm(d, h), dh(d, h), Gh(d, h), rho, sinhs * cosflneig + cosHs * sinflneig, cosflneig)
                    GkHel(2, d, h) = AxisTracked(Bm(d, h), dh(d, h), Gh(d, h), rho, 0, 1, 0)
                    GkHel(3, d, h) = AxisTracked(Bm(d, h), dh(d, h), Gh(d, h), rho, 1, 0, 0)
                    GkHel(4, d, h) = AxisTracked(Bm(d, h), dh(d, h), Gh(d, h), rho, 0, cosphi, sinphi)
                    gn(d, h) = Tracked(Bm(d, h), dh(d, h), Gh(d, h), rho, 1, sinhs)
                Else
                    For k As Integer = 1 To 4
                        GkHel(k, d, h) = 0
                    Next
                    gn(d, h) = 0
                End If
                ' Bewoelkung in Achteln aus Gh/Gcs am Tag (Kasten-Czeplak), -1: Nacht
                cloud(d * 24 + h) = If(Gcs(d, h) > 20, 8 * ((1 - Min(1, Gh(d, h) / Max(Gcs(d, h), 1))) / 0.75) ^ (1 / 3.4), -1)
                sd(d, h) = If(sunpart > 0 And Bm(d, h) > 120 * sunpart And Not (SHHIF And Blocked()), sunpart, 0)
                ghlum(d, h) = 100 * BMh(d, h) + 120 * dh(d, h)
                dhlum(d, h) = 120 * dh(d, h)
                Guva(d, h) = 0.06 * Gh(d, h)
                duva(d, h) = Min(Guva(d, h), 0.078 * dh(d, h))
                guvb(d, h) = 0.0022 * Gh(d, h) * Max(0, sinhs)
                guve(d, h) = 0.00025 * Gh(d, h) * Max(0, sinhs) ^ 1.5
                guvi(d, h) = 40 * guve(d, h)
                Dim fk As Double = If(Gh(d, h) > 0, Gkh(d, h) / Max(Gh(d, h), 0.001), 0)
                gcuva(d, h) = Guva(d, h) * fk
                gcuvb(d, h) = guvb(d, h) * fk
                gcuve(d, h) = guve(d, h) * fk
                ghpar(d, h) = 0.46 * Gh(d, h)
            Next
        Next
        ' Nachts linear zwischen den Tageswerten
        Dim lastk As Integer = -1
        For k As Integer = 0 To ndays * 24
            If k < ndays * 24 AndAlso cloud(k) < 0 Then Continue For
            If k = ndays * 24 Then cloud(k) = If(lastk >= 0, cloud(Max(lastk, 0)), 4)
            Dim first As Double = If(lastk >= 0, cloud(Max(lastk, 0)), cloud(k))
            For j As Integer = lastk + 1 To k - 1
                cloud(j) = first + (cloud(k) - first) * (j - lastk) / (k - lastk)
            Next
            lastk = k
        Next
        For d As Integer = 0 To ndays - 1
            For h As Integer = 0 To 23
                bkz(d, h) = Max(0, Min(8, cloud(d * 24 + h)))
                bew(d, h) = bkz(d, h) * 10 / 8
                nnop(d, h) = bew(d, h) * 0.8
                ' Langwellen: Brutsaert mit Wolkenterm
                Dim n As Double = bkz(d, h) / 8
                Dim e As Double = 6.112 * Exp(17.62 * td(d, h) / (243.12 + td(d, h)))
                epy(d, h) = Min(1, 1.24 * (e / tatf(d, h)) ^ (1 / 7) * (1 + 0.22 * n * n))
                ird(d, h) = epy(d, h) * 0.0000000567 * tatf(d, h) ^ 4
                tsurf(d, h) = tatf(d, h) + 0.012 * Gh(d, h) * (1 - albedo(d, h)) - 2 * (1 - n)
                iru(d, h) = 0.97 * 0.0000000567 * tsurf(d, h) ^ 4 + 0.03 * ird(d, h)
                irv(d, h) = (ird(d, h) + iru(d, h)) / 2
                rbil(d, h) = ird(d, h) - iru(d, h)
            Next
        Next

        ' Monats- und Tageswerte (Index 12: Mittel, Summe fuer ppi und sdi; minti/maxti des Jahres)
        For m As Integer = 0 To 12
            ghmonth(m) = 0 : DhMonth(m) = 0 : BmMonth(m) = 0 : ghhmonth(m) = 0 : dhhmonth(m) = 0 : bgi(m) = 0 : bkmonth(m) = 0
            ppi(m) = 0 : rhi(m) = 0 : ghlumm(m) = 0 : irumon(m) = 0 : irdmon(m) = 0 : snowmon(m) = 0 : Guvemm(m) = 0 : sdi(m) = 0
            tamindm(m) = 0 : tamaxdm(m) = 0 : minti(m) = 999 : maxti(m) = -999
        Next
        For m As Integer = 0 To 11
            Dim d1 As Integer = tnr(m + 1, sy(m + 1))
            Dim d2 As Integer = tnr(m + 2, sy(m + 1)) - 1
            Dim nh As Double = (d2 - d1 + 1) * 24
            Dim sdsum As Double = 0
            For d As Integer = d1 To d2
                ghdm(d) = 0
                For h As Integer = 0 To 23
                    ghdm(d) += Gh(d, h) / 24
                    ghmonth(m) += Gh(d, h) / nh : DhMonth(m) += dh(d, h) / nh : BmMonth(m) += Bm(d, h) / nh
                    ghhmonth(m) += ghmp(d, h) / nh : dhhmonth(m) += ghhori(d, h) / nh
                    bgi(m) += bew(d, h) / nh : bkmonth(m) += bkz(d, h) / nh : rhi(m) += rh(d, h) / nh
                    ghlumm(m) += ghlum(d, h) / nh : irumon(m) += iru(d, h) / nh : irdmon(m) += ird(d, h) / nh
                    snowmon(m) += snt(d * 24 + h) / nh : Guvemm(m) += guve(d, h) / nh
                    ppi(m) += ppt(d, h) : sdsum += sd(d, h)
                    minti(m) = Min(minti(m), ta(d, h)) : maxti(m) = Max(maxti(m), ta(d, h))
                Next
                tamindm(m) += taminday(d) / (d2 - d1 + 1)
                tamaxdm(m) += tamaxday(d) / (d2 - d1 + 1)
            Next
            sdi(m) = CShort(sdsum)
            minti(12) = Min(minti(12), minti(m)) : maxti(12) = Max(maxti(12), maxti(m))
            ghmonth(12) += ghmonth(m) / 12 : DhMonth(12) += DhMonth(m) / 12 : BmMonth(12) += BmMonth(m) / 12
            ghhmonth(12) += ghhmonth(m) / 12 : dhhmonth(12) += dhhmonth(m) / 12 : bgi(12) += bgi(m) / 12
            bkmonth(12) += bkmonth(m) / 12 : rhi(12) += rhi(m) / 12 : ghlumm(12) += ghlumm(m) / 12
            irumon(12) += irumon(m) / 12 : irdmon(12) += irdmon(m) / 12 : snowmon(12) += snowmon(m) / 12
            Guvemm(12) += Guvemm(m) / 12 : tamindm(12) += tamindm(m) / 12 : tamaxdm(12) += tamaxdm(m) / 12
            ppi(12) += ppi(m) : sdi(12) += sdi(m)
        Next

        ' Minutenwerte: Klarheitsindex der Stunde entlang der Klarhimmelsstrahlung der Minute
        For d As Integer = 0 To ndays - 1
            SetDay(d)
            For k As Integer = 0 To 1439
                Sonnenwinkel((k + 0.5) / 60, False)
                gcsmin(d, k) = ClearSky(I0(d), tl_daily(d))
                msun(0, d, k) = sinhs : msun(1, d, k) = hs : msun(2, d, k) = Azs : msun(3, d, k) = cosHs : msun(4, d, k) = airmass
            Next
        Next
        Minutes(0)
    End Sub

    ' Minutenwerte ghmi aus dem Klarheitsindex kc der Stunde entlang gcsmin: variante 0 konstant,
    ' 2 mit AR(1)-Rauschen, 3 zwei Zustaende (klar/bewoelkt); jede Stunde behaelt ihr Mittel Gh, keine
    ' Minute liegt ueber der extraterrestrischen Strahlung I0 * sinhs; bemi = bew
    Private Sub Minutes(ByVal variante As Integer)
        rnd = New Random(RandomSeed)
        Dim z As Double
        Dim clear As Boolean
        Dim g(59), e(59), v(59) As Double
        For d As Integer = 0 To tnr(13, sy(13)) - 1
            For h As Integer = 0 To 23
                Dim kc As Double = If(Gcs(d, h) > 0, Gh(d, h) / Max(Gcs(d, h), 0.001), 0)
                Dim p As Double = Max(0, Min(1, (kc - 0.25) / 0.75))
                For k As Integer = 0 To 59
                    Dim kk As Double = kc
                    If variante = 2 Then
                        z = 0.95 * z + 0.31 * Gauss()
                        kk = Max(0, kc * (1 + 0.4 * (1 - Min(kc, 1)) * z))
                    ElseIf variante = 3 Then
                        If rnd.NextDouble() < 0.1 Then clear = rnd.NextDouble() < p
                        kk = If(clear, 1, 0.25)
                    End If
                    g(k) = kk * gcsmin(d, h * 60 + k)
                    e(k) = I0(d) * Max(0, msun(0, d, h * 60 + k))
                Next
                If variante = 3 Then
                    ' Bewoelkte Minuten werden der Reihe nach klar, bis die klaren Minuten fuer das
                    ' Mittel Gh nicht mehr im Mittel ueber I0 * sinhs steigen
                    Dim cs As Double = 0, es As Double = e.Sum()
                    For k As Integer = 0 To 59
                        cs += gcsmin(d, h * 60 + k)
                    Next
                    For k As Integer = 0 To 59
                        If Gh(d, h) * 60 * cs <= es * g.Sum() Then Exit For
                        g(k) = gcsmin(d, h * 60 + k)
                    Next
                End If
                ' Auf das Mittel Gh skaliert; was ueber I0 * sinhs liegt, geht anteilig an die Minuten darunter
                Dim sum As Double = g.Sum()
                For k As Integer = 0 To 59
                    v(k) = If(sum > 0, g(k) * Gh(d, h) * 60 / sum, Gh(d, h))
                Next
                Do
                    Dim excess As Double = 0, room As Double = 0
                    For k As Integer = 0 To 59
                        If v(k) >= e(k) Then excess += v(k) - e(k) : v(k) = e(k) Else room += g(k)
                    Next
                    If excess <= 0.001 Or room <= 0 Then Exit Do
                    For k As Integer = 0 To 59
                        If v(k) < e(k) Then v(k) += excess * g(k) / room
                    Next
                Loop
                For k As Integer = 0 To 59
                    ghmi(d, h * 60 + k) = CShort(v(k))
                    bemi(d, h * 60 + k) = CShort(bew(d, h))
                Next
            Next
        Next
        minutesdone = False
    End Sub

    ''' <summary>Minute global ghmi: hourly clear-sky index plus AR(1) noise, each hour's mean kept.</summary>
    Public Sub ktmin_gen2()
        Minutes(2)
    End Sub

    ''' <summary>Minute global ghmi: two-state (clear/cloudy) minutes, each hour's mean kept.</summary>
    Public Sub ktmin_gen3()
        Minutes(3)
    End Sub

    ''' <summary>
    ''' Minute diffuse dhmi by the split of the hours, and minute global gkmi and diffuse dkmi on
    ''' the plane set by SetPlane, horizon included.
    ''' </summary>
    Public Sub diffuse_dirint()
        For d As Integer = 0 To tnr(13, sy(13)) - 1
            Dim e0 As Double = I0(d)
            For k As Integer = 0 To 1439
                sinhs = msun(0, d, k) : hs = msun(1, d, k) : Azs = msun(2, d, k) : cosHs = msun(3, d, k) : airmass = msun(4, d, k)
                If Not minutesdone Then dhmi(d, k) = CShort(DiffuseOf(ghmi(d, k), e0, 1))
                Sonne.cosinc = sinhs * cosflneig + cosHs * sinflneig * Cos(Azs * DGTORD - flazi)
                Dim bn As Double = If(sinhs > 0.01, Min((ghmi(d, k) - dhmi(d, k)) / sinhs, e0), 0)
                Dim dk As Double
                gkmi(d, k) = CShort(OnPlane(bn, dhmi(d, k), ghmi(d, k), albedo(d, k \ 60), e0, dk))
                dkmi(d, k) = CShort(dk)
            Next
        Next
        minutesdone = True
    End Sub

    ''' <summary>Adds the year's minute plane irradiance gkmi/60 (Wh/m2) of plane m into hist_schmiede(m, class of gkmi).</summary>
    Public Sub addup_galnelio(ByVal m As Short)
        For d As Integer = 0 To tnr(13, sy(13)) - 1
            For k As Integer = 0 To 1439
                hist_schmiede(m, Max(0, Min(1229, CInt(gkmi(d, k))))) += gkmi(d, k) / 60
            Next
        Next
    End Sub

    ''' <summary>
    ''' Adapts the measured year gh1/bm1 to the long term day by day: Gh = gh1 * daily sum gh3 /
    ''' daily sum gh2, Bm likewise from bm1-3; then BMh and dh.
    ''' </summary>
    Public Sub adapt_stol_d()
        For d As Integer = 0 To 364
            Dim g2, g3, b2, b3 As Double
            g2 = 0 : g3 = 0 : b2 = 0 : b3 = 0
            For h As Integer = 0 To 23
                g2 += gh2(d * 24 + h) : g3 += gh3(d * 24 + h)
                b2 += bm2(d * 24 + h) : b3 += bm3(d * 24 + h)
            Next
            For h As Integer = 0 To 23
                UseSun(d, h)
                Gh(d, h) = gh1(d * 24 + h) * If(g2 > 0, g3 / g2, 1)
                Bm(d, h) = bm1(d * 24 + h) * If(b2 > 0, b3 / b2, 1)
                BMh(d, h) = Min(Gh(d, h), Bm(d, h) * Max(sinhs, 0))
                dh(d, h) = Gh(d, h) - BMh(d, h)
            Next
        Next
    End Sub

End Module
