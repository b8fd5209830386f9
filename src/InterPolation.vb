Option Strict Off
Option Explicit On

Imports System.Math
Imports System.Data.Odbc

''' <summary>
''' Site parameters from the database dat2010pw.mdb in datadir: the station's own monthly normals
''' or the inverse-distance mean of the nearest stations, the time zone, and the hourly import.
''' </summary>
Module InterPolation

    ''' <summary>Reads one table of the database; the driver returns no column names, so read by ordinal.</summary>
    Friend Function LoadTable(ByVal sql As String) As DataTable
        Dim tab As New DataTable
        Using con As New OdbcConnection("Driver={MDBTools};DBQ=" & datadir & "dat2010pw.mdb;PWD=" & mdbpw)
            Using da As New OdbcDataAdapter(sql, con)
                da.Fill(tab)
            End Using
        End Using
        Return tab
    End Function

    ''' <summary>Great-circle distance in km.</summary>
    Friend Function Distance(ByVal lat1 As Double, ByVal lon1 As Double, ByVal lat2 As Double, ByVal lon2 As Double) As Double
        Dim a As Double = Sin((lat2 - lat1) * DGTORD / 2) ^ 2 + Cos(lat1 * DGTORD) * Cos(lat2 * DGTORD) * Sin((lon2 - lon1) * DGTORD / 2) ^ 2
        Return 2 * 6371 * Asin(Min(1.0, Sqrt(a)))
    End Function

    ''' <summary>Rows of tab (ordinals 1 and 2 LAT, LON) sorted by distance to the site, with the distance, at most n.</summary>
    Friend Function Nearest(ByVal tab As DataTable, ByVal lat As Single, ByVal lon As Single, ByVal n As Integer) As List(Of KeyValuePair(Of DataRow, Double))
        Return tab.Rows.Cast(Of DataRow).Select(Function(r) New KeyValuePair(Of DataRow, Double)(r, Distance(lat, lon, r(1), r(2)))) _
            .OrderBy(Function(p) p.Value).Take(n).ToList()
    End Function

    Private Function Stations() As DataTable
        Return LoadTable("SELECT WMONR, LAT, LON, ALT, TZ, GHTREND, GHVAR, GHQUAL FROM stations")
    End Function

    ''' <summary>Monthly normals (M01..M12) of every station, by parameter (GH, TA, ...) and station number.</summary>
    Friend Function Normals() As Dictionary(Of String, Dictionary(Of Long, Single()))
        Dim res As New Dictionary(Of String, Dictionary(Of Long, Single()))
        For Each r As DataRow In LoadTable("SELECT WMONR, PAR, M01, M02, M03, M04, M05, M06, M07, M08, M09, M10, M11, M12 FROM normals").Rows
            Dim par As String = CStr(r(1)).Trim()
            If Not res.ContainsKey(par) Then res(par) = New Dictionary(Of Long, Single())
            Dim v(11) As Single
            For m As Integer = 0 To 11
                v(m) = r(m + 2)
            Next
            res(par)(r(0)) = v
        Next
        Return res
    End Function

    ' Die Station SIndex selbst, Distanz 0
    Private Function Own(ByVal st As DataTable) As List(Of KeyValuePair(Of DataRow, Double))
        Return st.Rows.Cast(Of DataRow).Where(Function(r) CLng(r(0)) = SIndex).Select(Function(r) New KeyValuePair(Of DataRow, Double)(r, 0)).ToList()
    End Function

    ''' <summary>Time zone in hours of the station nearest to the site.</summary>
    Public Function calc_timezone(ByVal datadir As String, ByVal lat As Single, ByVal lon As Single) As Single
        globaldefinitions.datadir = datadir
        Return Nearest(Stations(), lat, lon, 1)(0).Key(4)
    End Function

    ''' <summary>Monthly normals of station SIndex into ghi, tti, tdi, ffi, ddi, rri, rdi; an unknown number sets STyp 5.</summary>
    Public Sub read_wmonr()
        Dim used As List(Of KeyValuePair(Of DataRow, Double)) = Own(Stations())
        If used.Count > 0 Then
            FillMonthly(used, False)
        Else
            STyp = 5
        End If
    End Sub

    ''' <summary>
    ''' Site geometry and zone, and the site's long-term monthly normals: the station's own for the
    ''' station types, else the 1/d^2 mean of the six nearest stations.
    ''' </summary>
    Public Sub set_location_params_dll()
        latrad = latitude * DGTORD
        lonrad = longitude * DGTORD
        sinphi = Sin(latrad)
        cosphi = Cos(latrad)
        tanphi = Tan(latrad)
        IZZone = IZzoneProv
        lokal = lokalProv
        IZRM = IZRMProv
        For i As Integer = 0 To 360
            AzHor(i) = i
            HHor(i) = 0
        Next
        SHF = False
        Dim st As DataTable = Stations()
        Dim used As New List(Of KeyValuePair(Of DataRow, Double))
        If STyp <> 5 And STyp <> 7 Then used = Own(st)
        If used.Count = 0 Then used = Nearest(st, latitude, longitude, 6)
        FillMonthly(used, used.Count > 1)
    End Sub

    ' Normale der Stationen used (mit Distanz) ins Monatsfeld; lapse: TA und TD auf Standorthoehe
    Private Sub FillMonthly(ByVal used As List(Of KeyValuePair(Of DataRow, Double)), ByVal lapse As Boolean)
        Dim pars() As String = {"GH", "TA", "TD", "FF", "DD", "RR", "RD"}
        Dim res(6, 12) As Single
        Dim all As Dictionary(Of String, Dictionary(Of Long, Single())) = Normals()
        For p As Integer = 0 To 6
            Dim nm As Dictionary(Of Long, Single()) = all(pars(p))
            If p = 4 Then
                For m As Integer = 0 To 11
                    res(p, m) = nm(used(0).Key(0))(m)
                Next
                Continue For
            End If
            Dim wsum As Double = 0
            For Each s As KeyValuePair(Of DataRow, Double) In used
                Dim w As Double = 1 / Max(s.Value, 0.1) ^ 2
                Dim dz As Double = 0
                If lapse And (p = 1 Or p = 2) Then dz = -0.0065 * (altitude - s.Key(3))
                For m As Integer = 0 To 11
                    res(p, m) += w * (nm(s.Key(0))(m) + dz)
                Next
                wsum += w
            Next
            For m As Integer = 0 To 11
                res(p, m) /= wsum
                res(p, 12) += res(p, m)
            Next
            If p < 5 Then res(p, 12) /= 12
        Next
        For m As Integer = 0 To 12
            ghiori(m) = res(0, m)
            ttiori(m) = res(1, m)
            If Not (STyp = 7 And imp_gh) Then ghi(m) = res(0, m)
            If Not (STyp = 7 And imp_ta) Then tti(m) = res(1, m)
            If Not (STyp = 7 And imp_td) Then tdi(m) = res(2, m)
            If Not (STyp = 7 And imp_ff) Then ffi(m) = res(3, m)
            If Not (STyp = 7 And imp_rr) Then rri(m) = res(5, m)
            If Not (STyp = 7 And imp_rd) Then rdi(m) = res(6, m)
            ddi(m) = res(4, m)
        Next
        For i As Integer = 0 To 5
            NearestStationGh(i) = ""
            If i < used.Count Then NearestStationGh(i) = CStr(used(i).Key(0))
            NearestStationTa(i) = NearestStationGh(i)
        Next
        NStatGhFlag = used.Count
        NStatTaFlag = used.Count
        gh_dist_nearest_stats = used(0).Value
        tt_dist_nearest_stats = used(0).Value
        gh_trend = used(0).Key(5)
        gh_variability = used(0).Key(6)
        gh_quality = used(0).Key(7)
        If Period_AdaptionR = 0 Then
            gh_endperiod = 1990
            gh_duration = 10
        Else
            gh_endperiod = 2005
            gh_duration = 20
        End If
    End Sub

    ''' <summary>The first two numbers of a line, separated by blanks, tabs, commas or semicolons.</summary>
    Friend Function TwoNumbers(ByVal line As String, ByRef a As Double, ByRef b As Double) As Boolean
        Dim p() As String = line.Split(New Char() {" "c, vbTab, ","c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
        Return p.Length >= 2 AndAlso Double.TryParse(p(0), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, a) _
            AndAlso Double.TryParse(p(1), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, b)
    End Function

    ''' <summary>
    ''' Reads an hourly year: one hour a line, Gh and Bn (W/m2) as the first two numbers, separated
    ''' by blanks, tabs, commas or semicolons; other lines are skipped. Fills gh4/bm4, the monthly
    ''' means ghi and BmMonth (12: mean), imp_gh and STyp 6.
    ''' </summary>
    Public Sub Import_hourly_values(ByVal file As String)
        Dim n As Integer = 0
        Array.Clear(gh4, 0, gh4.Length)
        Array.Clear(bm4, 0, bm4.Length)
        For Each line As String In IO.File.ReadLines(file)
            Dim g, b As Double
            If n <= 8783 AndAlso TwoNumbers(line, g, b) Then
                gh4(n) = g
                bm4(n) = b
                n += 1
            End If
        Next
        ghi(12) = 0
        BmMonth(12) = 0
        For m As Integer = 0 To 11
            Dim h1 As Integer = tnr(m + 1, sy(m + 1)) * 24
            Dim nh As Integer = tnr(m + 2, sy(m + 1)) * 24 - h1
            ghi(m) = gh4.Skip(h1).Take(nh).Sum() / nh
            BmMonth(m) = bm4.Skip(h1).Take(nh).Sum() / nh
            ghi(12) += ghi(m) / 12
            BmMonth(12) += BmMonth(m) / 12
        Next
        imp_gh = True
        STyp = 6
    End Sub

End Module
