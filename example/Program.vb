' Does the host's part: hands the bars of a CSV (one line a bar, one column a data series) to
' MainIDL through the stand-in host, and prints each bar's closes, plotted equity and fills.
' Usage: Example <closes.csv> <Param1> <Param2> <Param3>
Module Program
    Sub Main(ByVal args() As String)
        Dim objects As New NeoTicker.NTIndicatorObjects(args(1), args(2), args(3))
        Dim indicator As New SimpleCrossoverSysVBNET.MainIDL
        For Each line As String In File.ReadAllLines(args(0))
            objects.Bars.Add(Array.ConvertAll(line.Split(","c), AddressOf Double.Parse))
            Dim seen As Integer = objects.Trade.Fills.Count
            indicator.IDLCallEx(objects)
            Console.WriteLine("bar {0}: {1}  equity {2}", objects.CurrentBar, line, objects.ItSelf.Plot(1))
            For f As Integer = seen To objects.Trade.Fills.Count - 1
                Console.WriteLine("    " & objects.Trade.Fills(f))
            Next
        Next
    End Sub
End Module
