' Builds a 168 by 1232 table of yearly radiation totals for a grid of plane orientations at one
' site, plus monthly, daily and nearest-station figures. get_meteo_pvscout copies its arguments
' into module-level state. It can swap the monthly climate inputs for caller-supplied values, then
' runs the shared calculation chain and copies the shared result arrays into the table. Order
' matters because everything passes through that state: location, time zone, station type and
' periods are set before set_location_params_dll, and that runs before calculate_x and the
' orientation loop. Errors are not thrown; cell (0,1231) holds 0, 12 for a missing database, or an
' ErrorCode value.
Imports mnd_70.mnd_class1
Imports System.IO

Partial Public Module mnd_module1

    ''' <summary>
    ''' Period years written to column 1230 of the result, the PT pair in rows 0–1 and the PG pair
    ''' in rows 2–3. They are module fields, so a call that sets none of them (no scenario and STyp
    ''' 3 or 10) reports the values of a previous call, or 0 on the first.
    ''' </summary>
    Dim beginnPT As Short
    Dim beginnPG As Short
    Dim endPT As Short
    Dim endPG As Short

    ''' <summary>
    ''' Out-of-range arguments mostly fall back to defaults instead of failing. The result is always
    ''' a new table; only exceptions from argument use or the calculation change the error cell away
    ''' from 0.
    ''' </summary>
    Public Function get_meteo_pvscout(ByVal ID As String, ByVal name As String, ByVal lat As Single, ByVal lon As Single, _
        ByVal alt As Single, ByVal tzone As Single, ByVal lage As Short, ByVal ImportValues As impdata, _
        ByVal datapath As String, ByVal outpath As String, _
        ByVal tisys As Short, ByVal Horshave As Boolean, ByVal inclin As Short, ByVal azim As Short, ByVal albedoF As Single, _
        ByVal stypt As Short, ByVal format As Short, _
        ByVal tlvar As Boolean, ByVal tlmo() As Single, ByVal horname As String, ByVal scenario As Short, _
        ByVal period_TTX As Short, ByVal period_GHX As Short, ByVal tilt_modelX As Short, ByVal diffuse_modelX As Short, _
        ByVal gen_varianteX As Short, ByVal temp_varianteX As Short, _
        ByVal Ta_WiMoX As Short, ByVal Ta_SoMoX As Short, ByVal Gh_WiMoX As Short, ByVal Gh_SoMoX As Short, _
        ByVal Ta_extrX As Short, ByVal gh_extrX As Short, ByVal Ta_yearX As Short, ByVal Gh_yearX As Short, _
        ByVal randomseedX As Short, ByVal imphname As String, ByVal yearxX As Short, ByVal izrmX As Single, _
        ByVal astol As Boolean) As f1232_168s
        Dim i As Long
        Dim m, z, j As Short
        Dim k As Short

        Dim fs As New f1232_168s
        globaldefinitions.option_tmy3 = False

        Try
            'Initialize feedback array
            fs.Initialize()
            ' -999 marks every cell the method never writes, for example columns 366–369 of row
            ' 167, so callers can tell untouched cells from results.
            For i = 0 To 167
                For j = 0 To 1231
                    fs.fd(i, j) = -999.0
                Next j
            Next i

            datadir = datapath
            ' An output path of three characters or fewer, empty included, falls back to the data
            ' directory.
            If outpath.Length > 3 Then
                outputdir = outpath
            Else
                outputdir = datadir
            End If

            ' The path is joined by plain concatenation, so datapath must end with a separator. On
            ' failure every other cell is still -999.
            If File.Exists(datadir & "dat2010pw.mdb") = False Then
                fs.fd(0, 1231) = 12                 'errorcode - no access to file
                Return fs
            End If

            ' Values outside 1–199 leave STyp and Formattyp as they were before the call; stypt 2
            ' is stored as 3.
            If stypt > 0 And stypt < 200 Then
                STyp = stypt
                If STyp = 2 Then STyp = 3 'TRY-stations no longer used
            End If
            If format > 0 And format < 200 Then
                Formattyp = format
            End If

            Monatsname_dll()
            DayNrofMonth_dll()

            SIndex = ID
            SName = name
            latitude = lat
            longitude = lon
            altitude = alt
            ' -999 or lower means no altitude was given, and it is looked up from the coordinates.
            If altitude <= -999.0 Then altitude = Get_Altitude(latitude, longitude)

            ' Any tzone of -12 or more is used as given. A smaller one, such as -999, is computed
            ' from the coordinates, and only then is IZZone assigned, which is later reported in
            ' (167,917).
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
            ' An azimuth outside ±180 or a tilt outside 0–90 becomes 0 before check_orientation
            ' sees it.
            If azim >= -180 And azim <= 180 Then
                FlAziDeg = azim
            Else
                FlAziDeg = 0.0
            End If

            If inclin >= 0 And inclin <= 90 Then
                FlNeigDeg = inclin
            Else
                FlNeigDeg = 0.0
            End If
            check_orientation()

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

            ' In-range albedo is clamped to 0.05–0.9, so 0.02 becomes 0.05 and 0.95 becomes 0.9;
            ' anything outside 0–1 stores -999.
            If albedoF >= 0 And albedoF <= 1.0 Then
                Fix_Albedo = albedoF
                If Fix_Albedo < 0.05 Then Fix_Albedo = 0.05
                If Fix_Albedo > 0.9 Then Fix_Albedo = 0.9
            Else
                Fix_Albedo = -999.0
            End If

            TL_varied = tlvar

            ' Only index 12 is tested: at 0.5 or below the whole tlmo array is ignored and tli is
            ' filled by TLxx_lr for this location.
            If tlmo(12) <= 0.5 Then 'December-value missing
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

            '********************************************************
            'Importdata - monthly data for constructing dummy stations
            '********************************************************

            If ImportValues.fd(0, 6) > -99.0 Or ImportValues.fd(1, 6) > -99.0 Or ImportValues.fd(2, 6) > -99.0 Or _
                ImportValues.fd(3, 6) > -99.0 Or ImportValues.fd(4, 6) > -999.0 Or ImportValues.fd(5, 6) > -999.0 Then 'execute import

                ' Reached when month index 6 of rows 0–3 is above -99 or that of rows 4–5 is above
                ' -999; rows 6–10 alone never start an import. Each row is then accepted or
                ' rejected on its own, and a rejected row leaves its array untouched.
                imp_gh = True
                For k = 0 To 11
                    ' Rows 0, 2, 4 and 6 need all twelve months above zero; one zero or negative
                    ' month drops the whole row.
                    If ImportValues.fd(0, k) <= 0.0 Then imp_gh = False
                Next k

                If imp_gh = True Then
                    ghi(12) = 0.0
                    For k = 0 To 11
                        ghi(k) = ImportValues.fd(0, k)
                        ghi(12) = ghi(12) + ghi(k)
                    Next k
                    ' Index 12 holds the yearly figure: twelve values summing to 1200 give ghi(12)
                    ' = 100.
                    ghi(12) = ghi(12) / 12.0 'annual mean

                    ' An accepted ghi or tti row sets station type 7, overriding stypt.
                    STyp = 7 'sources for monthly data unknown
                End If

                imp_ta = True
                ' Rows 1 and 3, and later 7–10, are checked on months 0, 3 and 6 only. They are
                ' rejected when all three are exactly 0 or any one is -999, so a real 0 in a
                ' single month still passes.
                If (ImportValues.fd(1, 0) = 0.0 And ImportValues.fd(1, 3) = 0.0 And ImportValues.fd(1, 6) = 0.0) Or _
                 (ImportValues.fd(1, 0) = -999.0 Or ImportValues.fd(1, 3) = -999.0 Or ImportValues.fd(1, 6) = -999.0) Then _
                  imp_ta = False

                If imp_ta = True Then
                    tti(12) = 0.0
                    For k = 0 To 11
                        tti(k) = ImportValues.fd(1, k)
                        tti(12) = tti(12) + tti(k)
                    Next k
                    tti(12) = tti(12) / 12.0 'annual mean

                    STyp = 7 'sources for monthly data unknown
                End If

                imp_ff = True
                For k = 0 To 11
                    If ImportValues.fd(2, k) <= 0.0 Then imp_ff = False
                Next k
                If imp_ff = True Then
                    ffi(12) = 0.0
                    For k = 0 To 11
                        ffi(k) = ImportValues.fd(2, k)
                        ffi(12) = ffi(12) + ffi(k)
                    Next k
                    ffi(12) = ffi(12) / 12.0 'annual mean
                End If

                imp_td = True
                If (ImportValues.fd(3, 0) = 0.0 And ImportValues.fd(3, 3) = 0.0 And ImportValues.fd(3, 6) = 0.0) Or _
                 (ImportValues.fd(3, 0) = -999.0 Or ImportValues.fd(3, 3) = -999.0 Or ImportValues.fd(3, 6) = -999.0) Then _
                  imp_td = False
                If imp_td = True Then
                    tdi(12) = 0.0
                    For k = 0 To 11
                        tdi(k) = ImportValues.fd(3, k)
                        tdi(12) = tdi(12) + tdi(k)
                    Next k
                    tdi(12) = tdi(12) / 12.0 'annual mean
                End If

                imp_rr = True
                For k = 0 To 11
                    If ImportValues.fd(4, k) <= 0.0 Then imp_rr = False
                Next k
                If imp_rr = True Then
                    rri(12) = 0
                    For k = 0 To 11
                        rri(k) = ImportValues.fd(4, k)
                        rri(12) = rri(12) + rri(k)
                    Next k
                    ' Dividing by 1 keeps the sum, so rri(12) and rdi(12) are yearly totals, not
                    ' means.
                    rri(12) = rri(12) / 1.0 'annual sum
                End If

                imp_rd = True
                For k = 0 To 11
                    ' Row 5 accepts zero months; only a negative month rejects it.
                    If ImportValues.fd(5, k) < 0.0 Then imp_rd = False
                Next k
                If imp_rd = True Then
                    rdi(12) = 0
                    For k = 0 To 11
                        rdi(k) = ImportValues.fd(5, k)
                        rdi(12) = rdi(12) + rdi(k)
                    Next k
                    rdi(12) = rdi(12) / 1.0 'annual sum
                End If

                imp_dh = True
                For k = 0 To 11
                    If ImportValues.fd(6, k) <= 0.0 Then imp_dh = False
                Next k
                If imp_dh = True Then
                    dhi(12) = 0.0
                    For k = 0 To 11
                        dhi(k) = ImportValues.fd(6, k)
                        dhi(12) = dhi(12) + dhi(k)
                    Next k
                    dhi(12) = dhi(12) / 12.0 'annual mean
                End If
                ' dhimp is set only in the import branch; without an import it keeps its earlier
                ' value.
                dhimp = imp_dh 'Flag dhi-values for Erase within mnds.generator

                imp_tdist = True
                ' All four rows 7–10 must pass; one failing row rejects the four together.
                If (ImportValues.fd(7, 0) = 0.0 And ImportValues.fd(7, 3) = 0.0 And ImportValues.fd(7, 6) = 0.0) Or _
                (ImportValues.fd(7, 0) = -999.0 Or ImportValues.fd(7, 3) = -999.0 Or ImportValues.fd(7, 6) = -999.0) Then _
                imp_tdist = False
                If (ImportValues.fd(8, 0) = 0.0 And ImportValues.fd(8, 3) = 0.0 And ImportValues.fd(8, 6) = 0.0) Or _
                 (ImportValues.fd(8, 0) = -999.0 Or ImportValues.fd(8, 3) = -999.0 Or ImportValues.fd(8, 6) = -999.0) Then _
                  imp_tdist = False
                If (ImportValues.fd(9, 0) = 0.0 And ImportValues.fd(9, 3) = 0.0 And ImportValues.fd(9, 6) = 0.0) Or _
                 (ImportValues.fd(9, 0) = -999.0 Or ImportValues.fd(9, 3) = -999.0 Or ImportValues.fd(9, 6) = -999.0) Then _
                  imp_tdist = False
                If (ImportValues.fd(10, 0) = 0.0 And ImportValues.fd(10, 3) = 0.0 And ImportValues.fd(10, 6) = 0.0) Or _
                 (ImportValues.fd(10, 0) = -999.0 Or ImportValues.fd(10, 3) = -999.0 Or ImportValues.fd(10, 6) = -999.0) Then _
                  imp_tdist = False
                If imp_tdist = True Then
                    tddmin(12) = 0.0
                    tddmax(12) = 0.0
                    thmini(12) = 0.0
                    thmaxi(12) = 0.0
                    For k = 0 To 11
                        tddmin(k) = ImportValues.fd(7, k)
                        tddmin(12) = tddmin(12) + tddmin(k)
                        tddmax(k) = ImportValues.fd(8, k)
                        tddmax(12) = tddmax(12) + tddmax(k)
                        thmini(k) = ImportValues.fd(9, k)
                        thmini(12) = thmini(12) + thmini(k)
                        thmaxi(k) = ImportValues.fd(10, k)
                        thmaxi(12) = thmaxi(12) + thmaxi(k)
                    Next k
                    tddmin(12) = tddmin(12) / 12.0 'annual mean
                    tddmax(12) = tddmax(12) / 12.0 'annual mean
                    thmini(12) = thmini(12) / 12.0 'annual mean
                    thmaxi(12) = thmaxi(12) / 12.0 'annual mean
                End If

            Else

                ' The ID is compared as a number. A non-numeric ID throws here, and the outer
                ' Catch then returns the table with its error cell at 1.
                If SIndex > 100 Then  'import station
                    ' A positive stypt keeps its station type; otherwise type 3 is set before the
                    ' station is read.
                    If stypt <= 0 Then STyp = 3
                    read_wmonr() 'import WMO - station
                Else
                    STyp = 5 ' impossible ID substituted by WMO-no 999999
                End If

            End If

            SIndexProv = SIndex
            STypProv = STyp
            yearx = yearxX

            ' A leap year (divisible by 4, a century year only by 400) adds one day to all 14 entries.
            If yearx Mod 4 = 0 And (yearx Mod 100 <> 0 Or yearx Mod 400 = 0) Then '4 - year
                For i = 0 To 13 ' Month, 0 to 11 and 12 for YSUM
                    sy(i) = +1
                Next i
            Else
                For i = 0 To 13 ' Month, 0 to 11 and 12 for YSUM
                    sy(i) = 0
                Next i
            End If

            ' Adaptation choices outside 0–1 default to 1.
            If scenario <= 0 Then 'no climate change
                scenX = 0
                If period_GHX >= 0 And period_GHX <= 1 Then 'Adaption-Variants
                    Period_AdaptionR = period_GHX
                Else
                    Period_AdaptionR = 1 '1986 - 2005
                End If
                If period_TTX >= 0 And period_TTX <= 1 Then 'Adaption-Variants
                    Period_Adaption = period_TTX
                Else
                    Period_Adaption = 1 '2000 - 2009
                End If
            Else                          'Climate change
                scenX = scenario
                Period_AdaptionR = 0
                Period_Adaption = 0
                ' With a scenario, all four period years equal yearx, so yearx 2050 reports
                ' 2050–2050 for both pairs.
                beginnPG = yearx
                endPG = yearx
                beginnPT = yearx
                endPT = yearx
            End If



            ' Stations of type 3 or 10 skip this, so without a scenario they keep the module's
            ' earlier period years.
            If scenario <= 0 And STyp > 3 And STyp <> 10 Then
                If Period_Adaption = 0 Then
                    beginnPT = 1961 : endPT = 1990 'values measured in this period
                Else
                    beginnPT = 2000 : endPT = 2009 'todays values no WMO...
                End If
                If Period_AdaptionR = 0 Then
                    beginnPG = 1981 : endPG = 1990 'Meteonorm6-radiation-maps
                Else
                    beginnPG = 1986 : endPG = 2005 'Meteonorm7-radiation-maps
                End If
            End If

            ' A negative argument keeps the model already held in module state.
            If diffuse_modelX >= 0 Then diffuse_model = diffuse_modelX 'Preset, may be overwritten
            If tilt_modelX >= 0 Then Tilt_model = tilt_modelX

            set_location_params_dll() 'needs datadir!!!

            If imphname.Length > 0 Then
                Import_hourly_values(imphname)
            End If

            ' An empty name or "-999" loads no horizon; any other name is joined directly to
            ' outputdir.
            If horname.Length > 0 Then
                If horname = "auto" Then 'internal horizon
                    calc_horizonline()
                ElseIf horname = "-999" Then
                Else
                    HoriChoose(outputdir + horname) 'specified 
                End If
            End If

            ' Set before the calculation so the inner catch can overwrite it while results are
            ' still copied out.
            fs.fd(0, 1231) = 0 'no Error

            Try
                calculate_x() 'zweite Schicht Berechnungen
                ' addup_galnelio accumulates into hist_schmiede, a module array, so it is zeroed
                ' first; otherwise totals from a previous call would be added in.
                For z = 0 To 165
                    For m = 0 To 1229
                        hist_schmiede(z, m) = 0.0
                    Next m
                Next z

                ktmin_gen2()

                ' Eleven azimuths, replacing the one taken from the arguments: i 0–3 give 180,
                ' 150, 120, 90; i 4–7 give 75, 60, 45, 30; i 8–10 give 20, 10, 0.
                For i = 0 To 10

                    If i >= 0 And i <= 3 Then
                        FlAziDeg = 180 - (i * 30)
                    End If
                    If i >= 4 And i <= 7 Then
                        FlAziDeg = 180 - (i * 15 + 45)
                    End If
                    If i >= 8 And i <= 10 Then
                        FlAziDeg = 180 - (i * 10 + 80)
                    End If

                    ' Fifteen tilts: 0 to 60 in steps of 5 for z 0–12, then 75 and 90 for z 13 and
                    ' 14.
                    For z = 0 To 14

                        If z <= 12 Then
                            FlNeigDeg = z * 5
                        End If
                        If z >= 13 Then
                            FlNeigDeg = z * 15 - 120
                        End If

                        SetPlane(FlNeigDeg, FlAziDeg)

                        ' Runs after SetPlane because its result depends on the plane just set.
                        diffuse_dirint() 'NeigungsAbhaengig!

                        ' Column index 0–164 for the orientation; for example azimuth 120 (i = 2)
                        ' at tilt 90 (z = 14) gives m = 44.
                        m = 15 * i + z
                        addup_galnelio(m) 'adds up radiation in the integral of one year

                    Next z

                Next i

            Catch ex As Exception
                ' Only the error cell changes here; the partial hist_schmiede and the summary
                ' values below are still copied into the table.
                fs.fd(0, 1231) = ErrorCode(ex)
            End Try

            ' Columns 0–1229 only, so the error cell in column 1231 is left as set above.
            For i = 0 To 166
                For m = 0 To 1229
                    fs.fd(i, m) = hist_schmiede(i, m)
                Next m
            Next i


            ' Under a scenario, STyp 5 reports fixed temperature years, for example 1961–1990 when
            ' Period_Adaption is 0. Other types report the yearx values.
            If STyp = 3 Or STyp = 10 Then
                fs.fd(0, 1230) = beginnPT
                fs.fd(1, 1230) = endPT
                fs.fd(2, 1230) = beginnPG
                fs.fd(3, 1230) = endPG
            ElseIf STyp = 5 Then
                If Period_Adaption = 0 Then
                    fs.fd(0, 1230) = 1961
                    fs.fd(1, 1230) = 1990
                Else
                    fs.fd(0, 1230) = 2000
                    fs.fd(1, 1230) = 2009
                End If
                fs.fd(2, 1230) = beginnPG
                fs.fd(3, 1230) = endPG
            Else
                fs.fd(0, 1230) = beginnPT
                fs.fd(1, 1230) = endPT
                fs.fd(2, 1230) = beginnPG
                fs.fd(3, 1230) = endPG
            End If

            'additional variables
            For k = 0 To 12
                ' Column 1231 holds twelve blocks of 13 rows starting at rows 1, 14, …, 144:
                ' months 0–11, then the yearly value at offset 12.
                fs.fd(1 + k, 1231) = ddi(k)
                fs.fd(14 + k, 1231) = rdi(k)
                fs.fd(27 + k, 1231) = ghmonth(k)
                fs.fd(40 + k, 1231) = DhMonth(k)
                fs.fd(53 + k, 1231) = rri(k)
                fs.fd(66 + k, 1231) = sdi(k)
                fs.fd(79 + k, 1231) = ffi(k)
                fs.fd(92 + k, 1231) = tti(k)
                fs.fd(105 + k, 1231) = tamindm(k)
                fs.fd(118 + k, 1231) = tamaxdm(k)
                fs.fd(131 + k, 1231) = minti(k)
                fs.fd(144 + k, 1231) = maxti(k)
            Next k
            ' Row 167 holds 366 daily values twice: columns 0–365 and 370–735.
            For i = 0 To 365
                fs.fd(167, i) = ghdm(i)
                fs.fd(167, i + 370) = taday(i)
            Next i
            For k = 0 To 5
                ' Val reads the leading number of each string; text without one becomes 0.
                fs.fd(167, 900 + k) = Val(NearestStationGh(k))
                fs.fd(167, 906 + k) = Val(NearestStationTa(k))
            Next k
            fs.fd(167, 912) = NStatGhFlag
            fs.fd(167, 913) = NStatTaFlag
            fs.fd(167, 914) = snowdaysMorning
            fs.fd(167, 915) = snmax

            fs.fd(167, 916) = IZRM
            fs.fd(167, 917) = IZZone
            fs.fd(167, 918) = gh_trend
            fs.fd(167, 919) = gh_variability
            fs.fd(167, 920) = gh_quality
            fs.fd(167, 921) = gh_endperiod
            fs.fd(167, 922) = gh_duration
            fs.fd(167, 923) = gh_dist_nearest_stats
            fs.fd(167, 924) = tt_dist_nearest_stats
            fs.fd(167, 925) = SHF

            Return fs

        Catch ex As Exception
            ' Returns the table as far as it was filled, with the error code in its error cell.
            fs.fd(0, 1231) = ErrorCode(ex)
            ' Cells not reached keep -999, and the error cell holds the exception's code.
            Return fs
        End Try


    End Function


End Module
