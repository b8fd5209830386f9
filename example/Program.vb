Imports System.Globalization
Imports System.IO
Imports mnd_70

' Generates one PV year for a site and prints its monthly means.
' Usage: dotnet run --project example -- LAT LON [ALT]   (no ALT: from the terrain points, which lie in Switzerland)
Module Program
    Sub Main(args As String())
        Dim inv As CultureInfo = CultureInfo.InvariantCulture
        Dim lat As Single = Single.Parse(args(0), inv)
        Dim lon As Single = Single.Parse(args(1), inv)
        Dim alt As Single = If(args.Length > 2, Single.Parse(args(2), inv), -999)
        Dim datapath As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../../data")) & Path.DirectorySeparatorChar
        ' Time zone -99: taken from the nearest station; lage 1: zone time.
        Dim year As mnd_class1.f8762_6s = mnd_module1.get_meteo_pvd(lat, lon, alt, -99, 1, datapath, False, 1)
        Console.WriteLine("status {0}", year.fd(0, 8761))
        Console.WriteLine("month    Gh W/m2   dh W/m2   Ta C   FF m/s")
        Dim k As Integer = 0
        For m As Integer = 0 To 11
            Dim hours As Integer = 24 * DateTime.DaysInMonth(2005, m + 1)
            Dim sums(4) As Double
            For h As Integer = k To k + hours - 1
                For r As Integer = 0 To 4
                    sums(r) += year.fd(r, h) / hours
                Next
            Next
            k += hours
            Console.WriteLine("{0,5} {1,9:F1} {2,9:F1} {3,6:F1} {4,8:F1}", m + 1, sums(0), sums(2), sums(3), sums(4))
        Next
    End Sub
End Module
