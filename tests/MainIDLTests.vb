Public Class MainIDLTests
    ' Calls MainIDL once per bar as the host does, fast period 2 and slow period 4.
    Private Function Run(ByVal p3 As String, ByVal bars()() As Double) As NeoTicker.NTIndicatorObjects
        Dim objects As New NeoTicker.NTIndicatorObjects("2", "4", p3)
        Dim indicator As New SimpleCrossoverSysVBNET.MainIDL
        For Each closes() As Double In bars
            objects.Bars.Add(closes)
            ' Each call sees only the bars added so far, since CurrentBar is the last index.
            indicator.IDLCallEx(objects)
        Next
        Return objects
    End Function

    <Fact>
    Public Sub EachSystemTradesTheCrossesOfItsOwnSeries()
        ' On series #1 at bar 2, the two-bar average 11.5 is above the four-bar average 11. At bar
        ' 1 both were 10.5, so bar 2 is a cross and the system buys at 12.
        Dim objects = Run("2", New Double()() {
            New Double() {10, 20}, New Double() {11, 20}, New Double() {12, 20}, New Double() {13, 20},
            New Double() {12, 22}, New Double() {11, 21}, New Double() {10, 19}})
        Assert.Equal(New String() {
            "bar 2 #1 buy 1 @ 12 cross above long",
            "bar 4 #2 buy 1 @ 22 cross above long",
            "bar 5 #1 sell 1 @ 11 cross below sell",
            "bar 6 #2 sell 1 @ 19 cross below sell"}, objects.Trade.Fills)
        ' Each order is one unit, not Param3: series #1 lost 1, series #2 lost 3.
        Assert.Equal(-4.0, objects.ItSelf.Plot(1))
    End Sub

    <Fact>
    Public Sub NoSystemsStillPlotsEquity()
        Dim objects = Run("0", New Double()() {New Double() {10}, New Double() {12}, New Double() {14}})
        Assert.Empty(objects.Trade.Fills)
        Assert.Equal(0.0, objects.ItSelf.Plot(1))
    End Sub
End Class
