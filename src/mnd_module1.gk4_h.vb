' Builds one year of hourly weather and irradiance data for a single site as a 31-row by
' 8784-column table. The call's arguments are first loaded into shared settings in
' globaldefinitions, then Chain_algorithms.calculate_x runs, and the resulting global arrays are
' copied back out. All state passes through globaldefinitions fields, so every setting must be
' written before the calculation runs, and the arrays can only be read after it. Rows 0-28 and 30
' hold hourly values. Row 29 holds the error code in column 0 and period years, monthly summaries,
' nearest-station data and flags in fixed higher columns.
Partial Public Module mnd_module1

    ''' <summary>
    ''' Bad arguments mostly fall back to a default, or leave the previous global setting in place,
    ''' rather than raising. For example, a negative diffuse_modelX or tilt_modelX keeps the model
    ''' chosen by an earlier call. The only early return is a missing database file.
    ''' </summary>
    Public Function get_meteo_gk4_h(ByVal ID As String, ByVal name As String, ByVal lat As Single, ByVal lon As Single, ByVal alt As Single, ByVal tzone As Single, ByVal lage As Short, ByVal Impdata As mnd_class1.impdata, ByVal datapath As String, ByVal outpath As String, ByVal tisys As Short, ByVal Horshave As Boolean, ByVal inclin As Short, ByVal azim As Short, ByVal albedoF As Single, ByVal stypt As Short, ByVal format As Short, ByVal tlvar As Boolean, ByVal tlmo() As Single, ByVal horname As String, ByVal scenario As Short, ByVal period_TTX As Short, ByVal period_GHX As Short, ByVal tilt_modelX As Short, ByVal diffuse_modelX As Short, ByVal gen_varianteX As Short, ByVal temp_varianteX As Short, ByVal Ta_WiMoX As Short, ByVal Ta_SoMoX As Short, ByVal Gh_WiMoX As Short, ByVal Gh_SoMoX As Short, ByVal Ta_extrX As Short, ByVal gh_extrX As Short, ByVal Ta_yearX As Short, ByVal Gh_yearX As Short, ByVal randomseedX As Short, ByVal imphname As String, ByVal yearxX As Short, ByVal izrmX As Single, ByVal astol As Boolean) As mnd_class1.f8784_31s
        ' Konstruktion einer Anschlusstabelle 30.09.2013
        globaldefinitions.option_tmy3 = False
        Dim fd_anschluss As mnd_class1.f8784_31s
        fd_anschluss = New mnd_class1.f8784_31s
        Dim i As Long
        Dim j As Long
        Dim m As Short
        Try
            fd_anschluss.Initialize()
            ' Every cell is preset to -999. Hours past the last filled column, status columns that
            ' are never written, and everything after an early return therefore all read as -999.
            For i = 0 To 30
                For j = 0 To 8783
                    fd_anschluss.fd(i, j) = -999
                Next
            Next

            ' Pfade bekanntmachen
            globaldefinitions.datadir = datapath
            ' An outpath of three characters or fewer counts as absent, and output then goes to
            ' the data directory.
            If outpath.Length > 3 Then
                globaldefinitions.outputdir = outpath
            Else
                globaldefinitions.outputdir = globaldefinitions.datadir
            End If
            ' The file name is appended directly to datadir, so datapath must end with a path
            ' separator. On a missing database only cell 29/0 changes, to 12, and the rest of the
            ' table stays -999.
            If Not System.IO.File.Exists(globaldefinitions.datadir & "dat2010pw.mdb") Then
                fd_anschluss.fd(29, 0) = 12 'DatENBANK nicht vorhanden
                Return fd_anschluss
            End If


            ' Only stypt values 1 to 199 change STyp, and 2 is stored as 3. The import and station
            ' checks further down may still override it.
            If stypt > 0 And stypt < 200 Then
                globaldefinitions.STyp = stypt
                If globaldefinitions.STyp = 2 Then
                    globaldefinitions.STyp = 3
                End If
            End If
            ' A format outside 1 to 199 leaves Formattyp as it was.
            If format > 0 And format < 200 Then
                globaldefinitions.Formattyp = format
            End If
            Sonne.Monatsname_dll()
            Sonne.DayNrofMonth_dll()
            ' statische Einstellungen in class Sonne beschreiben
            globaldefinitions.SIndex = ID
            globaldefinitions.SName = name
            ' ##################################################
            globaldefinitions.latitude = lat
            globaldefinitions.longitude = lon
            globaldefinitions.altitude = alt
            ' An altitude of -999 or lower means unknown and is looked up from position. Latitude
            ' and longitude must therefore be stored before this line.
            If globaldefinitions.altitude <= -999 Then globaldefinitions.altitude = Turbidity.Get_Altitude(globaldefinitions.latitude, globaldefinitions.longitude)
            ' A time zone below -12 counts as unknown and is computed from position. IZZone, which
            ' row 29 column 305 reports later, is written only in that branch.
            If tzone >= -12 Then
                globaldefinitions.IZzoneProv = tzone
            Else
                globaldefinitions.IZZone = InterPolation.calc_timezone(globaldefinitions.datadir, globaldefinitions.latitude, globaldefinitions.longitude)
                globaldefinitions.IZzoneProv = globaldefinitions.IZZone
            End If
            globaldefinitions.lokalProv = lage
            globaldefinitions.IZRMProv = izrmX ' Festlegung der Bundesland-Nummer
            globaldefinitions.SHHIF = Horshave ' sunshine from horizon lines
            globaldefinitions.timesys = tisys
            ' An azimuth outside -180 to 180 and an inclination outside 0 to 90 both become 0.
            ' check_orientation is called only after both values are stored.
            If azim >= -180 And azim <= 180 Then
                globaldefinitions.FlAziDeg = azim
            Else
                globaldefinitions.FlAziDeg = 0
            End If
            If inclin >= 0 And inclin <= 90 Then
                globaldefinitions.FlNeigDeg = inclin
            Else
                globaldefinitions.FlNeigDeg = 0
            End If
            Chain_algorithms.check_orientation()
            ' gen_varianteX must be 0 to 7, otherwise 1 is used. temp_varianteX must be 0 to 5,
            ' otherwise 0 is used.
            If gen_varianteX >= 0 And gen_varianteX <= 7 Then
                globaldefinitions.gen_variante = gen_varianteX
            Else
                globaldefinitions.gen_variante = 1
            End If
            If temp_varianteX >= 0 And temp_varianteX <= 5 Then
                globaldefinitions.tempvariante = temp_varianteX
            Else
                globaldefinitions.tempvariante = 0
            End If
            ' An albedo inside 0 to 1 is clamped to 0.05-0.9, so 0.02 becomes 0.05 and 0.95
            ' becomes 0.9. A value outside 0 to 1 stores -999 instead.
            If albedoF >= 0 And albedoF <= 1 Then
                globaldefinitions.Fix_Albedo = albedoF
                If globaldefinitions.Fix_Albedo < 0.05 Then globaldefinitions.Fix_Albedo = 0.05
                If globaldefinitions.Fix_Albedo > 0.9 Then globaldefinitions.Fix_Albedo = 0.9
            Else
                globaldefinitions.Fix_Albedo = -999
            End If
            globaldefinitions.TL_varied = tlvar
            ' Slot 12 of tlmo is the switch. At 0.5 or less, turbidity for the site is loaded from
            ' the data directory; anything higher makes the caller's array the turbidity values.
            ' tlmo needs at least 13 elements, or the index fails and the outer Catch returns the
            ' error code.
            If tlmo(12) <= 0.5 Then
                Turbidity.TLxx_lr(globaldefinitions.datadir, 12, globaldefinitions.latitude, globaldefinitions.longitude)
            Else
                globaldefinitions.tli = tlmo
            End If
            ' The seasonal, extreme, annual and seed settings are passed through without range
            ' checks.
            globaldefinitions.Ta_WiMo = Ta_WiMoX
            globaldefinitions.Ta_SoMo = Ta_SoMoX
            globaldefinitions.Gh_WiMo = Gh_WiMoX
            globaldefinitions.Gh_SoMo = Gh_SoMoX
            globaldefinitions.Ta_extr = Ta_extrX
            globaldefinitions.gh_extr = gh_extrX
            globaldefinitions.Ta_year = Ta_yearX
            globaldefinitions.Gh_year = Gh_yearX
            globaldefinitions.RandomSeed = randomseedX
            ' Imports count as present when the July value (column 6) of any of rows 0-3 exceeds
            ' -99, or that of row 4 or 5 exceeds -999. One such value is enough to set STyp to 7,
            ' overriding stypt. Each quantity below is then accepted or rejected on its own.
            If Impdata.fd(0, 6) > -99 Or Impdata.fd(1, 6) > -99 Or Impdata.fd(2, 6) > -99 Or Impdata.fd(3, 6) > -99 Or Impdata.fd(4, 6) > -999 Or Impdata.fd(5, 6) > -999 Then
                ' Stationsart --> importdaten (bei fehlenden Importdaten wird eine Default Station verwendet)
                ' Prüfen, ob Li-werte importiert wurden, sonst default -999 usw
                globaldefinitions.STyp = 7
                ' Global irradiance is taken only if all twelve months are positive. A single zero
                ' or negative month rejects all twelve, and ghi keeps its earlier contents.
                globaldefinitions.imp_gh = True
                For m = 0 To 11
                    If Impdata.fd(0, m) <= 0 Then
                        globaldefinitions.imp_gh = False
                    End If
                Next
                If (globaldefinitions.imp_gh = True) Then
                    globaldefinitions.ghi(12) = 0
                    For m = 0 To 11
                        globaldefinitions.ghi(m) = Impdata.fd(0, m)
                        globaldefinitions.ghi(12) = globaldefinitions.ghi(12) + globaldefinitions.ghi(m)
                    Next
                    ' Slot 12 is the plain mean of the twelve months, not weighted by month
                    ' length. Months of 80 and 120 alternating give 100.
                    globaldefinitions.ghi(12) = globaldefinitions.ghi(12) / 12
                End If

                globaldefinitions.imp_ta = True
                ' Temperature is judged by January, April and July only. It is rejected when all
                ' three are 0 or any of them is -999, and the other nine months are copied without
                ' a check.
                If (Impdata.fd(1, 0) = 0 And Impdata.fd(1, 3) = 0 And Impdata.fd(1, 6) = 0) Or (Impdata.fd(1, 0) = -999 Or Impdata.fd(1, 3) = -999 Or Impdata.fd(1, 6) = -999) Then globaldefinitions.imp_ta = False
                If (globaldefinitions.imp_ta = True) Then
                    globaldefinitions.tti(12) = 0

                    For m = 0 To 11
                        globaldefinitions.tti(m) = Impdata.fd(1, m)
                        globaldefinitions.tti(12) = globaldefinitions.tti(12) + globaldefinitions.tti(m)
                    Next
                    globaldefinitions.tti(12) = globaldefinitions.tti(12) / 12
                End If
                ' Wind follows the irradiance rule: every month must be positive or none is used.
                globaldefinitions.imp_ff = True
                For m = 0 To 11
                    If Impdata.fd(2, m) <= 0 Then
                        globaldefinitions.imp_ff = False
                    End If
                Next
                If globaldefinitions.imp_ff = True Then
                    globaldefinitions.ffi(12) = 0
                    For m = 0 To 11
                        globaldefinitions.ffi(m) = Impdata.fd(2, m)
                        globaldefinitions.ffi(12) = globaldefinitions.ffi(12) + globaldefinitions.ffi(m)
                    Next
                    globaldefinitions.ffi(12) = globaldefinitions.ffi(12) / 12
                End If
                globaldefinitions.imp_td = True
                ' Dew point uses the same January/April/July test as temperature.
                If (Impdata.fd(3, 0) = 0 And Impdata.fd(3, 3) = 0 And Impdata.fd(3, 6) = 0) Or (Impdata.fd(3, 0) = -999 Or Impdata.fd(3, 3) = -999 Or Impdata.fd(3, 6) = -999) Then globaldefinitions.imp_td = False
                If globaldefinitions.imp_td = True Then
                    globaldefinitions.tdi(12) = 0
                    For m = 0 To 11
                        globaldefinitions.tdi(m) = Impdata.fd(3, m)
                        globaldefinitions.tdi(12) = globaldefinitions.tdi(12) + globaldefinitions.tdi(m)
                    Next
                    globaldefinitions.tdi(12) = globaldefinitions.tdi(12) / 12
                End If
                ' Precipitation needs all twelve months positive. A single dry month (0) rejects
                ' the whole row.
                globaldefinitions.imp_rr = True
                For m = 0 To 11
                    If Impdata.fd(4, m) <= 0 Then
                        globaldefinitions.imp_rr = False
                    End If
                Next
                If globaldefinitions.imp_rr = True Then

                    globaldefinitions.rri(12) = 0
                    For m = 0 To 11
                        globaldefinitions.rri(m) = Impdata.fd(4, m)
                        globaldefinitions.rri(12) = globaldefinitions.rri(12) + globaldefinitions.rri(m)
                    Next
                    ' Dividing by 1 leaves the annual slot as the twelve-month sum, not a mean.
                    ' CShort then rounds it, so a total of 600.4 becomes 600, and a sum above
                    ' 32767 overflows and ends the call through the outer Catch.
                    globaldefinitions.rri(12) = CShort(globaldefinitions.rri(12) / 1)
                End If
                globaldefinitions.imp_rd = True
                For m = 0 To 11
                    ' Zero is allowed: a month may have no precipitation days.
                    If Impdata.fd(5, m) < 0 Then
                        globaldefinitions.imp_rd = False
                    End If
                Next
                ' The annual rdi slot likewise keeps the yearly sum of days, unrounded.
                If globaldefinitions.imp_rd = True Then
                    globaldefinitions.rdi(12) = 0
                    For m = 0 To 11
                        globaldefinitions.rdi(m) = Impdata.fd(5, m)
                        globaldefinitions.rdi(12) = globaldefinitions.rdi(12) + globaldefinitions.rdi(m)
                    Next
                    globaldefinitions.rdi(12) = globaldefinitions.rdi(12) / 1
                End If
                globaldefinitions.imp_dh = True
                For m = 0 To 11
                    ' Diffuse irradiance needs every month positive. The outcome is also copied to
                    ' dhimp.
                    If Impdata.fd(6, m) <= 0 Then
                        globaldefinitions.imp_dh = False
                    End If
                Next
                If globaldefinitions.imp_dh = True Then
                    globaldefinitions.dhi(12) = 0
                    For m = 0 To 11
                        globaldefinitions.dhi(m) = Impdata.fd(6, m)
                        globaldefinitions.dhi(12) = globaldefinitions.dhi(12) + globaldefinitions.dhi(m)
                    Next
                    globaldefinitions.dhi(12) = globaldefinitions.dhi(12) / 12
                End If
                globaldefinitions.dhimp = globaldefinitions.imp_dh
                ' Rows 7-10 must each pass the January/April/July test. One failing row rejects
                ' all four, and accepted rows are copied together with their means in slot 12.
                globaldefinitions.imp_tdist = True
                If (Impdata.fd(7, 0) = 0 And Impdata.fd(7, 3) = 0 And Impdata.fd(7, 6) = 0) Or (Impdata.fd(7, 0) = -999 Or Impdata.fd(7, 3) = -999 Or Impdata.fd(7, 6) = -999) Then globaldefinitions.imp_tdist = False

                If (Impdata.fd(8, 0) = 0 And Impdata.fd(8, 3) = 0 And Impdata.fd(8, 6) = 0) Or (Impdata.fd(8, 0) = -999 Or Impdata.fd(8, 3) = -999 Or Impdata.fd(8, 6) = -999) Then globaldefinitions.imp_tdist = False

                If (Impdata.fd(9, 0) = 0 And Impdata.fd(9, 3) = 0 And Impdata.fd(9, 6) = 0) Or (Impdata.fd(9, 0) = -999 Or Impdata.fd(9, 3) = -999 Or Impdata.fd(9, 6) = -999) Then globaldefinitions.imp_tdist = False

                If (Impdata.fd(10, 0) = 0 And Impdata.fd(10, 3) = 0 And Impdata.fd(10, 6) = 0) Or (Impdata.fd(10, 0) = -999 Or Impdata.fd(10, 3) = -999 Or Impdata.fd(10, 6) = -999) Then globaldefinitions.imp_tdist = False

                If globaldefinitions.imp_tdist = True Then
                    globaldefinitions.tddmin(12) = 0
                    globaldefinitions.tddmax(12) = 0
                    globaldefinitions.thmini(12) = 0
                    globaldefinitions.thmaxi(12) = 0
                    For m = 0 To 11
                        globaldefinitions.tddmin(m) = Impdata.fd(7, m)
                        globaldefinitions.tddmin(12) = globaldefinitions.tddmin(12) + globaldefinitions.tddmin(m)
                        globaldefinitions.tddmax(m) = Impdata.fd(8, m)
                        globaldefinitions.tddmax(12) = globaldefinitions.tddmax(12) + globaldefinitions.tddmax(m)
                        globaldefinitions.thmini(m) = Impdata.fd(9, m)
                        globaldefinitions.thmini(12) = globaldefinitions.thmini(12) + globaldefinitions.thmini(m)
                        globaldefinitions.thmaxi(m) = Impdata.fd(10, m)
                        globaldefinitions.thmaxi(12) = globaldefinitions.thmaxi(12) + globaldefinitions.thmaxi(m)
                    Next
                    globaldefinitions.tddmin(12) = globaldefinitions.tddmin(12) / 12
                    globaldefinitions.tddmax(12) = globaldefinitions.tddmax(12) / 12
                    globaldefinitions.thmini(12) = globaldefinitions.thmini(12) / 12
                    globaldefinitions.thmaxi(12) = globaldefinitions.thmaxi(12) / 12
                End If
            Else
                ' Without imports, an ID above 100 selects station type 3 unless stypt already
                ' chose a type, and then calls read_wmonr. Any other ID forces type 5, overriding
                ' stypt.
                If globaldefinitions.SIndex > 100 Then
                    If stypt <= 0 Then globaldefinitions.STyp = 3
                    read_wmonr()
                Else
                    globaldefinitions.STyp = 5
                End If
            End If
            ' particular values...
            globaldefinitions.SIndexProv = globaldefinitions.SIndex
            globaldefinitions.STypProv = globaldefinitions.STyp

            globaldefinitions.yearx = yearxX
            ' Every year divisible by 4 counts as a leap year, century years only when divisible by
            ' 400. A non-leap year fills 365 * 24 = 8760 columns, so columns 8760-8783 keep -999.
            If globaldefinitions.yearx Mod 4 = 0 And (globaldefinitions.yearx Mod 100 <> 0 Or globaldefinitions.yearx Mod 400 = 0) Then
                ' Every slot of sy is filled because the hourly loop reads sy(month) for months
                ' 1-12 as the second index of tnr. For example, 2024 gives 1 and 1900 gives 0.
                For i = 0 To 13
                    globaldefinitions.sy(i) = 1
                Next
            Else
                For i = 0 To 13
                    globaldefinitions.sy(i) = 0
                Next
            End If
            ' Hourly values are imported only when a file name is given; an empty name skips the
            ' import.
            If imphname.Length > 0 Then
                InterPolation.Import_hourly_values(imphname)
            End If
            ' Einstellungen zu den Szenariosimulationen
            If scenario <= 0 Then
                globaldefinitions.scenX = 0
                ' Outside a scenario, each adaption flag must be 0 or 1, and any other value
                ' becomes 1.
                If period_GHX >= 0 And period_GHX <= 1 Then
                    globaldefinitions.Period_AdaptionR = period_GHX
                Else
                    globaldefinitions.Period_AdaptionR = 1
                End If
                If period_TTX >= 0 And period_TTX <= 1 Then
                    globaldefinitions.Period_Adaption = period_TTX
                Else
                    globaldefinitions.Period_Adaption = 1
                End If
            Else
                ' A scenario run pins both flags to 0 and all four period bounds to the requested
                ' year. For yearx 2050, row 29 columns 3 and 4 read 2050, and columns 1 and 2 do
                ' too unless STyp is 5.
                globaldefinitions.scenX = scenario
                globaldefinitions.Period_AdaptionR = 0
                globaldefinitions.Period_Adaption = 0
                beginnPG = globaldefinitions.yearx
                endPG = globaldefinitions.yearx
                beginnPT = globaldefinitions.yearx
                endPT = globaldefinitions.yearx
            End If
            ' Only non-scenario runs with STyp above 3 and not 10, such as imported type 7 or type
            ' 5, get fixed periods here. For STyp 3 and 10 the bounds keep the values they already
            ' hold. For example, Period_AdaptionR 1 gives 1986-2005 for irradiance.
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
            If diffuse_modelX >= 0 Then globaldefinitions.diffuse_model = diffuse_modelX
            If tilt_modelX >= 0 Then globaldefinitions.Tilt_model = tilt_modelX
            ' Placed after every site, orientation, model and import setting above is written.
            InterPolation.set_location_params_dll()
            ' An empty name leaves horizon handling untouched and "-999" means no horizon. Any
            ' other name is a file path relative to outputdir, not datadir.
            If horname.Length > 0 Then
                If horname = "auto" Then
                    horizont.calc_horizonline()
                ElseIf horname = "-999" Then
                    ' no horizon
                Else
                    horizont.HoriChoose(globaldefinitions.outputdir & horname)
                End If
            End If
            ' Interpolation
            fd_anschluss.fd(29, 0) = 0 ' kein Fehler
            Try
                Chain_algorithms.calculate_x()
            Catch ex As Exception
                ' Fix turns a numeric message into the code, for example "12.7" gives 12. A
                ' non-numeric message gives code 1.
                fd_anschluss.fd(29, 0) = ErrorCode(ex) ' Fehlercode
            End Try
            Dim count As Long
            Dim ip As Short
            ' count starts at -1 and advances once per hour in calendar order, so 365 days fill
            ' columns 0-8759.
            count = -1
            For ip = 0 To 11
                globaldefinitions.dpm = Sonne.DaysPerMonth(ip)
                ' The loop counters are the globaldefinitions fields dofm and hi themselves, so
                ' the loop leaves them at their end values.
                For globaldefinitions.dofm = 0 To globaldefinitions.dpm - 1
                    ' tnr is indexed by month 1-12, hence ip + 1, and by the leap flag for that
                    ' month.
                    globaldefinitions.dofy = globaldefinitions.dofm + globaldefinitions.tnr((ip + 1), globaldefinitions.sy(ip + 1))
                    ' SetDay and SetHour are called for every hour before that hour's values are
                    ' read.
                    Sonne.SetDay(globaldefinitions.dofy)
                    For globaldefinitions.hi = 0 To 23
                        Sonne.SetHour(globaldefinitions.hi, True)
                        count = count + 1
                        fd_anschluss.fd(0, count) = globaldefinitions.ta(globaldefinitions.dofy, globaldefinitions.hi) ' zur Kontrolle
                        fd_anschluss.fd(1, count) = globaldefinitions.prs(globaldefinitions.dofy, globaldefinitions.hi)
                        fd_anschluss.fd(2, count) = globaldefinitions.rh(globaldefinitions.dofy, globaldefinitions.hi)
                        fd_anschluss.fd(3, count) = globaldefinitions.ppt(globaldefinitions.dofy, globaldefinitions.hi)
                        fd_anschluss.fd(4, count) = globaldefinitions.ff(globaldefinitions.dofy, globaldefinitions.hi)
                        fd_anschluss.fd(5, count) = globaldefinitions.ffx(globaldefinitions.dofy, globaldefinitions.hi)
                        fd_anschluss.fd(6, count) = globaldefinitions.dd(globaldefinitions.dofy, globaldefinitions.hi)
                        fd_anschluss.fd(7, count) = globaldefinitions.tsurf(globaldefinitions.dofy, globaldefinitions.hi)
                        fd_anschluss.fd(8, count) = globaldefinitions.bew(globaldefinitions.dofy, globaldefinitions.hi)
                        fd_anschluss.fd(9, count) = globaldefinitions.Gh(globaldefinitions.dofy, globaldefinitions.hi)
                        fd_anschluss.fd(10, count) = globaldefinitions.dh(globaldefinitions.dofy, globaldefinitions.hi)
                        fd_anschluss.fd(11, count) = globaldefinitions.Bm(globaldefinitions.dofy, globaldefinitions.hi)
                        fd_anschluss.fd(12, count) = globaldefinitions.GkHel(1, globaldefinitions.dofy, globaldefinitions.hi)
                        fd_anschluss.fd(13, count) = globaldefinitions.GkHel(2, globaldefinitions.dofy, globaldefinitions.hi)
                        fd_anschluss.fd(14, count) = globaldefinitions.GkHel(3, globaldefinitions.dofy, globaldefinitions.hi)
                        fd_anschluss.fd(15, count) = globaldefinitions.GkHel(4, globaldefinitions.dofy, globaldefinitions.hi)
                        ' rhody is a daily value, so it repeats across the 24 columns of each day.
                        fd_anschluss.fd(16, count) = globaldefinitions.rhody(globaldefinitions.dofy)
                        fd_anschluss.fd(17, count) = globaldefinitions.ird(globaldefinitions.dofy, globaldefinitions.hi)
                        fd_anschluss.fd(18, count) = globaldefinitions.irv(globaldefinitions.dofy, globaldefinitions.hi)
                        fd_anschluss.fd(19, count) = globaldefinitions.ehx(globaldefinitions.dofy, globaldefinitions.hi)
                        fd_anschluss.fd(20, count) = globaldefinitions.td(globaldefinitions.dofy, globaldefinitions.hi)
                        fd_anschluss.fd(21, count) = globaldefinitions.epy(globaldefinitions.dofy, globaldefinitions.hi)
                        fd_anschluss.fd(22, count) = globaldefinitions.mx(globaldefinitions.dofy, globaldefinitions.hi)
                        fd_anschluss.fd(23, count) = globaldefinitions.tatf(globaldefinitions.dofy, globaldefinitions.hi)
                        fd_anschluss.fd(24, count) = globaldefinitions.Gkh(globaldefinitions.dofy, globaldefinitions.hi)
                        fd_anschluss.fd(25, count) = globaldefinitions.Dkh(globaldefinitions.dofy, globaldefinitions.hi)
                        fd_anschluss.fd(26, count) = globaldefinitions.BMh(globaldefinitions.dofy, globaldefinitions.hi)
                        fd_anschluss.fd(27, count) = globaldefinitions.sd(globaldefinitions.dofy, globaldefinitions.hi)
                        ' snt is indexed by the hour-of-year counter rather than by day and hour.
                        ' Row 29 is skipped because it holds the status data.
                        fd_anschluss.fd(28, count) = globaldefinitions.snt(count)
                        fd_anschluss.fd(30, count) = globaldefinitions.albedo(globaldefinitions.dofy, globaldefinitions.hi)
                    Next
                Next
            Next
            ' The first and last branches write the same four bounds. Only STyp 5 differs.
            If globaldefinitions.STyp = 3 Or globaldefinitions.STyp = 10 Then
                fd_anschluss.fd(29, 1) = beginnPT : fd_anschluss.fd(29, 2) = endPT : fd_anschluss.fd(29, 3) = beginnPG : fd_anschluss.fd(29, 4) = endPG
            ElseIf globaldefinitions.STyp = 5 Then
                ' For STyp 5 fixed temperature years are reported instead of beginnPT/endPT.
                If globaldefinitions.Period_Adaption = 0 Then
                    fd_anschluss.fd(29, 1) = 1961 : fd_anschluss.fd(29, 2) = 1990
                Else
                    fd_anschluss.fd(29, 1) = 2000 : fd_anschluss.fd(29, 2) = 2009
                End If
                fd_anschluss.fd(29, 3) = beginnPG : fd_anschluss.fd(29, 4) = endPG
            Else
                fd_anschluss.fd(29, 1) = beginnPT : fd_anschluss.fd(29, 2) = endPT : fd_anschluss.fd(29, 3) = beginnPG : fd_anschluss.fd(29, 4) = endPG
            End If
            ' ip runs to 12 so the annual slot is copied too. Each array takes 13 consecutive
            ' columns: ddi fills 10-22, rdi 23-35, ghhmonth 114-126 and dhhmonth 127-139.
            For ip = 0 To 12
                fd_anschluss.fd(29, 10 + ip) = globaldefinitions.ddi(ip)
                fd_anschluss.fd(29, 23 + ip) = globaldefinitions.rdi(ip)
                fd_anschluss.fd(29, 114 + ip) = globaldefinitions.ghhmonth(ip)
                fd_anschluss.fd(29, 127 + ip) = globaldefinitions.dhhmonth(ip)
            Next
            For ip = 0 To 5
                ' Val reads the leading number of each station string and gives 0 when there is
                ' none. An empty entry therefore reports 0, not -999.
                fd_anschluss.fd(29, 200 + ip) = Val(globaldefinitions.NearestStationGh(ip))
                fd_anschluss.fd(29, 206 + ip) = Val(globaldefinitions.NearestStationTa(ip))
            Next
            ' Columns 300-305 carry station flags and site results, and columns 400-407 carry
            ' irradiance statistics and distances.
            fd_anschluss.fd(29, 300) = globaldefinitions.NStatGhFlag
            fd_anschluss.fd(29, 301) = globaldefinitions.NStatTaFlag
            fd_anschluss.fd(29, 302) = globaldefinitions.snowdaysMorning
            fd_anschluss.fd(29, 303) = globaldefinitions.snmax
            fd_anschluss.fd(29, 304) = globaldefinitions.IZRM
            fd_anschluss.fd(29, 305) = globaldefinitions.IZZone
            fd_anschluss.fd(29, 400) = globaldefinitions.gh_trend
            fd_anschluss.fd(29, 401) = globaldefinitions.gh_variability
            fd_anschluss.fd(29, 402) = globaldefinitions.gh_quality
            fd_anschluss.fd(29, 403) = globaldefinitions.gh_endperiod
            fd_anschluss.fd(29, 404) = globaldefinitions.gh_duration
            fd_anschluss.fd(29, 405) = globaldefinitions.gh_dist_nearest_stats
            fd_anschluss.fd(29, 406) = globaldefinitions.tt_dist_nearest_stats
            fd_anschluss.fd(29, 407) = globaldefinitions.SHF
            ' Assigning to the function name sets the return value at End Function.
            get_meteo_gk4_h = fd_anschluss

        Catch ex As Exception
            ' Any exception after this point returns the table as filled so far, with its code in
            ' index 29/0.
            fd_anschluss.fd(29, 0) = ErrorCode(ex)
            ' Cells not reached before the exception keep -999, so a caller can tell how far the
            ' table got only from those markers.
            get_meteo_gk4_h = fd_anschluss
        End Try

    End Function
End Module
