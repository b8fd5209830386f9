Option Strict Off
Option Explicit On

Imports System.Math

''' <summary>
''' Horizon line HHor(0-360): elevation in degrees for each azimuth in degrees from north,
''' clockwise, from a horizon file or from the terrain points of the database.
''' </summary>
Module horizont

    ''' <summary>
    ''' Reads lines "azimuth elevation" (degrees, azimuth from north clockwise) and interpolates
    ''' them linearly around the circle.
    ''' </summary>
    Public Sub HoriChoose(ByVal file As String)
        Dim pts As New SortedDictionary(Of Double, Double)
        For Each line As String In IO.File.ReadLines(file)
            Dim az, el As Double
            If InterPolation.TwoNumbers(line, az, el) Then
                pts(((az Mod 360) + 360) Mod 360) = el
            End If
        Next
        HorPt = pts.Count
        If HorPt = 0 Then Exit Sub
        ' Um den Kreis: letzter Punkt - 360 vorne, erster Punkt + 360 hinten
        Dim az0 As New List(Of Double)(pts.Keys)
        Dim el0 As New List(Of Double)(pts.Values)
        az0.Insert(0, az0(HorPt - 1) - 360) : el0.Insert(0, el0(HorPt - 1))
        az0.Add(az0(1) + 360) : el0.Add(el0(1))
        Dim k As Integer = 0
        For i As Integer = 0 To 360
            While az0(k + 1) < i
                k += 1
            End While
            AzHor(i) = i
            HHor(i) = el0(k) + (el0(k + 1) - el0(k)) * (i - az0(k)) / (az0(k + 1) - az0(k))
        Next
        SHF = HHor.Any(Function(h) h > 0)
    End Sub

    ''' <summary>
    ''' For each azimuth the largest elevation angle of the terrain points within 100 km in that
    ''' direction, earth curvature included, never below 0.
    ''' </summary>
    Public Sub calc_horizonline()
        For i As Integer = 0 To 360
            AzHor(i) = i
            HHor(i) = 0
        Next
        For Each r As DataRow In InterPolation.LoadTable("SELECT NAME, LAT, LON, ALT FROM terrain").Rows
            Dim dist As Double = InterPolation.Distance(latitude, longitude, r(1), r(2))
            If dist > 100 Or dist < 0.01 Then Continue For
            Dim dlon As Double = (r(2) - longitude) * DGTORD
            Dim az As Double = Atan2(Sin(dlon) * Cos(r(1) * DGTORD), cosphi * Sin(r(1) * DGTORD) - sinphi * Cos(r(1) * DGTORD) * Cos(dlon)) * RDTODG
            Dim i As Integer = CInt(((az Mod 360) + 360) Mod 360) Mod 360
            ' Hoehe in m, Distanz in km: Kruemmung dist^2/(2R) in km
            Dim el As Double = Atan(((r(3) - altitude) / 1000 - dist * dist / (2 * 6371)) / dist) * RDTODG
            If el > HHor(i) Then HHor(i) = el
        Next
        HHor(360) = Max(HHor(360), HHor(0))
        HHor(0) = HHor(360)
        SHF = HHor.Any(Function(h) h > 0)
    End Sub

End Module
