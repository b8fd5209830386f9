' Generates a year of hourly weather and radiation data for one site and returns it as a table of
' 21 rows by 8784 hours. The function first fills the whole table with -999. It then checks and
' clamps its arguments and stores them in module-level fields, which the later calls read in place
' of parameters. Optional imported monthly values are applied next, followed by the reference
' periods, and then calculate_x generates the data. The hourly arrays and the monthly and summary
' values are copied into the table at the end. Row 20 carries the parameters, and its cell
' fd(20,0) is the status: 12 when the database file is absent, 0 on success, otherwise an error
' code.
Partial Public Module mnd_module1

    ''' <summary>
    ''' Nearly every argument ends up in a module-level field rather than being passed on, so
    ''' check_orientation, set_location_params_dll and calculate_x depend on this setup having run
    ''' first in the same call. Fields that a branch leaves untouched keep whatever an earlier call
    ''' stored.
    ''' </summary>
    Public Function get_meteo_spectral(ID As String, name As String, lat As Single, lon As Single, alt As Single, tzone As Single, lage As Short, _
                                Impdata As mnd_class1.impdata, datapath As String, outpath As String, tisys As Short, Horshave As Boolean, _
                                inclin As Short, azim As Short, albedoF As Single, stypt As Short, format As Short, _
                                tlvar As Boolean, tlmo() As Single, horname As String, _
                                scenario As Short, period_TTX As Short, period_GHX As Short, tilt_modelX As Short, _
                                diffuse_modelX As Short, gen_varianteX As Short, temp_varianteX As Short, _
                                Ta_WiMoX As Short, Ta_SoMoX As Short, Gh_WiMoX As Short, Gh_SoMoX As Short, _
                                Ta_extrX As Short, gh_extrX As Short, Ta_yearX As Short, Gh_yearX As Short, _
                                randomseedX As Short, imphname As String, yearxX As Short, izrmX As Single, astol As Boolean) As mnd_class1.f8784_21s
        Dim iz, ih As Long
        Dim m As Short
        Dim iidx As Long
        Dim Meteo_dat_70 As New mnd_class1.f8784_21s
        ' option_tmy3 is cleared on every call, so a value from an earlier call cannot carry into
        ' this one.
        option_tmy3 = False
        Try

            Meteo_dat_70.Initialize()

            ' Starting every cell at -999 lets callers tell unfilled hours and parameter slots
            ' apart from real values. The early return below hands back this table with only the
            ' status cell changed.
            For iz = 0 To 20
                For ih = 0 To 8783
                    Meteo_dat_70.fd(iz, ih) = -999
                Next
            Next

            datadir = datapath
            'check if outputdir is defined or not
            If outpath.Length > 3 Then
                outputdir = outpath
            Else
                outputdir = datadir
            End If

            'check if data base is located in directory datadir
            If (Not System.IO.File.Exists(datadir & "dat2010pw.mdb")) Then
                Meteo_dat_70.fd(20, 0) = 12
                Return Meteo_dat_70
            End If

            ' A station type outside 1–199 leaves STyp unchanged, and type 2 is stored as 3.
            If stypt > 0 And stypt < 200 Then
                STyp = stypt
                If STyp = 2 Then STyp = 3
            End If

            If format > 0 And format < 200 Then
                Formattyp = format
            End If

            Call Monatsname_dll()
            Call DayNrofMonth_dll()

            SIndex = ID
            SName = name
            latitude = lat
            longitude = lon
            altitude = alt

            'check altitude and determine value for sights with data problems
            If altitude <= -999 Then
                altitude = Get_Altitude(latitude, longitude)
            End If

            ' Any zone of -12 or above is used as given. Lower values trigger calc_timezone, and
            ' only that branch sets IZZone itself, which is later reported in fd(20,305).
            If tzone >= -12 Then
                IZzoneProv = tzone
            Else
                IZZone = calc_timezone(datadir, latitude, longitude)
                IZzoneProv = IZZone
            End If

            lokalProv = lage

            IZRMProv = izrmX
            SHHIF = Horshave
            timesys = tisys
            'check orientation parameters inclination and azimuth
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

            Call check_orientation()

            'different variants for choosing extreme months in pseudo_tmy3

            If gen_varianteX >= 0 And gen_varianteX <= 7 Then
                gen_variante = gen_varianteX
            Else
                gen_variante = 1
            End If
            If temp_varianteX >= 0 And temp_varianteX <= 5 Then
                tempvariante = temp_varianteX
            Else
                tempvariante = 0
            End If

            'check albedo
            If albedoF >= 0 And albedoF <= 1 Then
                Fix_Albedo = albedoF
                If Fix_Albedo < 0.05 Then Fix_Albedo = 0.05
                If Fix_Albedo > 0.9 Then Fix_Albedo = 0.9
            Else
                Fix_Albedo = -999
            End If

            TL_varied = tlvar
            ' Only element 12 of tlmo is tested. If it is 0.5 or less, TLxx_lr derives the values
            ' from the location; otherwise tli takes the caller's array, and since arrays are
            ' reference types both names then refer to the same array.
            If tlmo(12) <= 0.5 Then
                TLxx_lr(datadir, 12, latitude, longitude)
            Else
                tli = tlmo
            End If

            'different weighting of current data base for building transition period
            Ta_WiMo = Ta_WiMoX
            Ta_SoMo = Ta_SoMoX
            Gh_WiMo = Gh_WiMoX
            Gh_SoMo = Gh_SoMoX
            'different variants for choosing extreme months in pseudo_tmy3
            Ta_extr = Ta_extrX
            gh_extr = gh_extrX
            'weighting of current data base for building transition period
            Ta_year = Ta_yearX
            Gh_year = Gh_yearX
            ' RandomSeed and the weighting and extreme-month selectors above are copied without
            ' any range check.
            RandomSeed = randomseedX


            'look for imported monthly values/sums
            If Impdata.fd(0, 6) > -99 Or Impdata.fd(1, 6) > -99 Or Impdata.fd(2, 6) > -99 Or Impdata.fd(3, 6) > -99 Or Impdata.fd(4, 6) > -999 Or Impdata.fd(5, 6) > -999 Then
                'imported monthly values
                'check for global radiation
                imp_gh = True
                ' Rows of Impdata hold monthly values in columns 0–11. Row 0 is global radiation,
                ' 1 temperature, 2 wind, 3 dew point, 4 precipitation, 5 precipitation days, 6
                ' diffuse, and 7–10 the temperature distribution. Global radiation is accepted
                ' only if all twelve months are positive, so a single zero month rejects the whole
                ' row.
                For m = 0 To 11
                    If Impdata.fd(0, m) <= 0 Then imp_gh = False
                Next
                If imp_gh = True Then
                    ' Index 12 holds the annual mean; monthly values summing to 1200 give ghi(12)
                    ' = 100. Accepting either imported radiation or temperature sets STyp to 7.
                    ghi(12) = 0
                    For m = 0 To 11
                        ghi(m) = Impdata.fd(0, m)
                        ghi(12) += ghi(m)
                    Next
                    ghi(12) = ghi(12) / 12
                    STyp = 7
                End If
                'check for temperature
                imp_ta = True
                ' Because temperature and dew point may legitimately be zero or negative, they are
                ' checked only in January, April and July. A row is rejected when all three of
                ' those months are zero or any one of them is -999.
                If (Impdata.fd(1, 0) = 0 And Impdata.fd(1, 3) = 0 And Impdata.fd(1, 6) = 0) Or (Impdata.fd(1, 0) = -999 Or Impdata.fd(1, 3) = -999 Or Impdata.fd(1, 6) = -999) Then imp_ta = False
                If imp_ta = True Then
                    tti(12) = 0
                    For m = 0 To 11
                        tti(m) = Impdata.fd(1, m)
                        tti(12) += tti(m)
                    Next
                    tti(12) = tti(12) / 12
                    STyp = 7
                End If
                'check for wind speed
                imp_ff = True
                For m = 0 To 11
                    If Impdata.fd(2, m) <= 0 Then imp_ff = False
                Next
                If imp_ff = True Then
                    ffi(12) = 0
                    For m = 0 To 11
                        ffi(m) = Impdata.fd(2, m)
                        ffi(12) += ffi(m)
                    Next
                    ffi(12) = ffi(12) / 12
                End If
                'check for dew-point temperature
                imp_td = True
                If (Impdata.fd(3, 0) = 0 And Impdata.fd(3, 3) = 0 And Impdata.fd(3, 6) = 0) Or (Impdata.fd(3, 0) = -999 Or Impdata.fd(3, 3) = -999 Or Impdata.fd(3, 6) = -999) Then imp_td = False
                If imp_td = True Then
                    tdi(12) = 0
                    For m = 0 To 11
                        tdi(m) = Impdata.fd(3, m)
                        tdi(12) += tdi(m)
                    Next
                    tdi(12) = tdi(12) / 12
                End If
                'check for precipitation
                imp_rr = True
                For m = 0 To 11
                    If Impdata.fd(4, m) <= 0 Then imp_rr = False
                Next
                If imp_rr = True Then
                    rri(12) = 0
                    For m = 0 To 11
                        rri(m) = Impdata.fd(4, m)
                        rri(12) += rri(m)
                    Next
                    ' Dividing by 1 keeps the annual total rather than a mean, so twelve months of
                    ' 50 give rri(12) = 600.
                    rri(12) = rri(12) / 1
                End If
                'check for precipitation days (0 days is accepted)
                imp_rd = True
                ' Precipitation days are accepted at zero, so only a negative month rejects this
                ' row.
                For m = 0 To 11
                    If Impdata.fd(5, m) < 0 Then imp_rd = False
                Next
                If imp_rd = True Then
                    rdi(12) = 0
                    For m = 0 To 11
                        rdi(m) = Impdata.fd(5, m)
                        rdi(12) += rdi(m)
                    Next
                    ' The annual value for precipitation days is again a total, for example twelve
                    ' months of 8 give 96.
                    rdi(12) = rdi(12) / 1
                End If

                'check for diffuse radiation
                imp_dh = True
                For m = 0 To 11
                    If Impdata.fd(6, m) <= 0 Then imp_dh = False
                Next
                If imp_dh = True Then
                    dhi(12) = 0
                    For m = 0 To 11
                        dhi(m) = Impdata.fd(6, m)
                        dhi(12) += dhi(m)
                    Next
                    dhi(12) = dhi(12) / 12
                End If

                ' dhimp records whether imported diffuse values were accepted, for use beyond this
                ' block.
                dhimp = imp_dh
                'check distribution of temperatur
                imp_tdist = True
                ' All four distribution rows 7–10 must pass the January/April/July test, and a
                ' failure in any one rejects the whole temperature distribution.
                If (Impdata.fd(7, 0) = 0 And Impdata.fd(7, 3) = 0 And Impdata.fd(7, 6) = 0) Or (Impdata.fd(7, 0) = -999 Or Impdata.fd(7, 3) = -999 Or Impdata.fd(7, 6) = -999) Then imp_tdist = False
                If (Impdata.fd(8, 0) = 0 And Impdata.fd(8, 3) = 0 And Impdata.fd(8, 6) = 0) Or (Impdata.fd(8, 0) = -999 Or Impdata.fd(8, 3) = -999 Or Impdata.fd(8, 6) = -999) Then imp_tdist = False
                If (Impdata.fd(9, 0) = 0 And Impdata.fd(9, 3) = 0 And Impdata.fd(9, 6) = 0) Or (Impdata.fd(9, 0) = -999 Or Impdata.fd(9, 3) = -999 Or Impdata.fd(9, 6) = -999) Then imp_tdist = False
                If (Impdata.fd(10, 0) = 0 And Impdata.fd(10, 3) = 0 And Impdata.fd(10, 6) = 0) Or (Impdata.fd(10, 0) = -999 Or Impdata.fd(10, 3) = -999 Or Impdata.fd(10, 6) = -999) Then imp_tdist = False

                If imp_tdist = True Then
                    tddmin(12) = 0
                    tddmax(12) = 0
                    thmini(12) = 0
                    thmaxi(12) = 0
                    For m = 0 To 11
                        tddmin(m) = Impdata.fd(7, m)
                        tddmin(12) += tddmin(m)
                        tddmax(m) = Impdata.fd(8, m)
                        tddmax(12) += tddmax(m)
                        thmini(m) = Impdata.fd(9, m)
                        thmini(12) += thmini(m)
                        thmaxi(m) = Impdata.fd(10, m)
                        thmaxi(12) += thmaxi(m)
                    Next
                    tddmin(12) = tddmin(12) / 12
                    tddmax(12) = tddmax(12) / 12
                    thmini(12) = thmini(12) / 12
                    thmaxi(12) = thmaxi(12) / 12
                End If
            Else
                'check if input IDS is a WMO-number of a station
                If SIndex > 100 Then
                    If stypt <= 0 Then
                        STyp = 3 'incoming station type
                    End If
                    Call read_wmonr()
                Else
                    STyp = 5   'PVGIS station type
                End If
            End If
            ' These copies are taken only after an import may have switched STyp to 7.
            SIndexProv = SIndex
            STypProv = STyp
            yearx = yearxX 'set year for data series
            ' Every year divisible by 4 is treated as a leap year here, a century year only when
            ' divisible by 400, and sy then selects the leap-year column for all months.
            If yearx Mod 4 = 0 And (yearx Mod 100 <> 0 Or yearx Mod 400 = 0) Then
                For iidx = 0 To 13
                    sy(iidx) = 1
                Next iidx
            Else
                For iidx = 0 To 13
                    sy(iidx) = 0
                Next iidx
            End If
            ' Without a scenario, each adaption flag accepts 0 or 1 and otherwise defaults to 1.
            ' With a scenario, both flags become 0 and all four period bounds collapse to yearx.
            If scenario <= 0 Then
                scenX = 0
                If period_GHX >= 0 And period_GHX <= 1 Then
                    Period_AdaptionR = period_GHX
                Else
                    Period_AdaptionR = 1
                End If
                'check value for period adaption for temperatures
                If period_TTX >= 0 And period_TTX <= 1 Then
                    Period_Adaption = period_TTX
                Else
                    Period_Adaption = 1
                End If
            Else
                scenX = scenario
                'reset periods if final scenario should be calculated;
                Period_AdaptionR = 0   'will be 0 in ClimGen 10.1
                Period_Adaption = 0 'will be 0 in ClimGen 10.1
                beginnPG = yearx
                endPG = yearx
                beginnPT = yearx
                endPT = yearx
            End If

            'Revision in version 10.1
            If (scenario <= 0 And STyp > 3 And STyp <> 10) Then
                If Period_Adaption = 0 Then
                    beginnPT = 1961
                    endPT = 1990
                Else
                    beginnPT = 2000
                    endPT = 2009
                End If
                If Period_AdaptionR = 0 Then
                    beginnPG = 1981
                    endPG = 1990
                Else
                    beginnPG = 1986
                    endPG = 2005
                End If
            End If
            ' A negative model argument keeps the current diffuse or tilt model.
            If diffuse_modelX >= 0 Then
                diffuse_model = diffuse_modelX
            End If
            If tilt_modelX >= 0 Then
                Tilt_model = tilt_modelX
            End If

            ' Location parameters are set only after every location, orientation, albedo and
            ' period field is stored. The hourly import and the horizon come after that.
            Call set_location_params_dll()

            'new to be more specific, hourly values are imported for location parameters
            If imphname.Length > 0 Then
                Call Import_hourly_values(imphname)
            End If
            'check parameters for horizon
            If horname.Length > 0 Then
                ' "auto" computes the horizon line, while an empty name or "-999" means no
                ' horizon. Any other name is read as a file under outputdir, not under datadir.
                If horname = "auto" Then
                    calc_horizonline()
                ElseIf horname <> "-999" Then
                    HoriChoose(outputdir & horname)
                End If
            End If

            ' An error inside calculate_x does not end the call: the copy below still runs and
            ' fd(20,0) keeps the error code.
            Meteo_dat_70.fd(20, 0) = 0 'reset error flag
            Try
                calculate_x()
            Catch ex As Exception
                ' The exception message is turned into a number and stored as the error code, or
                ' 1 when it is not a number.
                Meteo_dat_70.fd(20, 0) = ErrorCode(ex)
            End Try


            'write data to f8784 (from dd() and gh() array)
            iidx = -1
            ' iidx advances once per hour, so the number of filled columns is 24 times the sum of
            ' DaysPerMonth; any columns beyond that keep -999. tnr, indexed by month and the sy
            ' leap column, gives the offset that turns the day of the month into the row index
            ' dofy. Rows 6 and 19 are never written and stay -999.
            For m = 0 To 11
                dpm = DaysPerMonth(m)
                For dofm = 0 To dpm - 1
                    dofy = dofm + tnr(m + 1, sy(m + 1))
                    For hi = 0 To 23
                        iidx += 1
                        Meteo_dat_70.fd(0, iidx) = Gh(dofy, hi)
                        Meteo_dat_70.fd(1, iidx) = Bm(dofy, hi)
                        Meteo_dat_70.fd(2, iidx) = dh(dofy, hi)
                        Meteo_dat_70.fd(3, iidx) = ta(dofy, hi)
                        Meteo_dat_70.fd(4, iidx) = td(dofy, hi)
                        Meteo_dat_70.fd(5, iidx) = bew(dofy, hi)
                        Meteo_dat_70.fd(7, iidx) = gcuva(dofy, hi)
                        Meteo_dat_70.fd(8, iidx) = gcuvb(dofy, hi)
                        Meteo_dat_70.fd(9, iidx) = gcuve(dofy, hi)
                        Meteo_dat_70.fd(10, iidx) = Guva(dofy, hi)
                        Meteo_dat_70.fd(11, iidx) = guvb(dofy, hi)
                        Meteo_dat_70.fd(12, iidx) = guve(dofy, hi)
                        Meteo_dat_70.fd(13, iidx) = dd(dofy, hi)
                        Meteo_dat_70.fd(14, iidx) = ff(dofy, hi)
                        Meteo_dat_70.fd(15, iidx) = ghpar(dofy, hi)
                        Meteo_dat_70.fd(16, iidx) = duva(dofy, hi)
                        Meteo_dat_70.fd(17, iidx) = guvi(dofy, hi)
                        Meteo_dat_70.fd(18, iidx) = Gkh(dofy, hi)
                    Next hi
                Next dofm
            Next m

            'Write scenario-relevant outcome to parameters
            If STyp = 3 Or STyp = 10 Then
                Meteo_dat_70.fd(20, 1) = beginnPT
                Meteo_dat_70.fd(20, 2) = endPT
                Meteo_dat_70.fd(20, 3) = beginnPG
                Meteo_dat_70.fd(20, 4) = endPG
            ElseIf STyp = 5 Then
                ' For type 5 stations, the reported temperature period depends only on
                ' Period_Adaption and not on the bounds set above.
                If Period_Adaption = 0 Then
                    Meteo_dat_70.fd(20, 1) = 1961
                    Meteo_dat_70.fd(20, 2) = 1990
                Else
                    Meteo_dat_70.fd(20, 1) = 2000
                    Meteo_dat_70.fd(20, 2) = 2009
                End If
                Meteo_dat_70.fd(20, 3) = beginnPG
                Meteo_dat_70.fd(20, 4) = endPG
            Else
                Meteo_dat_70.fd(20, 1) = beginnPT
                Meteo_dat_70.fd(20, 2) = endPT
                Meteo_dat_70.fd(20, 3) = beginnPG
                Meteo_dat_70.fd(20, 4) = endPG
            End If
            ' Each monthly series takes a block of 13 columns, months 0–11 plus the annual value
            ' at index 12. For example, ghmonth fills columns 36–48 with its annual value at 48.
            For m = 0 To 12
                Meteo_dat_70.fd(20, 10 + m) = ddi(m)
                Meteo_dat_70.fd(20, 23 + m) = rdi(m)
                Meteo_dat_70.fd(20, 36 + m) = ghmonth(m)
                Meteo_dat_70.fd(20, 49 + m) = DhMonth(m)
                Meteo_dat_70.fd(20, 62 + m) = rri(m)
                Meteo_dat_70.fd(20, 75 + m) = sdi(m)
                Meteo_dat_70.fd(20, 88 + m) = ffi(m)
                Meteo_dat_70.fd(20, 101 + m) = Guvemm(m)
                Meteo_dat_70.fd(20, 114 + m) = ghhmonth(m)
                Meteo_dat_70.fd(20, 127 + m) = dhhmonth(m)
            Next m
            ' The nearest-station entries pass through Val, so text that does not start with a
            ' number is stored as 0.
            For m = 0 To 5
                Meteo_dat_70.fd(20, 200 + m) = Val(NearestStationGh(m))
                Meteo_dat_70.fd(20, 206 + m) = Val(NearestStationTa(m))
            Next m
            Meteo_dat_70.fd(20, 300) = NStatGhFlag
            Meteo_dat_70.fd(20, 301) = NStatTaFlag
            Meteo_dat_70.fd(20, 302) = snowdaysMorning
            Meteo_dat_70.fd(20, 303) = snmax
            Meteo_dat_70.fd(20, 304) = IZRM
            Meteo_dat_70.fd(20, 305) = IZZone

            'write quality parameters
            Meteo_dat_70.fd(20, 400) = gh_trend
            Meteo_dat_70.fd(20, 401) = gh_variability
            Meteo_dat_70.fd(20, 402) = gh_quality
            Meteo_dat_70.fd(20, 403) = gh_endperiod
            Meteo_dat_70.fd(20, 404) = gh_duration
            Meteo_dat_70.fd(20, 405) = gh_dist_nearest_stats
            Meteo_dat_70.fd(20, 406) = tt_dist_nearest_stats

            Meteo_dat_70.fd(20, 407) = SHF
            Return Meteo_dat_70
        Catch ex As Exception
            Meteo_dat_70.fd(20, 0) = ErrorCode(ex)
            Return Meteo_dat_70
        End Try

    End Function

End Module
