' Builds one year of hourly values for a site and a tilted surface and returns them in row 0 of an
' 8784-slot array, with a status code in row 1, slot 0. The function copies its arguments into
' module-level state, checking and clamping orientation, albedo, variant and model choices as it
' goes. If the caller supplies monthly means in Impdata, they replace database lookups and set
' STyp to 7. Location, timezone, leap-year flags, reference periods and set_location_params_dll
' are all set before calculate_x runs and reads that shared state. The status is 0 on success, 12
' when the database file is missing, and otherwise the value ErrorCode derives from the exception.
Partial Public Module mnd_module1
    Public Function get_meteo_tiltmove(ID As String, name As String, lat As Single, lon As Single, _
           alt As Single, tzone As Single, lage As Short, Impdata As mnd_class1.impdata, _
           datapath As String, outpath As String, tisys As Short, Horshave As Boolean, _
           inclin As Short, azim As Short, albedoF As Single, _
           stypt As Short, format As Short, tlvar As Boolean, tlmo() As Single, horname As String, scenario As Short, _
           period_TTX As Short, period_GHX As Short, tilt_modelX As Short, diffuse_modelX As Short, gen_varianteX As Short, temp_varianteX As Short, _
           Ta_WiMoX As Short, Ta_SoMoX As Short, Gh_WiMoX As Short, Gh_SoMoX As Short, _
            Ta_extrX As Short, gh_extrX As Short, Ta_yearX As Short, Gh_yearX As Short, randomseedX As Short, imphname As String, yearxX As Short, izrmX As Single, astol As Boolean) As mnd_class1.f8784_2s
        Dim i, j As Long
        Dim u As Short
        Dim ret As mnd_class1.f8784_2s
        ret = New mnd_class1.f8784_2s
        ' Module fields keep their values between calls, so this flag is reset on every call
        ' rather than relying on its initial value.
        option_tmy3 = False

        Try
            ret.Initialize()
            ' Both rows start at -999, so any slot the copy loop at the end never reaches reads as
            ' -999. With a 365-day year, 8760 hours are written and the last 24 slots stay -999.
            For i = 0 To 1
                For j = 0 To 8783
                    ret.fd(i, j) = -999.0!
                Next j
            Next i
            datadir = datapath
            ' An outpath of three characters or fewer, such as "C:\", falls back to the data
            ' directory.
            If outpath.Length > 3 Then outputdir = outpath Else outputdir = datadir
            ' The file name is appended to datadir with no separator, so datapath must already end
            ' with one.
            If Not System.IO.File.Exists(datadir & "dat2010pw.mdb") Then
                ret.fd(1, 0) = 12 'database file not found
                Return ret
            End If
            ' Only values from 1 to 199 are taken, and 2 is mapped to 3. Any other value leaves
            ' STyp as it was.
            If stypt > 0 And stypt < 200 Then
                STyp = stypt
                If STyp = 2 Then STyp = 3
            End If
            If format > 0 And format < 200 Then Formattyp = format
            Monatsname_dll()
            DayNrofMonth_dll()
            ' A non-numeric ID throws here and reaches the outer Catch, which returns the array
            ' unfilled, with error code 1.
            SIndex = ID : SName = name
            latitude = lat : longitude = lon : altitude = alt
            ' An altitude of -999 or lower is treated as unknown and looked up from the
            ' coordinates.
            If altitude <= -999 Then
                altitude = Get_Altitude(latitude, longitude)
            End If
            If tzone >= -12.0 Then
                ''andere zeitzone (deutschland liegt bei 15!), abweichend von zeitzone.
                IZzoneProv = tzone  'deutschland 15 ; wien 30; berlin 15
            Else
                ' Both the working zone and its provisional copy receive the zone computed from
                ' the data directory.
                IZZone = calc_timezone(datadir, latitude, longitude)
                IZzoneProv = IZZone
            End If
            lokalProv = lage '' 0:lokalzeit ; 1:zonenzeit   ;2: sommerzeit
            IZRMProv = izrmX
            SHHIF = Horshave : timesys = tisys
            If azim >= -180 And azim <= 180 Then FlAziDeg = azim Else FlAziDeg = 0 '(South: FlAziDeg=0 / East: FlAziDeg=-90 / West: FlAziDeg=90)
            If inclin >= 0 And inclin <= 90 Then FlNeigDeg = inclin Else FlNeigDeg = 0 'slope: 0° .. 90°
            ' Runs after both angles are set, since it checks them together.
            check_orientation()
            ' An out-of-range general variant falls back to 1, while the temperature variant below
            ' falls back to 0.
            If gen_varianteX >= 0 And gen_varianteX <= 7 Then gen_variante = gen_varianteX Else gen_variante = 1
            If temp_varianteX >= 0 And temp_varianteX <= 5 Then tempvariante = temp_varianteX Else tempvariante = 0
            ' Inputs within 0..1 are clamped to 0.05..0.9, so 0.02 becomes 0.05 and 0.95 becomes
            ' 0.9. Anything outside 0..1 stores -999.
            If albedoF >= 0 And albedoF <= 1 Then
                Fix_Albedo = albedoF
                If Fix_Albedo < 0.05 Then Fix_Albedo = 0.05
                If Fix_Albedo > 0.9 Then Fix_Albedo = 0.9
            Else : Fix_Albedo = -999
            End If
            TL_varied = tlvar
            ' tlmo must have at least 13 entries. If entry 12 is 0.5 or less, the monthly values
            ' are computed from the data directory; otherwise the caller's array is used.
            If tlmo(12) <= 0.5 Then
                ''global TLxx sind vorhanden
                ''hier wird der Jahresmittelwert mit Monat 12 angesprochen
                TLxx_lr(datadir, 12, latitude, longitude)
            Else : tli = tlmo
            End If
            Ta_WiMo = Ta_WiMoX : Ta_SoMo = Ta_SoMoX : Gh_WiMo = Gh_WiMoX : Gh_SoMo = Gh_SoMoX : Ta_extr = Ta_extrX : gh_extr = gh_extrX : Ta_year = Ta_yearX : Gh_year = Gh_yearX
            RandomSeed = randomseedX
            ' Import starts when column 6 of any of rows 0 to 3 is above -99, or of row 4 or 5 is
            ' above -999. Rows 6 to 10 do not start it on their own.
            If Impdata.fd(0, 6) > -99 Or Impdata.fd(1, 6) > -99 Or Impdata.fd(2, 6) > -99 Or Impdata.fd(3, 6) > -99 Or Impdata.fd(4, 6) > -999 Or Impdata.fd(5, 6) > -999 Then 'eingabe der monatsmittel mnd_werte
                imp_gh = True
                ' Irradiance is accepted only when all twelve months are positive. Index 12 then
                ' holds the mean of the twelve.
                For u = 0 To 11
                    If Impdata.fd(0, u) <= 0 Then imp_gh = False
                Next u
                If imp_gh Then
                    ghi(12) = 0.0
                    For u = 0 To 11
                        ghi(u) = Impdata.fd(0, u)
                        ghi(12) += ghi(u)
                    Next u
                    ghi(12) /= 12
                    ' Importing irradiance or temperature sets STyp to 7, which replaces the value
                    ' taken from stypt.
                    STyp = 7
                End If
                imp_ta = True
                ' And binds tighter than Or, so temperature is rejected when columns 0, 3 and 6
                ' are all zero, or when any of them is -999. Zero and negative months are
                ' otherwise allowed.
                If Impdata.fd(1, 0) = 0 And Impdata.fd(1, 3) = 0 And Impdata.fd(1, 6) = 0 Or Impdata.fd(1, 0) = -999 Or Impdata.fd(1, 3) = -999 Or Impdata.fd(1, 6) = -999 Then imp_ta = False
                If imp_ta Then
                    tti(12) = 0.0
                    For u = 0 To 11
                        tti(u) = Impdata.fd(1, u)
                        tti(12) += tti(u)
                    Next u
                    tti(12) /= 12
                    STyp = 7
                End If
                imp_ff = True
                For u = 0 To 11
                    If Impdata.fd(2, u) <= 0 Then imp_ff = False
                Next u
                If imp_ff Then
                    ffi(12) = 0.0
                    For u = 0 To 11
                        ffi(u) = Impdata.fd(2, u)
                        ffi(12) += ffi(u)
                    Next u
                    ffi(12) /= 12
                End If
                imp_td = True
                If Impdata.fd(3, 0) = 0 And Impdata.fd(3, 3) = 0 And Impdata.fd(3, 6) = 0 Or Impdata.fd(3, 0) = -999 Or Impdata.fd(3, 3) = -999 Or Impdata.fd(3, 6) = -999 Then imp_td = False
                If imp_td Then
                    tdi(12) = 0.0
                    For u = 0 To 11
                        tdi(u) = Impdata.fd(3, u)
                        tdi(12) += tdi(u)
                    Next u
                    tdi(12) /= 12
                End If
                imp_rr = True
                For u = 0 To 11
                    If Impdata.fd(4, u) <= 0 Then imp_rr = False
                Next u
                If imp_rr Then
                    rri(12) = 0
                    For u = 0 To 11
                        rri(u) = Impdata.fd(4, u)
                        rri(12) += rri(u)
                    Next u
                    ' Dividing by 1 leaves index 12 as the annual sum, unlike the other rows,
                    ' which store a mean.
                    rri(12) /= 1
                End If
                imp_rd = True
                For u = 0 To 11
                    ' Unlike the other rows, zero months are accepted here; only negative values
                    ' reject the row.
                    If Impdata.fd(5, u) < 0 Then imp_rd = False
                Next u
                If imp_rd Then
                    rdi(12) = 0
                    For u = 0 To 11
                        rdi(u) = Impdata.fd(5, u)
                        rdi(12) += rdi(u)
                    Next u
                    rdi(12) /= 1
                End If
                imp_dh = True
                For u = 0 To 11
                    If Impdata.fd(6, u) <= 0 Then imp_dh = False
                Next u
                If imp_dh Then
                    dhi(12) = 0.0
                    For u = 0 To 11
                        dhi(u) = Impdata.fd(6, u)
                        dhi(12) += dhi(u)
                    Next u
                    dhi(12) /= 12
                End If
                dhimp = imp_dh
                ' All four rows 7 to 10 must pass the same test. If any fails, none of the four
                ' arrays is changed.
                imp_tdist = True
                If Impdata.fd(7, 0) = 0 And Impdata.fd(7, 3) = 0 And Impdata.fd(7, 6) = 0 Or Impdata.fd(7, 0) = -999 Or Impdata.fd(7, 3) = -999 Or Impdata.fd(7, 6) = -999 Then imp_tdist = False
                If Impdata.fd(8, 0) = 0 And Impdata.fd(8, 3) = 0 And Impdata.fd(8, 6) = 0 Or Impdata.fd(8, 0) = -999 Or Impdata.fd(8, 3) = -999 Or Impdata.fd(8, 6) = -999 Then imp_tdist = False
                If Impdata.fd(9, 0) = 0 And Impdata.fd(9, 3) = 0 And Impdata.fd(9, 6) = 0 Or Impdata.fd(9, 0) = -999 Or Impdata.fd(9, 3) = -999 Or Impdata.fd(9, 6) = -999 Then imp_tdist = False
                If Impdata.fd(10, 0) = 0 And Impdata.fd(10, 3) = 0 And Impdata.fd(10, 6) = 0 Or Impdata.fd(10, 0) = -999 Or Impdata.fd(10, 3) = -999 Or Impdata.fd(10, 6) = -999 Then imp_tdist = False
                If imp_tdist Then
                    tddmin(12) = 0.0 : tddmax(12) = 0.0 : thmini(12) = 0.0 : thmaxi(12) = 0.0
                    For u = 0 To 11
                        tddmin(u) = Impdata.fd(7, u) : tddmin(12) += tddmin(u)
                        tddmax(u) = Impdata.fd(8, u) : tddmax(12) += tddmax(u)
                        thmini(u) = Impdata.fd(9, u) : thmini(12) += thmini(u)
                        thmaxi(u) = Impdata.fd(10, u) : thmaxi(12) += thmaxi(u)
                    Next u
                    tddmin(12) /= 12 : tddmax(12) /= 12 : thmini(12) /= 12 : thmaxi(12) /= 12
                End If
            Else
                ' Without imported means, an index above 100 reads station data, defaulting STyp
                ' to 3 when stypt was not positive. Smaller indexes use STyp 5.
                If SIndex > 100 Then '' einlesen der wetter daten von WMO NR
                    If stypt <= 0 Then STyp = 3
                    read_wmonr()
                Else : STyp = 5
                End If
            End If
            SIndexProv = SIndex
            STypProv = STyp
            yearx = yearxX
            ' Every year divisible by 4 is treated as a leap year, a century year only when
            ' divisible by 400. sy selects the matching column of tnr.
            If yearx Mod 4 = 0 And (yearx Mod 100 <> 0 Or yearx Mod 400 = 0) Then
                For i = 0 To 13
                    sy(i) = 1
                Next i
            Else
                For i = 0 To 13
                    sy(i) = 0
                Next i
            End If
            If scenario <= 0 Then
                scenX = 0
                ' Outside scenarios, each period flag must be 0 or 1 and otherwise becomes 1. In a
                ' scenario, both are 0 and both periods collapse to the single target year.
                If period_GHX >= 0 And period_GHX <= 1 Then Period_AdaptionR = period_GHX Else Period_AdaptionR = 1
                If period_TTX >= 0 And period_TTX <= 1 Then Period_Adaption = period_TTX Else Period_Adaption = 1
            Else
                scenX = scenario
                Period_AdaptionR = 0 : Period_Adaption = 0
                beginnPG = yearx : endPG = yearx
                beginnPT = yearx : endPT = yearx
            End If
            ' For scenario runs, or STyp 3 or lower, or STyp 10, the period bounds keep their
            ' values from the branch above or from an earlier call.
            If scenario <= 0 And STyp > 3 And STyp <> 10 Then
                ' Flag 0 selects 1961-1990 for temperature and 1981-1990 for irradiance; flag 1
                ' selects 2000-2009 and 1986-2005.
                If Period_Adaption = 0 Then
                    beginnPT = 1961 : endPT = 1990
                Else
                    beginnPT = 2000 : endPT = 2009
                End If
                If Period_AdaptionR = 0 Then
                    beginnPG = 1981 : endPG = 1990
                Else
                    beginnPG = 1986 : endPG = 2005
                End If
            End If
            ' A negative value keeps whichever model an earlier call left selected.
            If diffuse_modelX >= 0 Then diffuse_model = diffuse_modelX '0 = gueymard ;1 = gerade_iqbal ;2 = willson ;3 = perez ;4 = erbs
            If tilt_modelX >= 0 Then Tilt_model = tilt_modelX '0 = klucher ;1 = hdkr ;2 = schuepp ; 4 = muellerb
            set_location_params_dll() ''soll nur beim ersten aufruf imer wieder durchgeführt werden zW. scenarien.

            If imphname.Length > 0 Then ''Import von Einstrahlungskomponenten parallel zu TT und TND - schreiben von einstraghlungskomponenten
                Import_hourly_values(imphname)
            End If
            If horname.Length > 0 Then
                ' "auto" computes the horizon, "-999" leaves it as it is, and any other name is a
                ' file read from the output directory, not the data directory.
                If horname = "auto" Then
                    calc_horizonline()
                ElseIf horname = "-999" Then
                    ''do nothing
                Else : HoriChoose(outputdir & horname)
                End If
            End If

            ret.fd(1, 0) = 0
            ' An error inside the calculation is caught here, so gn is still copied into row 0
            ' while row 1 carries the code.
            Try
                ' This overrides any Formattyp set from the format argument above.
                Formattyp = 5
                calculate_x()
            Catch ex As Exception
                ' The exception message is read as a number and truncated, e.g. "15.7" gives 15.
                ' A message that is not a number gives 1.
                ret.fd(1, 0) = ErrorCode(ex)
            End Try
            ''write result to dataarray
            j = 0
            For u = 0 To 11
                dpm = DaysPerMonth(u)
                For dofm = 0 To dpm - 1
                    ' tnr gives the day-of-year offset of each month's start for the year type in
                    ' sy, so dofy counts from the start of the year. j advances once per hour
                    ' across all months.
                    dofy = dofm + tnr(u + 1, sy(u + 1))
                    For hi = 0 To 23
                        ret.fd(0, j) = gn(dofy, hi)
                        j += 1
                    Next hi 'hour(h),value
                Next dofm 'day of months
            Next u 'month

            Return ret
        Catch ex As Exception
            ' Errors raised during setup land here, leaving row 0 at -999 wherever it was not yet
            ' written.
            ret.fd(1, 0) = ErrorCode(ex)
            Return ret
        End Try
    End Function
End Module
