Imports ChartFX.WinForms
Imports pmCharts.pmChart
Imports pmChartData
Imports pmDataSetProviders

''' <summary>
''' Builds the results DataSet that a test draws from, with the tables of a run, and draws a
''' chart from it the way a caller does.
''' </summary>
Friend Class TestResults

    Public ReadOnly Data As New DataSet()

    Public Sub New(Optional ByVal capital As Integer = 100000)
        AddTable("Info", "Name Value").Rows.Add("INITIALCAPITAL", CStr(capital))
        Data.Tables("Info").Rows.Add("CURRENCYSYMBOL", "$")
        AddTable("Trades", "TradeNumber InstrumentID Type TradeDate TradeTime Profit PctProfit Efficiency EntryEfficiency ExitEfficiency Runup RunupPct Drawdown DrawdownPct")
        AddTable("Equity", "RowID EquityDate Equity CashOnHand EqOpenNet EqOpenLong EqOpenShort EqOpenGross")
        AddTable("Instruments", "InstrumentID Symbol")
        AddTable("InstrumentEquity", "InstrumentID RowID Equity")
        AddTable("SystemGroups", "SystemGroupID SGName")
        AddTable("GroupEquity", "SystemGroupID RowID Equity")
    End Sub

    'Columns are typed by name: IDs and numbers Integer, dates Date, names String, the rest Double
    Private Function AddTable(ByVal name As String, ByVal columns As String) As DataTable
        Dim tDT As DataTable = Data.Tables.Add(name)
        For Each tCol As String In columns.Split(" "c)
            Dim tType As Type = GetType(Double)
            If tCol.EndsWith("ID") OrElse tCol = "TradeNumber" Then tType = GetType(Integer)
            If tCol.EndsWith("Date") OrElse tCol = "TradeTime" Then tType = GetType(Date)
            If {"Name", "Value", "Type", "Symbol", "SGName"}.Contains(tCol) Then tType = GetType(String)
            tDT.Columns.Add(tCol, tType)
        Next
        Return tDT
    End Function

    'One bar a value, on the given dates
    Public Function Bars(ByVal dates() As Date, ByVal equity() As Double) As TestResults
        For i As Integer = 0 To dates.Length - 1
            Bar(dates(i), equity(i))
        Next
        Return Me
    End Function

    'One bar a value, on the last day of each month from January 2024
    Public Function MonthBars(ByVal ParamArray equity() As Double) As TestResults
        Return Bars(equity.Select(Function(e, i) New Date(2024, 1, 1).AddMonths(i + 1).AddDays(-1)).ToArray(), equity)
    End Function

    Public Function Bar(ByVal barDate As Date, ByVal equity As Double, Optional ByVal cash As Double = 0,
                        Optional ByVal openLong As Double = 0, Optional ByVal openShort As Double = 0) As TestResults
        Dim tDT As DataTable = Data.Tables("Equity")
        tDT.Rows.Add(tDT.Rows.Count, barDate, equity, cash, openLong + openShort, openLong, openShort, openLong - openShort)
        Return Me
    End Function

    'A trade row; the named fields after the date come as name, value pairs
    Public Function Trade(ByVal number As Integer, ByVal type As String, ByVal tradeDate As Date, ByVal ParamArray fields() As Object) As TestResults
        Dim tRow As DataRow = Data.Tables("Trades").NewRow
        tRow("TradeNumber") = number
        tRow("InstrumentID") = 1
        tRow("Type") = type
        tRow("TradeDate") = tradeDate.Date
        tRow("TradeTime") = New Date(1899, 12, 30).Add(tradeDate.TimeOfDay)
        For i As Integer = 0 To fields.Length - 1 Step 2
            tRow(CStr(fields(i))) = fields(i + 1)
        Next
        Data.Tables("Trades").Rows.Add(tRow)
        Return Me
    End Function

    'An instrument or system group ("Group") with its equity by bar
    Public Function Line(ByVal kind As String, ByVal id As Integer, ByVal name As String, ByVal ParamArray equity() As Double) As TestResults
        If kind = "Instrument" Then Data.Tables("Instruments").Rows.Add(id, name) Else Data.Tables("SystemGroups").Rows.Add(id, name)
        For i As Integer = 0 To equity.Length - 1
            Data.Tables(kind & "Equity").Rows.Add(id, i, equity(i))
        Next
        Return Me
    End Function

    Public Function Analysis() As dspAnalysis
        Return New dspAnalysis(Data)
    End Function

    'Draws chartType through ChartBuilder.DrawChart, which hands the type back changed on failure
    Public Function Draw(ByRef chartType As pexChartType, Optional ByVal symbols() As Integer = Nothing) As Chart
        Dim tChart As New Chart
        Dim tBuilder As New ChartBuilder(tChart, Analysis())
        tBuilder.DisplaySymbols = symbols
        tBuilder.DrawChart(chartType)
        Return tChart
    End Function

    'The values of one series column of the chart, rounded so that worked-out values compare
    Public Shared Function Values(ByVal chartObj As Chart, ByVal column As String) As Double()
        Return chartObj.DataSource.Rows.Cast(Of DataRow).Select(Function(r) Math.Round(CDbl(r(column)), 9)).ToArray()
    End Function

    Public Shared Function Round(ByVal ParamArray values() As Double) As Double()
        Return values.Select(Function(v) Math.Round(v, 9)).ToArray()
    End Function

End Class
