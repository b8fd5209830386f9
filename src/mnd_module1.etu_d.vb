' Builds a table of daily mean weather values for one site from hourly arrays. The function writes
' location, period and scenario settings into module variables and calls calculate_x. It then
' averages hourly arrays such as bew, ta and ff day by day into the returned record. Its fd grid
' has 15 rows and 367 columns: columns from 0 upward get one day each, column 365 holds the
' reference periods, and column 366 holds annual values, the SHF flag and a status code in row 0.
Imports System.Math
Imports System.IO

Partial Public Module mnd_module1


    ''' <summary>
    ''' Returns the record with a status in fd(0, 366): 0 on success, 12 when the database file is
    ''' missing, otherwise the code from ErrorCode. An altitude at or below -999 and a tzone below
    ''' -12 mean the value is looked up.
    ''' </summary>
    Public Function get_meteo_etu_d(ByVal lat As Single, ByVal lon As Single, ByVal alt As Single, ByVal tzone As Single, ByVal lage As Short, ByVal datapath As String, ByVal outpath As String, ByVal horname As String, ByVal period_TTX As Short, ByVal period_GHX As Short, ByVal Ta_WiMoX As Short, ByVal Ta_SoMoX As Short, ByVal Gh_WiMoX As Short, ByVal Gh_SoMoX As Short, ByVal Ta_extrX As Short, ByVal gh_extrX As Short, ByVal Ta_yearX As Short, ByVal Gh_yearX As Short, ByVal randomseedX As Short) As mnd_class1.f367_15s
        Dim i As Long
        Dim j As Long
        Dim k As Long
        Dim mymonth As Short
        Dim mydat As mnd_class1.f367_15s


        ' These settings are the same on every call; yearx = 2005 decides the leap flags further
        ' down.
        timesys = 0
        SHHIF = False
        SIndex = 0
        SName = "hott"
        Fix_Albedo = -999
        STyp = 5
        Formattyp = 13
        TL_varied = True
        Tilt_model = 0
        diffuse_model = 0
        tempvariante = 0
        yearx = 2005
        IZRMProv = -30
        gen_variante = 1
        option_tmy3 = False


        Try
            mydat.Initialize()

            ' Every cell starts at -999, so cells never written later, such as fd(13, 366) or
            ' fd(4, 365), read as missing.
            For i = 0 To 14
                For j = 0 To 366
                    mydat.fd(i, j) = -999
                Next
            Next

            datadir = datapath
            outputdir = outpath
            ' datapath is joined to the file name with no separator added, so it must end with
            ' one. Without the database the call stops here with status 12 and every other cell at
            ' -999.
            If Not File.Exists(datadir & "dat2010pw.mdb") Then
                mydat.fd(0, 366) = 12
                Return mydat
            End If

            latitude = lat
            longitude = lon
            altitude = alt
            If altitude <= -999 Then
                altitude = Get_Altitude(latitude, longitude)
            End If
            ' Example: tzone = 1 is used as given, while tzone = -99 makes calc_timezone derive
            ' the zone from the coordinates.
            If tzone >= -12 Then
                IZzoneProv = tzone
            Else
                IZZone = calc_timezone(datadir, latitude, longitude)
                IZzoneProv = IZZone
            End If
           
            lokalProv = lage
            SIndexProv = SIndex
            STypProv = STyp
            RandomSeed = randomseedX



            Call Monatsname_dll()
            Call DayNrofMonth_dll()


            ' Both orientation angles are reset to 0 before check_orientation runs.
            FlAziDeg = 0.0F
            FlNeigDeg = 0.0F
            Call check_orientation()


            TLxx_lr(datadir, 12, latitude, longitude)

            ''''''''' GH-Periode EXTREMWERTE

            scenX = 0

            ' Example: period_GHX = 3 is out of range and becomes 1, which selects 1986 to 2005
            ' below; 0 selects 1981 to 1990.
            If (period_GHX >= 0 And period_GHX <= 1) Then
                Period_AdaptionR = period_GHX
            Else
                Period_AdaptionR = 1
            End If
            If (period_TTX >= 0 And period_TTX <= 1) Then
                Period_Adaption = period_TTX
            Else
                Period_Adaption = 1
            End If

            '' Period_Adaption = 1 -> 2000 - 2009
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

            ' The eight scenario arguments are copied as given, without the range check applied to
            ' the period flags.
            Ta_WiMo = Ta_WiMoX
            Ta_SoMo = Ta_SoMoX
            Gh_WiMo = Gh_WiMoX
            Gh_SoMo = Gh_SoMoX
            Ta_extr = Ta_extrX
            gh_extr = gh_extrX
            Ta_year = Ta_yearX
            Gh_year = Gh_yearX

            ' With yearx = 2005, 2005 Mod 4 = 1, so all 14 entries of sy are 0 and tnr is read
            ' with the non-leap index.
            If yearx Mod 4 = 0 Then
                For i = 0 To 13
                    sy(i) = 1
                Next
            Else
                For i = 0 To 13
                    sy(i) = 0
                Next
            End If

            set_location_params_dll()

            ' An empty name or "-999" leaves the horizon untouched. "auto" computes it, and any
            ' other text is taken as a file name under the output directory.
            If horname.Length > 0 Then
                If horname = "auto" Then
                    calc_horizonline()
                ElseIf horname = "-999" Then
                Else
                    HoriChoose(outputdir & horname)
                End If
            End If

            ' The exception message from calculate_x is read as a numeric error code (1 when it is
            ' not a number). The daily loop still runs after it.
            mydat.fd(0, 366) = 0 ' Startwert Error
            Try
                calculate_x()
            Catch ex As Exception
                mydat.fd(0, 366) = ErrorCode(ex)
            End Try


            ' j is the running day column; it starts at -1 so the first increment gives column 0.
            j = -1


            '##########################################################################################################################################################################################
            '###### MONATE   ##########
            '##########################################################################################################################################################################################
            For mymonth = 0 To 11

                dpm = DaysPerMonth(mymonth)
                ''#     Monats- oder Tagesmittelwerte erstellen  ##################
                For dofm = 0 To dpm - 1
                    ' dofy, the row into the hourly arrays, adds the day of the month to an offset
                    ' read from tnr for the month (1-based here) and its leap flag.
                    dofy = dofm + tnr(mymonth + 1, sy(mymonth + 1))
                    Dim tdmean As Single
                    Dim fx As Single
                    Dim fy As Single

                    fx = 0
                    fy = 0
                    tdmean = 0
                    j = j + 1
                    ' Clears the 15 cells of column j so the sums below start from 0.
                    For hi = 0 To 23 'Auswahl der 24 Stundenwer
                        For k = 0 To 14
                            mydat.fd(k, j) = 0
                        Next
                    Next

                    ''   Tagesmittelwerte erstellen    ##############

                    For hi = 0 To 23 '################ Auswahl der 24 Stundenwerte einer Gruppe #############################
                        ' DGTORD converts degrees to radians. Summing speed-weighted
                        ' components gives a vector mean direction rather than an arithmetic mean
                        ' of angles.
                        mydat.fd(0, j) = mydat.fd(0, j) + bew(dofy, hi)
                        fx = fx + ff(dofy, hi) * Sin(dd(dofy, hi) * DGTORD) ' komponente Nord-Süd (positiv nach Süden)

                        fy = fy + ff(dofy, hi) * Cos(dd(dofy, hi) * DGTORD) ' Komponente Ost-West (postitv nach Westen)

                        mydat.fd(2, j) = mydat.fd(2, j) + ff(dofy, hi)
                        mydat.fd(3, j) = mydat.fd(3, j) + ff(dofy, hi) * 0.97
                        mydat.fd(5, j) = mydat.fd(5, j) + ppt(dofy, hi)
                        mydat.fd(6, j) = mydat.fd(6, j) + prs(dofy, hi)
                        mydat.fd(7, j) = mydat.fd(7, j) + ta(dofy, hi)

                        ' Dew point is summed apart from the grid because only its daily mean is
                        ' needed, for the humidity in row 8.
                        tdmean = tdmean + td(dofy, hi)

                        mydat.fd(9, j) = mydat.fd(9, j) + bkz(dofy, hi)
                        ' SHF chooses Dkh or dh for row 10. The same flag chooses the annual value
                        ' in row 9 of column 366 and is stored in row 14 there.
                        If SHF Then
                            mydat.fd(10, j) = mydat.fd(10, j) + Dkh(dofy, hi)
                        Else
                            mydat.fd(10, j) = mydat.fd(10, j) + dh(dofy, hi)
                        End If
                        mydat.fd(11, j) = mydat.fd(11, j) + ghlum(dofy, hi)
                        mydat.fd(12, j) = mydat.fd(12, j) + iru(dofy, hi)
                        mydat.fd(13, j) = mydat.fd(13, j) + ird(dofy, hi)
                        ' snt is indexed by hour of the year, so the day's mean is its 24 hours divided by 24.
                        mydat.fd(14, j) = mydat.fd(14, j) + snt(j * 24 + hi)
                    Next hi
                    mydat.fd(0, j) = mydat.fd(0, j) / 24
                    mydat.fd(2, j) = mydat.fd(2, j) / 24
                    ' Direction comes from the summed components. One hour from 45 degrees at
                    ' speed 1 gives fx = fy = 0.707, Atan gives 45, and 90 - 45 = 45. One hour
                    ' from 270 degrees gives fx = -1 and fy = 0, so 270 - 0 = 270. A pure north
                    ' wind (fx = 0, fy > 0) gives 360 and south gives 180. Calm keeps the 0 set
                    ' when the column was cleared.
                    If (fx > 0) Then
                        mydat.fd(1, j) = 90 - RDTODG * Atan(fy / fx)
                    ElseIf (fx < 0) Then
                        mydat.fd(1, j) = 270 - RDTODG * Atan(fy / fx)
                    Else
                        If (fy > 0) Then
                            mydat.fd(1, j) = 360
                        ElseIf (fy < 0) Then
                            mydat.fd(1, j) = 180
                        ElseIf (mydat.fd(2, j) = 0) Then
                            mydat.fd(1, j) = 0
                        End If
                    End If
                    ' Row 3 is the mean speed scaled by 0.97; row 4 gets no daily value.
                    mydat.fd(3, j) = mydat.fd(3, j) / 24
                    mydat.fd(4, j) = -999
                    ' Precipitation in row 5 stays a daily total, while the other rows are 24-hour
                    ' means.
                    mydat.fd(5, j) = mydat.fd(5, j) / 1
                    mydat.fd(6, j) = mydat.fd(6, j) / 24
                    mydat.fd(7, j) = mydat.fd(7, j) / 24

                    tdmean = tdmean / 24
                    ' rhcalc gets the daily mean dew point and the daily mean temperature, not
                    ' hourly humidity.
                    mydat.fd(8, j) = rhcalc(tdmean, mydat.fd(7, j))

                    mydat.fd(9, j) = mydat.fd(9, j) / 24
                    mydat.fd(10, j) = mydat.fd(10, j) / 24
                    mydat.fd(11, j) = mydat.fd(11, j) / 24
                    mydat.fd(12, j) = mydat.fd(12, j) / 24
                    mydat.fd(13, j) = mydat.fd(13, j) / 24
                    mydat.fd(14, j) = mydat.fd(14, j) / 24
                Next dofm
            Next mymonth


            ' Rows 0 and 1 of column 365 hold the temperature years, which match beginnPT and
            ' endPT. Rows 2 and 3 hold the years chosen by period_GHX.
            If Period_Adaption = 0 Then
                mydat.fd(0, 365) = 1961
                mydat.fd(1, 365) = 1990
            Else
                mydat.fd(0, 365) = 2000
                mydat.fd(1, 365) = 2009
            End If
            mydat.fd(2, 365) = beginnPG
            mydat.fd(3, 365) = endPG

            'Gesamtjahr

            mydat.fd(1, 366) = bgi(12)
            ' Index 12 of each monthly array fills column 366. These rows sit one below their
            ' daily counterparts, for example bgi in row 1 against bew in row 0, because row 0
            ' keeps the status code.
            mydat.fd(2, 366) = ddi(12)
            mydat.fd(3, 366) = ffi(12)
            mydat.fd(4, 366) = ppi(12)
            mydat.fd(5, 366) = rri(12)
            mydat.fd(6, 366) = tti(12)
            mydat.fd(7, 366) = rhi(12)
            mydat.fd(8, 366) = bkmonth(12)
            If SHF Then
                mydat.fd(9, 366) = dhhmonth(12)
            Else
                mydat.fd(9, 366) = DhMonth(12)
            End If

            mydat.fd(10, 366) = ghlumm(12)
            mydat.fd(11, 366) = irumon(12)
            mydat.fd(12, 366) = irdmon(12)

            ' True is stored as -1, so this cell is -1 or 0.
            mydat.fd(14, 366) = SHF


            ' The status written by the inner handler survives to here, so callers must check
            ' fd(0, 366) before using the daily columns.
            Return mydat

        Catch ex As Exception

            ' A failure here returns the partly filled array with its code, and cells not yet
            ' written still hold -999.
            mydat.fd(0, 366) = ErrorCode(ex)
            Return mydat
        End Try

    End Function

End Module
