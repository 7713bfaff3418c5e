Namespace Global.pmCharts

    ''' <summary>
    ''' Names the charts that ChartBuilder draws, lists them for the combo box, and puts the
    ''' DataSet of a chart into the chart control.
    ''' </summary>
    Public Class pmChart

        ''' <summary>
        ''' The values are numbered from 0 in declaration order, so pexNotDefined is 0, the value of
        ''' an unset variable. Program also parses these members by name from the command line.
        ''' </summary>
        Public Enum pexChartType
            pexNotDefined
            pexEquityCurve
            pexGroupEquity
            pexSymbolEquity
            pexSymbolTotalPnL
            pexCumulativeEquity
            pexCumulativePct
            pexCumulativeMonthlyReturn
            pexCummReturnAndMonthlyReturn
            pexMonthlyReturnDrawDownBar
            pexMonthlyPctReturn
            pexPortfolioProfitBarChart
            pexVAMI
            pexVAMIandMonthlyDraw
            pexVAMIandWeeklyDraw
            pexUnderwaterEquityDaily
            pexUnderwaterEquityWeekly
            pexUnderwaterEquityMonthly
            pexRolling12MonthReturn
            pexRolling24MonthReturn
            pexRolling36MonthReturn
            pexRolling12MonthSharpe
            pexRolling24MonthSharpe
            pexRolling36MonthSharpe
            pexHistoDailyPctReturn
            pexHistoWeeklyPctReturn
            pexHistoMonthlyPctReturn
            pexHistoAnnualPctReturn
            pexExcAdversePct
            pexExcAdverseDollar
            pexExcFavPct
            pexExcFavDollar
            pexTotalEfficiency
            pexTradeEntryEfficiency
            pexTradeExitEfficiency
            pexDistributionTotalEfficiency
            pexDistributionTradeEntryEfficiency
            pexDistributionTradeExitEfficiency
            pexDistributionTradeProfitPct
            pexOpenPositionNet
            pexOpenPositionLong
            pexOpenPositionShort
            pexOpenPositionGross
            pexOpenPositionPctNet
            pexOpenPositionPctLong
            pexOpenPositionPctShort
            pexOpenPositionPctGross
        End Enum

        ''' <summary>
        ''' The list for the combo box: one row per chart type that ChartBuilder.DrawChart draws,
        ''' with the title that its Create function puts in Config. A title that takes the currency
        ''' symbol is listed without it.
        ''' </summary>
        Public Function GetChartTypes() As DataSet
            ' A new DataSet is built on every call, so the caller may bind or change it freely.
            Dim tDS As New DataSet()
            Dim tDstable As DataTable = tDS.Tables.Add("ChartTypes")
            ' The column is typed with the enum, so each cell holds a pexChartType that callers
            ' read back with CType.
            tDstable.Columns.Add("ChartType", GetType(pexChartType))
            tDstable.Columns.Add("ChartTitle", GetType(String))
            ' Enum.GetValues returns the values sorted by number, so the rows follow declaration
            ' order. The 47 members less pexNotDefined give 46 rows.
            For Each tType As pexChartType In [Enum].GetValues(GetType(pexChartType))
                If tType = pexChartType.pexNotDefined Then Continue For
                ' The title is formatted with an empty argument and then trimmed, so any {0}
                ' placeholder for the currency symbol and the space before it drop out. For
                ' example, the list shows "Maximum Adverse Excursion", while the drawn chart's
                ' title ends in " $". A title without a placeholder passes through unchanged.
                tDstable.Rows.Add(tType, String.Format(ChartTitle(tType), "").Trim())
            Next
            Return tDS
        End Function

        ''' <summary>
        ''' Each drawn type maps to a resource title. Two pairs of types share a title, so the combo
        ''' box shows that title twice.
        ''' </summary>
        Private Shared Function ChartTitle(ByVal chartType As pexChartType) As String
            Select Case chartType
                Case pexChartType.pexEquityCurve
                    Return pmResources.Properties.Resources.DISPLAY_CHART_TYPE_EQUITY_CURVE
                Case pexChartType.pexGroupEquity
                    Return pmResources.Properties.Resources.DISPLAY_CHART_TYPE_STRATEGY_GROUP_CUMMULATIVE_PL_BY_DATE
                Case pexChartType.pexSymbolEquity
                    Return pmResources.Properties.Resources.DISPLAY_CHART_TYPE_SYMBOL_CUMMULATIVE_PL_BY_DATE
                Case pexChartType.pexSymbolTotalPnL
                    Return pmResources.Properties.Resources.DISPLAY_CHART_TYPE_TOTAL_PL_BY_SYMBOL
                Case pexChartType.pexCumulativeEquity
                    Return pmResources.Properties.Resources.DISPLAY_CHART_TYPE_REALIZED_EQUITY
                Case pexChartType.pexCumulativePct
                    Return pmResources.Properties.Resources.DISPLAY_CHART_TYPE_CUMMULATIVE_RETURN_PCT
                Case pexChartType.pexCumulativeMonthlyReturn
                    Return pmResources.Properties.Resources.DISPLAY_CHART_TYPE_CUMMULATIVE_RETURN_DRAWDOWN_PCT
                Case pexChartType.pexCummReturnAndMonthlyReturn
                    Return pmResources.Properties.Resources.DISPLAY_CHART_TYPE_CUMMULATIVE_RETURN_MONTLY_RETURN_PCT
                Case pexChartType.pexMonthlyReturnDrawDownBar
                    Return pmResources.Properties.Resources.DISPLAY_CHART_TYPE_MONTHLY_RETURN_AND_DRAWDOWN_PCT
                ' The monthly return bar chart and the monthly return histogram share one title.
                Case pexChartType.pexMonthlyPctReturn, pexChartType.pexHistoMonthlyPctReturn
                    Return pmResources.Properties.Resources.DISPLAY_CHART_TYPE_MONTHLY_RETURN_PCT
                Case pexChartType.pexPortfolioProfitBarChart
                    Return pmResources.Properties.Resources.DISPLAY_CHART_TYPE_PROFIT_CONTRIBUTION_BY_SYMBOL
                Case pexChartType.pexVAMI
                    Return pmResources.Properties.Resources.DISPLAY_CHART_TYPE_VAMI
                Case pexChartType.pexVAMIandMonthlyDraw
                    Return pmResources.Properties.Resources.DISPLAY_CHART_TYPE_VAMI_AND_MONTHLY_DRAWDOWN
                Case pexChartType.pexVAMIandWeeklyDraw
                    Return pmResources.Properties.Resources.DISPLAY_CHART_TYPE_VAMI_AND_WEEKLY_DRAWDOWN
                Case pexChartType.pexUnderwaterEquityDaily
                    Return pmResources.Properties.Resources.DISPLAY_CHART_TYPE_UNDERWATER_EQUITY_DAILY
                Case pexChartType.pexUnderwaterEquityWeekly
                    Return pmResources.Properties.Resources.DISPLAY_CHART_TYPE_UNDERWATER_EQUITY_WEEKLY
                Case pexChartType.pexUnderwaterEquityMonthly
                    Return pmResources.Properties.Resources.DISPLAY_CHART_TYPE_UNDERWATER_EQUITY_MONTHLY
                Case pexChartType.pexRolling12MonthReturn
                    Return pmResources.Properties.Resources.DISPLAY_CHART_TYPE_12_MONTH_ROLLING_RETURN
                Case pexChartType.pexRolling24MonthReturn
                    Return pmResources.Properties.Resources.DISPLAY_CHART_TYPE_24_MONTH_ROLLING_RETURN
                Case pexChartType.pexRolling36MonthReturn
                    Return pmResources.Properties.Resources.DISPLAY_CHART_TYPE_36_MONTH_ROLLING_RETURN
                Case pexChartType.pexRolling12MonthSharpe
                    Return pmResources.Properties.Resources.DISPLAY_CHART_TYPE_12_MONTH_ROLLING_SHARPE_RATIO
                Case pexChartType.pexRolling24MonthSharpe
                    Return pmResources.Properties.Resources.DISPLAY_CHART_TYPE_24_MONTH_ROLLING_SHARPE_RATIO
                Case pexChartType.pexRolling36MonthSharpe
                    Return pmResources.Properties.Resources.DISPLAY_CHART_TYPE_36_MONTH_ROLLING_SHARPE_RATIO
                Case pexChartType.pexHistoDailyPctReturn
                    Return pmResources.Properties.Resources.DISPLAY_CHART_TYPE_DAILY_RETURN_PCT
                Case pexChartType.pexHistoWeeklyPctReturn
                    Return pmResources.Properties.Resources.DISPLAY_CHART_TYPE_WEEKLY_RETURN_PCT
                Case pexChartType.pexHistoAnnualPctReturn
                    Return pmResources.Properties.Resources.DISPLAY_CHART_TYPE_ANNUAL_RETURN_PCT
                Case pexChartType.pexExcAdversePct
                    Return pmResources.Properties.Resources.DISPLAY_CHART_TYPE_MAX_ADERSE_EXCURSION_PCT
                Case pexChartType.pexExcAdverseDollar
                    Return pmResources.Properties.Resources.DISPLAY_CHART_TYPE_MAX_ADERSE_EXCURSION
                Case pexChartType.pexExcFavPct
                    Return pmResources.Properties.Resources.DISPLAY_CHART_TYPE_MAX_FAVORABLE_EXCURSION_PCT
                Case pexChartType.pexExcFavDollar
                    Return pmResources.Properties.Resources.DISPLAY_CHART_TYPE_MAX_FAVORABLE_EXCURSION
                ' Total efficiency and its distribution share one title.
                Case pexChartType.pexTotalEfficiency, pexChartType.pexDistributionTotalEfficiency
                    Return pmResources.Properties.Resources.DISPLAY_CHART_TYPE_TOTAL_EFFICIENCY
                Case pexChartType.pexTradeEntryEfficiency
                    Return pmResources.Properties.Resources.DISPLAY_CHART_TYPE_ENTRY_EFFICIENCY
                Case pexChartType.pexTradeExitEfficiency
                    Return pmResources.Properties.Resources.DISPLAY_CHART_TYPE_EXIT_EFFICIENCY
                Case pexChartType.pexDistributionTradeEntryEfficiency
                    Return pmResources.Properties.Resources.DISPLAY_CHART_TYPE_TRADE_ENTRY_EFFICIENCY
                Case pexChartType.pexDistributionTradeExitEfficiency
                    Return pmResources.Properties.Resources.DISPLAY_CHART_TYPE_TRADE_EXIT_EFFICIENCY
                Case pexChartType.pexDistributionTradeProfitPct
                    Return pmResources.Properties.Resources.DISPLAY_CHART_TYPE_TRADE_PROFIT_PCT
                Case pexChartType.pexOpenPositionNet
                    Return pmResources.Properties.Resources.DISPLAY_CHART_TYPE_OPEN_POSITION_NET
                Case pexChartType.pexOpenPositionLong
                    Return pmResources.Properties.Resources.DISPLAY_CHART_TYPE_OPEN_POSITION_LONG
                Case pexChartType.pexOpenPositionShort
                    Return pmResources.Properties.Resources.DISPLAY_CHART_TYPE_OPEN_POSITION_SHORT
                Case pexChartType.pexOpenPositionGross
                    Return pmResources.Properties.Resources.DISPLAY_CHART_TYPE_OPEN_POSITION_GROSS
                Case pexChartType.pexOpenPositionPctNet
                    Return pmResources.Properties.Resources.DISPLAY_CHART_TYPE_OPEN_POSITION_NET_PCT
                Case pexChartType.pexOpenPositionPctLong
                    Return pmResources.Properties.Resources.DISPLAY_CHART_TYPE_OPEN_POSITION_LONG_PCT
                Case pexChartType.pexOpenPositionPctShort
                    Return pmResources.Properties.Resources.DISPLAY_CHART_TYPE_OPEN_POSITION_SHORT_PCT
                Case pexChartType.pexOpenPositionPctGross
                    Return pmResources.Properties.Resources.DISPLAY_CHART_TYPE_OPEN_POSITION_GROSS_PCT
            End Select
            ' Every declared member except pexNotDefined has a case above, so only pexNotDefined
            ' or an integer cast outside the enum reaches this empty title.
            Return ""
        End Function

        ''' <summary>
        ''' Puts a chart's DataSet into the chart control, after clearing what an earlier chart
        ''' left there. The title is Config's ChartTitle, the Y axis runs from MinimumY to
        ''' MaximumY where Config has them, the data is the series table (the first table), and
        ''' each row of a Legends table names the series column "e" & ID. For pexNotDefined, or
        ''' no data, the chart stays empty.
        ''' </summary>
        Public Sub DisplayChart(ByVal chartType As pexChartType, ByVal chartObj As ChartFX.WinForms.Chart, ByVal chartData As DataSet)
            ' The reset comes before the early exit below, so a chart that cannot be drawn never
            ' shows the title, range, data or legends of the chart drawn before it. NaN on both
            ' axis ends means no range is set.
            chartObj.Title = ""
            chartObj.AxisYMin = Double.NaN
            chartObj.AxisYMax = Double.NaN
            chartObj.DataSource = Nothing
            chartObj.Legends.Clear()
            If chartType = pexChartType.pexNotDefined OrElse chartData Is Nothing Then Exit Sub

            ' A drawable DataSet must hold a Config table with at least one row, and only row 0 is
            ' read. A missing Config table makes Tables return Nothing, and an empty one makes
            ' Rows(0) throw.
            Dim tConfig As DataRow = chartData.Tables("Config").Rows(0)
            chartObj.Title = CStr(tConfig("ChartTitle"))
            ' Whether the Y range is set depends only on the MinimumY column being present. When
            ' it is, MaximumY must be present too, and both cells must convert with CDbl.
            If tConfig.Table.Columns.Contains("MinimumY") Then
                chartObj.AxisYMin = CDbl(tConfig("MinimumY"))
                chartObj.AxisYMax = CDbl(tConfig("MaximumY"))
            End If
            ' Tables(0) is the first table added, so a chart's series table must be added before
            ' Config. Config stays reachable from the chart through DataSource.DataSet.
            chartObj.DataSource = chartData.Tables(0)
            If chartData.Tables.Contains("Legends") Then
                For Each tRow As DataRow In chartData.Tables("Legends").Rows
                    ' The key matches the series column name: group ID 7 becomes "e7". The
                    ' Dictionary indexer adds or overwrites, so a repeated ID keeps the last
                    ' legend.
                    chartObj.Legends("e" & tRow("ID").ToString) = CStr(tRow("Legend"))
                Next
            End If
        End Sub

    End Class

End Namespace
