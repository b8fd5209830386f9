' Builds a minute-resolution meteorological year for one site and returns it as a 10-row array of
' 527043 columns, with -999 marking every cell that is not filled. The single function first
' checks that the database file exists, then validates its many arguments and copies them into
' shared module state. When monthly means are supplied, it imports them; otherwise it picks a data
' type from the station ID. It then runs the calculation routines in a fixed order and copies the
' resulting per-minute, per-hour and summary values into the array. Column 527040 holds the
' reference periods and cell (0, 527041) holds the status code.
Option Strict Off
Option Explicit On

Imports mnd_70.mnd_class1
Imports mnd_70.globaldefinitions
Imports mnd_70.Chain_algorithms

Partial Public Module mnd_module1

   Public Function get_meteo_min(ByVal ID As String, ByVal name As String, ByVal lat As Single, ByVal lon As Single, ByVal alt As Single, ByVal tzone As Single, ByVal lage As Short, ByVal Impdata As impdata, ByVal datapath As String, ByVal outpath As String, ByVal tisys As Short, ByVal Horshave As Boolean, ByVal inclin As Short, ByVal azim As Short, ByVal albedoF As Single, ByVal stypt As Short, ByVal format As Short, ByVal tlvar As Boolean, ByVal tlmo() As Single, ByVal horname As String, ByVal scenario As Short, ByVal period_TTX As Short, ByVal period_GHX As Short, ByVal tilt_modelX As Short, ByVal diffuse_modelX As Short, ByVal gen_varianteX As Short, ByVal temp_varianteX As Short, ByVal Ta_WiMoX As Short, ByVal Ta_SoMoX As Short, ByVal Gh_WiMoX As Short, ByVal Gh_SoMoX As Short, ByVal Ta_extrX As Short, ByVal gh_extrX As Short, ByVal Ta_yearX As Short, ByVal Gh_yearX As Short, ByVal randomseedX As Short, ByVal imphname As String, ByVal yearxX As Short, ByVal izrmX As Single, ByVal astol As Boolean) As f527043_10s

        ' Rows 0–9 carry the per-minute series and row 8 the summaries; a 366-day year of 1440
        ' minutes fills columns 0–527039, so 527040 and 527041 stay free for metadata.
        Dim ret As f527043_10s = New f527043_10s
        Dim min, h As Long
        Dim k, m As Short

        ' Module-level flags persist between calls, so this one is reset on every run.
        option_tmy3 = False

        Try
            ret.Initialize()

            'init return array
            For min = 0 To 9
                ' Every cell starts at -999, so minutes beyond the year's length and unused
                ' summary slots read as missing.
                For h = 0 To 527042
                    ret.fd(min, h) = -999
                Next
            Next

            datadir = datapath
            ' A path of three characters or fewer, including an empty one, sends output to the
            ' data directory.
            If outpath.Length > 3 Then
                outputdir = outpath
            Else
                outputdir = datapath
            End If

            If Not IO.File.Exists(datadir & "dat2010pw.mdb") Then
                ' Status 12 is returned with every other cell still -999 when dat2010pw.mdb is
                ' absent from the data directory.
                ret.fd(0, 527041) = 12
                Return ret
            End If

            '1: STyp = 1 read only ghym()       - 1: data from McClear, SDB
            '2 = 3  read only ghmm()       - 2: data DWD meteonetwork
            '10: STyp = 10 read only ghmm()      - 10: DWACM

            If stypt > 0 And stypt < 200 Then
                STyp = stypt
                ' Only values 1–199 override the data type; out-of-range values keep whatever STyp
                ' already held.
                If STyp = 2 Then STyp = 3 'no separate database for meteo network 2004
            End If

            If format > 0 And format < 200 Then
                Formattyp = format 'für auswahl der messwerte in input.mdb nicht
            End If

            Monatsname_dll()
            DayNrofMonth_dll()

            SIndex = ID
            SName = name

            latitude = lat 'latitude 
            longitude = lon 'longitude 
            altitude = alt

            'altitude
            If altitude <= -999 Then altitude = Get_Altitude(latitude, longitude)

            'timezone
            If tzone >= -12 Then
                'store into IZzoneProv that it may not be overwritten if station is from DWD database
                IZzoneProv = tzone
            Else 'calculate
                ' IZZone is set here only for the automatic case; a supplied zone goes to
                ' IZzoneProv alone.
                IZZone = calc_timezone(datadir, latitude, longitude)
                'store into IZzoneProv that it may not be overwritten if station is from DWD databases (for auto timezone)
                IZzoneProv = IZZone
            End If


            lokalProv = lage
            IZRMProv = izrmX

            SHHIF = Horshave
            timesys = tisys

            ' An azimuth outside -180..180, such as 200, is replaced by 0; an inclination outside
            ' 0..90 likewise falls back to 0 (horizontal).
            If azim >= -180 And azim <= 180 Then
                FlAziDeg = azim
            Else
                FlAziDeg = 0
            End If

            If inclin >= 0 And inclin <= 90 Then
                FlNeigDeg = inclin
            Else
                FlNeigDeg = 0
            End If

            check_orientation() 'works in terms of degrees

            ' Variant codes outside 0–7 fall back to 1, and temperature variants outside 0–5 fall
            ' back to 0.
            If gen_varianteX >= 0 And gen_varianteX <= 7 Then
                gen_variante = gen_varianteX
            Else
                gen_variante = 1  'R H
            End If

            If temp_varianteX >= 0 And temp_varianteX <= 5 Then
                tempvariante = temp_varianteX
            Else
                tempvariante = 0  'R H
            End If

            ' An in-range albedo is clamped to 0.05–0.9, so 0.02 becomes 0.05 and 0.95 becomes
            ' 0.9; anything outside 0–1 stores -999.
            If albedoF >= 0 And albedoF <= 1 Then
                Fix_Albedo = albedoF
                If Fix_Albedo < 0.05 Then Fix_Albedo = 0.05
                If Fix_Albedo > 0.9 Then Fix_Albedo = 0.9
            Else
                Fix_Albedo = -999
            End If
            TL_varied = tlvar
            ' Slot 12 of the supplied monthly array acts as a switch: a value of 0.5 or less has
            ' the values computed from the location instead of taking the caller's twelve months.
            If tlmo(12) <= 0.5 Then
                TLxx_lr(datadir, 12, latitude, longitude)
            Else
                tli = tlmo
            End If

            Ta_WiMo = Ta_WiMoX
            Ta_SoMo = Ta_SoMoX
            Gh_WiMo = Gh_WiMoX
            Gh_SoMo = Gh_SoMoX
            Ta_extr = Ta_extrX
            gh_extr = gh_extrX
            Ta_year = Ta_yearX
            Gh_year = Gh_yearX
            RandomSeed = randomseedX

            'Import functionality****************************************************************

            If Impdata.fd(0, 6) > -99 Or Impdata.fd(1, 6) > -99 Or Impdata.fd(2, 6) > -99 Or Impdata.fd(3, 6) > -99 Or Impdata.fd(4, 6) > -999 Or Impdata.fd(5, 6) > -999 Then

                'Monatsmittelwerte
                imp_gh = True
                ' Import is attempted if any of rows 0–5 holds a real July value. Each quantity is
                ' then accepted only if all of its twelve months pass the check, and slot 12
                ' receives the annual mean.
                Dim A As Short
                For A = 0 To 11
                    ' Irradiation, wind and diffuse are rejected if any month is zero or negative,
                    ' whereas the temperatures below may legitimately be zero or negative.
                    If Impdata.fd(0, A) <= 0 Then imp_gh = False
                Next A
                If imp_gh Then
                    ghi(12) = 0
                    For A = 0 To 11
                        ghi(A) = Impdata.fd(0, A)
                        ghi(12) += ghi(A)
                    Next A
                    ghi(12) /= 12
                    ' Imported irradiation or temperature switches the data type to 7, which the
                    ' period selection further down treats like the other types above 3.
                    STyp = 7
                End If

                imp_ta = True
                ' Temperatures are rejected only if January, April and July are all exactly zero,
                ' or if any of those three months is -999.
                If (Impdata.fd(1, 0) = 0 And Impdata.fd(1, 3) = 0 And Impdata.fd(1, 6) = 0) Or (Impdata.fd(1, 0) = -999 Or Impdata.fd(1, 3) = -999 Or Impdata.fd(1, 6) = -999) Then imp_ta = False
                If imp_ta Then
                    tti(12) = 0
                    For A = 0 To 11
                        tti(A) = Impdata.fd(1, A)
                        tti(12) += tti(A)
                    Next A
                    tti(12) /= 12
                    STyp = 7
                End If
                imp_ff = True
                For A = 0 To 11
                    If Impdata.fd(2, A) <= 0 Then imp_ff = False
                Next A
                If imp_ff Then
                    ffi(12) = 0
                    For A = 0 To 11
                        ffi(A) = Impdata.fd(2, A)
                        ffi(12) += ffi(A)
                    Next A
                    ffi(12) /= 12
                End If
                imp_td = True
                If (Impdata.fd(3, 0) = 0 And Impdata.fd(3, 3) = 0 And Impdata.fd(3, 6) = 0) Or (Impdata.fd(3, 0) = -999 Or Impdata.fd(3, 3) = -999 Or Impdata.fd(3, 6) = -999) Then imp_td = False
                If imp_td Then
                    tdi(12) = 0
                    For A = 0 To 11
                        tdi(A) = Impdata.fd(3, A)
                        tdi(12) += tdi(A)
                    Next A
                    tdi(12) /= 12
                End If
                imp_rr = True
                For A = 0 To 11
                    If Impdata.fd(4, A) <= 0 Then imp_rr = False
                Next A
                If imp_rr Then
                    rri(12) = 0
                    For A = 0 To 11
                        rri(A) = Impdata.fd(4, A)
                        rri(12) += rri(A)
                    Next A
                    ' Dividing by 1 leaves slot 12 as the twelve-month total rather than a mean,
                    ' unlike irradiation, temperature and wind.
                    rri(12) /= 1
                End If
                imp_rd = True
                For A = 0 To 11
                    ' Here a zero month is allowed, so only negative values reject the import.
                    If Impdata.fd(5, A) < 0 Then imp_rd = False
                Next A
                If imp_rd Then
                    rdi(12) = 0
                    For A = 0 To 11
                        rdi(A) = Impdata.fd(5, A)
                        rdi(12) += rdi(A)
                    Next A
                    rdi(12) /= 1
                End If
                imp_dh = True
                For A = 0 To 11
                    If Impdata.fd(6, A) <= 0 Then imp_dh = False
                Next A
                If imp_dh Then
                    dhi(12) = 0
                    For A = 0 To 11
                        dhi(A) = Impdata.fd(6, A)
                        dhi(12) += dhi(A)
                    Next A
                    dhi(12) /= 12
                End If
                dhimp = imp_dh
                'tagestemperaturen
                imp_tdist = True
                ' The daily min/max and hourly min/max temperature rows are imported together: if
                ' any one of the four fails the January/April/July check, none is taken.
                If (Impdata.fd(7, 0) = 0 And Impdata.fd(7, 3) = 0 And Impdata.fd(7, 6) = 0) Or (Impdata.fd(7, 0) = -999 Or Impdata.fd(7, 3) = -999 Or Impdata.fd(7, 6) = -999) Then imp_tdist = False
                If (Impdata.fd(8, 0) = 0 And Impdata.fd(8, 3) = 0 And Impdata.fd(8, 6) = 0) Or (Impdata.fd(8, 0) = -999 Or Impdata.fd(8, 3) = -999 Or Impdata.fd(8, 6) = -999) Then imp_tdist = False
                If (Impdata.fd(9, 0) = 0 And Impdata.fd(9, 3) = 0 And Impdata.fd(9, 6) = 0) Or (Impdata.fd(9, 0) = -999 Or Impdata.fd(9, 3) = -999 Or Impdata.fd(9, 6) = -999) Then imp_tdist = False
                If (Impdata.fd(10, 0) = 0 And Impdata.fd(10, 3) = 0 And Impdata.fd(10, 6) = 0) Or (Impdata.fd(10, 0) = -999 Or Impdata.fd(10, 3) = -999 Or Impdata.fd(10, 6) = -999) Then imp_tdist = False
                If imp_tdist Then
                    tddmin(12) = 0
                    tddmax(12) = 0
                    thmini(12) = 0
                    thmaxi(12) = 0
                    For A = 0 To 11
                        tddmin(A) = Impdata.fd(7, A)
                        tddmin(12) += tddmin(A)
                        tddmax(A) = Impdata.fd(8, A)
                        tddmax(12) += tddmax(A)
                        thmini(A) = Impdata.fd(9, A)
                        thmini(12) += thmini(A)
                        thmaxi(A) = Impdata.fd(10, A)
                        thmaxi(12) += thmaxi(A)
                    Next A
                    tddmin(12) /= 12
                    tddmax(12) /= 12
                    thmini(12) /= 12
                    thmaxi(12) /= 12
                End If

            Else

                ' SIndex is a string compared with a number under Option Strict Off. A non-numeric
                ' ID throws, and the outer handler then returns the array still holding -999
                ' everywhere, with status 1.
                If SIndex > 100 Then
                    ' A caller-supplied positive type is kept; only an unset type defaults to 3.
                    If stypt <= 0 Then STyp = 3  ' read hourly data from Wmo.mdb
                    read_wmonr()
                Else
                    STyp = 5    'day
                End If

            End If

            'keep station id and cdc type provided originally
            SIndexProv = SIndex
            ' These copies preserve the values the caller chose, since later routines may
            ' overwrite SIndex and STyp.
            STypProv = STyp

            'yearx
            yearx = yearxX
            ' A year divisible by 4 is a leap year, a century year only when divisible by 400.
            If yearx Mod 4 = 0 And (yearx Mod 100 <> 0 Or yearx Mod 400 = 0) Then
                ' For example, 2000 and 2024 set every flag to 1, while 1900 sets them to 0. All
                ' 14 entries get the same flag, so the day-offset lookup in the output loop uses
                ' one column for every month.
                For m = 0 To 13
                    sy(m) = 1 'schaltjahr
                Next
            Else
                For m = 0 To 13
                    sy(m) = 0
                Next
            End If

            'Scenario cannot be used in conjunction with flag "adaption period(s)"; note that I need this weird argument and flag structure to maintain the current mnd API
            If scenario <= 0 Then
                scenX = 0
                'NRW options
                'take these flags over only if scenario is not used
                If period_GHX >= 0 And period_GHX <= 1 Then 'für Adaption durch GLOBAL:
                    Period_AdaptionR = period_GHX '0 for 1981-1990, otherwise 1 for 1986-2005
                Else
                    Period_AdaptionR = 1
                End If
                If period_TTX >= 0 And period_TTX <= 1 Then 'für Adaption DIRECT
                    Period_Adaption = period_TTX '0 for 1961-1990, 1 for 2000-2009
                Else
                    Period_Adaption = 1
                End If
            Else
                ' A scenario run pins all four period bounds to the requested year and zeroes both
                ' adaption flags.
                scenX = scenario
                Period_AdaptionR = 0
                Period_Adaption = 0
                beginnPG = yearx
                endPG = yearx
                beginnPT = yearx
                endPT = yearx
            End If

            If scenario <= 0 Then
                ' Fixed adaption windows apply only without a scenario and for types above 3 other
                ' than 10. For example, a period flag of 0 gives temperature 1961–1990 and
                ' irradiation 1981–1990.
                If STyp > 3 And STyp <> 10 Then
                    If Period_Adaption = 0 Then
                        beginnPT = 1961
                        endPT = 1990
                    Else
                        beginnPT = 2000
                        endPT = 2009
                    End If
                    If Period_AdaptionR = 0 Then 'global adaption
                        beginnPG = 1981
                        endPG = 1990
                    Else
                        beginnPG = 1986
                        endPG = 2005
                    End If
                End If
            End If

            ' Negative model codes leave the previous diffuse and tilt model choices unchanged.
            If diffuse_modelX >= 0 Then diffuse_model = diffuse_modelX
            If tilt_modelX >= 0 Then Tilt_model = tilt_modelX

            ' This runs only after every location and option value above has been stored, and
            ' before hourly import and horizon handling.
            set_location_params_dll() 'sets more parameters
            If imphname.Length > 0 Then
                Import_hourly_values(imphname)
            End If

            'determine horizonline choice
            If horname.Length > 0 Then
                ' "auto" computes the horizon, "-999" skips it, and any other name is read as a
                ' file under the output directory.
                If horname = "auto" Then
                    calc_horizonline()
                ElseIf horname = "-999" Then
                Else
                    HoriChoose(outputdir & horname)
                End If
            End If

            ' The status is cleared to 0 before calculating, so it stays 0 only if the inner block
            ' completes without an exception.
            ret.fd(0, 527041) = 0 'Return value Information
            Try
                ' The inner handler lets the array still be filled from whatever state the
                ' calculation reached.
                calculate_x()
                If gen_variante = 2 Then ktmin_gen2()
                If gen_variante = 7 Then ktmin_gen3()
                diffuse_dirint() 'incl. use of diffuse_model

            Catch ex As Exception
                ' The exception message is converted to a number and stored as the status. A
                ' non-numeric message gives status 1.
                ret.fd(0, 527041) = ErrorCode(ex)
            End Try

            ' Starting at -1 lets the increment before each write make the first minute column 0.
            min = -1
            For m = 0 To 11
                dpm = DaysPerMonth(m)
                For dofm = 0 To dpm - 1
                    ' The day of year is the day within the month plus an offset looked up per
                    ' month and leap flag; dpm, dofm, dofy and hi are shared module variables.
                    dofy = dofm + tnr(m + 1, sy(m + 1))
                    SetDay(dofy)
                    For hi = 0 To 23
                        Call SetHour(hi, True) 'runs also Tiltprep(),Soiling_Berechnung()
                        For k = 0 To 59
                            ' For example, hi = 13 and k = 30 gives 13.5 hours, since / divides in
                            ' floating point. Solar elevation is written only while the sun is
                            ' above the horizon, otherwise 0.
                            Call Sonnenwinkel(hi + k / 60, False)
                            min = min + 1
                            If sinhs > 0 Then
                                ret.fd(1, min) = hs
                            Else
                                ret.fd(1, min) = 0
                            End If
                            ' Minute arrays use hi*60+k (810 for 13:30), while hourly arrays such
                            ' as Gh, ta, ff and ghmp repeat the same value for all 60 minutes; row
                            ' 8 is never written in this loop.
                            ret.fd(0, min) = ghmi(dofy, hi * 60 + k)
                            ret.fd(2, min) = Gh(dofy, hi)
                            ret.fd(3, min) = dhmi(dofy, hi * 60 + k)
                            ret.fd(4, min) = gkmi(dofy, hi * 60 + k)
                            ret.fd(5, min) = dkmi(dofy, hi * 60 + k)
                            ret.fd(6, min) = ta(dofy, hi)
                            ret.fd(7, min) = ff(dofy, hi)
                            ret.fd(9, min) = ghmp(dofy, hi)
                        Next
                    Next
                Next
            Next

            ' Types 3 and 10 and all others report the stored periods, whereas type 5 reports the
            ' temperature period implied by the adaption flag.
            If STyp = 3 Or STyp = 10 Then
                ret.fd(0, 527040) = beginnPT 'year
                ret.fd(1, 527040) = endPT
                ret.fd(2, 527040) = beginnPG 'year
                ret.fd(3, 527040) = endPG
            ElseIf STyp = 5 Then
                If Period_Adaption = 0 Then
                    ret.fd(0, 527040) = 1961
                    ret.fd(1, 527040) = 1990
                Else
                    ret.fd(0, 527040) = 2000
                    ret.fd(1, 527040) = 2009
                End If
                ret.fd(2, 527040) = beginnPG
                ret.fd(3, 527040) = endPG
            Else 'to be set
                ret.fd(0, 527040) = beginnPT 'year
                ret.fd(1, 527040) = endPT
                ret.fd(2, 527040) = beginnPG 'year
                ret.fd(3, 527040) = endPG
            End If

            ' Row 8 holds six blocks of 13 at columns 0, 13, 26, 39, 52 and 65, each with months
            ' 0–11 followed by slot 12.
            For k = 0 To 12
                ret.fd(8, k) = ddi(k)
                ret.fd(8, k + 13) = rdi(k)
            Next k
            For k = 0 To 12
                ret.fd(8, k + 26) = ghhmonth(k)
                ret.fd(8, k + 39) = dhhmonth(k)
            Next k
            For k = 0 To 12
                ret.fd(8, k + 52) = rri(k)
                ret.fd(8, k + 65) = sdi(k)
            Next k

            For k = 0 To 5
                ' Val turns a non-numeric station entry into 0 instead of raising an exception.
                ret.fd(8, k + 100) = Val(NearestStationGh(k))
                ret.fd(8, k + 110) = Val(NearestStationTa(k))
            Next k

            ' When the preceding loop ends, k is 6, so these flags land in columns 206 and 207.
            ret.fd(8, k + 200) = NStatGhFlag
            ret.fd(8, k + 201) = NStatTaFlag

            ret.fd(8, 302) = snowdaysMorning
            ret.fd(8, 303) = snmax
            ret.fd(8, 304) = IZRM
            ret.fd(8, 305) = IZZone
            ret.fd(8, 400) = gh_trend
            ret.fd(8, 401) = gh_variability
            ret.fd(8, 402) = gh_quality
            ret.fd(8, 403) = gh_endperiod
            ret.fd(8, 404) = gh_duration
            ret.fd(8, 405) = gh_dist_nearest_stats
            ret.fd(8, 406) = tt_dist_nearest_stats
            ret.fd(8, 407) = SHF

            Return ret

        Catch ex As Exception
            ' Any failure outside the inner block returns at once, with whatever columns were
            ' already filled and the rest still -999.
            ret.fd(0, 527041) = ErrorCode(ex)
            Return ret
        End Try

    End Function
    'get_meteo_min end

End Module
