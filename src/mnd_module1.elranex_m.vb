' Two entry points fill a fixed grid of monthly weather values for one location and return it
' along with a status code. Each one resets many module-level settings and copies in the caller's
' location, period choices and adjustment flags. It then sets up month data, orientation, location
' parameters and an optional horizon, and calls calculate_x. Results are read back from shared
' arrays such as bgi, tti and snowmon. get_meteo_elranex3_m runs the calculation three times with
' seeds 1 to 3, and get_meteo_elranex_m runs it once with a seed from the caller. Both functions
' write the same module-level variables, so overlapping calls would overwrite each other's
' settings.
Option Strict Off
Option Explicit On

Partial Module mnd_module1
    Public Function get_meteo_elranex3_m( _
ByVal lat As Single, _
ByVal lon As Single, _
ByVal alt As Single, _
ByVal tzone As Single, _
ByVal lage As Short, _
ByVal datapath As String, _
ByVal outpath As String, _
ByVal horname As String, _
ByVal period_TTX As Short, _
ByVal period_GHX As Short, _
ByVal Ta_WiMoX As Short, _
ByVal Ta_SoMoX As Short, _
ByVal Gh_WiMoX As Short, _
ByVal Gh_SoMoX As Short, _
ByVal Ta_extrX As Short, _
ByVal gh_extrX As Short, _
ByVal Ta_yearX As Short, _
ByVal Gh_yearX As Short) As mnd_class1.f39_15s



        ' These shared settings are reset on every call, so values left by an earlier call through
        ' either entry point are not reused for them.
        timesys = 0
        SHHIF = False
        SIndex = 0
        SName = "tordelio"
        Fix_Albedo = -999
        STyp = 5
        Formattyp = 13
        TL_varied = True
        Tilt_model = 0
        diffuse_model = 0
        tempvariante = 0
        yearx = 2005

        IZRMProv = -30
        RandomSeed = 0
        ' gen_variante is 8 here and 1 in get_meteo_elranex_m; RandomSeed is set again for each
        ' run below.
        gen_variante = 8
        'ASCII or TMY3
        option_tmy3 = False



        ' The grid is 15 rows by 39 columns. Columns 0 to 35 hold three runs of 12 months each,
        ' column 37 holds the year ranges, and column 38 holds the status in row 0 followed by the
        ' index-12 values and SHF.
        Dim fdexport As New mnd_class1.f39_15s
        Dim i, j, k As Int64
        Dim n1 As Short

        Try
            fdexport.Initialize()
            ' Every cell starts at -999, so cells that are never written, such as all of column
            ' 36, or cells skipped after a failure read as missing.
            For i = 0 To 14
                For j = 0 To 38
                    fdexport.fd(i, j) = -999
                Next
            Next


            datadir = datapath
            outputdir = outpath



            ' Without this data file nothing is computed: status 12 goes into fd(0, 38) and every
            ' other cell stays -999.
            If System.IO.File.Exists(datadir & "dat2010pw.mdb") = False Then
                fdexport.fd(0, 38) = 12
                get_meteo_elranex3_m = fdexport

                Exit Function
            End If

            latitude = lat
            longitude = lon
            altitude = alt
            ' An altitude of -999 or lower means none was given, and it is then looked up from
            ' latitude and longitude.
            If altitude <= -999 Then altitude = Get_Altitude(latitude, longitude)


            ' A time zone below -12 means none was given. For example, tzone = -99 makes
            ' calc_timezone derive it from the coordinates, while tzone = 1 is used as it is.
            If tzone >= -12 Then
                IZzoneProv = tzone
            Else
                IZZone = calc_timezone(datadir, latitude, longitude)
                IZzoneProv = IZZone
            End If


            lokalProv = lage
            SIndexProv = SIndex
            STypProv = STyp


            Monatsname_dll()
            DayNrofMonth_dll()

            ' Both orientation angles are zeroed before check_orientation runs; they are not
            ' caller inputs.
            FlAziDeg = 0.0#
            FlNeigDeg = 0.0#
            check_orientation()

            TLxx_lr(datadir, 12, latitude, longitude)
            scenX = 0
            ' Period choices outside 0 to 1 fall back to 1. For example, period_GHX = 5 gives
            ' Period_AdaptionR = 1 and therefore the range 1986 to 2005 below.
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
            ' For temperature, 0 selects 1961 to 1990 and anything else selects 2000 to 2009. For
            ' radiation, 0 selects 1981 to 1990 and anything else selects 1986 to 2005.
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

            Ta_WiMo = Ta_WiMoX
            Ta_SoMo = Ta_SoMoX
            Gh_WiMo = Gh_WiMoX
            Gh_SoMo = Gh_SoMoX
            Ta_extr = Ta_extrX
            gh_extr = gh_extrX
            Ta_year = Ta_yearX
            Gh_year = Gh_yearX

            ' With yearx fixed at 2005 above, 2005 Mod 4 is 1, so every sy entry from 0 to 13 is
            ' set to 0.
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

            'Horizonte
            If horname.Length > 0 Then
                ' An empty name or "-999" skips the horizon, and "auto" computes one. Any other
                ' value is treated as a file name appended to outputdir, not datadir.
                If horname = "auto" Then
                    calc_horizonline()
                ElseIf horname = "-999" Then
                Else
                    HoriChoose(outputdir & horname)
                End If
            End If


            ' The status is set to 0 only after setup has run; an exception before this point is
            ' caught by the outer handler, which writes its own code.
            fdexport.fd(0, 38) = 0

            Try
                'TTX
                j = -1
                ' j runs across columns 0 to 35, so run k fills columns 12k to 12k+11; run k = 1,
                ' for example, writes months 0 to 11 into columns 12 to 23. Each run sets
                ' RandomSeed to k+1 before calculate_x.
                For k = 0 To 2
                    RandomSeed = k + 1
                    calculate_x()
                    For n1 = 0 To 11
                        j = j + 1
                        fdexport.fd(0, j) = bgi(n1)
                        fdexport.fd(1, j) = ddi(n1)
                        fdexport.fd(2, j) = ffi(n1)
                        ' Row 3 is row 2 scaled by 0.97, and row 4 is always -999.
                        fdexport.fd(3, j) = ffi(n1) * 0.97
                        fdexport.fd(4, j) = -999
                        fdexport.fd(5, j) = ppi(n1)
                        fdexport.fd(6, j) = rri(n1)
                        fdexport.fd(7, j) = tti(n1)
                        fdexport.fd(8, j) = rhi(n1)
                        fdexport.fd(9, j) = bkmonth(n1)
                        ' SHF picks which monthly series goes into row 10. The flag itself is
                        ' exported in fd(14, 38), so callers can tell which series was used.
                        If SHF Then
                            fdexport.fd(10, j) = dhhmonth(n1)
                        Else
                            fdexport.fd(10, j) = DhMonth(n1)
                        End If

                        fdexport.fd(11, j) = ghlumm(n1)
                        fdexport.fd(12, j) = irumon(n1)
                        fdexport.fd(13, j) = irdmon(n1)
                        fdexport.fd(14, j) = snowmon(n1)
                    Next
                Next

            Catch ex As Exception
                ' The exception message is converted to a number and stored as the status code. A
                ' message that is not numeric gives status 1.
                fdexport.fd(0, 38) = ErrorCode(ex)
            End Try

            ' Column 37 holds two year ranges: the temperature period in rows 0 to 1, chosen by
            ' Period_Adaption, and the radiation period in rows 2 to 3.
            If Period_Adaption = 0 Then
                fdexport.fd(0, 37) = 1961
                fdexport.fd(1, 37) = 1990
            Else
                fdexport.fd(0, 37) = 2000
                fdexport.fd(1, 37) = 2009
            End If
            fdexport.fd(2, 37) = beginnPG
            fdexport.fd(3, 37) = endPG
            ' Index 12 of each shared array fills column 38. After three runs these values are
            ' whatever the last calculate_x left, and this block also runs when the inner Try
            ' caught an error.
            fdexport.fd(1, 38) = bgi(12)
            fdexport.fd(2, 38) = ddi(12)
            fdexport.fd(3, 38) = ffi(12)

            fdexport.fd(4, 38) = ppi(12)
            fdexport.fd(5, 38) = rri(12)
            fdexport.fd(6, 38) = tti(12)
            fdexport.fd(7, 38) = rhi(12)
            fdexport.fd(8, 38) = bkmonth(12)
            If SHF Then
                fdexport.fd(9, 38) = dhhmonth(12)
            Else
                fdexport.fd(9, 38) = DhMonth(12)
            End If

            fdexport.fd(10, 38) = ghlumm(12)
            fdexport.fd(11, 38) = irumon(12)
            fdexport.fd(12, 38) = irdmon(12)
            fdexport.fd(13, 38) = snowmon(12)
            ' The Boolean SHF is converted to a number by VB rules when stored, so True becomes
            ' -1.
            fdexport.fd(14, 38) = SHF


            get_meteo_elranex3_m = fdexport

        Catch ex As Exception
            fdexport.fd(0, 38) = ErrorCode(ex)
            get_meteo_elranex3_m = fdexport

        End Try

    End Function


    ''' <summary>
    ''' Setup matches get_meteo_elranex3_m, but the seed comes from the caller and calculate_x runs
    ''' once. The 15 by 15 grid holds months in columns 0 to 11, year ranges in column 13, and the
    ''' status plus index-12 values in column 14.
    ''' </summary>
    Public Function get_meteo_elranex_m( _
ByVal lat As Single, _
ByVal lon As Single, _
ByVal alt As Single, _
ByVal tzone As Single, _
ByVal lage As Short, _
ByVal datapath As String, _
ByVal outpath As String, _
ByVal horname As String, _
ByVal period_TTX As Short, _
ByVal period_GHX As Short, _
ByVal Ta_WiMoX As Short, _
ByVal Ta_SoMoX As Short, _
ByVal Gh_WiMoX As Short, _
ByVal Gh_SoMoX As Short, _
ByVal Ta_extrX As Short, _
ByVal gh_extrX As Short, _
ByVal Ta_yearX As Short, _
ByVal Gh_yearX As Short, _
ByVal randomseedX As Short) As mnd_class1.f15_15s

        timesys = 0
        SHHIF = False
        SIndex = 0
        SName = "tordelio"
        Fix_Albedo = -999
        STyp = 5
        Formattyp = 13
        TL_varied = True
        Tilt_model = 0
        diffuse_model = 0
        tempvariante = 0
        yearx = 2005

        IZRMProv = -30
        ' RandomSeed is not reset here; it is taken from randomseedX further down.
        gen_variante = 1
        'ASCII or TMY3
        option_tmy3 = False


        Dim fdexport As New mnd_class1.f15_15s
        Dim i, j As Int64
        Dim k As Short

        Try
            fdexport.Initialize()
            For i = 0 To 14
                For j = 0 To 14
                    fdexport.fd(i, j) = -999
                Next
            Next


            datadir = datapath
            outputdir = outpath


            If System.IO.File.Exists(datadir & "dat2010pw.mdb") = False Then
                ' A missing data file gives status 12 in fd(0, 14), with all other cells left at
                ' -999.
                fdexport.fd(0, 14) = 12
                get_meteo_elranex_m = fdexport

                Exit Function
            End If
            latitude = lat
            longitude = lon
            altitude = alt
            If altitude <= -999 Then
                altitude = Get_Altitude(latitude, longitude)
            End If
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

            Monatsname_dll()
            DayNrofMonth_dll()

            FlAziDeg = 0.0#
            FlNeigDeg = 0.0#
            check_orientation()

            TLxx_lr(datadir, 12, latitude, longitude)
            scenX = 0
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
            Ta_WiMo = Ta_WiMoX
            Ta_SoMo = Ta_SoMoX
            Gh_WiMo = Gh_WiMoX
            Gh_SoMo = Gh_SoMoX
            Ta_extr = Ta_extrX
            gh_extr = gh_extrX
            Ta_year = Ta_yearX
            Gh_year = Gh_yearX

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

            'Horizonte
            If horname.Length > 0 Then
                If horname = "auto" Then
                    calc_horizonline()
                ElseIf horname = "-999" Then
                Else
                    HoriChoose(outputdir & horname)
                End If
            End If


            fdexport.fd(0, 14) = 0

            ' Only calculate_x sits inside this inner Try. After a calculation error the months
            ' are still copied from whatever the shared arrays hold, and the error code stays in
            ' fd(0, 14).
            Try
                calculate_x()

            Catch ex As Exception
                fdexport.fd(0, 14) = ErrorCode(ex)
            End Try
            j = -1
            'Monate

            For k = 0 To 11
                ' Here j always equals k, so month k lands in column k; column 12 keeps -999.
                j = j + 1

                fdexport.fd(0, j) = bgi(k)
                fdexport.fd(1, j) = ddi(k)
                fdexport.fd(2, j) = ffi(k)
                fdexport.fd(3, j) = ffi(k) * 0.97
                fdexport.fd(4, j) = -999
                fdexport.fd(5, j) = ppi(k)
                fdexport.fd(6, j) = rri(k)
                fdexport.fd(7, j) = tti(k)
                fdexport.fd(8, j) = rhi(k)
                fdexport.fd(9, j) = bkmonth(k)


                If SHF Then
                    fdexport.fd(10, j) = dhhmonth(k)
                Else
                    fdexport.fd(10, j) = DhMonth(k)
                End If

                fdexport.fd(11, j) = ghlumm(k)
                fdexport.fd(12, j) = irumon(k)
                fdexport.fd(13, j) = irdmon(k)
                fdexport.fd(14, j) = snowmon(k)
            Next

            ' Column 13 plays the role that column 37 plays in the three-run grid, with
            ' temperature years in rows 0 to 1 and radiation years in rows 2 to 3.
            If Period_Adaption = 0 Then
                fdexport.fd(0, 13) = 1961
                fdexport.fd(1, 13) = 1990
            Else
                fdexport.fd(0, 13) = 2000
                fdexport.fd(1, 13) = 2009
            End If
            fdexport.fd(2, 13) = beginnPG
            fdexport.fd(3, 13) = endPG

            fdexport.fd(1, 14) = bgi(12)
            fdexport.fd(2, 14) = ddi(12)
            fdexport.fd(3, 14) = ffi(12)
            fdexport.fd(4, 14) = ppi(12)
            fdexport.fd(5, 14) = rri(12)
            fdexport.fd(6, 14) = tti(12)
            fdexport.fd(7, 14) = rhi(12)
            fdexport.fd(8, 14) = bkmonth(12)
            If SHF Then
                fdexport.fd(9, 14) = dhhmonth(12)
            Else
                fdexport.fd(9, 14) = DhMonth(12)
            End If

            fdexport.fd(10, 14) = ghlumm(12)
            fdexport.fd(11, 14) = irumon(12)
            fdexport.fd(12, 14) = irdmon(12)
            fdexport.fd(13, 14) = snowmon(12)
            ' The SHF flag takes the last cell and is converted to a number by VB rules, so True
            ' becomes -1.
            fdexport.fd(14, 14) = SHF
            get_meteo_elranex_m = fdexport
        Catch ex As Exception
            fdexport.fd(0, 14) = ErrorCode(ex)
            get_meteo_elranex_m = fdexport

        End Try

    End Function

End Module
