' Runs a moving-average crossover strategy on each of the first p3.Int data series and plots the
' resulting equity. For each series it builds two averages, with lengths from p1 and p2, and two
' crossover indicators that compare the first average against the second. A positive crossover
' value sends a one-unit market buy or sell for that series. Nested indicators are looked up by
' numeric ID on every call and created only when the lookup returns Nothing, so the IDs must stay
' the same from call to call.
Imports NeoTicker
<ComClass(), System.Runtime.InteropServices.ComVisible(True)> _
Public Class MainIDL
    Implements IIDLIndicator
    Public Function IDLCallEx(ByVal NTIndicatorObjects As NeoTicker.NTIndicatorObjects) As Double Implements NeoTicker.IIDLIndicator.IDLCallEx
        Dim FuncRet As Double = 0
        Dim p1 As IParamObj
        Dim p2 As IParamObj
        Dim p3 As IParamObj

        Dim it As IItselfObj
        Dim t As ITradeObj
        Dim [lib] As INTLibObj
        Dim ds As IDataSeriesObj
        With NTIndicatorObjects
            p1 = .Param1
            p2 = .Param2
            p3 = .Param3

            it = .ItSelf
            t = .Trade
            [lib] = .NTLib
            ds = .DataSeries
        End With
        ' --------------------------- main IDL code here --------------------------------------
        Dim seriesRef As String
        Dim FMAID As String
        Dim ID As Integer

        Dim FMA As INestedIndicatorObj
        Dim SMA As INestedIndicatorObj
        Dim XUP As INestedIndicatorObj
        Dim XDOWN As INestedIndicatorObj

        Dim i As Integer
        For i = 1 To p3.Int
            seriesRef = "#" & i
            ' The concatenated string becomes an Integer, so series 2 uses IDs 21 to 24 and series
            ' 12 uses 121 to 124.
            ID = i & "1"
            FMAID = "myfma" & i
            FMA = it.UpdateIndicatorEx(ID)
            If IsNothing(FMA) Then
                FMA = it.MakeIndicatorEx(FMAID, ID, "average", New String() {seriesRef}, New String() {p1.Str})
            End If

            ID = i & "2"
            Dim SMAID As String = "mysma" & i
            SMA = it.UpdateIndicatorEx(ID)
            If IsNothing(SMA) Then
                SMA = it.MakeIndicatorEx(SMAID, ID, "average", New String() {seriesRef}, New String() {p2.Str})
            End If

            ID = i & "3"
            Dim XUPID As String = "xup" & i
            XUP = it.UpdateIndicatorEx(ID)
            If IsNothing(XUP) Then
                ' The crossover refers to both averages by name, so FMAID and SMAID must match the
                ' names given when those averages were made above.
                XUP = it.MakeIndicatorEx(XUPID, ID, "xabove", New String() {FMAID, SMAID}, New String() {""})
            End If

            ID = i & "4"
            Dim XDOWNID As String = "xdown" & i
            XDOWN = it.UpdateIndicatorEx(ID)
            If IsNothing(XDOWN) Then
                XDOWN = it.MakeIndicatorEx(XDOWNID, ID, "xbelow", New String() {FMAID, SMAID}, New String() {""})
            End If
            If XUP.Value(0) > 0 Then
                ' Here i serves as the series number for the order.
                t.BuyAtMarketEx(i, 1, "cross above long")
            End If
            If XDOWN.Value(0) > 0 Then
                t.SellAtMarketEx(i, 1, "cross below sell")
            End If
        Next
        ' Equity is plotted after the loop, so it reflects the orders from every series.
        it.Plot(1) = t.CurrentEquity
        ' ---------------------------------------------------------------------------------------
        Return FuncRet
    End Function
End Class
