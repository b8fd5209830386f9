' Builds hourly weather years for one site by setting module-level fields, running calculate_x
' once or several times, and copying its day-by-hour arrays into fixed-size structures. Each
' function first writes its fixed settings and fills every cell with -999. It then checks for the
' database file, resolves altitude and time zone, sets the period switches and leap flags, and may
' load a horizon. Hourly values take columns 0 to 8759 per year. The two columns after them carry
' period years, element 12 of the result arrays, and a status code in row 0. Calls share all this
' module state, so concurrent calls overwrite each other's settings.
Partial Public Module mnd_module1

    ''' <summary>
    ''' Returns one year of hourly values in 15 rows; column 8760 holds the period years and column
    ''' 8761 holds the status in row 0 and element 12 of each result array in the other rows.
    ''' </summary>
    Public Function get_meteo_etu(ByVal lat As Single, ByVal lon As Single, ByVal alt As Single, ByVal tzone As Single, ByVal lage As Short, ByVal datapath As String, ByVal outpath As String, ByVal horname As String, ByVal period_TTX As Short, ByVal period_GHX As Short, ByVal Ta_WiMoX As Short, ByVal Ta_SoMoX As Short, ByVal Gh_WiMoX As Short, ByVal Gh_SoMoX As Short, ByVal Ta_extrX As Short, ByVal gh_extrX As Short, ByVal Ta_yearX As Short, ByVal Gh_yearX As Short, ByVal randomseedX As Short) As mnd_class1.f8762_15s
        ' Gibt in f8762_15s(0,8760)-(0,8761):(Maxipoly) Startjahr fuer T&Dewpointtemp 1961/2000
        ' und fuer Globalrad 1961/1986 zurueck. Bei Fehlermeldung wird die errormessage in
        ' fd(0,8761) zurueckgegeben.
        ' In GH wird am 31.12 die Radsumme des Jahres zurueckgegeben
        ' timesys kann auf -1 (X.15 bis X.00) gesetzt werden. Im Schreibmodul (write_result.dll, entpack_.dll)
        ' setzen.

        timesys = 0
        ' These settings are written on every call because calculate_x takes no arguments and
        ' works from module-level fields, so values left from an earlier call would otherwise
        ' carry over.
        SHHIF = False
        SIndex = 0
        SName = "hott"
        Fix_Albedo = -999
        STyp = 5
        Formattyp = 13  'Parameter fuer PVSYST_V4

        TL_varied = True
        Tilt_model = 0
        diffuse_model = 0
        tempvariante = 0
        yearx = 2005  'Setting required by reduce_ghi_etu
        IZRMProv = -30  'shall not be greater -29 or IZAdjust = True (musste noch nach rechnung.vb geldst werden
        gen_variante = 1 'setting for reduced calculations
        option_tmy3 = False

        Dim fdx As mnd_class1.f8762_15s
        Try
            ' Each cell starts at -999, so any cell the code never writes comes back as -999, such
            ' as row 13 of column 8761 and rows 4 to 14 of column 8760.
            fdx.Initialize()
            For i As Long = 0 To 14
                For j As Long = 0 To 8761
                    fdx.fd(i, j) = -999
                Next
            Next
            datadir = datapath
            outputdir = outpath
            ' datapath is joined to the file name by plain concatenation, so it must end with a
            ' path separator; if the file is missing, the result holds only status 12 and -999
            ' everywhere else.
            If Not IO.File.Exists(datadir & "dat2010pw.mdb") Then
                fdx.fd(0, 8761) = 12
                Return fdx
            End If
            latitude = lat
            longitude = lon
            altitude = alt
            ' An altitude of -999 or lower asks for a lookup from the coordinates instead of using
            ' the given value.
            If altitude <= -999 Then
                altitude = Turbidity.Get_Altitude(latitude, longitude)
            End If

            ' A zone from -12 upward is used as given; any lower value, e.g. -99, makes
            ' calc_timezone derive it from datadir and the coordinates, and the result goes into
            ' both IZZone and IZzoneProv.
            If tzone >= -12 Then
                IZzoneProv = tzone
            Else
                IZZone = InterPolation.calc_timezone(datadir, latitude, longitude)
                IZzoneProv = IZZone
            End If
            lokalProv = lage
            SIndexProv = SIndex
            STypProv = STyp
            RandomSeed = randomseedX
            Sonne.Monatsname_dll()
            Sonne.DayNrofMonth_dll()
            'Parameter aus dem obigen Datei-Input
            FlAziDeg = 0
            FlNeigDeg = 0
            check_orientation()         'Kontrolle ob AzimWink, NeigWink in Ordnung
            Turbidity.TLxx_lr(datadir, 12, latitude, longitude)
            scenX = 0
            ' Each switch accepts only 0 or 1; any other value, e.g. 5 or -1, falls back to 1.
            If period_GHX >= 0 And period_GHX <= 1 Then
                Period_AdaptionR = period_GHX
            Else
                'default 1
                Period_AdaptionR = 1
            End If
            If period_TTX >= 0 And period_TTX <= 1 Then
                Period_Adaption = period_TTX
            Else
                'default 1
                Period_Adaption = 1
            End If
            ' A temperature switch of 0 selects 1961 to 1990 and 1 selects 2000 to 2009; for
            ' radiation, 0 gives 1981 to 1990 and 1 gives 1986 to 2005.
            If Period_Adaption = 0 Then
                beginnPT = 1961
                endPT = 1990
            Else
                beginnPT = 2000
                endPT = 2009
            End If

            If Period_AdaptionR = 0 Then
                'prov_eza
                beginnPG = 1981
                endPG = 1990
            Else
                beginnPG = 1986
                endPG = 2005
            End If
            Ta_WiMo = Ta_WiMoX
            Ta_SoMo = Ta_SoMoX
            Gh_WiMo = Gh_WiMoX
            Gh_SoMo = Gh_SoMoX
            Ta_extr = Ta_extrX
            gh_extr = gh_extrX
            Ta_year = Ta_yearX
            Gh_year = Gh_yearX


            'Schaltjahr feststellen
            If yearx Mod 4 = 0 Then
                For j As Long = 0 To 13
                    sy(j) = 1
                Next
            Else
                ' yearx is fixed at 2005, and 2005 Mod 4 = 1, so this branch is the one that runs:
                ' all fourteen entries 0 to 13 become 0, and tnr is later read with second index
                ' 0.
                For j As Long = 0 To 13
                    sy(j) = 0
                Next
            End If
            InterPolation.set_location_params_dll()

            ' An empty name or "-999" loads no horizon and "auto" computes one; any other text is
            ' a file name appended directly to outputdir, so outpath needs a trailing separator.
            If horname.Length > 0 Then
                If horname = "auto" Then
                    horizont.calc_horizonline()
                ElseIf (horname <> "-999") Then
                    Call horizont.HoriChoose(outputdir & horname)
                End If
            End If
            ' Status is set to 0 before the run, so only a failure in calculate_x or in a later
            ' step replaces it.
            fdx.fd(0, 8761) = 0
            Try
                calculate_x()
            Catch ex As Exception
                ' A numeric exception message becomes the error code, and Fix drops any fraction.
                ' Any other message gives code 1.
                fdx.fd(0, 8761) = ErrorCode(ex)
            End Try
            ' The copy runs even after calculate_x failed, so the caller gets the error code
            ' together with whatever the arrays hold. uu counts hours through the year: January's
            ' 31 days fill uu 0 to 743, and a 365-day year ends at 8759.
            Dim uu As Long = -1
            For l As Short = 0 To 11
                dpm = DaysPerMonth(l)
                For dofm = 0 To dpm - 1
                    ' dofy is the day of the month plus an offset from tnr for month l + 1 under
                    ' flag sy(l + 1), so the two-dimensional arrays are read by day of year and
                    ' hour.
                    dofy = dofm + tnr(l + 1, sy(l + 1))
                    For hi = 0 To 23
                        uu = uu + 1
                        fdx.fd(0, uu) = bew(dofy, hi)
                        fdx.fd(1, uu) = dd(dofy, hi)
                        fdx.fd(2, uu) = ff(dofy, hi)
                        ' Row 3 is row 2 scaled by 0.97, e.g. 5.0 becomes 4.85.
                        fdx.fd(3, uu) = ff(dofy, hi) * 0.97
                        fdx.fd(4, uu) = -999
                        fdx.fd(5, uu) = ppt(dofy, hi)
                        fdx.fd(6, uu) = prs(dofy, hi)
                        fdx.fd(7, uu) = ta(dofy, hi)
                        fdx.fd(8, uu) = rh(dofy, hi)
                        fdx.fd(9, uu) = bkz(dofy, hi)
                        ' SHF chooses which of two arrays fills row 10. The same flag chooses the
                        ' array for row 9 of column 8761 and is itself stored in row 14 there.
                        If SHF = True Then
                            fdx.fd(10, uu) = Dkh(dofy, hi)
                        Else
                            fdx.fd(10, uu) = dh(dofy, hi)
                        End If
                        fdx.fd(11, uu) = ghlum(dofy, hi)
                        fdx.fd(12, uu) = iru(dofy, hi)
                        fdx.fd(13, uu) = ird(dofy, hi)

                        ' Unlike the other rows, snt is read by the running hour uu rather than by
                        ' day and hour.
                        fdx.fd(14, uu) = snt(uu)
                    Next hi
                Next dofm
            Next l
            ' Rows 0 and 1 follow Period_Adaption, rows 2 and 3 the radiation period beginnPG to
            ' endPG.
            If Period_Adaption = 0 Then
                fdx.fd(0, 8760) = 1961
                fdx.fd(1, 8760) = 1990
            Else
                fdx.fd(0, 8760) = 2000
                fdx.fd(1, 8760) = 2009
            End If
            fdx.fd(2, 8760) = beginnPG
            fdx.fd(3, 8760) = endPG
            ' Rows 1 to 12 take element 12 of each array, one past the month indices 0 to 11 used
            ' in the loop; row 13 is not written and keeps -999.
            fdx.fd(1, 8761) = bgi(12)
            fdx.fd(2, 8761) = ddi(12)
            fdx.fd(3, 8761) = ffi(12)
            fdx.fd(4, 8761) = ppi(12)
            fdx.fd(5, 8761) = rri(12)
            fdx.fd(6, 8761) = tti(12)
            fdx.fd(7, 8761) = rhi(12)
            fdx.fd(8, 8761) = bkmonth(12)
            If SHF = True Then
                fdx.fd(9, 8761) = dhhmonth(12)
            Else
                fdx.fd(9, 8761) = DhMonth(12)
            End If
            fdx.fd(10, 8761) = ghlumm(12)
            fdx.fd(11, 8761) = irumon(12)
            fdx.fd(12, 8761) = irdmon(12)
            ' Storing the Boolean in a numeric cell gives -1 for True and 0 for False under Visual
            ' Basic conversion.
            fdx.fd(14, 8761) = SHF

            Return fdx
        Catch ex As Exception
            ' Failures outside the inner Try, such as in the altitude or time zone lookup, return
            ' the partly filled result with the error code in fd(0, 8761).
            fdx.fd(0, 8761) = ErrorCode(ex)
            Return fdx
        End Try
    End Function
    ''' <summary>
    ''' Returns three consecutive years of 8760 hours each, 26280 columns in all, from three runs of
    ''' calculate_x with different seeds. Columns 26280 and 26281 hold the same period, status and
    ''' result data as the single-year function.
    ''' </summary>
    Public Function get_meteo_etu3(ByVal lat As Single, ByVal lon As Single, ByVal alt As Single, ByVal tzone As Single, ByVal lage As Short, ByVal datapath As String, ByVal outpath As String, ByVal horname As String, ByVal period_TTX As Short, ByVal period_GHX As Short, ByVal Ta_WiMoX As Short, ByVal Ta_SoMoX As Short, ByVal Gh_WiMoX As Short, ByVal Gh_SoMoX As Short, ByVal Ta_extrX As Short, ByVal gh_extrX As Short, ByVal Ta_yearX As Short, ByVal Gh_yearX As Short) As mnd_class1.f26282_15s
        ' Gibt in f8762_15s(0,8760)-(0,8761):(Maxipoly) Startjahr fuer T&Dewpointtemp 1961/2000
        ' und fuer Globalrad 1961/1986 zurueck. Bei Fehlermeldung wird die errormessage in
        ' fd(0,8761) zurueckgegeben.
        ' In GH wird am 31.12 die Radsumme des Jahres zurueckgegeben
        ' timesys kann auf -1 (X.15 bis X.00) gesetzt werden. Im Schreibmodul (write_result.dll, entpack_.dll)
        ' setzen.

        timesys = 0
        SHHIF = False
        SIndex = 0
        SName = "hott"
        Fix_Albedo = -999
        STyp = 5
        Formattyp = 13  'Parameter fuer PVSYST_V4

        TL_varied = True
        Tilt_model = 0
        diffuse_model = 0
        tempvariante = 0
        RandomSeed = 0
        yearx = 2005  'Setting required by reduce_ghi_etu
        IZRMProv = -30  'shall not be greater -29 or IZAdjust = True (musste noch nach rechnung.vb geldst werden
        gen_variante = 8 'setting for reduced calculations
        option_tmy3 = False

        Dim fdx As mnd_class1.f26282_15s
        Try
            fdx.Initialize()
            For i As Long = 0 To 14
                For j As Long = 0 To 26281
                    fdx.fd(i, j) = -999
                Next
            Next
            datadir = datapath
            outputdir = outpath
            ' This check matches get_meteo_etu, but the status goes to the last column, 26281.
            If Not IO.File.Exists(datadir & "dat2010pw.mdb") Then
                fdx.fd(0, 26281) = 12
                Return fdx
            End If
            latitude = lat
            longitude = lon
            altitude = alt
            If altitude <= -999 Then
                altitude = Turbidity.Get_Altitude(latitude, longitude)
            End If

            If tzone >= -12 Then
                IZzoneProv = tzone
            Else
                IZZone = InterPolation.calc_timezone(datadir, latitude, longitude)
                IZzoneProv = IZZone
            End If
            lokalProv = lage
            SIndexProv = SIndex
            STypProv = STyp
            Sonne.Monatsname_dll()
            Sonne.DayNrofMonth_dll()
            'Parameter aus dem obigen Datei-Input
            FlAziDeg = 0
            FlNeigDeg = 0
            check_orientation()         'Kontrolle ob AzimWink, NeigWink in Ordnung
            Turbidity.TLxx_lr(datadir, 12, latitude, longitude)
            scenX = 0
            If period_GHX >= 0 And period_GHX <= 1 Then
                Period_AdaptionR = period_GHX
            Else
                'default 1
                Period_AdaptionR = 1
            End If
            If period_TTX >= 0 And period_TTX <= 1 Then
                Period_Adaption = period_TTX
            Else
                'default 1
                Period_Adaption = 1
            End If
            If Period_Adaption = 0 Then
                beginnPT = 1961
                endPT = 1990
            Else
                beginnPT = 2000
                endPT = 2009
            End If

            If Period_AdaptionR = 0 Then
                'prov_eza
                beginnPG = 1981
                endPG = 1990
            Else
                beginnPG = 1986
                endPG = 2005
            End If
            Ta_WiMo = Ta_WiMoX
            Ta_SoMo = Ta_SoMoX
            Gh_WiMo = Gh_WiMoX
            Gh_SoMo = Gh_SoMoX
            Ta_extr = Ta_extrX
            gh_extr = gh_extrX
            Ta_year = Ta_yearX
            Gh_year = Gh_yearX


            'Schaltjahr feststellen
            If yearx Mod 4 = 0 Then
                For j As Long = 0 To 13
                    sy(j) = 1
                Next
            Else
                For j As Long = 0 To 13
                    sy(j) = 0
                Next
            End If
            InterPolation.set_location_params_dll()

            If horname.Length > 0 Then
                If horname = "auto" Then
                    horizont.calc_horizonline()
                ElseIf (horname <> "-999") Then
                    Call horizont.HoriChoose(outputdir & horname)
                End If
            End If
            fdx.fd(0, 26281) = 0
            Try
                Dim uu As Long
                Dim vv As Long
                uu = -1
                ' Each pass sets seed 1, 2 or 3 and reruns calculate_x. uu keeps counting across
                ' the years while vv restarts at -1, so pass y = 1 starts at uu 8760 with vv 0,
                ' and snt is read over the same range in every pass.
                For y As Long = 0 To 2
                    RandomSeed = y + 1
                    calculate_x()  'Write calls to calculate_x here outside the y-loop whenever a result of calculate_x is used for further calculations, e.g. in finalization_etu()
                    vv = -1
                    For l As Short = 0 To 11
                        dpm = DaysPerMonth(l)
                        For dofm = 0 To dpm - 1
                            dofy = dofm + tnr(l + 1, sy(l + 1))
                            For hi = 0 To 23
                                uu = uu + 1
                                vv = vv + 1
                                fdx.fd(0, uu) = bew(dofy, hi)
                                fdx.fd(1, uu) = dd(dofy, hi)
                                fdx.fd(2, uu) = ff(dofy, hi)
                                fdx.fd(3, uu) = ff(dofy, hi) * 0.97
                                fdx.fd(4, uu) = -999
                                fdx.fd(5, uu) = ppt(dofy, hi)
                                fdx.fd(6, uu) = prs(dofy, hi)
                                fdx.fd(7, uu) = ta(dofy, hi)
                                fdx.fd(8, uu) = rh(dofy, hi)
                                fdx.fd(9, uu) = bkz(dofy, hi)
                                If SHF = True Then
                                    fdx.fd(10, uu) = Dkh(dofy, hi)
                                Else
                                    fdx.fd(10, uu) = dh(dofy, hi)
                                End If
                                fdx.fd(11, uu) = ghlum(dofy, hi)
                                fdx.fd(12, uu) = iru(dofy, hi)
                                fdx.fd(13, uu) = ird(dofy, hi)

                                fdx.fd(14, uu) = snt(vv)
                            Next hi
                        Next dofm
                    Next l
                Next y
            Catch ex As Exception
                ' A failure in any year stops the remaining years. Hours already written keep
                ' their values and the rest stay -999. A message that is not a number gives code 1.
                fdx.fd(0, 26281) = ErrorCode(ex)
            End Try
            ' These columns are written even after a failed year; the values from element 12
            ' reflect the arrays as the last calculate_x run left them.
            If Period_Adaption = 0 Then
                fdx.fd(0, 26280) = 1961
                fdx.fd(1, 26280) = 1990
            Else
                fdx.fd(0, 26280) = 2000
                fdx.fd(1, 26280) = 2009
            End If
            fdx.fd(2, 26280) = beginnPG
            fdx.fd(3, 26280) = endPG
            fdx.fd(1, 26281) = bgi(12)
            fdx.fd(2, 26281) = ddi(12)
            fdx.fd(3, 26281) = ffi(12)
            fdx.fd(4, 26281) = ppi(12)
            fdx.fd(5, 26281) = rri(12)
            fdx.fd(6, 26281) = tti(12)
            fdx.fd(7, 26281) = rhi(12)
            fdx.fd(8, 26281) = bkmonth(12)
            If SHF = True Then
                fdx.fd(9, 26281) = dhhmonth(12)
            Else
                fdx.fd(9, 26281) = DhMonth(12)
            End If
            fdx.fd(10, 26281) = ghlumm(12)
            fdx.fd(11, 26281) = irumon(12)
            fdx.fd(12, 26281) = irdmon(12)
            fdx.fd(14, 26281) = SHF

            Return fdx
        Catch ex As Exception
            fdx.fd(0, 26281) = ErrorCode(ex)
            Return fdx
        End Try
    End Function
    ''' <summary>
    ''' Returns one year with six rows per hour; no return type is declared, so the f8762_6s
    ''' structure comes back as Object.
    ''' </summary>
    Public Function get_meteo_pvd(ByVal lat As Single, ByVal lon As Single, ByVal alt As Single, ByVal tzone As Single, ByVal lage As Short, ByVal datapath As String, ByVal option_tmy3x As Boolean, ByVal randomseedx As Short)
        ' Pushover to calculate one pv designer year
        ' Gibt in f8762_6s(0,8760)-(0,8761):(Maxipoly) Startjahr fuer T&Dewpointtemp 1961/2000
        ' und fuer Globalrad 1961/1986 zurueck. Bei Fehlermeldung wird die errormessage in
        ' fd(0,8761) zurueckgegeben.
        ' In GH wird am 31.12 die Radsumme des Jahres zurueckgegeben
        ' timesys kann auf -1 (X.15 bis X.00) gesetzt werden. Im Schreibmodul (write_result.dll, entpack_.dll)
        ' setzen.

        timesys = 0
        SHHIF = False
        SIndex = 0
        SName = "hott"
        Fix_Albedo = -999
        STyp = 5
        ' Formattyp is 1 here, while the other two functions use 13.
        Formattyp = 1

        TL_varied = True
        Tilt_model = 0
        diffuse_model = 0
        tempvariante = 0
        yearx = 2005  'Setting required by reduce_ghi_etu
        IZRMProv = -30  'shall not be greater -29 or IZAdjust = True (musste noch nach rechnung.vb geldst werden
        gen_variante = 1 'setting for reduced calculations
        outputdir = datadir
        horiname = ""

        ' Both switches are 1, the periods 2000 - 2009 and 1986 - 2005 set below.
        Period_Adaption = 1
        Period_AdaptionR = 1

        Dim fdx As mnd_class1.f8762_6s
        Try
            fdx.Initialize()
            For i As Long = 0 To 5
                For j As Long = 0 To 8761
                    fdx.fd(i, j) = -999
                Next
            Next
            ' The caller's option and seed are stored before the database check, so they stay set
            ' in the module even when the call returns early with status 12.
            option_tmy3 = option_tmy3x
            datadir = datapath
            RandomSeed = randomseedx
            If Not IO.File.Exists(datadir & "dat2010pw.mdb") Then
                fdx.fd(0, 8761) = 12
                Return fdx
            End If
            latitude = lat
            longitude = lon
            altitude = alt
            If altitude <= -999 Then
                altitude = Turbidity.Get_Altitude(latitude, longitude)
            End If

            If tzone >= -12 Then
                IZzoneProv = tzone
            Else
                IZZone = InterPolation.calc_timezone(datadir, latitude, longitude)
                IZzoneProv = IZZone
            End If
            lokalProv = lage
            SIndexProv = SIndex
            STypProv = STyp
            Sonne.Monatsname_dll()
            Sonne.DayNrofMonth_dll()
            'Parameter aus dem obigen Datei-Input
            FlAziDeg = 0
            FlNeigDeg = 0
            check_orientation()         'Kontrolle ob AzimWink, NeigWink in Ordnung
            Turbidity.TLxx_lr(datadir, 12, latitude, longitude)  'Still a problem as function is not thread safe
            scenX = 0

            beginnPT = 2000
            endPT = 2009
            beginnPG = 1986
            endPG = 2005
            ' This function has no parameters for the eight adjustment fields, so all of them are
            ' set to 0.
            Ta_WiMo = 0
            Ta_SoMo = 0
            Gh_WiMo = 0
            Gh_SoMo = 0
            Ta_extr = 0
            gh_extr = 0
            Ta_year = 0
            Gh_year = 0

            'Schaltjahr feststellen
            If yearx Mod 4 = 0 Then
                For j As Long = 0 To 13
                    sy(j) = 1
                Next
            Else
                For j As Long = 0 To 13
                    sy(j) = 0
                Next
            End If
            InterPolation.set_location_params_dll()
            ' No horizon is loaded in this function; horiname was set to empty at the top.
            fdx.fd(0, 8761) = 0
            Try
                calculate_x()
            Catch ex As Exception
                fdx.fd(0, 8761) = ErrorCode(ex)
            End Try
            ' This loop walks the days the same way as get_meteo_etu but copies only six rows per
            ' hour, taking rows 0 and 1 from Gh and Bm.
            Dim uu As Long = -1
            For l As Short = 0 To 11
                dpm = DaysPerMonth(l)
                For dofm = 0 To dpm - 1
                    dofy = dofm + tnr(l + 1, sy(l + 1))
                    For hi = 0 To 23
                        uu = uu + 1
                        fdx.fd(0, uu) = Gh(dofy, hi)
                        fdx.fd(1, uu) = Bm(dofy, hi)
                        fdx.fd(2, uu) = dh(dofy, hi)
                        fdx.fd(3, uu) = ta(dofy, hi)
                        fdx.fd(4, uu) = ff(dofy, hi)
                        fdx.fd(5, uu) = albedo(dofy, hi)
                    Next hi
                Next dofm
            Next l
            If Period_Adaption = 0 Then
                fdx.fd(0, 8760) = 1961
                fdx.fd(1, 8760) = 1990
            Else
                fdx.fd(0, 8760) = 2000
                fdx.fd(1, 8760) = 2009
            End If
            fdx.fd(2, 8760) = beginnPG
            fdx.fd(3, 8760) = endPG
            ' With six rows, the writes to rows 1 to 5 together with the status fill column 8761
            ' completely, while rows 4 and 5 of column 8760 keep -999.
            fdx.fd(1, 8761) = ghi(12)
            fdx.fd(2, 8761) = BmMonth(12)
            fdx.fd(3, 8761) = DhMonth(12)
            fdx.fd(4, 8761) = tti(12)
            fdx.fd(5, 8761) = ffi(12)

            Return fdx
        Catch ex As Exception
            ' Errors before or after the calculation end up here, with the error code in fd(0,
            ' 8761) and -999 left in every cell not yet written.
            fdx.fd(0, 8761) = ErrorCode(ex)
            Return fdx
        End Try
    End Function
End Module
