' Stand-in of the trading front end's event interface (the host that loads the connector can't be
' had): INTOECEvent holds the members the connector calls, and NTOECEventClass writes one line per
' event, its name and then its arguments, to a shared writer.
Imports System.IO
Imports System.Globalization

Public Interface INTOECEvent
    Sub OnError(ByVal ErrorCode As Integer, ByVal ErrorMsg As String)
    Sub OnStatusUpdate(ByVal Status As Integer)
    Sub OnSpecUpdate(ByVal Symbol As String, ByVal ContractSize As Double, ByVal Month As Integer, ByVal Year As Integer, ByVal PriceMultiplier As Double, ByVal TickSize As Double, ByVal Exchange As String, ByVal Name As String)
    Sub OnPriceUpdate(ByVal Symbol As String, ByVal AskPrice As Double, ByVal AskVol As Integer, ByVal BidPrice As Double, ByVal BidVol As Integer, ByVal LastTime As Double, ByVal LastPrice As Double, ByVal LastVol As Integer, ByVal OpenPrice As Double, ByVal HighPrice As Double, ByVal LowPrice As Double, ByVal TotalVol As Integer, ByVal OpenInterest As Integer, ByVal Settlement As Double)
    Sub OnStreamUpdate(ByVal Symbol As String, ByVal Time As Double, ByVal Price As Double, ByVal Volume As Integer, ByVal TickType As Integer)
    Sub OnDepthUpdate(ByVal Symbol As String, ByVal AskPrice() As Double, ByVal AskSize() As Integer, ByVal BidPrice() As Double, ByVal BidSize() As Integer)
    Sub OnPositionStatusUpdate(ByVal Account As String, ByVal Symbol As String, ByVal Price As Double, ByVal Volume As Integer)
    Sub OnOrderIDAssigned(ByVal OldOrderID As Integer, ByVal NewOrderID As Integer)
    Sub OnOrderStatusUpdate(ByVal OrderID As Integer, ByVal Account As String, ByVal Symbol As String, ByVal OrderSide As Integer, ByVal OrderMod As Integer, ByVal Quantity As Integer, ByVal Price As Double, ByVal OrderTIF As Integer, ByVal OrderState As Integer, ByVal FilledSize As Integer, ByVal AvgPrice As Double)
    Sub OnDailyDataUpdate(ByVal Symbol As String, ByVal Time() As Double, ByVal OpenPrice() As Double, ByVal HighPrice() As Double, ByVal LowPrice() As Double, ByVal ClosePrice() As Double, ByVal Volume() As Integer, ByVal OpenInterest() As Integer, ByVal Count As Integer)
    Sub OnMinuteDataUpdate(ByVal Symbol As String, ByVal Time() As Double, ByVal OpenPrice() As Double, ByVal HighPrice() As Double, ByVal LowPrice() As Double, ByVal ClosePrice() As Double, ByVal Volume() As Integer, ByVal Count As Integer)
    Sub OnTickDataUpdate(ByVal Symbol As String, ByVal Time() As Double, ByVal Price() As Double, ByVal Volume() As Integer, ByVal TickType() As Integer, ByVal Count As Integer)
End Interface

Public Class NTOECEventClass
    Implements INTOECEvent

    ''' <summary>
    ''' Where every event line goes; the console unless set otherwise.
    ''' </summary>
    Public Shared Writer As TextWriter = Console.Out

    ''' <summary>
    ''' A value as the host shows it: strings in quotes, arrays element by element, a two-dimensional
    ''' array row by row.
    ''' </summary>
    Public Shared Function Format(ByVal Value As Object) As String
        If Value Is Nothing Then Return "Nothing"
        If TypeOf Value Is String Then Return """" & CStr(Value) & """"
        Dim arr = TryCast(Value, Array)
        If arr Is Nothing Then Return Convert.ToString(Value, CultureInfo.InvariantCulture)
        If arr.Rank = 2 Then
            Return String.Join(" ", Enumerable.Range(0, arr.GetLength(0)).Select(Function(r) "[" & String.Join(" ", Enumerable.Range(0, arr.GetLength(1)).Select(Function(c) Format(arr.GetValue(r, c)))) & "]"))
        End If
        Return "[" & String.Join(" ", arr.Cast(Of Object)().Select(Function(x) Format(x))) & "]"
    End Function

    Private Shared Sub Write(ByVal Name As String, ByVal ParamArray Args() As Object)
        Dim line = Name & " " & String.Join(" ", Args.Select(Function(a) Format(a)))
        SyncLock GetType(NTOECEventClass)
            Writer.WriteLine(line)
        End SyncLock
    End Sub

    Public Sub OnError(ByVal ErrorCode As Integer, ByVal ErrorMsg As String) Implements INTOECEvent.OnError
        Write("OnError", ErrorCode, ErrorMsg)
    End Sub

    Public Sub OnStatusUpdate(ByVal Status As Integer) Implements INTOECEvent.OnStatusUpdate
        Write("OnStatusUpdate", Status)
    End Sub

    Public Sub OnSpecUpdate(ByVal Symbol As String, ByVal ContractSize As Double, ByVal Month As Integer, ByVal Year As Integer, ByVal PriceMultiplier As Double, ByVal TickSize As Double, ByVal Exchange As String, ByVal Name As String) Implements INTOECEvent.OnSpecUpdate
        Write("OnSpecUpdate", Symbol, ContractSize, Month, Year, PriceMultiplier, TickSize, Exchange, Name)
    End Sub

    Public Sub OnPriceUpdate(ByVal Symbol As String, ByVal AskPrice As Double, ByVal AskVol As Integer, ByVal BidPrice As Double, ByVal BidVol As Integer, ByVal LastTime As Double, ByVal LastPrice As Double, ByVal LastVol As Integer, ByVal OpenPrice As Double, ByVal HighPrice As Double, ByVal LowPrice As Double, ByVal TotalVol As Integer, ByVal OpenInterest As Integer, ByVal Settlement As Double) Implements INTOECEvent.OnPriceUpdate
        Write("OnPriceUpdate", Symbol, AskPrice, AskVol, BidPrice, BidVol, LastTime, LastPrice, LastVol, OpenPrice, HighPrice, LowPrice, TotalVol, OpenInterest, Settlement)
    End Sub

    Public Sub OnStreamUpdate(ByVal Symbol As String, ByVal Time As Double, ByVal Price As Double, ByVal Volume As Integer, ByVal TickType As Integer) Implements INTOECEvent.OnStreamUpdate
        Write("OnStreamUpdate", Symbol, Time, Price, Volume, TickType)
    End Sub

    Public Sub OnDepthUpdate(ByVal Symbol As String, ByVal AskPrice() As Double, ByVal AskSize() As Integer, ByVal BidPrice() As Double, ByVal BidSize() As Integer) Implements INTOECEvent.OnDepthUpdate
        Write("OnDepthUpdate", Symbol, AskPrice, AskSize, BidPrice, BidSize)
    End Sub

    Public Sub OnPositionStatusUpdate(ByVal Account As String, ByVal Symbol As String, ByVal Price As Double, ByVal Volume As Integer) Implements INTOECEvent.OnPositionStatusUpdate
        Write("OnPositionStatusUpdate", Account, Symbol, Price, Volume)
    End Sub

    Public Sub OnOrderIDAssigned(ByVal OldOrderID As Integer, ByVal NewOrderID As Integer) Implements INTOECEvent.OnOrderIDAssigned
        Write("OnOrderIDAssigned", OldOrderID, NewOrderID)
    End Sub

    Public Sub OnOrderStatusUpdate(ByVal OrderID As Integer, ByVal Account As String, ByVal Symbol As String, ByVal OrderSide As Integer, ByVal OrderMod As Integer, ByVal Quantity As Integer, ByVal Price As Double, ByVal OrderTIF As Integer, ByVal OrderState As Integer, ByVal FilledSize As Integer, ByVal AvgPrice As Double) Implements INTOECEvent.OnOrderStatusUpdate
        Write("OnOrderStatusUpdate", OrderID, Account, Symbol, OrderSide, OrderMod, Quantity, Price, OrderTIF, OrderState, FilledSize, AvgPrice)
    End Sub

    Public Sub OnDailyDataUpdate(ByVal Symbol As String, ByVal Time() As Double, ByVal OpenPrice() As Double, ByVal HighPrice() As Double, ByVal LowPrice() As Double, ByVal ClosePrice() As Double, ByVal Volume() As Integer, ByVal OpenInterest() As Integer, ByVal Count As Integer) Implements INTOECEvent.OnDailyDataUpdate
        Write("OnDailyDataUpdate", Symbol, Time, OpenPrice, HighPrice, LowPrice, ClosePrice, Volume, OpenInterest, Count)
    End Sub

    Public Sub OnMinuteDataUpdate(ByVal Symbol As String, ByVal Time() As Double, ByVal OpenPrice() As Double, ByVal HighPrice() As Double, ByVal LowPrice() As Double, ByVal ClosePrice() As Double, ByVal Volume() As Integer, ByVal Count As Integer) Implements INTOECEvent.OnMinuteDataUpdate
        Write("OnMinuteDataUpdate", Symbol, Time, OpenPrice, HighPrice, LowPrice, ClosePrice, Volume, Count)
    End Sub

    Public Sub OnTickDataUpdate(ByVal Symbol As String, ByVal Time() As Double, ByVal Price() As Double, ByVal Volume() As Integer, ByVal TickType() As Integer, ByVal Count As Integer) Implements INTOECEvent.OnTickDataUpdate
        Write("OnTickDataUpdate", Symbol, Time, Price, Volume, TickType, Count)
    End Sub
End Class
