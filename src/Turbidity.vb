Option Strict Off
Option Explicit On

Imports System.Math

''' <summary>Linke turbidity and terrain altitude of a site from the database in datadir.</summary>
Module Turbidity

    ''' <summary>Altitude in m: 1/d^2 mean of the three nearest terrain points.</summary>
    Public Function Get_Altitude(ByVal lat As Single, ByVal lon As Single) As Single
        Dim wsum, asum As Double
        For Each p As KeyValuePair(Of DataRow, Double) In InterPolation.Nearest(InterPolation.LoadTable("SELECT NAME, LAT, LON, ALT FROM terrain"), lat, lon, 3)
            Dim w As Double = 1 / Max(p.Value, 0.01) ^ 2
            wsum += w
            asum += w * p.Key(3)
        Next
        Return asum / wsum
    End Function

    ''' <summary>
    ''' Monthly Linke turbidity tli(0-11) as the 1/d^2 mean of the six nearest stations' TL
    ''' normals, tli(12) their mean; returns tli(m).
    ''' </summary>
    Public Function TLxx_lr(ByVal datadir As String, ByVal m As Short, ByVal lat As Single, ByVal lon As Single) As Single
        globaldefinitions.datadir = datadir
        Dim tl As Dictionary(Of Long, Single()) = InterPolation.Normals()("TL")
        Dim wsum As Double
        tli = New Single(12) {}
        For Each p As KeyValuePair(Of DataRow, Double) In InterPolation.Nearest(InterPolation.LoadTable("SELECT WMONR, LAT, LON FROM stations"), lat, lon, 6)
            Dim w As Double = 1 / Max(p.Value, 0.1) ^ 2
            wsum += w
            For i As Integer = 0 To 11
                tli(i) += w * tl(p.Key(0))(i)
            Next
        Next
        For i As Integer = 0 To 11
            tli(i) /= wsum
            tli(12) += tli(i) / 12
        Next
        Return tli(m)
    End Function

End Module
