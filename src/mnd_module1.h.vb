' Builds one year of hourly weather and radiation data for a single site and returns it as a
' 36-row table with 8784 hourly columns. The function range-checks or clamps its arguments and
' writes them into shared fields of globaldefinitions. It fills in altitude, time zone and
' turbidity from helper routines when sentinel values ask for that, and optionally takes over
' imported monthly means. It then runs calculate_x and copies the resulting day-by-hour arrays
' into the table row by row. Row 32 is not hourly data: cell 0 holds 0 or an error code, and
' further cells carry period years, monthly sums, nearest-station values and quality figures.
' Every helper reads and writes the same shared fields, so the order of assignments before
' calculate_x decides what it computes.
Partial Public Module mnd_module1

    ''' <summary>
    ''' Several arguments use sentinels. An alt of -999 or less triggers a lookup, a tzone below -12
    ''' triggers a time-zone calculation, and a tlmo(12) of 0.5 or less loads turbidity. An albedoF
    ''' outside 0..1 becomes -999, and horname may be "auto", "-999" or empty. tlmo must have at
    ''' least 13 elements. Impdata.fd is read at rows 0 to 10 and columns 0 to 11.
    ''' </summary>
    Public Function get_meteo_h(ByVal ID As String, ByVal name As String, ByVal lat As Single, ByVal lon As Single, _
                             ByVal alt As Single, ByVal tzone As Single, ByVal lage As Short, ByVal Impdata As mnd_class1.impdata, _
                             ByVal datapath As String, ByVal outpath As String, ByVal tisys As Short, _
                             ByVal Horshave As Boolean, ByVal inclin As Short, ByVal azim As Short, ByVal albedoF As Single, _
                             ByVal stypt As Short, ByVal format As Short, ByVal tlvar As Boolean, ByVal tlmo() As Single, _
                             ByVal horname As String, ByVal scenario As Short, _
                             ByVal period_TTX As Short, ByVal period_GHX As Short, ByVal tilt_modelX As Short, ByVal diffuse_modelX As Short, ByVal gen_varianteX As Short, _
                             ByVal temp_varianteX As Short, ByVal Ta_WiMoX As Short, ByVal Ta_SoMoX As Short, ByVal Gh_WiMoX As Short, _
                             ByVal Gh_SoMoX As Short, ByVal Ta_extrX As Short, ByVal gh_extrX As Short, ByVal Ta_yearX As Short, _
                             ByVal Gh_yearX As Short, ByVal randomseedX As Short, ByVal imphname As String, ByVal yearxX As Short, ByVal izrmX As Single, _
                             ByVal astol As Boolean) As mnd_class1.f8784_36s

        'Berechnung mit konstanten Trueben, vorgegebener Albedo und Hangneigung

        Dim j As Long, k As Long, l As Short
        ' z collects the result. Its fd array is written only after Initialize has run.
        Dim z As mnd_class1.f8784_36s
        ' This flag is cleared on every call, so no earlier call's setting carries into this
        ' calculation.
        globaldefinitions.option_tmy3 = False

        Try
            z.Initialize()
            ' Rows 0 to 35 start at -999, so any hour the day loop does not reach stays marked as
            ' missing. In a 365-day year that is the last 24 columns.
            For j = 0 To 35
                For k = 0 To 8783
                    z.fd(j, k) = -999
                Next
            Next
            ' datapath is joined to file names with plain string concatenation, so it must already
            ' end with a path separator.
            globaldefinitions.datadir = datapath
            ' An outpath of three characters or fewer, including an empty one, makes output go to
            ' the data directory instead.
            If outpath.Length > 3 Then
                globaldefinitions.outputdir = outpath
            Else
                globaldefinitions.outputdir = globaldefinitions.datadir
            End If
            ' Without the database the function returns at once with status 12 in fd(32, 0) and
            ' every other cell at -999. At that point only datadir and outputdir have been
            ' changed.
            If System.IO.File.Exists(globaldefinitions.datadir & "dat2010pw.mdb") = False Then
                z.fd(32, 0) = 12
                get_meteo_h = z
                Exit Function
            End If
            ' A stypt outside 1..199 leaves STyp at whatever it held before the call. A requested
            ' type 2 is stored as 3.
            If stypt > 0 And stypt < 200 Then
                globaldefinitions.STyp = stypt
                If globaldefinitions.STyp = 2 Then globaldefinitions.STyp = 3
            End If
            If format > 0 And format < 200 Then
                globaldefinitions.Formattyp = format
            End If
            Monatsname_dll()
            DayNrofMonth_dll()
            ' A non-numeric ID throws here. The outer handler then returns the table with every
            ' cell still at -999 and status 1.
            globaldefinitions.SIndex = ID
            globaldefinitions.SName = name
            globaldefinitions.latitude = lat
            globaldefinitions.longitude = lon
            globaldefinitions.altitude = alt
            ' An altitude of -999 or lower is treated as unknown and replaced by a value looked up
            ' from the coordinates.
            If globaldefinitions.altitude <= -999 Then
                globaldefinitions.altitude = Get_Altitude(globaldefinitions.latitude, globaldefinitions.longitude)
            End If

            ' A tzone of -12 or more is used as given. Anything lower, for example -999, is
            ' computed from the data directory and the coordinates. IZZone is assigned only on
            ' that branch, and it is the value later written to fd(32, 305).
            If tzone >= -12 Then
                globaldefinitions.IZzoneProv = tzone
            Else
                globaldefinitions.IZZone = calc_timezone(globaldefinitions.datadir, globaldefinitions.latitude, globaldefinitions.longitude)
                globaldefinitions.IZzoneProv = globaldefinitions.IZZone
            End If

            globaldefinitions.lokalProv = lage
            ' IZRMProv is a Short, so izrmX is rounded to the nearest integer, with ties going to
            ' the even number: 2.5 becomes 2.
            globaldefinitions.IZRMProv = izrmX
            globaldefinitions.SHHIF = Horshave
            globaldefinitions.timesys = tisys
            'Flaechenazimut 
            If azim >= -180 And azim <= 180 Then
                globaldefinitions.FlAziDeg = azim
            Else
                globaldefinitions.FlAziDeg = 0
            End If
            'Flaechenneigung
            If inclin >= 0 And inclin <= 90 Then
                globaldefinitions.FlNeigDeg = inclin
            Else
                globaldefinitions.FlNeigDeg = 0
            End If
            check_orientation()
            ' The generation variant accepts 0 to 7 and otherwise falls back to 1. The temperature
            ' variant below accepts 0 to 6 and otherwise falls back to 0.
            If gen_varianteX >= 0 And gen_varianteX <= 7 Then
                globaldefinitions.gen_variante = gen_varianteX
            Else
                globaldefinitions.gen_variante = 1
            End If
            If temp_varianteX >= 0 And temp_varianteX <= 6 Then
                globaldefinitions.tempvariante = temp_varianteX
            Else
                globaldefinitions.tempvariante = 0
            End If
            ' An albedo inside 0..1 is clamped to 0.05..0.9, so 0.02 becomes 0.05 and 0.95 becomes
            ' 0.9. A value outside 0..1 stores -999 instead.
            If albedoF >= 0 And albedoF <= 1 Then
                globaldefinitions.Fix_Albedo = albedoF
                If globaldefinitions.Fix_Albedo < 0.05 Then globaldefinitions.Fix_Albedo = 0.05
                If globaldefinitions.Fix_Albedo > 0.9 Then globaldefinitions.Fix_Albedo = 0.9
            Else
                globaldefinitions.Fix_Albedo = -999
            End If
            globaldefinitions.TL_varied = tlvar
            ' Element 12 of tlmo acts as a switch. At 0.5 or below, the turbidity values are
            ' loaded by TLxx_lr. Above 0.5, the whole array is taken as supplied.
            If tlmo(12) <= 0.5 Then
                TLxx_lr(globaldefinitions.datadir, 12, globaldefinitions.latitude, globaldefinitions.longitude)
            Else
                globaldefinitions.tli = tlmo
            End If
            globaldefinitions.Ta_WiMo = Ta_WiMoX
            globaldefinitions.Ta_SoMo = Ta_SoMoX
            globaldefinitions.Gh_WiMo = Gh_WiMoX
            globaldefinitions.Gh_SoMo = Gh_SoMoX
            globaldefinitions.Ta_extr = Ta_extrX
            globaldefinitions.gh_extr = gh_extrX
            globaldefinitions.Ta_year = Ta_yearX
            globaldefinitions.Gh_year = Gh_yearX
            globaldefinitions.RandomSeed = randomseedX
            ' The import branch is entered when column 6 of any of rows 0 to 5 holds real data.
            ' Rows 0 to 3 are tested against -99 and rows 4 and 5 against -999. After that, each
            ' quantity is validated on its own, so some can be accepted while others are rejected.
            ' Entering this branch skips read_wmonr even if every quantity then fails validation.
            If Impdata.fd(0, 6) > -99 Or Impdata.fd(1, 6) > -99 Or Impdata.fd(2, 6) > -99 Or _
            Impdata.fd(3, 6) > -99 Or Impdata.fd(4, 6) > -999 Or Impdata.fd(5, 6) > -999 Then
                globaldefinitions.imp_gh = True
                For l = 0 To 11
                    ' Irradiation is accepted only if all 12 monthly values are positive.
                    If Impdata.fd(0, l) <= 0 Then globaldefinitions.imp_gh = False
                Next
                If globaldefinitions.imp_gh = True Then
                    globaldefinitions.ghi(12) = 0
                    For l = 0 To 11
                        globaldefinitions.ghi(l) = Impdata.fd(0, l)
                        globaldefinitions.ghi(12) = globaldefinitions.ghi(12) + globaldefinitions.ghi(l)
                    Next
                    ' Element 12 becomes the mean of the 12 months: monthly values summing to 1200
                    ' give 100. Accepted radiation or temperature imports switch STyp to 7.
                    globaldefinitions.ghi(12) /= 12
                    globaldefinitions.STyp = 7
                End If
                globaldefinitions.imp_ta = True
                ' And binds tighter than Or here. Temperatures are rejected when columns 0, 3 and
                ' 6 are all exactly 0, or when any of those three is -999. The other nine columns
                ' are not checked.
                If Impdata.fd(1, 0) = 0 And Impdata.fd(1, 3) = 0 And Impdata.fd(1, 6) = 0 Or (Impdata.fd(1, 0) = -999 Or Impdata.fd(1, 3) = -999 Or Impdata.fd(1, 6) = -999) Then
                    globaldefinitions.imp_ta = False
                End If
                If globaldefinitions.imp_ta = True Then
                    globaldefinitions.tti(12) = 0
                    For l = 0 To 11
                        globaldefinitions.tti(l) = Impdata.fd(1, l)
                        globaldefinitions.tti(12) = globaldefinitions.tti(12) + globaldefinitions.tti(l)
                    Next
                    globaldefinitions.tti(12) /= 12
                    globaldefinitions.STyp = 7
                End If
                globaldefinitions.imp_ff = True
                For l = 0 To 11
                    ' Wind values, like irradiation, must all be positive.
                    If Impdata.fd(2, l) <= 0 Then
                        globaldefinitions.imp_ff = False
                    End If
                Next
                If globaldefinitions.imp_ff = True Then
                    globaldefinitions.ffi(12) = 0
                    For l = 0 To 11
                        globaldefinitions.ffi(l) = Impdata.fd(2, l)
                        globaldefinitions.ffi(12) = globaldefinitions.ffi(12) + globaldefinitions.ffi(l)
                    Next
                    globaldefinitions.ffi(12) /= 12
                End If
                globaldefinitions.imp_td = True
                ' Dew point uses the same three-column test as temperature.
                If Impdata.fd(3, 0) = 0 And Impdata.fd(3, 3) = 0 And Impdata.fd(3, 6) = 0 Or (Impdata.fd(3, 0) = -999 Or Impdata.fd(3, 3) = -999 Or Impdata.fd(3, 6) = -999) Then
                    globaldefinitions.imp_td = False
                End If
                If globaldefinitions.imp_td = True Then
                    globaldefinitions.tdi(12) = 0
                    For l = 0 To 11
                        globaldefinitions.tdi(l) = Impdata.fd(3, l)
                        globaldefinitions.tdi(12) = globaldefinitions.tdi(12) + globaldefinitions.tdi(l)
                    Next
                    globaldefinitions.tdi(12) /= 12
                End If
                globaldefinitions.imp_rr = True
                For l = 0 To 11
                    ' Values in this row must all be positive.
                    If Impdata.fd(4, l) <= 0 Then
                        globaldefinitions.imp_rr = False
                    End If
                Next
                If globaldefinitions.imp_rr = True Then
                    globaldefinitions.rri(12) = 0
                    For l = 0 To 11
                        ' Values are converted to Short, so fractions are rounded. Element 12 ends
                        ' up as the yearly sum, not a mean, because it is divided by 1: twelve
                        ' months of 50 give 600. A running sum above 32767 throws and lands in the
                        ' outer handler.
                        globaldefinitions.rri(l) = CShort(Impdata.fd(4, l))
                        globaldefinitions.rri(12) = CShort(globaldefinitions.rri(12) + globaldefinitions.rri(l))
                    Next
                    globaldefinitions.rri(12) = CShort(globaldefinitions.rri(12) / 1)
                End If

                globaldefinitions.imp_rd = True
                For l = 0 To 11
                    ' Unlike the row above, zero counts as valid here and only negative months
                    ' reject the import. Element 12 is again the sum.
                    If Impdata.fd(5, l) < 0 Then
                        globaldefinitions.imp_rd = False
                    End If
                Next
                If globaldefinitions.imp_rd = True Then
                    globaldefinitions.rdi(12) = 0
                    For l = 0 To 11
                        globaldefinitions.rdi(l) = CShort(Impdata.fd(5, l))
                        globaldefinitions.rdi(12) = CShort(globaldefinitions.rdi(12) + globaldefinitions.rdi(l))
                    Next
                    globaldefinitions.rdi(12) = CShort(globaldefinitions.rdi(12) / 1)
                End If

                globaldefinitions.imp_dh = True
                For l = 0 To 11
                    ' Diffuse radiation must be positive in every month. dhimp mirrors the result
                    ' for later use.
                    If Impdata.fd(6, l) <= 0 Then
                        globaldefinitions.imp_dh = False
                    End If
                Next
                If globaldefinitions.imp_dh = True Then
                    globaldefinitions.dhi(12) = 0
                    For l = 0 To 11
                        globaldefinitions.dhi(l) = Impdata.fd(6, l)
                        globaldefinitions.dhi(12) = globaldefinitions.dhi(12) + globaldefinitions.dhi(l)
                    Next
                    globaldefinitions.dhi(12) /= 12
                End If
                globaldefinitions.dhimp = globaldefinitions.imp_dh

                globaldefinitions.imp_tdist = True
                ' All four distribution rows, 7 to 10, must pass the same three-column test. A
                ' single failing row disables all four.
                If Impdata.fd(7, 0) = 0 And Impdata.fd(7, 3) = 0 And Impdata.fd(7, 6) = 0 Or (Impdata.fd(7, 0) = -999 Or Impdata.fd(7, 3) = -999 Or Impdata.fd(7, 6) = -999) Then
                    globaldefinitions.imp_tdist = False
                End If
                If Impdata.fd(8, 0) = 0 And Impdata.fd(8, 3) = 0 And Impdata.fd(8, 6) = 0 Or (Impdata.fd(8, 0) = -999 Or Impdata.fd(8, 3) = -999 Or Impdata.fd(8, 6) = -999) Then
                    globaldefinitions.imp_tdist = False
                End If
                If Impdata.fd(9, 0) = 0 And Impdata.fd(9, 3) = 0 And Impdata.fd(9, 6) = 0 Or (Impdata.fd(9, 0) = -999 Or Impdata.fd(9, 3) = -999 Or Impdata.fd(9, 6) = -999) Then
                    globaldefinitions.imp_tdist = False
                End If
                If Impdata.fd(10, 0) = 0 And Impdata.fd(10, 3) = 0 And Impdata.fd(10, 6) = 0 Or (Impdata.fd(10, 0) = -999 Or Impdata.fd(10, 3) = -999 Or Impdata.fd(10, 6) = -999) Then
                    globaldefinitions.imp_tdist = False
                End If
                If globaldefinitions.imp_tdist = True Then
                    ' Element 12 of each array is the mean of its 12 monthly values.
                    globaldefinitions.tddmin(12) = 0
                    globaldefinitions.tddmax(12) = 0
                    globaldefinitions.thmini(12) = 0
                    globaldefinitions.thmaxi(12) = 0
                    For l = 0 To 11
                        globaldefinitions.tddmin(l) = Impdata.fd(7, l)
                        globaldefinitions.tddmin(12) = globaldefinitions.tddmin(12) + globaldefinitions.tddmin(l)
                        globaldefinitions.tddmax(l) = Impdata.fd(8, l)
                        globaldefinitions.tddmax(12) = globaldefinitions.tddmax(12) + globaldefinitions.tddmax(l)
                        globaldefinitions.thmini(l) = Impdata.fd(9, l)
                        globaldefinitions.thmini(12) = globaldefinitions.thmini(12) + globaldefinitions.thmini(l)
                        globaldefinitions.thmaxi(l) = Impdata.fd(10, l)
                        globaldefinitions.thmaxi(12) = globaldefinitions.thmaxi(12) + globaldefinitions.thmaxi(l)
                    Next
                    globaldefinitions.tddmin(12) /= 12
                    globaldefinitions.tddmax(12) /= 12
                    globaldefinitions.thmini(12) /= 12
                    globaldefinitions.thmaxi(12) /= 12
                End If

            ElseIf globaldefinitions.SIndex > 100 Then
                ' With no import data, a station index above 100 is read through read_wmonr, and
                ' type 3 is set only when the caller gave no station type. Lower indices fall to
                ' type 5.
                If stypt <= 0 Then globaldefinitions.STyp = 3
                read_wmonr()
            Else
                globaldefinitions.STyp = 5
            End If
            ' The Prov copies record the station index and type as they stand after import
            ' handling, before the calculation passes below change STyp.
            globaldefinitions.SIndexProv = globaldefinitions.SIndex
            globaldefinitions.STypProv = globaldefinitions.STyp
            globaldefinitions.yearx = yearxX
            ' A leap year (divisible by 4, a century year only by 400) selects year type 1 for
            ' every month. All other years select type 0.
            If globaldefinitions.yearx Mod 4 = 0 And (globaldefinitions.yearx Mod 100 <> 0 Or globaldefinitions.yearx Mod 400 = 0) Then
                For j = 0 To 13
                    globaldefinitions.sy(j) = 1
                Next
            Else
                For j = 0 To 13
                    globaldefinitions.sy(j) = 0
                Next
            End If
            ' Without a scenario, each period flag accepts 0 or 1 and falls back to 1 otherwise.
            ' With a scenario, both flags are 0 and all four period bounds collapse to the single
            ' requested year.
            If scenario <= 0 Then
                'scenario 0 oder weggefallen
                globaldefinitions.scenX = 0
                'gxymxin2020
                If period_GHX >= 0 And period_GHX <= 1 Then
                    globaldefinitions.Period_AdaptionR = period_GHX
                Else
                    globaldefinitions.Period_AdaptionR = 1
                End If
                'itempxin2020
                If period_TTX >= 0 And period_TTX <= 1 Then
                    globaldefinitions.Period_Adaption = period_TTX
                Else
                    globaldefinitions.Period_Adaption = 1
                End If
            Else
                'scenarien vorhanden
                globaldefinitions.scenX = scenario
                globaldefinitions.Period_AdaptionR = 0
                globaldefinitions.Period_Adaption = 0
                'scenarien vorhanden
                beginnPG = globaldefinitions.yearx  'gxymxin2020
                endPG = globaldefinitions.yearx     'gxymxin2020
                beginnPT = globaldefinitions.yearx  'itempxin2020
                endPT = globaldefinitions.yearx     'itempxin2020
            End If
            ' Fixed reference periods apply only without a scenario and for types above 3 other
            ' than 10. For example, Period_Adaption 1 gives 2000 to 2009, and Period_AdaptionR 0
            ' gives 1981 to 1990. In other cases the four bounds are not assigned here, and row 32
            ' reports whatever they already hold.
            If scenario <= 0 And globaldefinitions.STyp > 3 And globaldefinitions.STyp <> 10 Then
                If globaldefinitions.Period_Adaption = 0 Then
                    beginnPT = 1961
                    endPT = 1990
                Else
                    beginnPT = 2000
                    endPT = 2009
                End If
                If globaldefinitions.Period_AdaptionR = 0 Then
                    beginnPG = 1981
                    endPG = 1990
                Else
                    beginnPG = 1986
                    endPG = 2005
                End If
            End If
            ' A negative model number leaves the model chosen earlier in place.
            If diffuse_modelX >= 0 Then globaldefinitions.diffuse_model = diffuse_modelX
            If tilt_modelX >= 0 Then globaldefinitions.Tilt_model = tilt_modelX
            ' This runs only after every location, orientation and option field above has been
            ' assigned.
            set_location_params_dll()

            ' Hourly values are imported before the horizon is set up and before the calculation
            ' passes.
            If imphname.Length > 0 Then Import_hourly_values(imphname)


            ' "auto" computes a horizon line, and "-999" means no horizon. Any other name is read
            ' as a file relative to the output directory.
            If horname.Length > 0 Then
                If horname = "auto" Then
                    calc_horizonline()
                Else
                    If horname <> "-999" Then
                        HoriChoose(globaldefinitions.outputdir & horname)
                    End If
                End If
            End If
            ' In this path calculate_x runs three times, with STyp 7, 5 and 6. After each pass, Gh
            ' and Bm are saved into flat arrays indexed by dofy * 24 + hi, so day 1, hour 5 lands
            ' at index 29. Only 365 days are copied, which covers indices 0 to 8759.
            If imphname.Length > 0 And globaldefinitions.STyp = 6 And globaldefinitions.ghi(12) > 0 And globaldefinitions.BmMonth(12) > 0 And astol = True Then
                z.fd(32, 0) = 0
                Try
                    globaldefinitions.STyp = 7 'ideal bedeckt TRY2015
                    globaldefinitions.SIF = 0
                    calculate_x()
                    ' The loop counters are the shared fields dofy and hi. After the loops they
                    ' hold 365 and 24, one past their last values.
                    For globaldefinitions.dofy = 0 To 364
                        For globaldefinitions.hi = 0 To 23
                            globaldefinitions.gh2(globaldefinitions.dofy * 24 + globaldefinitions.hi) = globaldefinitions.Gh(globaldefinitions.dofy, globaldefinitions.hi)
                            globaldefinitions.bm2(globaldefinitions.dofy * 24 + globaldefinitions.hi) = globaldefinitions.Bm(globaldefinitions.dofy, globaldefinitions.hi)
                        Next
                    Next

                    globaldefinitions.STyp = 5
                    globaldefinitions.SIF = 0
                    calculate_x()
                    For globaldefinitions.dofy = 0 To 364
                        For globaldefinitions.hi = 0 To 23
                            globaldefinitions.gh3(globaldefinitions.dofy * 24 + globaldefinitions.hi) = globaldefinitions.Gh(globaldefinitions.dofy, globaldefinitions.hi)
                            globaldefinitions.bm3(globaldefinitions.dofy * 24 + globaldefinitions.hi) = globaldefinitions.Bm(globaldefinitions.dofy, globaldefinitions.hi)
                        Next
                    Next
                    ' Hourly values are imported again before the third pass, which runs with STyp
                    ' 6.
                    Import_hourly_values(imphname)
                    globaldefinitions.STyp = 6
                    globaldefinitions.SIF = 0
                    calculate_x()
                    For globaldefinitions.dofy = 0 To 364
                        For globaldefinitions.hi = 0 To 23
                            globaldefinitions.gh1(globaldefinitions.dofy * 24 + globaldefinitions.hi) = globaldefinitions.Gh(globaldefinitions.dofy, globaldefinitions.hi)
                            globaldefinitions.bm1(globaldefinitions.dofy * 24 + globaldefinitions.hi) = globaldefinitions.Bm(globaldefinitions.dofy, globaldefinitions.hi)
                        Next
                    Next
                Catch ex As Exception
                    ' A failure in any pass records its code and skips the remaining passes.
                    ' adapt_stol_d still runs afterwards.
                    z.fd(32, 0) = ErrorCode(ex)
                End Try

                adapt_stol_d()
            Else
                ' Status starts at 0 and changes only if calculate_x throws. Even then the filling
                ' below continues with whatever the arrays hold.
                z.fd(32, 0) = 0
                Try
                    calculate_x()
                Catch ex As Exception
                    z.fd(32, 0) = ErrorCode(ex)
                End Try


            End If

            ' k is the running hour column. It starts at -1 and is incremented before each write,
            ' so the first hour goes to column 0.
            k = -1


            For l = 0 To 11
                ' dofy is the day within the month plus the offset found in tnr for this month and
                ' its year-type selector in sy. k simply counts hours in order.
                globaldefinitions.dpm = DaysPerMonth(l)

                For globaldefinitions.dofm = 0 To globaldefinitions.dpm - 1
                    globaldefinitions.dofy = globaldefinitions.dofm + globaldefinitions.tnr(l + 1, globaldefinitions.sy(l + 1))
                    SetDay(globaldefinitions.dofy)
                    For globaldefinitions.hi = 0 To 23
                        ' SetDay and SetHour must run before sinhs and sunpart are read for that
                        ' hour.
                        SetHour(globaldefinitions.hi, True)  'wie TRY

                        k = k + 1
                        ' Rows 0 and 1 are zeroed whenever sinhs is not positive. Otherwise row 0
                        ' is I0 * sinhs * sunpart.
                        If globaldefinitions.sinhs > 0 Then
                            z.fd(0, k) = I0(globaldefinitions.dofy) * globaldefinitions.sinhs * globaldefinitions.sunpart
                            z.fd(1, k) = I0(globaldefinitions.dofy)
                        Else
                            z.fd(0, k) = 0
                            z.fd(1, k) = 0
                        End If
                        z.fd(2, k) = globaldefinitions.Gh(globaldefinitions.dofy, globaldefinitions.hi)
                        z.fd(3, k) = globaldefinitions.Bm(globaldefinitions.dofy, globaldefinitions.hi)
                        z.fd(4, k) = globaldefinitions.dh(globaldefinitions.dofy, globaldefinitions.hi)
                        z.fd(5, k) = globaldefinitions.ghlum(globaldefinitions.dofy, globaldefinitions.hi)
                        If globaldefinitions.sinhs > 0 Then
                            ' Dividing by sinhs is done only for a positive value. For example,
                            ' ghlum 50000, dhlum 20000 and sinhs 0.5 give 60000.
                            z.fd(6, k) = (globaldefinitions.ghlum(globaldefinitions.dofy, globaldefinitions.hi) - globaldefinitions.dhlum(globaldefinitions.dofy, globaldefinitions.hi)) / globaldefinitions.sinhs
                        Else
                            z.fd(6, k) = 0
                        End If
                        z.fd(7, k) = globaldefinitions.dhlum(globaldefinitions.dofy, globaldefinitions.hi)
                        z.fd(8, k) = globaldefinitions.bew(globaldefinitions.dofy, globaldefinitions.hi)
                        z.fd(9, k) = globaldefinitions.nnop(globaldefinitions.dofy, globaldefinitions.hi)
                        z.fd(10, k) = globaldefinitions.ta(globaldefinitions.dofy, globaldefinitions.hi)
                        z.fd(11, k) = globaldefinitions.td(globaldefinitions.dofy, globaldefinitions.hi)
                        z.fd(12, k) = globaldefinitions.rh(globaldefinitions.dofy, globaldefinitions.hi)
                        z.fd(13, k) = globaldefinitions.prs(globaldefinitions.dofy, globaldefinitions.hi)
                        z.fd(14, k) = globaldefinitions.dd(globaldefinitions.dofy, globaldefinitions.hi)
                        z.fd(15, k) = globaldefinitions.ff(globaldefinitions.dofy, globaldefinitions.hi)
                        z.fd(16, k) = globaldefinitions.Gkh(globaldefinitions.dofy, globaldefinitions.hi)   'himmelsglobal rueckgestrahlt
                        z.fd(17, k) = globaldefinitions.Dkh(globaldefinitions.dofy, globaldefinitions.hi)
                        z.fd(18, k) = globaldefinitions.ppt(globaldefinitions.dofy, globaldefinitions.hi)
                        z.fd(19, k) = globaldefinitions.mx(globaldefinitions.dofy, globaldefinitions.hi)
                        z.fd(20, k) = globaldefinitions.tatf(globaldefinitions.dofy, globaldefinitions.hi)
                        z.fd(21, k) = globaldefinitions.rbil(globaldefinitions.dofy, globaldefinitions.hi)
                        z.fd(22, k) = globaldefinitions.iru(globaldefinitions.dofy, globaldefinitions.hi)
                        z.fd(23, k) = globaldefinitions.ird(globaldefinitions.dofy, globaldefinitions.hi)
                        z.fd(24, k) = globaldefinitions.irv(globaldefinitions.dofy, globaldefinitions.hi)
                        z.fd(25, k) = globaldefinitions.sd(globaldefinitions.dofy, globaldefinitions.hi)
                        z.fd(26, k) = globaldefinitions.BMh(globaldefinitions.dofy, globaldefinitions.hi)
                        z.fd(27, k) = globaldefinitions.tsurf(globaldefinitions.dofy, globaldefinitions.hi)
                        z.fd(28, k) = globaldefinitions.ghmp(globaldefinitions.dofy, globaldefinitions.hi)
                        z.fd(29, k) = globaldefinitions.ghpar(globaldefinitions.dofy, globaldefinitions.hi)
                        z.fd(30, k) = globaldefinitions.drr(globaldefinitions.dofy, globaldefinitions.hi)
                        ' snt is indexed by the flat hour column, not by day and hour. Row 32 is
                        ' skipped here because it carries status data. Row 33 repeats its daily
                        ' value for every hour of that day.
                        z.fd(31, k) = globaldefinitions.snt(k)
                        z.fd(33, k) = globaldefinitions.tl_daily(globaldefinitions.dofy)
                        z.fd(34, k) = globaldefinitions.Gcs(globaldefinitions.dofy, globaldefinitions.hi) 'global clear sky
                        z.fd(35, k) = globaldefinitions.gdif(globaldefinitions.dofy, globaldefinitions.hi)

                    Next
                Next
            Next

            ' Cells 1 to 4 of row 32 hold the temperature and radiation period years. STyp 5
            ' reports a fixed temperature pair chosen by Period_Adaption.
            If globaldefinitions.STyp = 3 Or globaldefinitions.STyp = 10 Then
                z.fd(32, 1) = beginnPT
                z.fd(32, 2) = endPT
                z.fd(32, 3) = beginnPG
                z.fd(32, 4) = endPG
            ElseIf globaldefinitions.STyp = 5 Then
                If globaldefinitions.Period_Adaption = 0 Then
                    z.fd(32, 1) = 1961
                    z.fd(32, 2) = 1990
                Else
                    z.fd(32, 1) = 2000
                    z.fd(32, 2) = 2009
                End If
                z.fd(32, 3) = beginnPG
                z.fd(32, 4) = endPG
            Else
                z.fd(32, 1) = beginnPT
                z.fd(32, 2) = endPT
                z.fd(32, 3) = beginnPG
                z.fd(32, 4) = endPG
            End If
            For l = 0 To 12
                ' Row 32 layout: cells 10 to 22 hold ddi, 23 to 35 rdi, 114 to 126 ghhmonth and
                ' 127 to 139 dhhmonth. Each block has 13 values with element 12 last. After an
                ' import, rdi(12) is a yearly sum.
                z.fd(32, 10 + l) = globaldefinitions.ddi(l)
                z.fd(32, 23 + l) = globaldefinitions.rdi(l)
                z.fd(32, 114 + l) = globaldefinitions.ghhmonth(l)
                z.fd(32, 127 + l) = globaldefinitions.dhhmonth(l)
            Next
            For l = 0 To 5
                ' Val reads the leading number of each station string. Text without a leading
                ' number gives 0. Cells 200 to 205 take the radiation stations and 206 to 211 the
                ' temperature stations.
                z.fd(32, 200 + l) = Val(globaldefinitions.NearestStationGh(l))
                z.fd(32, 206 + l) = Val(globaldefinitions.NearestStationTa(l))

            Next
            ' Cells 300 to 305 hold the station flags, the snow figures and the time-zone values
            ' actually in use.
            z.fd(32, 300) = globaldefinitions.NStatGhFlag
            z.fd(32, 301) = globaldefinitions.NStatTaFlag
            z.fd(32, 302) = globaldefinitions.snowdaysMorning
            z.fd(32, 303) = globaldefinitions.snmax
            z.fd(32, 304) = globaldefinitions.IZRM
            z.fd(32, 305) = globaldefinitions.IZZone
            ' Orientation is reported only for format 14. Otherwise cells 310 and 311 stay at
            ' -999.
            If globaldefinitions.Formattyp = 14 Then
                z.fd(32, 310) = globaldefinitions.FlNeigDeg
                z.fd(32, 311) = globaldefinitions.FlAziDeg
            End If

            ' Cells 400 to 407 carry the radiation trend, variability, quality, period and
            ' station-distance figures, along with SHF.
            z.fd(32, 400) = globaldefinitions.gh_trend
            z.fd(32, 401) = globaldefinitions.gh_variability
            z.fd(32, 402) = globaldefinitions.gh_quality
            z.fd(32, 403) = globaldefinitions.gh_endperiod
            z.fd(32, 404) = globaldefinitions.gh_duration
            z.fd(32, 405) = globaldefinitions.gh_dist_nearest_stats '     neu 2023 07 09
            z.fd(32, 406) = globaldefinitions.tt_dist_nearest_stats '     neu 2023 07 09
            z.fd(32, 407) = globaldefinitions.SHF

            get_meteo_h = z
        Catch ex As Exception
            ' On an exception, the table is returned as far as it was filled, with its code in the
            ' status cell.
            z.fd(32, 0) = ErrorCode(ex)
            get_meteo_h = z
        End Try
    End Function


End Module
