Imports ChartFX.WinForms
Imports pmCharts.pmChart
Imports pmChartData
Imports Xunit

''' <summary>
''' One test a job: a caller's ChartBuilder draws the job's chart type from results the test
''' builds, and the chart is checked against values worked out by hand.
''' </summary>
Public Class ChartJobTests

    ''' <summary>
    ''' This is the value the tests expect in a marker column's cell where that series has no point.
    ''' </summary>
    Private Const NoMarker As Double = 1.0E+108

    ''' <summary>
    ''' Expected series pass through TestResults.Round before the exact array comparison, so
    ''' computed values like 4020 / 100980 can be written as plain expressions.
    ''' </summary>
    Private Shared Function V(ByVal ParamArray values() As Double) As Double()
        Return TestResults.Round(values)
    End Function

    ''' <summary>
    ''' Both axis ends are compared to 9 decimal places.
    ''' </summary>
    Private Shared Sub AssertRange(ByVal chartObj As Chart, ByVal minY As Double, ByVal maxY As Double)
        Assert.Equal(minY, chartObj.AxisYMin, 9)
        Assert.Equal(maxY, chartObj.AxisYMax, 9)
    End Sub

    <Fact>
    Public Sub GetChartTypes_ListsEachDrawnTypeWithItsTitle()
        ' The list does not depend on the results, so a builder over empty results is enough.
        Dim tTypes As DataTable = New ChartBuilder(New Chart, New TestResults().Analysis()).GetChartTypes().Tables(0)
        Dim tTitles As Dictionary(Of pexChartType, String) = tTypes.Rows.Cast(Of DataRow).ToDictionary(
            Function(r) CType(r("ChartType"), pexChartType), Function(r) CStr(r("ChartTitle")))
        ' The 47 enum members less pexNotDefined give 46 entries.
        Assert.Equal(46, tTitles.Count)
        Assert.False(tTitles.ContainsKey(pexChartType.pexNotDefined))
        Assert.Equal("Equity Curve", tTitles(pexChartType.pexEquityCurve))
        ' The listed title lacks the " $" that the drawn chart's title carries.
        Assert.Equal("Maximum Adverse Excursion", tTitles(pexChartType.pexExcAdverseDollar))
    End Sub

    <Fact>
    Public Sub DrawChart_SymbolChartWithoutSymbols_ComesBackNotDefinedAndEmptiesTheChart()
        Dim tChart As New Chart
        ' One builder and one chart draw twice, so the symbol charts must also clear the title the
        ' equity curve left behind.
        Dim tBuilder As New ChartBuilder(tChart, New TestResults().MonthBars(101000).Analysis())
        tBuilder.DrawChart(pexChartType.pexEquityCurve)
        Assert.Equal("Equity Curve", tChart.Title)

        For Each tSymbolChart As pexChartType In {pexChartType.pexSymbolEquity, pexChartType.pexSymbolTotalPnL}
            ' DisplaySymbols is never set here, so each symbol chart is expected to rewrite the
            ' copied variable to pexNotDefined and leave the chart empty.
            Dim tType As pexChartType = tSymbolChart
            tBuilder.DrawChart(tType)
            Assert.Equal(pexChartType.pexNotDefined, tType)
            Assert.Equal("", tChart.Title)
            Assert.Null(tChart.DataSource)
            ' NaN is the unset range that DisplayChart's reset leaves.
            Assert.True(Double.IsNaN(tChart.AxisYMin))
        Next
    End Sub

    <Fact>
    Public Sub EquityCurve_MarksEntriesWinningAndLosingExitsOnTheirBars()
        ' Trades at intraday times land on the bar of their date. LE on 1/2 marks an open at
        ' 100500 and SE on 1/3 marks one at 101200. LX with +700 marks a win on 1/3, and SX with
        ' -1000 marks a loss on 1/4.
        Dim tChart As Chart = New TestResults().
            Bar(#1/2/2024 4:00:00 PM#, 100500).Bar(#1/3/2024 4:00:00 PM#, 101200).Bar(#1/4/2024 4:00:00 PM#, 100200).
            Trade(1, "LE", #1/2/2024 10:00:00 AM#).Trade(1, "LX", #1/3/2024 3:00:00 PM#, "Profit", 700.0).
            Trade(2, "SE", #1/3/2024 3:30:00 PM#).Trade(2, "SX", #1/4/2024 11:00:00 AM#, "Profit", -1000.0).
            Draw(pexChartType.pexEquityCurve)
        Assert.Equal("Equity Curve", tChart.Title)
        Assert.Equal(V(100500, 101200, 100200), TestResults.Values(tChart, "Close"))
        Assert.Equal(V(100500, 101200, NoMarker), TestResults.Values(tChart, "TradeOpen"))
        Assert.Equal(V(NoMarker, 101200, NoMarker), TestResults.Values(tChart, "TradeCloseWin"))
        Assert.Equal(V(NoMarker, NoMarker, 100200), TestResults.Values(tChart, "TradeCloseLose"))
        'The range reaches down to the initial capital
        AssertRange(tChart, 100000, 101200)
    End Sub

    <Fact>
    Public Sub DistributionTrades_CountsExitProfitPctInHalfPercentBuckets()
        'Range -1.8%..4.7% is 6.5%, so 20 buckets would be 0.325%, rounded to 0.5%
        Dim tChart As Chart = New TestResults().
            Trade(1, "LE", #1/2/2024#, "PctProfit", 0.5).Trade(1, "LX", #1/3/2024#, "PctProfit", 0.047).
            Trade(2, "LX", #1/4/2024#, "PctProfit", -0.018).Trade(3, "SX", #1/5/2024#, "PctProfit", 0.033).
            Draw(pexChartType.pexDistributionTradeProfitPct)
        Assert.Equal("Distribution of Trade Profit %", tChart.Title)
        Dim tCounts As Dictionary(Of String, Double) = tChart.DataSource.Rows.Cast(Of DataRow).ToDictionary(
            Function(r) CStr(r("VRange")), Function(r) CDbl(r("VCount")))
        'Keys -1.5% to 4.5% by 0.5%, and the catch-all above
        Assert.Equal(14, tCounts.Count)
        ' The exits fall like this: -1.8% goes below -1.5%, 3.3% into 3% to 3.5%, and 4.7% above
        ' 4.5%, for three counts in all.
        Assert.Equal(1, tCounts("< -1.5%"))
        Assert.Equal(1, tCounts("3% to 3.5%"))
        Assert.Equal(1, tCounts("> 4.5%"))
        Assert.Equal(3, tCounts.Values.Sum())
        ' No bucket holds more than one trade, so the Y axis runs from 0 to 1.
        AssertRange(tChart, 0, 1)
    End Sub

    <Fact>
    Public Sub SymbolTotalPnL_ShowsTheLastEquityOfEachSelectedSymbolInInstrumentOrder()
        ' The equity is flat, so only the instrument lines matter. The last values are ES 500, GC
        ' 900 and CL -300. The selection {3, 1} is expected back in Instruments order, ES before
        ' CL.
        Dim tChart As Chart = New TestResults().MonthBars(100000, 100000).
            Line("Instrument", 1, "ES", 200, 500).Line("Instrument", 2, "GC", 100, 900).Line("Instrument", 3, "CL", -100, -300).
            Draw(pexChartType.pexSymbolTotalPnL, {3, 1})
        Assert.Equal("Total P&L by Symbol", tChart.Title)
        Assert.Equal({"ES", "CL"}, tChart.DataSource.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Symbol"))))
        Assert.Equal(V(500, -300), TestResults.Values(tChart, "PNL"))
        ' The range spans only the selected symbols, so GC's 900 is outside it.
        AssertRange(tChart, -300, 500)
    End Sub

    <Fact>
    Public Sub GroupEquity_DrawsOneLegendedLinePerSystemGroup()
        ' Groups 7 and 9 become columns e7 and e9, keyed by system group ID. The range covers both
        ' lines: -50 from Counter and 400 from Trend.
        Dim tChart As Chart = New TestResults().MonthBars(100000, 100000).
            Line("Group", 7, "Trend", 100, 400).Line("Group", 9, "Counter", -50, 0).
            Draw(pexChartType.pexGroupEquity)
        Assert.Equal("Cumulative P&L by System Group", tChart.Title)
        Assert.Equal("Trend", tChart.Legends("e7"))
        Assert.Equal("Counter", tChart.Legends("e9"))
        Assert.Equal(V(100, 400), TestResults.Values(tChart, "e7"))
        Assert.Equal(V(-50, 0), TestResults.Values(tChart, "e9"))
        AssertRange(tChart, -50, 400)
    End Sub

    <Fact>
    Public Sub SymbolEquity_DrawsALineForEachSelectedSymbol()
        ' The single selected symbol, ID 2, lands in column e0, so symbol columns are expected to
        ' be numbered by selection position rather than by ID.
        Dim tChart As Chart = New TestResults().MonthBars(100000, 100000).
            Line("Instrument", 1, "ES", 200, 500).Line("Instrument", 2, "GC", 100, 900).
            Draw(pexChartType.pexSymbolEquity, {2})
        Assert.Equal("Cumulative P&L by Symbol", tChart.Title)
        Assert.Equal("GC", Assert.Single(tChart.Legends).Value)
        Assert.Equal(V(100, 900), TestResults.Values(tChart, "e0"))
        AssertRange(tChart, 100, 900)
    End Sub

    <Fact>
    Public Sub CumulativeEquity_AddsEachExitInDateOrderAndMarksNewPeaks()
        ' The exits are given out of date order and summed by date from 100000. The 1/2 exit gives
        ' 103000, the 1/4 exit 102000 and the 1/5 exit 102500. The SE row's 9999 is not an exit
        ' and is left out. Only 103000 is a new peak.
        Dim tChart As Chart = New TestResults().
            Trade(3, "LX", #1/5/2024#, "Profit", 500.0).Trade(1, "LX", #1/2/2024#, "Profit", 3000.0).
            Trade(2, "SE", #1/3/2024#, "Profit", 9999.0).Trade(2, "SX", #1/4/2024#, "Profit", -1000.0).
            Draw(pexChartType.pexCumulativeEquity)
        Assert.Equal("Realized Equity", tChart.Title)
        Assert.Equal(V(103000, 102000, 102500), TestResults.Values(tChart, "Equity"))
        Assert.Equal(V(103000, NoMarker, NoMarker), TestResults.Values(tChart, "Equity Peak"))
        AssertRange(tChart, 100000, 103000)
    End Sub

    <Fact>
    Public Sub Excursion_PutsWinnersAndLosersWithTheirDrawdownByTradeNumber()
        ' Each trade sits on the row of its trade number. The loss of -250 and the drawdown of
        ' -300 are expected as positive heights.
        Dim tChart As Chart = New TestResults().
            Trade(1, "LX", #1/2/2024#, "Profit", 400.0, "Drawdown", 100.0).
            Trade(2, "SX", #1/3/2024#, "Profit", -250.0, "Drawdown", -300.0).
            Draw(pexChartType.pexExcAdverseDollar)
        Assert.Equal("Maximum Adverse Excursion $", tChart.Title)
        'Row 0 stands for trade number 0, which has no trade
        Assert.Equal(V(NoMarker, 400, NoMarker), TestResults.Values(tChart, "Profit"))
        Assert.Equal(V(NoMarker, NoMarker, 250), TestResults.Values(tChart, "Loss"))
        Assert.Equal(V(NoMarker, 100, 300), TestResults.Values(tChart, "RU/DD"))
        ' The range spans the profit and loss points, 250 to 400, while the RU/DD value of 100
        ' falls below it.
        AssertRange(tChart, 250, 400)
    End Sub

    <Fact>
    Public Sub MonthlyDrawDownBar_ShowsEachMonthsReturnBesideItsDrawdown()
        ' The month returns are 102000/100000 = +2%, 100980/102000 = -1%, and 105000/100980 =
        ' 4020/100980. Only the second month falls below the 102000 high, by 1020/102000 = 1%,
        ' which is shown as negative.
        Dim tChart As Chart = New TestResults().MonthBars(102000, 100980, 105000).Draw(pexChartType.pexMonthlyReturnDrawDownBar)
        Assert.Equal("Monthly Return and Drawdown %", tChart.Title)
        Assert.Equal(V(0.02, -0.01, 4020 / 100980), TestResults.Values(tChart, "Return"))
        Assert.Equal(V(0, -0.01, 0), TestResults.Values(tChart, "Drawdown"))
        AssertRange(tChart, -0.01, 4020 / 100980)
    End Sub

    <Fact>
    Public Sub CumulativePct_MeasuresEachDayAgainstInitialCapital()
        ' Each day is measured from the 100000 initial capital: the second day is 101500/100000 -
        ' 1 = 1.5%, not its change from the day before.
        Dim tChart As Chart = New TestResults().Bar(#1/2/2024#, 102000).Bar(#1/3/2024#, 101500).Draw(pexChartType.pexCumulativePct)
        Assert.Equal("Cumulative Return %", tChart.Title)
        Assert.Equal(V(0.02, 0.015), TestResults.Values(tChart, "%"))
        AssertRange(tChart, 0.015, 0.02)
    End Sub

    <Fact>
    Public Sub PortProfitChart_ShowsTheSymbolsThatMadeTheProfit()
        Dim tChart As Chart = New TestResults().Line("Instrument", 1, "ES").Line("Instrument", 2, "GC").
            Trade(1, "LX", #1/2/2024#, "Profit", 3000.0).Trade(2, "LX", #1/3/2024#, "Profit", -1000.0, "InstrumentID", 2).
            Draw(pexChartType.pexPortfolioProfitBarChart)
        Assert.Equal("Profit Contribution by Symbol ($)", tChart.Title)
        Assert.Equal("ES", CStr(Assert.Single(tChart.DataSource.Rows.Cast(Of DataRow))("Label")))
        Assert.Equal(V(3000), TestResults.Values(tChart, "Value"))
    End Sub

    <Fact>
    Public Sub UnderwaterCurve_ShowsTheFallBelowThePeakAndMarksNewPeaks()
        Dim tChart As Chart = New TestResults().MonthBars(105000, 103000, 107000).Draw(pexChartType.pexUnderwaterEquityMonthly)
        Assert.Equal("Underwater Equity, Monthly", tChart.Title)
        'New peak markers stand at a tenth of the last gain to a peak, 2000 on 105000
        Dim tMarker As Double = 2000 / 105000 / 10
        Assert.Equal(V(0, -2000 / 105000, 0), TestResults.Values(tChart, "Underwater %"))
        Assert.Equal(V(tMarker, 0, tMarker), TestResults.Values(tChart, "New Peak"))
        AssertRange(tChart, -2000 / 105000, tMarker)
        'Equity that never regains initial capital has no markers, and the axis tops out at 0
        AssertRange(New TestResults().MonthBars(99000, 98000).Draw(pexChartType.pexUnderwaterEquityMonthly), -0.02, 0)
    End Sub

    <Fact>
    Public Sub Rolling12MonthReturn_CompoundsTheTwelveMonthsEndingAtEachMonth()
        ' The thirteen month-end values start at 110000, 10% above initial capital, and rise 1% a
        ' month. The first 12-month window ends in December and compounds 1.1 × 1.01^11. The
        ' second ends in January with twelve 1% months.
        Dim tEquity As New List(Of Double) From {110000}
        For i As Integer = 1 To 12
            tEquity.Add(tEquity.Last() * 1.01)
        Next
        Dim tChart As Chart = New TestResults().MonthBars(tEquity.ToArray()).Draw(pexChartType.pexRolling12MonthReturn)
        Assert.Equal("12 Month Rolling Return", tChart.Title)
        Assert.Equal(V(1.1 * 1.01 ^ 11 - 1, 1.01 ^ 12 - 1), TestResults.Values(tChart, "RollingReturnPct"))
        Assert.Equal({#12/31/2024#, #1/31/2025#}, tChart.DataSource.Rows.Cast(Of DataRow).Select(Function(r) CDate(r("Date"))))
    End Sub

    <Fact>
    Public Sub Rolling12MonthSharpe_IsTheAnnualizedMeanOverDeviationOfTwelveMonths()
        Dim tEquity As New List(Of Double)
        Dim tRunning As Double = 100000
        ' Twelve months alternating +2% and -1% make exactly one 12-month window, so there is a
        ' single Sharpe value.
        For i As Integer = 1 To 12
            tRunning *= If(i Mod 2 = 1, 1.02, 0.99)
            tEquity.Add(tRunning)
        Next
        Dim tChart As Chart = New TestResults().MonthBars(tEquity.ToArray()).Draw(pexChartType.pexRolling12MonthSharpe)
        Assert.Equal("12 Month Rolling Sharpe Ratio", tChart.Title)
        'Mean 0.5%, each month 1.5% from it
        Assert.Equal(V(0.005 / Math.Sqrt(12 * 0.015 ^ 2 / 11) * Math.Sqrt(12)), TestResults.Values(tChart, "RollingSharpeRatio"))
    End Sub

    <Fact>
    Public Sub MonthlyPctReturn_ShowsEachMonthsReturn()
        ' The months are the same as in the drawdown bar test: +2%, -1% and 4020/100980.
        Dim tChart As Chart = New TestResults().MonthBars(102000, 100980, 105000).Draw(pexChartType.pexMonthlyPctReturn)
        Assert.Equal("Monthly Return %", tChart.Title)
        Assert.Equal(V(0.02, -0.01, 4020 / 100980), TestResults.Values(tChart, "%"))
        AssertRange(tChart, -0.01, 4020 / 100980)
    End Sub

    <Fact>
    Public Sub VAMIandMonthlyDrawDown_CompoundsEachMonthsOwnReturnBesideItsDrawdown()
        ' VAMI starts at 1000 on the month end before the first bar. It becomes 1020 at +2%, then
        ' 1020 × 0.99 = 1009.8. The date 2/29 appears because 2024 is a leap year.
        Dim tChart As Chart = New TestResults().MonthBars(102000, 100980).Draw(pexChartType.pexVAMIandMonthlyDraw)
        Assert.Equal("VAMI and Monthly Drawdown", tChart.Title)
        Assert.Equal({#12/31/2023#, #1/31/2024#, #2/29/2024#}, tChart.DataSource.Rows.Cast(Of DataRow).Select(Function(r) CDate(r("Date"))))
        Assert.Equal(V(1000, 1020, 1009.8), TestResults.Values(tChart, "VAMI"))
        Assert.Equal(V(0, 0, -0.01), TestResults.Values(tChart, "Drawdown"))
        AssertRange(tChart, 1000, 1020)
    End Sub

    <Fact>
    Public Sub VAMI_CompoundsEachMonthsOwnReturn()
        ' The compounding is the same as above, without the drawdown series.
        Dim tChart As Chart = New TestResults().MonthBars(102000, 100980).Draw(pexChartType.pexVAMI)
        Assert.Equal("VAMI", tChart.Title)
        Assert.Equal(V(1000, 1020, 1009.8), TestResults.Values(tChart, "VAMI"))
        AssertRange(tChart, 1000, 1020)
    End Sub

    <Fact>
    Public Sub DistributionReturns_CountsAnnualReturnsInOnePercentBuckets()
        'Annual returns +8.5% and -4.5%: a range of 13% gives 1% buckets
        Dim tChart As Chart = New TestResults().Bar(#12/31/2024#, 108500).Bar(#12/31/2025#, 108500 * 0.955).
            Draw(pexChartType.pexHistoAnnualPctReturn)
        Assert.Equal("Annual Return %", tChart.Title)
        Dim tCounts As Dictionary(Of String, Double) = tChart.DataSource.Rows.Cast(Of DataRow).ToDictionary(
            Function(r) CStr(r("limtext")), Function(r) CDbl(r("numpoint")))
        ' The buckets are -4% to 8% in 1% steps, which makes twelve, plus one below and one above:
        ' fourteen rows. -4.5% lands below and +8.5% above.
        Assert.Equal(14, tCounts.Count)
        Assert.Equal(1, tCounts("< -4%"))
        Assert.Equal(1, tCounts("> 8%"))
        Assert.Equal(2, tCounts.Values.Sum())
        AssertRange(tChart, 0, 1)
    End Sub

    <Fact>
    Public Sub CummReturnAndMonthlyReturn_ShareOneWidenedRange()
        ' CummReturn is measured from initial capital: 100980/100000 - 1 = 0.98%. The extremes -1%
        ' and 2% are widened by a tenth to give -0.011 and 0.022.
        Dim tChart As Chart = New TestResults().MonthBars(102000, 100980).Draw(pexChartType.pexCummReturnAndMonthlyReturn)
        Assert.Equal("Cumulative Return and Monthly Return %", tChart.Title)
        Assert.Equal(V(0.02, 0.0098), TestResults.Values(tChart, "CummReturn"))
        Assert.Equal(V(0.02, -0.01), TestResults.Values(tChart, "Return"))
        AssertRange(tChart, -0.011, 0.022)
    End Sub

    <Fact>
    Public Sub CummReturnAndDailyDrawDown_ShowsReturnBesideTheFallFromTheHighWaterMark()
        ' The second day's return is 99000/100000 - 1 = -1% from initial capital. Its drawdown is
        ' measured from the 110000 high: -11000/110000 = -10%.
        Dim tChart As Chart = New TestResults().Bar(#1/2/2024#, 110000).Bar(#1/3/2024#, 99000).Draw(pexChartType.pexCumulativeMonthlyReturn)
        Assert.Equal("Cumulative Return and Daily Drawdown %", tChart.Title)
        Assert.Equal(V(0.1, -0.01), TestResults.Values(tChart, "Return"))
        Assert.Equal(V(0, -0.1), TestResults.Values(tChart, "Drawdown"))
        AssertRange(tChart, -0.1, 0.1)
    End Sub

    <Fact>
    Public Sub UnusedCapital_PlotsCashOnHandAndRepeatsTheLastBar()
        ' The Shared create function is called directly, and its DataSet is checked without
        ' DisplayChart. No chart type in the enum names this chart.
        Dim tDS As DataSet = ChartBuilder.CreateUnusedCapital(New TestResults().
            Bar(#1/2/2024#, 100000, cash:=50000).Bar(#1/3/2024#, 100000, cash:=20000).Analysis())
        Dim tConfig As DataRow = tDS.Tables("Config").Rows(0)
        Assert.Equal("Unused Capital", tConfig("ChartTitle"))
        Assert.Equal({50000.0, 20000.0, 20000.0}, tDS.Tables("UnusedCap").Rows.Cast(Of DataRow).Select(Function(r) CDbl(r(1))))
        Assert.Equal({#1/2/2024#, #1/3/2024#, #1/3/2024#}, tDS.Tables("UnusedCap").Rows.Cast(Of DataRow).Select(Function(r) CDate(r(0))))
        ' The range runs from the lowest to the highest cash on hand, 20000 to 50000.
        Assert.Equal(20000.0, tConfig("MinimumY"))
        Assert.Equal(50000.0, tConfig("MaximumY"))
    End Sub

    <Fact>
    Public Sub TotalEfficiency_ListsEachExitsEfficiencyWithTheMean()
        ' The LE row's 0.9 and the NaN exit are expected to be skipped. The two kept exits are
        ' numbered 1 and 2, and their mean is (0.6 - 0.2) / 2 = 0.2.
        Dim tChart As Chart = New TestResults().Trade(1, "LE", #1/2/2024#, "Efficiency", 0.9).
            Trade(1, "LX", #1/3/2024#, "Efficiency", 0.6).Trade(2, "SX", #1/4/2024#, "Efficiency", -0.2).
            Trade(3, "SX", #1/5/2024#, "Efficiency", Double.NaN).
            Draw(pexChartType.pexTotalEfficiency)
        Assert.Equal("Total Efficiency", tChart.Title)
        Assert.Equal(V(0.6, -0.2), TestResults.Values(tChart, "Eff"))
        Assert.Equal(V(1, 2), TestResults.Values(tChart, "TradeNum"))
        Assert.Equal(0.2, CDbl(tChart.DataSource.DataSet.Tables("Config").Rows(0)("ConstantLine")), 9)
        AssertRange(tChart, -0.2, 0.6)
    End Sub

    <Fact>
    Public Sub OpenPositionPct_DividesTheOpenValueByEquity()
        ' 25000 / 100000 = 0.25. The second bar has zero equity, so its cell is expected to be
        ' DBNull rather than the result of a division.
        Dim tChart As Chart = New TestResults().Bar(#1/2/2024#, 100000, openLong:=25000).Bar(#1/3/2024#, 0, openLong:=5000).
            Draw(pexChartType.pexOpenPositionPctLong)
        Assert.Equal("Open Position % of Equity, Long", tChart.Title)
        Assert.Equal(0.25, tChart.DataSource.Rows(0)("Open"))
        'No equity leaves the cell empty
        Assert.Equal(DBNull.Value, tChart.DataSource.Rows(1)("Open"))
    End Sub

    <Fact>
    Public Sub OpenPosition_ShowsTheOpenValue()
        ' Short open values are expected to stay negative, as given.
        Dim tChart As Chart = New TestResults().Bar(#1/2/2024#, 100000, openShort:=-30000).Bar(#1/3/2024#, 100000, openShort:=-10000).
            Draw(pexChartType.pexOpenPositionShort)
        Assert.Equal("Open Position, Short", tChart.Title)
        Assert.Equal(V(-30000, -10000), TestResults.Values(tChart, "Open"))
    End Sub

End Class
