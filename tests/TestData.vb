Imports System.IO

''' <summary>Shared helpers for the test files: data directory, CSV sources of the database, default job arguments.</summary>
Friend Module TestData

    ''' <summary>The repository's data/ folder, ending with a separator (the jobs append the file name directly).</summary>
    Friend ReadOnly DataDir As String =
        Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../../data")) & Path.DirectorySeparatorChar

    ''' <summary>An impdata with every cell -999 (no imported monthly values).</summary>
    Friend Function EmptyImpdata() As mnd_class1.impdata
        Dim d As New mnd_class1.impdata
        d.Initialize()
        For i As Integer = 0 To 10
            For j As Integer = 0 To 11
                d.fd(i, j) = -999
            Next
        Next
        Return d
    End Function

    ''' <summary>A tlmo argument of 13 zeros (no given turbidity).</summary>
    Friend Function ZeroTlmo() As Single()
        Return New Single(12) {}
    End Function

    ''' <summary>A new empty temporary directory, ending with a separator.</summary>
    Friend Function NewTempDir() As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), "mnd70_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir & Path.DirectorySeparatorChar
    End Function

    ''' <summary>Rows of data/name.csv (the database's source) without the header line.</summary>
    Friend Function CsvRows(ByVal name As String) As List(Of String())
        Return File.ReadLines(DataDir & name & ".csv").Skip(1).Where(Function(l) l.Trim() <> "") _
            .Select(Function(l) l.Split(","c)).ToList()
    End Function

    Private Function Num(ByVal s As String) As Double
        Return Double.Parse(s, Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>The twelve monthly normals of parameter par (GH, TA, TD, FF, DD, RR, RD, TL) of station wmonr.</summary>
    Friend Function Normal(ByVal wmonr As Long, ByVal par As String) As Double()
        Dim r As String() = CsvRows("normals").First(Function(x) CLng(x(0)) = wmonr And x(1) = par)
        Return r.Skip(2).Take(12).Select(Function(s) Num(s)).ToArray()
    End Function

    ''' <summary>Latitude, longitude and altitude of station wmonr.</summary>
    Friend Function StationPos(ByVal wmonr As Long) As (Lat As Double, Lon As Double, Alt As Double)
        Dim r As String() = CsvRows("stations").First(Function(x) CLng(x(0)) = wmonr)
        Return (Num(r(2)), Num(r(3)), Num(r(4)))
    End Function

    ''' <summary>Terrain points of the database: name, latitude, longitude, altitude.</summary>
    Friend Function TerrainPoints() As List(Of (Name As String, Lat As Double, Lon As Double, Alt As Double))
        Return CsvRows("terrain").Select(Function(r) (r(0), Num(r(1)), Num(r(2)), Num(r(3)))).ToList()
    End Function

    ''' <summary>Great-circle distance in km (mean earth radius 6371 km).</summary>
    Friend Function DistanceKm(ByVal lat1 As Double, ByVal lon1 As Double, ByVal lat2 As Double, ByVal lon2 As Double) As Double
        Dim r As Double = Math.PI / 180
        Dim a As Double = Math.Sin((lat2 - lat1) * r / 2) ^ 2 + Math.Cos(lat1 * r) * Math.Cos(lat2 * r) * Math.Sin((lon2 - lon1) * r / 2) ^ 2
        Return 2 * 6371 * Math.Asin(Math.Sqrt(a))
    End Function

End Module
