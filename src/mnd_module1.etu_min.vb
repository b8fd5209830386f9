' Builds one year of minute-by-minute weather records (525600 minutes) from hourly arrays and
' minute-level radiation arrays, and returns them in a 15-row table with two extra columns for
' period bounds and a status plus annual values. get_meteo_etu_min first sets module-wide state:
' fixed model options, location, time zone, period windows, the eight adjustment parameters and
' the horizon. It then runs the generators calculate_x, ktmin_gen2 and diffuse_dirint, and reads
' the module arrays they leave behind. Each hourly value is held at minute 30 of its hour and
' blended linearly toward the neighbouring hours. The status in row 0 of the last column is 0 on
' success, 12 when the database file is missing, or an ErrorCode value after an exception.
Imports System.IO

Partial Module mnd_module1


    '''<summary>
    ''' Calculation of minutewise weather data for one year (525600 minutes)
    ''' from hourly and minutewise values
    '''</summary>
    '''<remarks>
    ''' INPUT
    '''  latitude, longitude, altitude, timezone, lage
    '''  datapath, outputpath, horizon file
    '''  period_TT, period_GH, 8 adjustment parameters, seed(random)
    '''
    ''' OUTPUT (15 values per minute)
    '''  bew, wind direction, wind speed, wind speed * 0.97, -999, precipitation, pressure,
    '''  temperature, relative humidity, direct radiation, diffuse radiation, ghlum,
    '''  long-wave radiation up (negative), long-wave radiation down, snt
    '''  index 525600: periods, index 525601: status (row 0) and annual values
    '''</remarks>
    Public Function get_meteo_etu_min(ByVal lat As Single, ByVal lon As Single, ByVal alt As Single,
                                      ByVal tzone As Single, ByVal lage As Short, ByVal datapath As String,
                                      ByVal outpath As String, ByVal horname As String, ByVal period_TTX As Short,
                                      ByVal period_GHX As Short,
                                      ByVal Ta_WiMoX As Short, ByVal Ta_SoMoX As Short, ByVal Gh_WiMoX As Short, ByVal Gh_SoMoX As Short,
                                      ByVal Ta_extrX As Short, ByVal gh_extrX As Short, ByVal Ta_yearX As Short, ByVal Gh_yearX As Short,
                                      ByVal randomseedX As Short) As mnd_class1.f525602_15s

        '----------------------------------------------------------
        'Initialisations: 
        timesys = 0
        ' These fixed settings go into module state read by the setup and generator calls further
        ' down, so they must be assigned before those calls.
        SHHIF = False
        SIndex = 0
        SName = "hott"
        Fix_Albedo = -999.0
        STyp = 5
        Formattyp = 13
        TL_varied = True
        Tilt_model = 0
        diffuse_model = 0
        tempvariante = 0
        ' Because 2005 Mod 4 is 1, the leap-year test below always takes the Else branch here, so
        ' every sy entry is 0 and the year has no leap day.
        yearx = 2005                    ' Schaltjahrfestlegung !!!
        IZRMProv = -30
        gen_variante = 1
        option_tmy3 = False

        Dim tax, bewx As Single
        Dim bew_next, bew_pre As Single
        Dim ddx, dd_next, dd_pre As Single
        Dim ffx, ff_next, ff_pre As Single
        Dim n As Long
        ' Starts at -1 so that the first increment at the top of the hour loop gives hour 0; it
        ' then runs 0..8759 and indexes snt, which is kept per hour of the year rather than per
        ' day and hour.
        Dim nh As Long = -1 'Stunde des Jahres fuer snt
        Dim i4 As Long
        Dim ta_next, ta_pre As Single
        Dim td_next, td_pre, tdx As Single
        Dim lra_next, lra_pre, lrax As Single          'langwelliger strahlungsanteil
        Dim lrb_next, lrb_pre, lrbx As Single
        Dim prs_next, prs_pre, prsx As Single
        Dim ppt_next, ppt_pre, pptx As Single
        Dim ghlum_next, ghlum_pre, ghlum_act As Single
        Dim snt_next, snt_pre, sntx As Single
        Dim mnd As mnd_class1.f525602_15s   'Row 4 in this function is disabled (-999.0)
        '-------------------------------
        Try
            'definitions
            mnd.Initialize()
            ' Fills all 15 rows by 525602 columns with -999, so any slot the code below never
            ' writes keeps that marker: row 4 everywhere, rows 4 to 14 of column 525600, and row
            ' 13 of column 525601.
            For i4 = 0 To 14
                For n = 0 To 525601
                    mnd.fd(i4, n) = -999
                Next
            Next
            ' datapath and outpath are joined to file names by plain concatenation, so each must
            ' already end with a path separator.
            datadir = datapath
            outputdir = outpath

            ' Without this database file nothing is computed and the table comes back with status
            ' 12 and -999 everywhere else.
            If File.Exists(datadir & "dat2010pw.mdb") Then

                latitude = lat
                longitude = lon
                altitude = alt
                ' An altitude of -999 or below means none was supplied, so it is looked up from
                ' the coordinates.
                If altitude <= -999 Then altitude = Get_Altitude(latitude, longitude)
                ' Any time zone below -12 is treated as missing and is derived from the data
                ' directory and the coordinates.
                If tzone >= -12.0 Then
                    IZzoneProv = tzone
                Else

                    IZZone = InterPolation.calc_timezone(datadir, latitude, longitude)
                    IZzoneProv = IZZone
                End If
                lokalProv = lage  ' 25.11.08
                SIndexProv = SIndex
                STypProv = STyp
                RandomSeed = randomseedX

                'vorbereitende A
                Monatsname_dll()
                DayNrofMonth_dll()
                FlAziDeg = 0.0
                FlNeigDeg = 0.0

                check_orientation()          'Flexible Flaechen
                TLxx_lr(datadir, 12, latitude, longitude)
                scenX = 0
                ' Only 0 and 1 are accepted for the radiation period selector; any other value,
                ' such as 5 or -1, falls back to 1.
                If period_GHX >= 0 And period_GHX <= 1 Then
                    Period_AdaptionR = period_GHX
                Else
                    Period_AdaptionR = 1
                End If
                If period_TTX >= 0 And period_TTX <= 1 Then
                    Period_Adaption = period_TTX
                Else
                    Period_Adaption = 1
                End If
                ' Selector 0 picks the 1961-1990 temperature window; 1, including the fallback,
                ' picks 2000-2009. The radiation selector below chooses between 1981-1990 and
                ' 1986-2005 in the same way.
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

                ' 8 adjustment parameters
                Ta_WiMo = Ta_WiMoX
                Ta_SoMo = Ta_SoMoX
                Gh_WiMo = Gh_WiMoX
                Gh_SoMo = Gh_SoMoX
                Ta_extr = Ta_extrX
                gh_extr = gh_extrX
                Ta_year = Ta_yearX
                Gh_year = Gh_yearX


                ' Schaltjahr initialisieren
                If (yearx Mod 4) = 0 Then
                    ' sy holds one leap flag per month slot, and tnr is read with it below to give
                    ' each month's starting day of the year.
                    For i4 = 0 To 13
                        sy(i4) = 1
                    Next
                Else
                    For i4 = 0 To 13
                        sy(i4) = 0
                    Next
                End If

                '------------------------------------------------------
                ' set location parameters
                set_location_params_dll()
                ' 20.3.08 10.02.2009  Horizon setzen
                If horname.Length > 0 Then
                    If horname = "auto" Then
                        calc_horizonline()
                    ElseIf horname <> "-999" Then
                        HoriChoose(outputdir & horname)
                    End If
                End If

                'status flag
                mnd.fd(0, 525601) = 0
                Try
                    calculate_x()
                    ktmin_gen2()
                    diffuse_dirint()

                Catch ex As Exception
                    ' Status 0 means the generators ran. Otherwise the status becomes the integer
                    ' part of the exception message (1 when it is not a number), and the minute
                    ' loop below still runs on whatever the generators produced.
                    mnd.fd(0, 525601) = ErrorCode(ex)
                End Try

                '=======================================================
                n = -1
                ' Minutes are numbered in calendar order, so n equals (dofy * 24 + hi) * 60 +
                ' mntx; for example day 1, hour 2, minute 5 gives (24 + 2) * 60 + 5 = 1565. The
                ' last minute of day 364 is 525599, which leaves columns 525600 and 525601 free
                ' for the summary.
                For mttx As Short = 0 To 11
                    dpm = DaysPerMonth(mttx)
                    For dofm = 0 To dpm - 1
                        dofy = dofm + tnr(mttx + 1, sy(mttx + 1))
                        For hi = 0 To 23
                            '-------------------------------------------------
                            ' values of the next hour
                            '-------------------------------------------------
                            nh = nh + 1
                            ' For hours 0 to 22 the next value comes from the same day; for hour
                            ' 23 it is hour 0 of the following day.
                            If hi < 23 Then
                                ta_next = ta(dofy, hi + 1)
                                ff_next = ff(dofy, hi + 1)
                                td_next = td(dofy, hi + 1)
                                lra_next = iru(dofy, hi + 1)
                                lrb_next = ird(dofy, hi + 1)
                                prs_next = prs(dofy, hi + 1)
                                ppt_next = ppt(dofy, hi + 1)
                                bew_next = bew(dofy, hi + 1)
                                dd_next = dd(dofy, hi + 1)
                                ghlum_next = ghlum(dofy, hi + 1)
                                snt_next = snt(nh + 1)
                            Else
                                ' Day index 364 is the last day and has no next day, so the
                                ' current hour stands in for the next one. The second half-hour
                                ' then stays flat.
                                If dofy < 364 Then
                                    ta_next = ta(dofy + 1, 0)
                                    ff_next = ff(dofy + 1, 0)
                                    td_next = td(dofy + 1, 0)
                                    lra_next = iru(dofy + 1, 0)
                                    lrb_next = ird(dofy + 1, 0)
                                    prs_next = prs(dofy + 1, 0)
                                    ppt_next = ppt(dofy + 1, 0)
                                    bew_next = bew(dofy + 1, 0)
                                    dd_next = dd(dofy + 1, 0)
                                    ghlum_next = ghlum(dofy + 1, 0)
                                    snt_next = snt(nh + 1)
                                Else
                                    ta_next = ta(dofy, hi)
                                    ff_next = ff(dofy, hi)
                                    td_next = td(dofy, hi)
                                    lra_next = iru(dofy, hi)
                                    lrb_next = ird(dofy, hi)
                                    prs_next = prs(dofy, hi)
                                    ppt_next = ppt(dofy, hi)
                                    bew_next = bew(dofy, hi)
                                    dd_next = dd(dofy, hi)
                                    ghlum_next = ghlum(dofy, hi)
                                    snt_next = snt(nh)
                                End If
                            End If
                            ' values of the previous hour
                            If hi > 0 Then
                                ta_pre = ta(dofy, hi - 1)
                                ff_pre = ff(dofy, hi - 1)
                                td_pre = td(dofy, hi - 1)
                                lra_pre = iru(dofy, hi - 1)
                                lrb_pre = ird(dofy, hi - 1)
                                prs_pre = prs(dofy, hi - 1)
                                ppt_pre = ppt(dofy, hi - 1)
                                bew_pre = bew(dofy, hi - 1)
                                dd_pre = dd(dofy, hi - 1)
                                ghlum_pre = ghlum(dofy, hi - 1)
                                snt_pre = snt(nh - 1)
                            Else
                                If dofy > 0 Then
                                    ta_pre = ta(dofy - 1, 23)
                                    ff_pre = ff(dofy - 1, 23)
                                    td_pre = td(dofy - 1, 23)
                                    lra_pre = iru(dofy - 1, 23)
                                    lrb_pre = ird(dofy - 1, 23)
                                    prs_pre = prs(dofy - 1, 23)
                                    ppt_pre = ppt(dofy - 1, 23)
                                    bew_pre = bew(dofy - 1, 23)
                                    dd_pre = dd(dofy - 1, 23)
                                    ghlum_pre = ghlum(dofy - 1, 23)
                                    snt_pre = snt(nh - 1)
                                Else
                                    ta_pre = ta(dofy, hi)
                                    ff_pre = ff(dofy, hi)
                                    td_pre = td(dofy, hi)
                                    lra_pre = iru(dofy, hi)
                                    lrb_pre = ird(dofy, hi)
                                    prs_pre = prs(dofy, hi)
                                    ppt_pre = ppt(dofy, hi)
                                    bew_pre = bew(dofy, hi)
                                    dd_pre = dd(dofy, hi)
                                    ghlum_pre = ghlum(dofy, hi)
                                    snt_pre = snt(nh)
                                End If
                            End If

                            '------------------------------------------------------------
                            ' minutewise interpolation
                            For mntx As Short = 0 To 59
                                ' Each hourly value sits at minute 30. In the first half the line
                                ' runs from the previous hour, in the second toward the next one.
                                ' With ta 8, 10, 12 for the previous, current and next hour:
                                ' minute 0 gives (0 - 30) / 60 * (10 - 8) + 10 = 9, the midpoint;
                                ' minute 15 gives 9.5; minute 30 gives 10; minute 45 gives 10.5;
                                ' minute 59 gives about 10.97. Both halves have the same slope per
                                ' minute relative to their own difference, so the curve is
                                ' continuous at minute 30.
                                n = n + 1
                                If mntx >= 30 Then
                                    tax = (mntx - 30) / 60 * (ta_next - ta(dofy, hi)) + ta(dofy, hi)
                                    ffx = (mntx - 30) / 60 * (ff_next - ff(dofy, hi)) + ff(dofy, hi)
                                    tdx = (mntx - 30) / 60 * (td_next - td(dofy, hi)) + td(dofy, hi)
                                    lrax = (mntx - 30) / 60 * (lra_next - iru(dofy, hi)) + iru(dofy, hi)
                                    lrbx = (mntx - 30) / 60 * (lrb_next - ird(dofy, hi)) + ird(dofy, hi)
                                    prsx = (mntx - 30) / 60 * (prs_next - prs(dofy, hi)) + prs(dofy, hi)
                                    pptx = (mntx - 30) / 60 * (ppt_next - ppt(dofy, hi)) + ppt(dofy, hi)
                                    bewx = (mntx - 30) / 60 * (bew_next - bew(dofy, hi)) + bew(dofy, hi)
                                    ghlum_act = (mntx - 30) / 60 * (ghlum_next - ghlum(dofy, hi)) + ghlum(dofy, hi)
                                    ' Wind direction is not blended: minutes 30 to 59 take the
                                    ' next hour's direction and minutes 0 to 29 take the previous
                                    ' hour's, so the current hour's dd is not used for any minute.
                                    ddx = dd_next
                                    sntx = (mntx - 30) / 60 * (snt_next - snt(nh)) + snt(nh)
                                Else
                                    tax = (mntx - 30) / 60 * (ta(dofy, hi) - ta_pre) + ta(dofy, hi)
                                    ffx = (mntx - 30) / 60 * (ff(dofy, hi) - ff_pre) + ff(dofy, hi)
                                    tdx = (mntx - 30) / 60 * (td(dofy, hi) - td_pre) + td(dofy, hi)
                                    lrax = (mntx - 30) / 60 * (iru(dofy, hi) - lra_pre) + iru(dofy, hi)
                                    lrbx = (mntx - 30) / 60 * (ird(dofy, hi) - lrb_pre) + ird(dofy, hi)
                                    prsx = (mntx - 30) / 60 * (prs(dofy, hi) - prs_pre) + prs(dofy, hi)
                                    pptx = (mntx - 30) / 60 * (ppt(dofy, hi) - ppt_pre) + ppt(dofy, hi)
                                    bewx = (mntx - 30) / 60 * (bew(dofy, hi) - bew_pre) + bew(dofy, hi)
                                    ghlum_act = (mntx - 30) / 60 * (ghlum(dofy, hi) - ghlum_pre) + ghlum(dofy, hi)
                                    ddx = dd_pre
                                    sntx = (mntx - 30) / 60 * (snt(nh) - snt_pre) + snt(nh)
                                End If

                                ' The minute arrays are indexed by minute of the day, hi * 60 +
                                ' mntx, 0 to 1439. The minute-level bemi value is used only when
                                ' it is set, that is above -999, and ghmi is positive in the same
                                ' minute; otherwise the value blended from the hourly bew is used.
                                If bemi(dofy, hi * 60 + mntx) > -999 And ghmi(dofy, hi * 60 + mntx) > 0 Then
                                    mnd.fd(0, n) = bemi(dofy, hi * 60 + mntx)
                                Else
                                    mnd.fd(0, n) = bewx
                                End If
                                mnd.fd(1, n) = ddx     '21.3.08
                                mnd.fd(2, n) = ffx
                                mnd.fd(3, n) = ffx * 0.97
                                mnd.fd(4, n) = -999.0
                                mnd.fd(5, n) = pptx       'niederschlag
                                mnd.fd(6, n) = prsx       'pressure
                                mnd.fd(7, n) = tax      'temperature
                                ' Humidity comes from the dew point and temperature of the same
                                ' minute, both already blended, rather than from blended hourly
                                ' humidity.
                                mnd.fd(8, n) = rhcalc(tdx, tax)     'relative humidity
                                ' Direct radiation is the minute's global value minus its diffuse
                                ' value, so the two radiation rows add up to ghmi.
                                mnd.fd(9, n) = ghmi(dofy, hi * 60 + mntx) - dhmi(dofy, hi * 60 + mntx)  '!!! 5.4.08
                                mnd.fd(10, n) = dhmi(dofy, hi * 60 + mntx)
                                mnd.fd(11, n) = ghlum_act
                                mnd.fd(12, n) = -lrax     'langwellige Ausstrahlung
                                mnd.fd(13, n) = lrbx      'langwellige Einstrahlung
                                mnd.fd(14, n) = sntx
                            Next
                        Next
                    Next

                Next
                ' Rows 0 and 1 repeat the temperature window from the period selector, and rows 2
                ' and 3 copy the radiation window chosen above.
                If Period_Adaption = 0 Then
                    mnd.fd(0, 525600) = 1961
                    mnd.fd(1, 525600) = 1990
                Else
                    mnd.fd(0, 525600) = 2000
                    mnd.fd(1, 525600) = 2009
                End If
                mnd.fd(2, 525600) = beginnPG
                mnd.fd(3, 525600) = endPG
                ' append annualmean values
                mnd.fd(1, 525601) = bgi(12)
                mnd.fd(2, 525601) = ddi(12)             'wind direction
                mnd.fd(3, 525601) = ffi(12)             'wind speed
                mnd.fd(4, 525601) = ppi(12)
                mnd.fd(5, 525601) = rri(12)             'prec annual
                mnd.fd(6, 525601) = tti(12)
                mnd.fd(7, 525601) = rhi(12)             'relative humidity
                mnd.fd(8, 525601) = bkmonth(12)
                ' The diffuse annual value comes from dhhmonth when SHF is set and from DhMonth
                ' when it is not.
                If SHF Then
                    mnd.fd(9, 525601) = dhhmonth(12)
                Else
                    mnd.fd(9, 525601) = DhMonth(12)
                End If
                mnd.fd(10, 525601) = ghlumm(12)
                mnd.fd(11, 525601) = irumon(12)          'infrared up (long wave)
                mnd.fd(12, 525601) = irdmon(12)          'infrared down (long wave)

                ' True is stored as -1, so this slot holds -1 or 0.
                mnd.fd(14, 525601) = SHF
                ' Returns even when the generators failed; in that case row 0 of column 525601
                ' holds their error code instead of 0.
                Return mnd

            Else
                ' Only reached when the database file is missing; apart from this status every
                ' slot is still -999.
                mnd.fd(0, 525601) = 12
            End If
            Return mnd

        Catch ex As Exception
            ' Returns what was filled before the failure, with its code. Unfilled slots keep -999.
            mnd.fd(0, 525601) = ErrorCode(ex)
            Return mnd
        End Try
    End Function

End Module
