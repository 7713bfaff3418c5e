Imports ChartFX.WinForms
Imports pmCharts.pmChart
Imports pmReports.ReportPeriodic
Imports pmStruct
Imports Xunit

''' <summary>
''' The rules that the charts rest on: the periods of the results, the trade types, and the
''' paths where a chart can't be drawn.
''' </summary>
Public Class RuleTests

    ''' <summary>
    ''' Reduces a period list to its start dates, so a whole list can be compared with one expected
    ''' array.
    ''' </summary>
    Private Shared Function Starts(ByVal periods As List(Of EquityPeriod)) As Date()
        Return periods.Select(Function(p) p.StartDate).ToArray()
    End Function

    ''' <summary>
    ''' Each period starts on the date of its first bar, not on the calendar boundary. March's month
    ''' and year start on Sunday the 3rd. The Friday 3/8 bar falls in the week opened on Monday 3/4,
    ''' so it starts no period of its own.
    ''' </summary>
    <Fact>
    Public Sub Periods_StartOnADayAMondayAMonthOrAYear()
        Dim tDates() As Date = {#3/3/2024#, #3/4/2024#, #3/8/2024#, #3/11/2024#, #4/1/2024#, #1/2/2025#}
        ' The equity values play no part here; only the dates decide the periods.
        Dim tResults As pmDataSetProviders.dspAnalysis = New TestResults().Bars(tDates, {1, 2, 3, 4, 5, 6}).Analysis()
        Assert.Equal(tDates, Starts(tResults.DailyData))
        'Sunday the 3rd closes a week, Monday the 4th opens the next
        Assert.Equal({#3/3/2024#, #3/4/2024#, #3/11/2024#, #4/1/2024#, #1/2/2025#}, Starts(tResults.WeeklyData))
        Assert.Equal({#3/3/2024#, #4/1/2024#, #1/2/2025#}, Starts(tResults.MonthlyData))
        Assert.Equal({#3/3/2024#, #1/2/2025#}, Starts(tResults.AnnualData))
    End Sub

    <Fact>
    Public Sub Periods_ChangeFromThePreviousPeriodsLastBarAndDrawdownBelowTheHigh()
        ' Capital defaults to 100000, so January's change is measured from it: 102000 - 100000 =
        ' 2000.
        Dim tMonths As List(Of EquityPeriod) = New TestResults().
            Bars({#1/31/2024#, #2/15/2024#, #2/29/2024#, #3/31/2024#}, {102000, 99000, 100980, 105000}).Analysis().MonthlyData
        Assert.Equal({2000.0, -1020.0, 4020.0}, tMonths.Select(Function(p) p.Change))
        ' Each percentage divides the change by the previous period's last bar, e.g. February's
        ' -1020 / 102000 = -0.01.
        Assert.Equal(TestResults.Round(0.02, -0.01, 4020 / 100980), TestResults.Round(tMonths.Select(Function(p) p.PctChange).ToArray()))
        'The deepest fall in February is mid-month, 3000 below the high of 102000
        Assert.Equal(TestResults.Round(0, 3000 / 102000, 0), TestResults.Round(tMonths.Select(Function(p) p.Drawdown).ToArray()))
    End Sub

    ''' <summary>
    ''' Against the 100000 capital, the monthly returns are 0, 0, 0 and 1%.
    ''' </summary>
    <Fact>
    Public Sub RollingSharpe_IsNaNWithTooFewPeriodsOrNoDeviation()
        Dim tMonths As List(Of EquityPeriod) = New TestResults().MonthBars(100000, 100000, 100000, 101000).Analysis().MonthlyData
        ' February has only two periods behind it, fewer than the window of three.
        Assert.True(Double.IsNaN(tMonths(1).RollingSharpe(3)))
        'Three months of 0% each
        Assert.True(Double.IsNaN(tMonths(2).RollingSharpe(3)))
        ' The window of 0, 0 and 1% has a nonzero deviation, so a value comes back.
        Assert.False(Double.IsNaN(tMonths(3).RollingSharpe(3)))
    End Sub

    <Fact>
    Public Sub IsTradeExit_IsTrueForLongAndShortExitsOnly()
        Assert.True(pmData.IsTradeExit("LX"))
        Assert.True(pmData.IsTradeExit("SX"))
        Assert.False(pmData.IsTradeExit("LE"))
        Assert.False(pmData.IsTradeExit("SE"))
    End Sub

    ''' <summary>
    ''' Draw passes the type ByRef, so the test reads back the value DrawChart set it to.
    ''' </summary>
    <Fact>
    Public Sub DrawChart_ResultsWithoutSystemGroups_ComesBackNotDefined()
        Dim tResults As TestResults = New TestResults().MonthBars(101000)
        tResults.Data.Tables.Remove("SystemGroups")
        Dim tType As pexChartType = pexChartType.pexGroupEquity
        Dim tChart As Chart = tResults.Draw(tType)
        Assert.Equal(pexChartType.pexNotDefined, tType)
        Assert.Null(tChart.DataSource)
    End Sub

    ''' <summary>
    ''' No Equity rows are added, so there are no months to chart.
    ''' </summary>
    <Fact>
    Public Sub DrawChart_ResultsWithNoMonths_KeepsTheTypeAndLeavesTheChartEmpty()
        Dim tType As pexChartType = pexChartType.pexVAMI
        Dim tChart As Chart = New TestResults().Draw(tType)
        Assert.Equal(pexChartType.pexVAMI, tType)
        Assert.Equal("", tChart.Title)
        Assert.Null(tChart.DataSource)
    End Sub

    <Fact>
    Public Sub VAMIandWeeklyDrawDown_CompoundsEachWeeksOwnReturn()
        ' 1/5/2024 and 1/12/2024 are Fridays a week apart.
        Dim tChart As Chart = New TestResults().Bar(#1/5/2024#, 102000).Bar(#1/12/2024#, 100980).Draw(pexChartType.pexVAMIandWeeklyDraw)
        ' A starting row one week before the first bar carries the base value.
        Assert.Equal({#12/29/2023#, #1/5/2024#, #1/12/2024#}, tChart.DataSource.Rows.Cast(Of DataRow).Select(Function(r) CDate(r("Date"))))
        ' 1000 × 1.02 = 1020, then 1020 × (100980 / 102000) = 1020 × 0.99 = 1009.8.
        Assert.Equal(TestResults.Round(1000, 1020, 1009.8), TestResults.Values(tChart, "VAMI"))
    End Sub

    <Fact>
    Public Sub PortProfitChart_ALossShowsTheLosersAndFoldsSmallOnesIntoOtherMarkets()
        'Thirteen losers of 1000 to 13000 and a winner: the net loss over the thirteen is -6961.5,
        'the losers above it keep a bar, and the rest are folded
        Dim tResults As New TestResults()
        For i As Integer = 1 To 13
            ' The instrument gets no equity, and the trade's InstrumentID pair overrides the
            ' default of 1.
            tResults.Line("Instrument", i, "S" & i).Trade(i, "LX", #1/2/2024#, "Profit", -1000.0 * i, "InstrumentID", i)
        Next
        Dim tChart As Chart = tResults.Line("Instrument", 14, "WIN").Trade(14, "LX", #1/3/2024#, "Profit", 500.0, "InstrumentID", 14).
            Draw(pexChartType.pexPortfolioProfitBarChart)
        ' The losses sum to -91000 against a 500 win, so the net is a loss and the title names
        ' losses.
        Assert.Equal("Loss Contribution by Symbol ($)", tChart.Title)
        Assert.Equal({"S1", "S2", "S3", "S4", "S5", "S6", "Other Markets"}, tChart.DataSource.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Label"))))
        ' The folded bar sums losers 7 to 13: -7000 through -13000 make -70000, written as -91000
        ' + 21000. The winner gets no bar.
        Assert.Equal(TestResults.Round(-1000, -2000, -3000, -4000, -5000, -6000, -91000 + 21000), TestResults.Values(tChart, "Value"))
    End Sub

End Class
