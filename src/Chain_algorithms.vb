Option Strict Off
Option Explicit On

Imports System.Math

''' <summary>
''' The generator: one year of hourly values from the site's monthly values (calculate_x), minute
''' values, plane orientation and the adaptation of an imported year.
''' </summary>
Module Chain_algorithms

    ''' <summary>Wraps FlAziDeg into -180..180, keeps FlNeigDeg in 0..90 and sets the plane.</summary>
    Public Sub check_orientation()
        FlAziDeg = ((FlAziDeg + 180) Mod 360 + 360) Mod 360 - 180
        FlNeigDeg = Max(0, Min(90, FlNeigDeg))
        SetPlane(FlNeigDeg, FlAziDeg)
    End Sub

    ''' <summary>Plane of the tilted values: tilt neig and azimuth azi in degrees (south 0, west +).</summary>
    Public Sub SetPlane(ByVal neig As Single, ByVal azi As Single)
        FlNeigDeg = neig
        FlAziDeg = azi
        flazi = azi * DGTORD
        cosflneig = Cos(neig * DGTORD)
        sinflneig = Sin(neig * DGTORD)
        rdiso = (1 + cosflneig) / 2
        rriso = (1 - cosflneig) / 2
    End Sub

    ''' <summary>Relative humidity in % from dew point td and air temperature ta (Magnus formula).</summary>
    Public Function rhcalc(ByVal td As Single, ByVal ta As Single) As Single
        Return 100 * Exp(17.62 * td / (243.12 + td) - 17.62 * ta / (243.12 + ta))
    End Function

    Public Sub calculate_x()
        Throw New NotImplementedException()
    End Sub

    Public Sub ktmin_gen2()
        Throw New NotImplementedException()
    End Sub

    Public Sub ktmin_gen3()
        Throw New NotImplementedException()
    End Sub

    Public Sub diffuse_dirint()
        Throw New NotImplementedException()
    End Sub

    Public Sub addup_galnelio(ByVal m As Short)
        Throw New NotImplementedException()
    End Sub

    Public Sub adapt_stol_d()
        Throw New NotImplementedException()
    End Sub

End Module
