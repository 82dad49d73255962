' Plain stand-in for the charting host's COM types, which no registry serves: not the host program.
' It holds the closes of data series #1, #2, ... bar by bar and computes the nested indicators,
' market fills and equity from them. Only the members that MainIDL calls, plus what a host needs
' to hand bars in and read results out. The host's interfaces are plain classes here.

Public Interface IIDLIndicator
    Function IDLCallEx(ByVal NTIndicatorObjects As NTIndicatorObjects) As Double
End Interface

Public Class NTIndicatorObjects
    Public Param1 As IParamObj
    Public Param2 As IParamObj
    Public Param3 As IParamObj
    Public ItSelf As New IItselfObj(Me)
    Public Trade As New ITradeObj(Me)
    Public NTLib As New INTLibObj
    Public DataSeries As New IDataSeriesObj
    ' One array of closes a bar, one entry a data series; the last bar is the current one.
    Public Bars As New List(Of Double())

    Public Sub New(ByVal p1 As String, ByVal p2 As String, ByVal p3 As String)
        Param1 = New IParamObj(p1)
        Param2 = New IParamObj(p2)
        Param3 = New IParamObj(p3)
    End Sub

    Public ReadOnly Property CurrentBar() As Integer
        Get
            Return Bars.Count - 1
        End Get
    End Property

    Public Function Close(ByVal series As Integer, ByVal bar As Integer) As Double
        Return Bars(bar)(series - 1)
    End Function
End Class

Public Class IParamObj
    Public Str As String

    Public Sub New(ByVal value As String)
        Str = value
    End Sub

    Public ReadOnly Property Int() As Integer
        Get
            Return CInt(Str)
        End Get
    End Property
End Class

Public Class INTLibObj
End Class

Public Class IDataSeriesObj
End Class

Public Class IItselfObj
    Private host As NTIndicatorObjects
    Private byID As New Dictionary(Of Integer, INestedIndicatorObj)
    Private plots As New Dictionary(Of Integer, Double)
    Friend ByName As New Dictionary(Of String, INestedIndicatorObj)

    Public Sub New(ByVal host As NTIndicatorObjects)
        Me.host = host
    End Sub

    Public Function UpdateIndicatorEx(ByVal ID As Integer) As INestedIndicatorObj
        Dim found As INestedIndicatorObj = Nothing
        byID.TryGetValue(ID, found)
        Return found
    End Function

    Public Function MakeIndicatorEx(ByVal name As String, ByVal ID As Integer, ByVal type As String, ByVal links() As String, ByVal params() As String) As INestedIndicatorObj
        Dim made As New INestedIndicatorObj(host, type, links, params)
        byID(ID) = made
        ByName(name) = made
        Return made
    End Function

    Public Property Plot(ByVal n As Integer) As Double
        Get
            Return plots(n)
        End Get
        Set(ByVal value As Double)
            plots(n) = value
        End Set
    End Property
End Class

Public Class INestedIndicatorObj
    Private host As NTIndicatorObjects
    Private type As String
    Private links() As String
    Private params() As String

    Public Sub New(ByVal host As NTIndicatorObjects, ByVal type As String, ByVal links() As String, ByVal params() As String)
        Me.host = host
        Me.type = type
        Me.links = links
        Me.params = params
    End Sub

    Public ReadOnly Property Value(ByVal barsAgo As Integer) As Double
        Get
            Return ValueAt(host.CurrentBar - barsAgo)
        End Get
    End Property

    Private Function ValueAt(ByVal bar As Integer) As Double
        If type = "average" Then
            ' Simple moving average of series #n over the period, or over the bars there are.
            Dim series As Integer = CInt(links(0).Substring(1))
            Dim first As Integer = Math.Max(0, bar - CInt(params(0)) + 1)
            Dim sum As Double = 0
            For b As Integer = first To bar
                sum += host.Close(series, b)
            Next
            Return sum / (bar - first + 1)
        End If
        ' "xabove" or "xbelow": 1 where links(0) is above (below) links(1) and was not the bar before.
        If IsCrossed(bar) AndAlso Not (bar > 0 AndAlso IsCrossed(bar - 1)) Then Return 1
        Return 0
    End Function

    Private Function IsCrossed(ByVal bar As Integer) As Boolean
        Dim a As Double = host.ItSelf.ByName(links(0)).ValueAt(bar)
        Dim b As Double = host.ItSelf.ByName(links(1)).ValueAt(bar)
        If type = "xabove" Then Return a > b
        Return a < b
    End Function
End Class

Public Class ITradeObj
    Private host As NTIndicatorObjects
    Private cash As Double
    Private positions As New Dictionary(Of Integer, Integer)
    ' Each fill as "bar N #series buy|sell size @ price comment".
    Public Fills As New List(Of String)

    Public Sub New(ByVal host As NTIndicatorObjects)
        Me.host = host
    End Sub

    Public Sub BuyAtMarketEx(ByVal series As Integer, ByVal size As Integer, ByVal comment As String)
        Fill(series, size, "buy", comment)
    End Sub

    Public Sub SellAtMarketEx(ByVal series As Integer, ByVal size As Integer, ByVal comment As String)
        Fill(series, -size, "sell", comment)
    End Sub

    Private Sub Fill(ByVal series As Integer, ByVal size As Integer, ByVal side As String, ByVal comment As String)
        Dim price As Double = host.Close(series, host.CurrentBar)
        Dim held As Integer = 0
        positions.TryGetValue(series, held)
        positions(series) = held + size
        cash -= size * price
        Fills.Add(String.Format("bar {0} #{1} {2} {3} @ {4} {5}", host.CurrentBar, series, side, Math.Abs(size), price, comment))
    End Sub

    Public ReadOnly Property CurrentEquity() As Double
        Get
            Dim equity As Double = cash
            For Each held As KeyValuePair(Of Integer, Integer) In positions
                equity += held.Value * host.Close(held.Key, host.CurrentBar)
            Next
            Return equity
        End Get
    End Property
End Class
