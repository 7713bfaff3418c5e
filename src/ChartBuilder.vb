' Turns one dspAnalysis result into chart-ready DataSets and hands them to a pmChart for drawing
' on a ChartFX chart. DrawChart maps the requested chart type to one of the shared Create
' builders. If a builder throws, it switches the type to pexNotDefined. It then passes the type,
' the chart control and the DataSet to pmChart.DisplayChart. The builders take everything from
' their arguments and read no instance state, so they can run without a ChartBuilder. Each DataSet
' a builder returns holds a data table and a "Config" table with a title; most Config tables also
' carry a Y range, and the group and symbol equity builders add a "Legends" table.
Imports System.IO
Imports pmCharts.pmChart
Imports pmDataSetProviders
Imports pmStruct


''' <summary>
''' Holds the chart control, the analysis result and the selected instrument IDs for one chart area;
''' the shared builders below can also be called without an instance.
''' </summary>
Public Class ChartBuilder


    ''' <summary>
    ''' Keeps references to the chart control and the result; the pmChart created here serves both
    ''' GetChartTypes and the final DisplayChart call in DrawChart.
    ''' </summary>
    Public Sub New(chartObj As ChartFX.WinForms.Chart, resultObj As dspAnalysis)
        Chart = chartObj
        Results = resultObj
        pexCharter = New pmCharts.pmChart
    End Sub

    ''' <summary>
    ''' Target control handed to pmChart.DisplayChart on every DrawChart call that reaches the
    ''' display step.
    ''' </summary>
    Private Chart As ChartFX.WinForms.Chart
    ''' <summary>
    ''' Source of all chart data; DrawChart passes it to whichever builder the chart type selects.
    ''' </summary>
    Private Results As dspAnalysis
    ''' <summary>
    ''' Instrument IDs chosen for the symbol charts, matched against res.InstrumentID. Nothing means
    ''' no selection, which makes DrawChart fall back to pexNotDefined for the two symbol chart
    ''' types.
    ''' </summary>
    Private mDisplaySymbols() As Integer = Nothing

    ''' <summary>
    ''' Shared by GetChartTypes and DrawChart; it supplies the list of chart types and does the
    ''' actual drawing.
    ''' </summary>
    Private pexCharter As pmCharts.pmChart

    ''' <summary>
    ''' Must be set before DrawChart is asked for pexSymbolEquity or pexSymbolTotalPnL; other chart
    ''' types ignore it. It is read again on each DrawChart call, so changing it and redrawing picks
    ''' up the new selection.
    ''' </summary>
    Public Property DisplaySymbols() As Integer()
        Get
            Return mDisplaySymbols
        End Get
        Set(ByVal value As Integer())
            mDisplaySymbols = value
        End Set
    End Property


    ''' <summary>
    ''' The list comes entirely from pmChart; this class adds nothing to it.
    ''' </summary>
    Public Function GetChartTypes() As DataSet
        'Return the list for the combo box
        Return pexCharter.GetChartTypes()
    End Function


    ''' <summary>
    ''' chartType is ByRef so the caller learns the outcome: if any builder throws, including the
    ''' "Nothing selected." checks, the type becomes pexNotDefined and DisplayChart is told to draw
    ''' that. A type with no Case here shows a message box and returns before DisplayChart, leaving
    ''' the chart and chartType untouched. Builders that return Nothing for missing period data do
    ''' not throw, so DisplayChart then receives the original type with a Nothing DataSet.
    ''' </summary>
    Public Sub DrawChart(ByRef chartType As pmCharts.pmChart.pexChartType)
        'Arguments: 
        '   - pexCharter.pexChartType,
        '   - Chart as ChartFX.WinForms.Chart, 
        '   - Results as dspAnalysis
        'Output: 
        '	- ChartFX.WinForms.Chart, .  A ChartFX object that has been drawing based on the chartType argument. 
        '	- chartType will be pexNotDefined if the data is not good for drawing
        Dim tDS As DataSet = Nothing

        ' tDS starts as Nothing and a throwing builder never assigns it, so after a failure
        ' DisplayChart receives Nothing along with pexNotDefined.
        Try

            Select Case chartType
                Case pexChartType.pexGroupEquity
                    ' The chart type is passed on because CreateGroupEquity throws for any type
                    ' other than pexGroupEquity.
                    tDS = ChartBuilder.CreateGroupEquity(Results, chartType)
                Case pexChartType.pexSymbolEquity
                    ' The throw is caught below, so an empty selection ends as a pexNotDefined
                    ' chart rather than an error. A zero-length array is not Nothing and passes
                    ' this check.
                    If mDisplaySymbols Is Nothing Then Throw New Exception("Nothing selected.")
                    tDS = ChartBuilder.CreateSymbolEquity(Results, mDisplaySymbols)
                Case pexChartType.pexSymbolTotalPnL
                    If mDisplaySymbols Is Nothing Then Throw New Exception("Nothing selected.")
                    tDS = ChartBuilder.CreateSymbolTotalPnL(Results, mDisplaySymbols)
                Case pexChartType.pexEquityCurve
                    tDS = ChartBuilder.CreateDetailedEquityCurve(Results)
                ' One builder serves all three underwater periods and picks daily, weekly or
                ' monthly data from the chart type.
                Case pexChartType.pexUnderwaterEquityMonthly,
                     pexChartType.pexUnderwaterEquityWeekly,
                     pexChartType.pexUnderwaterEquityDaily
                    tDS = ChartBuilder.CreateUnderwaterCurvePct(chartType, Results)
                ' All four trade distributions share one builder; the chart type only chooses
                ' which trade column is bucketed.
                Case pexChartType.pexDistributionTotalEfficiency,
                     pexChartType.pexDistributionTradeEntryEfficiency,
                     pexChartType.pexDistributionTradeExitEfficiency,
                     pexChartType.pexDistributionTradeProfitPct
                    tDS = ChartBuilder.CreateDistributionTrades(chartType, Results)
                Case pexChartType.pexOpenPositionNet,
                     pexChartType.pexOpenPositionLong,
                     pexChartType.pexOpenPositionShort,
                     pexChartType.pexOpenPositionGross
                    ' Net, long, short and gross each read a different open-position column from
                    ' the same equity table.
                    tDS = ChartBuilder.CreateOpenPosition(chartType, Results)
                Case pexChartType.pexOpenPositionPctNet,
                     pexChartType.pexOpenPositionPctLong,
                     pexChartType.pexOpenPositionPctShort,
                     pexChartType.pexOpenPositionPctGross
                    ' Same columns as the branch above, but each value is divided by the row's
                    ' equity.
                    tDS = ChartBuilder.CreateOpenPositionPct(chartType, Results)
                Case pexChartType.pexCumulativeEquity
                    tDS = ChartBuilder.CreateCumulativeEquity(Results)
                Case pexChartType.pexExcAdversePct, pexChartType.pexExcAdverseDollar,
                    pexChartType.pexExcFavPct, pexChartType.pexExcFavDollar
                    tDS = ChartBuilder.CreateExcursion(chartType, Results)
                Case pexChartType.pexMonthlyReturnDrawDownBar
                    tDS = ChartBuilder.CreateMonthlyDrawDownBarChart(Results)
                Case pexChartType.pexCumulativePct
                    tDS = ChartBuilder.CreateCumulativePct(Results)
                Case pexChartType.pexPortfolioProfitBarChart
                    tDS = ChartBuilder.PortProfitChart(Results)
                ' The window length of 12, 24 or 36 months is taken from the chart type inside the
                ' builder.
                Case pexChartType.pexRolling12MonthReturn, pexChartType.pexRolling24MonthReturn, pexChartType.pexRolling36MonthReturn
                    tDS = ChartBuilder.CreateRollingNMonthReturns(Results, chartType)
                Case pexChartType.pexRolling12MonthSharpe, pexChartType.pexRolling24MonthSharpe, pexChartType.pexRolling36MonthSharpe
                    tDS = ChartBuilder.CreateRollingNMonthSharpeRatio(Results, chartType)
                Case pexChartType.pexMonthlyPctReturn
                    tDS = ChartBuilder.CreateMonthlyPctReturn(Results)
                Case pexChartType.pexVAMIandMonthlyDraw, pexChartType.pexVAMIandWeeklyDraw
                    tDS = ChartBuilder.CreateVAMIandDrowDown(Results, chartType)
                Case pexChartType.pexVAMI
                    tDS = ChartBuilder.CreateVAMI(Results)
                Case pexChartType.pexHistoDailyPctReturn, pexChartType.pexHistoWeeklyPctReturn, pexChartType.pexHistoMonthlyPctReturn, pexChartType.pexHistoAnnualPctReturn
                    tDS = ChartBuilder.CreateDistributionReturns(chartType, Results)
                Case pexChartType.pexCumulativeMonthlyReturn
                    tDS = ChartBuilder.CreateCummReturnAndDailyDrawDown(Results)
                Case pexChartType.pexTotalEfficiency, pexChartType.pexTradeEntryEfficiency, pexChartType.pexTradeExitEfficiency
                    tDS = ChartBuilder.CreateTotalEfficiency(chartType, Results)
                Case pexChartType.pexCummReturnAndMonthlyReturn
                    tDS = ChartBuilder.CreateCummReturnAndMonthlyReturn(Results)
                ' pexNotDefined builds nothing and reaches DisplayChart with a Nothing DataSet.
                Case pexChartType.pexNotDefined
                    tDS = Nothing
                Case Else
                    ' Exit Sub below skips DisplayChart, so the chart keeps whatever it showed
                    ' before.
                    MsgBox("Chart not implemented")
                    Exit Sub
            End Select


        Catch ex As Exception
            ' Only the type is reset; the exception itself is dropped, so no message reaches the
            ' user.
            chartType = pexChartType.pexNotDefined
        End Try

        ' Reached after every successful build and after every caught failure; only the Case Else
        ' branch returns before it.
        pexCharter.DisplayChart(chartType, Chart, tDS)

    End Sub

#Region "------------ CREATE CHARTS -----------------------"

    ''' <summary>
    ''' Produces one row per bar: the date, the equity from res.Equity(i, True), and three marker
    ''' columns that hold the same equity value on bars where a trade entry, winning exit or losing
    ''' exit is placed, and 1.0E+108 elsewhere. Trade times are merged with the bars by two forward
    ''' pointers, so each bar takes at most one pending entry and one pending exit whose time is not
    ''' later than the bar. Example: exits at 10:00 and 11:00 with bars at 12:00 and 13:00 mark the
    ''' 12:00 bar for the first and the 13:00 bar for the second.
    ''' </summary>
    Public Shared Function CreateDetailedEquityCurve(ByVal res As dspAnalysis) As DataSet
        'Note, this function is static and does not depend upon a particular instance of Me, thus can be used by writeBuilder as well
        'Output: a data table with information to draw the equity curve (date, eqclose, trade open, winning close, losing close)

        Dim tDs As New DataSet()
        Dim tDstable As New Data.DataTable
        Dim tInfoDs As New Data.DataTable

        tDstable.Columns.Add(New Data.DataColumn(pmResources.Properties.Resources.STR_DATE, GetType(System.DateTime)))
        tDstable.Columns.Add(New Data.DataColumn("Close", GetType(Double)))
        tDstable.Columns.Add(New Data.DataColumn("TradeOpen", GetType(Double)))
        tDstable.Columns.Add(New Data.DataColumn("TradeCloseWin", GetType(Double)))
        tDstable.Columns.Add(New Data.DataColumn("TradeCloseLose", GetType(Double)))

        Dim tDRrow As Data.DataRow
        Dim FirstEquity As Double
        Dim WorstDrawdown, LargestRunup As Double
        Dim tDate As Date
        Dim tActual As Double
        Dim EquityDateIdx As Integer = 0
        Dim EquityCloseIdx As Integer = 1
        Dim TradeOpenIdx As Integer = 2
        Dim WinTradeCloseIdx As Integer = 3
        Dim LoseTradeCloseIdx As Integer = 4

        Dim i As Integer

        Dim tTWByDateList As New System.Collections.SortedList     'Trade exits by date, the value is True for a winning trade
        Dim tTEByDateList As New System.Collections.SortedList     'Trade entries by date
        ' res.TradeTable may be Nothing; the lists then stay empty and the table holds the equity
        ' line with no markers.
        Dim tTradeDS As DataTable = res.TradeTable

        If tTradeDS IsNot Nothing Then
            For i = 0 To tTradeDS.Rows.Count - 1
                Dim tDSRowTR As DataRow = tTradeDS.Rows(i)

                ' Only the hour and minute of TradeTime are added to TradeDate, so trades in the
                ' same minute share a key.
                Dim TradeDateEntry As Date = dspBase.GetDBDate(tDSRowTR, "TradeDate")
                Dim dEntryTime As Date = dspBase.GetDBDate(tDSRowTR, "TradeTime")
                TradeDateEntry = TradeDateEntry.AddHours(dEntryTime.Hour)
                TradeDateEntry = TradeDateEntry.AddMinutes(dEntryTime.Minute)

                If pmData.IsTradeExit(dspBase.GetDBString(tDSRowTR, "Type")) Then

                    'Need to see if a trade exit has already been added to this date.
                    If tTWByDateList(TradeDateEntry) Is Nothing Then
                        ' When two exits share a minute, only the first in table order is kept and
                        ' its Profit sign alone decides the marker; a Profit of exactly 0 counts
                        ' as a win.
                        tTWByDateList.Add(TradeDateEntry, (dspBase.GetDBDouble(tDSRowTR, "Profit") >= 0))
                    End If
                Else
                    ' Every row that is not an exit counts as an entry. The value equals the key,
                    ' so later code can read either.
                    If tTEByDateList(TradeDateEntry) Is Nothing Then
                        tTEByDateList.Add(TradeDateEntry, TradeDateEntry)
                    End If

                End If
            Next

        End If

        ' Copied to plain arrays for the bar walk. An empty list gives an upper bound of -1, which
        ' makes a zero-length array, so the length checks below skip all markers.
        Dim tdsTWByDateList(tTWByDateList.Count - 1) As Date
        For i = 0 To tTWByDateList.Count - 1
            tdsTWByDateList(i) = CDate(tTWByDateList.GetKey(i))
        Next

        Dim tdsTEByDateList(tTEByDateList.Count - 1) As Date
        For i = 0 To tTEByDateList.Count - 1
            tdsTEByDateList(i) = CDate(tTEByDateList.GetByIndex(i))
        Next

        ' Seeding the range with the initial capital keeps that level inside the Config MinimumY
        ' to MaximumY span even when equity never comes back to it.
        FirstEquity = res.InitialCapital
        LargestRunup = FirstEquity
        WorstDrawdown = FirstEquity
        tActual = FirstEquity

        ' Next unmatched exit and entry in the sorted arrays; they only move forward as the bars
        ' advance.
        Dim tDSTExIndex As Integer = 0
        Dim tDSTEnIndex As Integer = 0

        'Read the equity curve and mark the trade signals on the bars where they occur
        For i = 0 To res.BarCount - 1
            tDRrow = tDstable.NewRow
            tDate = res.BarDate(i)
            tActual = res.Equity(i, True)

            'Plot the equity curve
            tDRrow(EquityDateIdx) = tDate
            tDRrow(EquityCloseIdx) = tActual

            If tDSTExIndex < tdsTWByDateList.Length Then
                ' A pending exit at or before this bar is drawn here and the index moves by one,
                ' so when several exits are pending the rest wait for later bars.
                If tdsTWByDateList(tDSTExIndex) <= tDate Then
                    'Set the win /loss node 
                    If CBool(tTWByDateList.GetByIndex(tDSTExIndex)) Then
                        tDRrow(WinTradeCloseIdx) = tActual
                        ' 1.0E+108 is the value these builders write into cells with no point, as
                        ' in the empty padding rows of CreateExcursion; the other marker column
                        ' gets it so a bar shows only one exit kind.
                        tDRrow(LoseTradeCloseIdx) = 1.0E+108
                    Else
                        tDRrow(WinTradeCloseIdx) = 1.0E+108
                        tDRrow(LoseTradeCloseIdx) = tActual
                    End If
                    tDSTExIndex += 1
                Else
                    tDRrow(WinTradeCloseIdx) = 1.0E+108
                    tDRrow(LoseTradeCloseIdx) = 1.0E+108
                End If
            Else
                tDRrow(WinTradeCloseIdx) = 1.0E+108
                tDRrow(LoseTradeCloseIdx) = 1.0E+108
            End If

            If tDSTEnIndex < tdsTEByDateList.Length Then
                ' Entries follow the same one-per-bar rule as exits.
                If tdsTEByDateList(tDSTEnIndex) <= tDate Then
                    tDSTEnIndex += 1
                    tDRrow(TradeOpenIdx) = tActual
                Else
                    tDRrow(TradeOpenIdx) = 1.0E+108
                End If

            Else
                tDRrow(TradeOpenIdx) = 1.0E+108
            End If
            ' Despite their names these are simply the lowest and highest equity seen, and they
            ' become the Config Y range.
            If tActual < WorstDrawdown Then WorstDrawdown = tActual
            If tActual > LargestRunup Then LargestRunup = tActual
            tDstable.Rows.Add(tDRrow)
        Next
        tDstable.TableName = "Equity"

        tDs.Tables.Add(tDstable)

        'Add the descriptive columns...
        tInfoDs.Columns.Add(New Data.DataColumn("ChartTitle", GetType(String)))
        ' The Config row carries the equity range, the currency symbol from res and the initial
        ' capital the range was seeded with.
        tInfoDs.Columns.Add(New Data.DataColumn("MinimumY", GetType(Double)))
        tInfoDs.Columns.Add(New Data.DataColumn("MaximumY", GetType(Double)))
        tInfoDs.Columns.Add(New Data.DataColumn("CurrencySymbol", GetType(String)))
        tInfoDs.Columns.Add(New Data.DataColumn("InitialCapital", GetType(Double)))
        tDRrow = tInfoDs.NewRow

        'Add  the infoList to the dataset
        tDRrow(0) = pmResources.Properties.Resources.DISPLAY_CHART_TYPE_EQUITY_CURVE
        tDRrow(1) = WorstDrawdown
        tDRrow(2) = LargestRunup
        tDRrow(3) = res.GetInfoValue("CURRENCYSYMBOL")
        tDRrow(4) = FirstEquity
        tInfoDs.Rows.Add(tDRrow)
        tInfoDs.TableName = "Config"
        tDs.Tables.Add(tInfoDs)

        Return tDs

    End Function

    ''' <summary>
    ''' Builds a histogram of one per-trade value taken from exit rows only: Efficiency,
    ''' EntryEfficiency, ExitEfficiency or PctProfit. It makes two passes over the trade table, the
    ''' first for the minimum and maximum, the second to count each value into its bucket. Buckets
    ''' are fixed-width ranges anchored at zero plus open-ended ends, and the labels show the edges
    ''' as percentages.
    ''' </summary>
    Public Shared Function CreateDistributionTrades(ByVal iType As pmCharts.pmChart.pexChartType, ByVal res As dspAnalysis) As DataSet
        'OUTPUT: 
        'Will return a DataSet  object with 
        '   a data table for graphing
        '   a data table for describing the data table for X.  (e.g., effic from 0 to 20%, number of trades ==8)

        'Get the max and min efficiency...so we can break it into 20 divisions
        'Now build the categories  (create categories with count of 0)
        'Now add the values for each 
        Dim tStepValue As Double
        ' Seeds are the opposite extremes so the first exit sets both; with no exit rows they stay
        ' extreme until the clamp to zero below.
        Dim tMinPointValue As Double = Double.MaxValue
        Dim tMaxPointValue As Double = Double.MinValue

        'Get the max and min trade value
        Dim tTradeDS As DataTable = res.TradeTable
        Dim tNumPoints As Integer = 0
        ' A Nothing trade table counts as zero rows, which gives a histogram whose buckets are all
        ' empty.
        If tTradeDS IsNot Nothing Then tNumPoints = tTradeDS.Rows.Count

        For tTrade As Integer = 0 To tNumPoints - 1
            Dim tDSRow As DataRow = tTradeDS.Rows(tTrade)
            If pmData.IsTradeExit(dspBase.GetDBString(tDSRow, "Type")) Then
                Dim TradePnt As Double
                Select Case iType
                    Case pexChartType.pexDistributionTotalEfficiency
                        TradePnt = dspBase.GetDBDouble(tDSRow, "Efficiency")
                    Case pexChartType.pexDistributionTradeEntryEfficiency
                        TradePnt = dspBase.GetDBDouble(tDSRow, "EntryEfficiency")
                    Case pexChartType.pexDistributionTradeExitEfficiency
                        TradePnt = dspBase.GetDBDouble(tDSRow, "ExitEfficiency")
                    Case pexChartType.pexDistributionTradeProfitPct
                        TradePnt = dspBase.GetDBDouble(tDSRow, "PctProfit")
                End Select
                If tMinPointValue > TradePnt Then tMinPointValue = TradePnt
                If tMaxPointValue < TradePnt Then tMaxPointValue = TradePnt
            End If
        Next

        ' Clamping makes the range include 0, so the bucket edges built below start from 0 in both
        ' directions. With no exit rows both bounds become 0.
        If tMinPointValue > 0 Then tMinPointValue = 0
        If tMaxPointValue < 0 Then tMaxPointValue = 0

        Dim tDisplayRange As Double = (tMaxPointValue - tMinPointValue)

        'If the range is 397%
        '   Then the maxy will be 4 * 20 =>80
        '   tStep will be  0.01 * 0.2 = 0.2
        'If the range is (y-0.001, y+0.002)
        '   Then the maxy will be   .01 * 20 => 0.2
        '   tStep will be  0.0001 * 20 =>  0.002       
        'If the range is (y-0.3, y+4)
        '   Then the maxy will be   1 * 20 => 20
        '   tStep will be  0.1 * 20 => 2

        tStepValue = 0
        ' Target step: one twentieth of the range, in percentage points. Example: values from
        ' -0.12 to 0.35 give a range of 0.47 and a target of 2.35, which the branch below rounds
        ' up to 3 points, that is 0.03 after the division by 100.
        Dim tUnroundedStepSize As Double = tDisplayRange * 100 / 20
        ' A zero range, which is what no exits or all-zero values produce, gets a 1-point step,
        ' 0.01 after the division.
        If tDisplayRange = 0 Then
            tStepValue = 1  'This is a rare case
        ElseIf tUnroundedStepSize > 0.5 Then
            ' Rounding up makes the step no smaller than the target, so the range is cut into at
            ' most about 20 pieces.
            tStepValue = Math.Ceiling(tUnroundedStepSize)
        ElseIf tUnroundedStepSize > 0.25 Then
            ' Below half a point the step snaps to the next fixed size up: 0.5, 0.25, 0.1, 0.05,
            ' 0.025 or 0.01 points.
            tStepValue = 0.5
        ElseIf tUnroundedStepSize > 0.1 Then
            tStepValue = 0.25
        ElseIf tUnroundedStepSize > 0.05 Then
            tStepValue = 0.1
        ElseIf tUnroundedStepSize > 0.025 Then
            tStepValue = 0.05
        ElseIf tUnroundedStepSize > 0.01 Then
            tStepValue = 0.025
        Else
            tStepValue = 0.01
            ' For very small ranges the 0.01-point step is divided by ten until the target is at
            ' least a tenth of it. Example: a target of 0.0003 points gives a 0.001-point step,
            ' 0.00001 as a fraction.
            While tUnroundedStepSize < tStepValue / 10
                tStepValue = tStepValue / 10
            End While
        End If
        ' All steps above are in percentage points; this turns the step into the fraction the
        ' trade values use.
        tStepValue /= 100
        'Create the skeleton of the trade count by range
        Dim tVList As New System.Collections.SortedList
        ' Edges going up from 0. Each edge is added before the test, so 0 is a key even when the
        ' maximum is 0, and the first edge greater than the maximum is computed but not added.
        Dim lValue As Double = 0
        Do
            tVList.Add(lValue, 0)
            lValue += tStepValue
        Loop Until lValue > tMaxPointValue

        ' Edges going down: -step is added even when the minimum is 0, and after that an edge is
        ' added only while it is not below the minimum.
        lValue = -tStepValue
        Do
            tVList.Add(lValue, 0)
            lValue -= tStepValue
        Loop Until lValue < tMinPointValue

        ' PositiveInfinity is the top key, so any value at or above the highest finite edge still
        ' falls into a bucket, the one labeled with ">".
        tVList.Add(Double.PositiveInfinity, 0)

        'Now read the DB values and count them into the range categories
        Dim tDS As New DataSet()
        Dim tDstable As DataTable = tDS.Tables.Add("Trades")
        ' VRange holds the label text, VCount the number of exits in that bucket.
        tDstable.Columns.Add("VRange", GetType(String))
        tDstable.Columns.Add("VCount", GetType(Double))

        For tTrade As Integer = 0 To tNumPoints - 1

            Dim tDSRow As DataRow = tTradeDS.Rows(tTrade)
            If pmData.IsTradeExit(dspBase.GetDBString(tDSRow, "Type")) Then
                Dim tTradePercent As Double

                Select Case iType
                    Case pexChartType.pexDistributionTotalEfficiency
                        tTradePercent = dspBase.GetDBDouble(tDSRow, "Efficiency")
                    Case pexChartType.pexDistributionTradeEntryEfficiency
                        tTradePercent = dspBase.GetDBDouble(tDSRow, "EntryEfficiency")
                    Case pexChartType.pexDistributionTradeExitEfficiency
                        tTradePercent = dspBase.GetDBDouble(tDSRow, "ExitEfficiency")
                    Case pexChartType.pexDistributionTradeProfitPct
                        tTradePercent = dspBase.GetDBDouble(tDSRow, "PctProfit")
                End Select

                'Move through the list until we have finished with all the add values smaller than our current trade efficiency
                'Order will matter and that is as designed.
                'Then add our trade to the list
                For Each lpct As Double In tVList.Keys
                    ' Keys come out of the SortedList in ascending order, so each value lands in
                    ' the first key strictly greater than it: bucket k counts values from the
                    ' previous key up to, but not including, k. Example with step 0.03: a value of
                    ' 0.03 is counted under key 0.06, labeled 3% to 6%.
                    If tTradePercent < lpct Then
                        tVList(lpct) = CInt(tVList(lpct)) + 1
                        Exit For
                    End If
                Next
            End If
        Next

        'Now move the range counts into the dataset for graphing.
        Dim tTotalMaxval As Integer = 0
        ' Each bucket is labeled from its own key and the one before it; keys are fractions and
        ' are shown times 100.
        For tIndex As Integer = 0 To tVList.Count - 1
            Dim tV As Double = CDbl(tVList.GetKey(tIndex))
            Dim tPrevV As Double = Double.NegativeInfinity
            If tIndex > 0 Then tPrevV = CDbl(tVList.GetKey(tIndex - 1))
            Dim tNumTrades As Integer = CInt(tVList(tV))
            Dim tRangeLabel As String
            ' The lowest bucket has no lower key, so it is labeled as below its own edge.
            If tIndex = 0 Then              'First range group
                tRangeLabel = "< " & (tV * 100).ToString & "%"
            ElseIf tIndex = tVList.Count - 1 Then
                tRangeLabel = "> " & (tPrevV * 100).ToString & "%"
            Else
                tRangeLabel = (tPrevV * 100).ToString & "% to " & (tV * 100).ToString & "%"
            End If
            Dim tDSRow As Data.DataRow = tDstable.NewRow
            tDSRow(0) = tRangeLabel
            tDSRow(1) = tNumTrades
            tDstable.Rows.Add(tDSRow)
            If tNumTrades > tTotalMaxval Then tTotalMaxval = tNumTrades
        Next

        'Now add the information for the chart
        Dim tInfoDs As Data.DataTable = tDS.Tables.Add("Config")
        tInfoDs.Columns.Add(New Data.DataColumn("ChartTitle", GetType(String)))
        ' The Y range columns are Integer here because they hold counts.
        tInfoDs.Columns.Add(New Data.DataColumn("MinimumY", GetType(Integer)))
        tInfoDs.Columns.Add(New Data.DataColumn("MaximumY", GetType(Integer)))

        Dim tDSRowInfo As Data.DataRow
        tDSRowInfo = tInfoDs.NewRow
        Select Case iType
            Case pexChartType.pexDistributionTotalEfficiency
                tDSRowInfo(0) = pmResources.Properties.Resources.DISPLAY_CHART_TYPE_TOTAL_EFFICIENCY
            Case pexChartType.pexDistributionTradeEntryEfficiency
                tDSRowInfo(0) = pmResources.Properties.Resources.DISPLAY_CHART_TYPE_TRADE_ENTRY_EFFICIENCY
            Case pexChartType.pexDistributionTradeExitEfficiency
                tDSRowInfo(0) = pmResources.Properties.Resources.DISPLAY_CHART_TYPE_TRADE_EXIT_EFFICIENCY
            Case pexChartType.pexDistributionTradeProfitPct
                tDSRowInfo(0) = pmResources.Properties.Resources.DISPLAY_CHART_TYPE_TRADE_PROFIT_PCT
        End Select

        ' Counts start at 0, so MinimumY is 0 and MaximumY the largest bucket count.
        tDSRowInfo(1) = 0
        tDSRowInfo(2) = tTotalMaxval
        tInfoDs.Rows.Add(tDSRowInfo)

        Return tDS

    End Function

    ''' <summary>
    ''' Gives each selected instrument one bar: its equity-array value at the latest equity date.
    ''' Instruments whose ID is not in displaySymbols are skipped, and the output follows instrument
    ''' order in res rather than selection order. An instrument with no equity array shows 0.
    ''' </summary>
    Public Shared Function CreateSymbolTotalPnL(ByVal res As dspAnalysis, ByVal displaySymbols() As Integer) As DataSet
        'Returns: a dataset with one row per displayed symbol
        '   1. We need to create a dataset here
        '   2. Each symbol needs an X value and a PNL value.
        '   3. DataTable needs two columns.
        '       symbol
        '       pnl

        Dim TDS As New DataSet()
        Dim tDstable As New Data.DataTable
        Dim tInfoDs As New Data.DataTable

        Dim tDSRow As Data.DataRow

        'The last equity date gives the row of the final equity value
        Dim tDTByIdx As Data.DataRow() = res.EquityTable(False, -1).Select("", "EquityDate DESC")

        ' Last instrument index, not a count, to match the inclusive For loop.
        Dim tNumSymbols As Integer = res.InstrumentCount - 1

        tDstable.Columns.Add(New Data.DataColumn("Symbol", GetType(String)))
        tDstable.Columns.Add(New Data.DataColumn("PNL", GetType(Double)))

        Dim tMinVal As Double = Double.MaxValue
        Dim tMaxVal As Double = Double.MinValue
        For iSym As Integer = 0 To tNumSymbols
            Dim tStockID As Integer = res.InstrumentID(iSym)
            ' Array.IndexOf matches IDs, not positions.
            If Array.IndexOf(displaySymbols, tStockID) < 0 Then Continue For
            tDSRow = tDstable.NewRow
            Dim tsymbol As String = res.InstrumentSymbol(iSym)
            Dim tData As Double() = res.InstrumentEquityArray(res.InstrumentID(iSym), False, True, -1)
            Dim tPNL As Double = 0
            Dim tBarIDX As Integer = 0
            If tData IsNot Nothing Then
                ' The RowID is read only when the instrument has data, and it is the same for
                ' every instrument.
                tBarIDX = CInt(tDTByIdx(0).Item("RowID"))
                tPNL = tData(tBarIDX)
            End If
            tDSRow("Symbol") = tsymbol
            tDSRow("PNL") = tPNL
            tDstable.Rows.Add(tDSRow)

            If tMinVal > tPNL Then tMinVal = tPNL
            If tMaxVal < tPNL Then tMaxVal = tPNL
        Next
        ' When all values are equal, including a single selected symbol, the range is stretched to
        ' zero: one symbol at 500 gives 0 to 500, one at -200 gives -200 to 0.
        If tMinVal = tMaxVal Then
            If tMaxVal < 0 Then
                tMaxVal = 0
            Else
                tMinVal = 0
            End If
        End If
        tDstable.TableName = "ChartValues"
        TDS.Tables.Add(tDstable)

        'Add the descriptive columns...
        tInfoDs.Columns.Add(New Data.DataColumn("ChartTitle", GetType(String)))
        tInfoDs.Columns.Add(New Data.DataColumn("MinimumY", GetType(Double)))
        tInfoDs.Columns.Add(New Data.DataColumn("MaximumY", GetType(Double)))
        tInfoDs.Columns.Add(New Data.DataColumn("CurrencySymbol", GetType(String)))

        tDSRow = tInfoDs.NewRow
        tDSRow(0) = pmResources.Properties.Resources.DISPLAY_CHART_TYPE_TOTAL_PL_BY_SYMBOL
        tDSRow(1) = tMinVal
        tDSRow(2) = tMaxVal
        tDSRow(3) = res.GetInfoValue("CURRENCYSYMBOL")

        tInfoDs.Rows.Add(tDSRow)
        tInfoDs.TableName = "Config"
        TDS.Tables.Add(tInfoDs)

        Return TDS
    End Function

    ''' <summary>
    ''' Builds one equity line per strategy group. Each group gets a column named "e" plus its
    ''' SystemGroupID, and each equity date in ascending order gets a row. A Legends table pairs
    ''' each SGName with that ID so the columns can be labeled. Values come from
    ''' res.GroupEquityArray, indexed by each equity row's RowID. Data is first gathered into a
    ''' groups-by-dates array and then written row by row, and Config gets the lowest and highest
    ''' value over all cells.
    ''' </summary>
    Public Shared Function CreateGroupEquity(ByVal res As dspAnalysis, ByVal charttype As pmCharts.pmChart.pexChartType) As DataSet
        'Note, this function is static and does not depend upon a particular instance of Me, thus can be used by writeBuilder as well:
        'Returns: a dataset with the equity of each strategy group by date
        '   1. We need to create a dataset here
        '   2. Each group is a column
        '   3. Each row is a time period
        '   4. The column names will be e# effectively unique  # = strategygroupID
        '   5. Also note that the group name is important.
        '   6. Iterate and enter the data into the table

        Dim TDS As New DataSet()
        Dim tDstable As Data.DataTable = Nothing
        Dim tInfoDs As Data.DataTable = Nothing

        Dim tRow As DataRow
        Dim tDSRow As Data.DataRow

        Dim tIDColumnName As String = ""
        Dim tNameColumnName As String = ""
        Dim tTableTitle As String = ""
        Dim tStrategyGroupDS As DataTable = Nothing
        Select Case charttype
            Case pexChartType.pexGroupEquity

                'Set the table vars 
                tStrategyGroupDS = res.SystemGroups
                tIDColumnName = "SystemGroupID"
                tNameColumnName = "SGName"
                tTableTitle = pmResources.Properties.Resources.DISPLAY_CHART_TYPE_STRATEGY_GROUP_CUMMULATIVE_PL_BY_DATE
            Case Else
                ' Both throws here are caught by DrawChart, which then shows pexNotDefined.
                Throw New Exception("Unsupported chart.")
        End Select
        If tStrategyGroupDS Is Nothing Then Throw New Exception

        tDstable = New Data.DataTable
        tInfoDs = New Data.DataTable

        ' Ascending by date; tNumPoints is the last row index, -1 for an empty table, which leaves
        ' the arrays empty and adds no rows.
        Dim tDTByBarIdx As Data.DataRow() = res.EquityTable(False, -1).Select("", "EquityDate")
        Dim tNumPoints As Integer = tDTByBarIdx.Length - 1
        Dim tNumGroups As Integer = tStrategyGroupDS.Rows.Count - 1

        ' VB array bounds are upper indices, so these hold one slot per group and one per date.
        Dim tGroupIDs(tNumGroups) As Integer
        Dim tEquityArray(tNumGroups, tNumPoints) As Double
        Dim tBarDatesArray(tNumPoints) As Date

        tDstable.Columns.Add(New Data.DataColumn(pmResources.Properties.Resources.STR_DATE, GetType(System.DateTime)))
        tInfoDs.Columns.Add(New Data.DataColumn("Legend", GetType(String)))
        tInfoDs.Columns.Add(New Data.DataColumn("ID", GetType(Integer)))

        Dim tIDRowValue As Integer
        Dim tDSTNameRowValue As String
        For i As Integer = 0 To tNumGroups
            'Build the table schema
            tRow = tStrategyGroupDS.Rows(i)
            tIDRowValue = CInt(tRow.Item(tIDColumnName))
            tDSTNameRowValue = CStr(tRow.Item(tNameColumnName))
            ' Column names come from IDs, not names; a repeated SystemGroupID would add a column
            ' with an existing name, which DataTable rejects by throwing.
            tDstable.Columns.Add(New Data.DataColumn("e" & tIDRowValue.ToString, GetType(Double)))
            tDSRow = tInfoDs.NewRow()
            tDSRow.Item("Legend") = tDSTNameRowValue
            tDSRow.Item("ID") = tIDRowValue
            tInfoDs.Rows.Add(tDSRow)

            tGroupIDs(i) = tIDRowValue      'Save the strategyGroupID here

            Dim tData As Double() = Nothing
            Select Case charttype
                Case pexChartType.pexGroupEquity
                    tData = res.GroupEquityArray(tIDRowValue, False, True, -1)
            End Select
            For j As Integer = 0 To tNumPoints
                ' Any exception for one cell is swallowed and the cell keeps the array's default
                ' 0; a missing group array is handled before that by writing 0 explicitly.
                Try
                    Dim xValue As Date = CDate(tDTByBarIdx(j).Item("EquityDate"))
                    ' Dates are rewritten for every group with the same values, so they are only
                    ' filled when at least one group exists.
                    tBarDatesArray(j) = xValue
                    If tData Is Nothing Then
                        tEquityArray(i, j) = 0
                    Else
                        Dim tBarIDX As Integer = CInt(tDTByBarIdx(j).Item("RowID"))
                        tEquityArray(i, j) = tData(tBarIDX)
                    End If
                Catch ex As Exception
                End Try
            Next
        Next

        ' The range spans every cell of every group, so all lines share one Y axis.
        Dim tMinVal As Double = Double.MaxValue
        Dim tMaxVal As Double = Double.MinValue
        For j As Integer = 0 To tNumPoints
            Dim tDtRow As Data.DataRow = tDstable.NewRow
            tDtRow.Item(pmResources.Properties.Resources.STR_DATE) = tBarDatesArray(j)
            For i As Integer = 0 To tNumGroups
                Dim tdbValue As Double = tEquityArray(i, j)
                tDtRow.Item("e" & tGroupIDs(i).ToString) = tdbValue
                If tMinVal > tdbValue Then tMinVal = tdbValue
                If tMaxVal < tdbValue Then tMaxVal = tdbValue
            Next
            tDstable.Rows.Add(tDtRow)
        Next

        tDstable.TableName = "ChartValues"
        TDS.Tables.Add(tDstable)

        'Add the legends table...
        tInfoDs.TableName = "Legends"
        ' Legends is added before Config, and the variable is then reused for the Config table.
        TDS.Tables.Add(tInfoDs)

        'Add the descriptive columns...
        tInfoDs = New Data.DataTable

        tInfoDs.Columns.Add(New Data.DataColumn("ChartTitle", GetType(String)))
        tInfoDs.Columns.Add(New Data.DataColumn("MinimumY", GetType(Double)))
        tInfoDs.Columns.Add(New Data.DataColumn("MaximumY", GetType(Double)))
        tInfoDs.Columns.Add(New Data.DataColumn("CurrencySymbol", GetType(String)))

        tDSRow = tInfoDs.NewRow
        tDSRow(0) = tTableTitle
        tDSRow(1) = tMinVal
        tDSRow(2) = tMaxVal
        tDSRow(3) = res.GetInfoValue("CURRENCYSYMBOL")

        tInfoDs.Rows.Add(tDSRow)

        tInfoDs.TableName = "Config"
        TDS.Tables.Add(tInfoDs)

        Return TDS
    End Function

    ''' <summary>
    ''' Same layout as CreateGroupEquity, but the lines are the instruments whose IDs appear in
    ''' displaySymbols, and the column suffix is the position in displaySymbols. The Legends table
    ''' pairs each instrument symbol with that position. displaySymbols must not be Nothing;
    ''' DrawChart checks this before calling.
    ''' </summary>
    Public Shared Function CreateSymbolEquity(ByVal res As dspAnalysis, ByVal displaySymbols() As Integer) As DataSet
        'Note, this function is static and does not depend upon a particular instance of Me, thus can be used by writeBuilder as well:
        'Returns: a dataset with the equity of each displayed symbol by date
        '   1. We need to create a dataset here
        '   2. Each symbol is a column
        '   3. Each row is a time period
        '   4. The column names will be e# effectively unique  # = index in the display symbols
        '   5. Iterate and enter the data into the table

        Dim TDS As New DataSet()
        Dim tDstable As Data.DataTable = Nothing
        Dim tInfoDs As Data.DataTable = Nothing


        Dim tDTByIdx As Data.DataRow() = res.EquityTable(False, -1).Select("", "EquityDate")

        Dim tNumPoints As Integer = tDTByIdx.Length - 1
        Dim tNumSymbols As Integer = res.InstrumentCount - 1
        ' The matrix rows are display positions, so its size follows displaySymbols, not the
        ' instrument count.
        Dim tNumDisplaySymbols As Integer = displaySymbols.Length - 1

        Dim tEquityArray(tNumDisplaySymbols, tNumPoints) As Double
        Dim tBarDatesArray(tNumPoints) As Date

        tDstable = New Data.DataTable
        tInfoDs = New Data.DataTable
        tDstable.Columns.Add(New Data.DataColumn(pmResources.Properties.Resources.STR_DATE, GetType(System.DateTime)))
        tInfoDs.Columns.Add(New Data.DataColumn("Legend", GetType(String)))
        tInfoDs.Columns.Add(New Data.DataColumn("ID", GetType(Integer)))
        Dim tDSRow As Data.DataRow    'A reuseable row holder

        For iSym As Integer = 0 To tNumSymbols
            Dim tStockID As Integer = res.InstrumentID(iSym)
            ' tDisplayIdx is the position in displaySymbols and becomes the column suffix and
            ' the Legends ID. Each entry of displaySymbols must be a distinct ID of an
            ' instrument in res. The row loop below writes columns e0..eN for every position,
            ' and IndexOf returns only the first match of a repeated ID.
            Dim tDisplayIdx As Integer = Array.IndexOf(displaySymbols, tStockID)
            If tDisplayIdx < 0 Then Continue For

            Dim tSymbol As String = res.InstrumentSymbol(iSym)
            'Build the table schema
            tDstable.Columns.Add(New Data.DataColumn("e" & tDisplayIdx.ToString, GetType(Double)))
            tDSRow = tInfoDs.NewRow()
            tDSRow.Item("Legend") = tSymbol
            tDSRow.Item("ID") = tDisplayIdx
            tInfoDs.Rows.Add(tDSRow)

            ' Values come from the instrument's equity array at each equity row's RowID; with no
            ' array the line is flat at 0.
            Dim tData As Double() = res.InstrumentEquityArray(res.InstrumentID(iSym), False, True, -1)

            For j As Integer = 0 To tNumPoints
                Dim xValue As Date = CDate(tDTByIdx(j).Item("EquityDate"))
                tBarDatesArray(j) = xValue
                If tData Is Nothing Then
                    tEquityArray(tDisplayIdx, j) = 0
                Else
                    Dim tBarIDX As Integer = CInt(tDTByIdx(j).Item("RowID"))
                    tEquityArray(tDisplayIdx, j) = tData(tBarIDX)
                End If
            Next
        Next

        Dim tMinVal As Double = Double.MaxValue
        Dim tMaxVal As Double = Double.MinValue
        ' Columns are looked up by name, so the order they were added in, which follows the
        ' instruments in res, does not matter here.
        For j As Integer = 0 To tNumPoints
            Dim tDtRow As Data.DataRow = tDstable.NewRow
            tDtRow.Item(pmResources.Properties.Resources.STR_DATE) = tBarDatesArray(j)
            For i As Integer = 0 To tNumDisplaySymbols
                Dim tdbValue As Double = tEquityArray(i, j)
                tDtRow.Item("e" & i.ToString) = tdbValue
                ' The Y range covers all displayed lines together.
                If tMinVal > tdbValue Then tMinVal = tdbValue
                If tMaxVal < tdbValue Then tMaxVal = tdbValue
            Next
            tDstable.Rows.Add(tDtRow)
        Next
        tDstable.TableName = "ChartValues"
        TDS.Tables.Add(tDstable)

        'Add the legends table...
        tInfoDs.TableName = "Legends"
        TDS.Tables.Add(tInfoDs)
        'Add the descriptive columns...
        tInfoDs = New Data.DataTable

        tInfoDs.Columns.Add(New Data.DataColumn("ChartTitle", GetType(String)))
        tInfoDs.Columns.Add(New Data.DataColumn("MinimumY", GetType(Double)))
        tInfoDs.Columns.Add(New Data.DataColumn("MaximumY", GetType(Double)))
        tInfoDs.Columns.Add(New Data.DataColumn("CurrencySymbol", GetType(String)))

        tDSRow = tInfoDs.NewRow
        tDSRow(0) = pmResources.Properties.Resources.DISPLAY_CHART_TYPE_SYMBOL_CUMMULATIVE_PL_BY_DATE
        tDSRow(1) = tMinVal
        tDSRow(2) = tMaxVal
        tDSRow(3) = res.GetInfoValue("CURRENCYSYMBOL")

        tInfoDs.Rows.Add(tDSRow)

        tInfoDs.TableName = "Config"
        TDS.Tables.Add(tInfoDs)

        Return TDS

    End Function


    ''' <summary>
    ''' Charts realized equity with one point per exit row, ordered by the exit's date and time.
    ''' Each point is the initial capital plus the Profit of that exit and all earlier ones. The
    ''' peak column carries the value only where it beats every earlier value, including the initial
    ''' capital, and 1.0E+108 elsewhere. Example: capital 10000 with exits of +500, -200 and +300
    ''' gives 10500 (peak), 10300 (no peak) and 10600 (peak), with a Y range of 10000 to 10600.
    ''' </summary>
    Public Shared Function CreateCumulativeEquity(ByVal res As dspAnalysis) As DataSet
        'Note, this function is static and does not depend upon a particular instance of Me, thus can be used by writeBuilder as well
        'Realized equity after each trade exit, with the new equity peaks marked
        Dim tDs As New DataSet()
        Dim tInfoDs As New Data.DataTable
        Dim tDstable As New Data.DataTable

        'Setup the schema of the Trade bar array for graphing
        tDstable.Columns.Add(New Data.DataColumn(pmResources.Properties.Resources.STR_EQUITY, GetType(Double)))
        tDstable.Columns.Add(New Data.DataColumn(pmResources.Properties.Resources.STR_EQUITY_PEAK, GetType(Double)))
        tDstable.Columns.Add(New Data.DataColumn(pmResources.Properties.Resources.STR_DATE, GetType(System.DateTime)))

        Dim tDRrow As DataRow
        Dim tDSTByDate As Date
        Dim FirstEquity, cumProfit As Double
        Dim WorstDrawdown, LargestRunup As Double

        Dim tDSTByDateList As New System.Collections.SortedList
        Dim tDSBDateKey As String
        Dim tTradeDS As DataTable = res.TradeTable
        Dim tTrades As Integer = 0  'This is the number of trades or events for the Trade table
        If tTradeDS IsNot Nothing Then tTrades = tTradeDS.Rows.Count
        For iTrade As Integer = 0 To tTrades - 1
            Dim tDSTradeRow As DataRow = tTradeDS.Rows(iTrade)
            If pmData.IsTradeExit(dspBase.GetDBString(tDSTradeRow, "Type")) Then
                Dim TradeDateEntry As Date = dspBase.GetDBDate(tDSTradeRow, "TradeDate")
                Dim dEntryTime As Date = dspBase.GetDBDate(tDSTradeRow, "TradeTime")
                TradeDateEntry = TradeDateEntry.AddHours(dEntryTime.Hour)
                TradeDateEntry = TradeDateEntry.AddMinutes(dEntryTime.Minute)

                'The trade row number keeps the keys unique for trades at the same time
                tDSBDateKey = TradeDateEntry.ToOADate.ToString & "-" & iTrade.ToString
                tDSTByDateList.Add(tDSBDateKey, tDSTradeRow)
            End If
        Next

        FirstEquity = res.InitialCapital
        LargestRunup = FirstEquity
        WorstDrawdown = FirstEquity
        ' cumProfit starts at the capital, so it holds equity, not profit alone.
        cumProfit = FirstEquity

        For i As Integer = 0 To tDSTByDateList.Count - 1
            tDRrow = tDstable.NewRow

            ' Looking the row up by its key returns the same row that GetByIndex(i) would.
            Dim tTradeRow As DataRow = CType(tDSTByDateList(tDSTByDateList.GetKey(i)), DataRow)
            ' The date is rebuilt from the row the same way the key was, dropping seconds.
            tDSTByDate = dspBase.GetDBDate(tTradeRow, "TradeDate")
            Dim tDSRowTime As Date = dspBase.GetDBDate(tTradeRow, "TradeTime")
            tDSTByDate = tDSTByDate.AddHours(tDSRowTime.Hour)
            tDSTByDate = tDSTByDate.AddMinutes(tDSRowTime.Minute)

            cumProfit += dspBase.GetDBDouble(tTradeRow, "Profit")
            tDRrow(0) = cumProfit

            ' Strictly greater: equaling an earlier peak does not mark a new one.
            If LargestRunup < cumProfit Then
                LargestRunup = cumProfit
                tDRrow(1) = LargestRunup
            Else
                tDRrow(1) = 1.0E+108
            End If
            If WorstDrawdown > cumProfit Then
                WorstDrawdown = cumProfit
            End If

            tDRrow(2) = tDSTByDate
            tDstable.Rows.Add(tDRrow)
        Next

        tDstable.TableName = "CumulativeEquity"
        tDs.Tables.Add(tDstable)

        'Add the descriptive columns...
        tInfoDs.Columns.Add(New Data.DataColumn("ChartTitle", GetType(String)))
        tInfoDs.Columns.Add(New Data.DataColumn("MinimumY", GetType(Double)))
        tInfoDs.Columns.Add(New Data.DataColumn("MaximumY", GetType(Double)))
        tInfoDs.Columns.Add(New Data.DataColumn("CurrencySymbol", GetType(String)))
        tDRrow = tInfoDs.NewRow

        'Add  the infoList to the dataset
        tDRrow(0) = pmResources.Properties.Resources.DISPLAY_CHART_TYPE_REALIZED_EQUITY  'This chart title is used in the combo box.
        tDRrow(1) = WorstDrawdown
        tDRrow(2) = LargestRunup
        tDRrow(3) = res.GetInfoValue("CURRENCYSYMBOL")
        tInfoDs.Rows.Add(tDRrow)
        tInfoDs.TableName = "Config"
        tDs.Tables.Add(tInfoDs)


        Return tDs

    End Function

    ''' <summary>
    ''' Builds one row per trade number for an excursion chart. The trade's result goes on the Y
    ''' axis, with profit and absolute loss in separate columns, and the absolute run-up or drawdown
    ''' goes on the X axis as RU/DD. The dollar types read Profit with Drawdown or Runup; the Pct
    ''' types read PctProfit with DrawdownPct or RunupPct. res.TradeTable must not be Nothing here.
    ''' </summary>
    Public Shared Function CreateExcursion(ByVal itype As pmCharts.pmChart.pexChartType, ByVal res As dspAnalysis) As DataSet

        'Returns one row per trade number with the profit (or loss) and the run-up (or drawdown) of the trade

        Dim tDS As New DataSet()
        Dim tInfoDs As New Data.DataTable
        Dim tDsTable As New Data.DataTable
        Dim tDSRow As Data.DataRow
        Dim i, tExitRow, tTradeNumber As Integer
        Dim tNumRows As Integer = 0

        tDsTable.Columns.Add(New Data.DataColumn(pmResources.Properties.Resources.STR_PROFIT, GetType(Double)))
        tDsTable.Columns.Add(New Data.DataColumn(pmResources.Properties.Resources.STR_LOSS, GetType(Double)))
        tDsTable.Columns.Add(New Data.DataColumn("RU/DD", GetType(Double)))
        tDsTable.Columns.Add(New Data.DataColumn("TradeNum", GetType(Integer)))

        ' Setup axis scaling
        Dim tRowIdx As Integer
        Dim tMaxY As Double = Double.MinValue
        Dim tMinY As Double = Double.MaxValue
        Dim tMaxX As Double = Double.MinValue
        Dim tMinX As Double = Double.MaxValue
        Dim tResult As Double

        ' Keys are row indexes of exit rows, with the same value, so walking the list visits exits
        ' in table order.
        Dim tExitRows As New System.Collections.SortedList
        Dim tTradesDS As DataTable = res.TradeTable
        For i = 0 To tTradesDS.Rows.Count - 1
            If pmData.IsTradeExit(dspBase.GetDBString(tTradesDS.Rows(i), "Type")) Then
                tExitRows.Add(i, i)
            End If
        Next

        Dim RUorDD As Double
        For i = 0 To tExitRows.Count - 1
            tExitRow = CInt(tExitRows.GetKey(i))

            tTradeNumber = dspBase.GetDBInteger(tTradesDS.Rows(tExitRow), "TradeNumber")

            'Fill the gaps up to this trade number with empty points
            For r As Integer = tNumRows To tTradeNumber - 1
                tDSRow = tDsTable.NewRow
                tDSRow(0) = 1.0E+108
                tDSRow(1) = 1.0E+108
                tDSRow(2) = 1.0E+108
                tDSRow(3) = tTradeNumber
                tDsTable.Rows.Add(tDSRow)
                tNumRows += 1
            Next
            ' The stored value equals the key, so this is the same row index as tExitRow.
            tRowIdx = CInt(tExitRows.Item(tExitRow))

            'We now need to consider the cases for long Versus short positions.
            'IN both cases profit < 0 can occur
            Dim TradeTableRow As DataRow = tTradesDS.Rows(tRowIdx)

            Select Case itype
                Case pexChartType.pexExcAdverseDollar
                    RUorDD = dspBase.GetDBDouble(TradeTableRow, "Drawdown")
                    tResult = dspBase.GetDBDouble(TradeTableRow, "Profit")
                Case pexChartType.pexExcAdversePct
                    RUorDD = dspBase.GetDBDouble(TradeTableRow, "DrawdownPct")
                    tResult = dspBase.GetDBDouble(TradeTableRow, "PctProfit")
                Case pexChartType.pexExcFavDollar
                    RUorDD = dspBase.GetDBDouble(TradeTableRow, "Runup")
                    tResult = dspBase.GetDBDouble(TradeTableRow, "Profit")
                Case pexChartType.pexExcFavPct
                    RUorDD = dspBase.GetDBDouble(TradeTableRow, "RunupPct")
                    tResult = dspBase.GetDBDouble(TradeTableRow, "PctProfit")
            End Select
            tDSRow = tDsTable.NewRow
            ' A result of exactly 0 goes in the profit column. Only one of profit and loss gets a
            ' value; the other gets the empty-point value.
            If tResult >= 0 Then
                tDSRow(0) = tResult
                tDSRow(2) = Math.Abs(RUorDD)
                tDSRow(1) = 1.0E+108
            Else
                tDSRow(1) = Math.Abs(tResult)
                tDSRow(2) = Math.Abs(RUorDD)
                tDSRow(0) = 1.0E+108
            End If

            ' Only the filled column takes part in scaling, and padding rows are not scanned here,
            ' so the 1.0E+108 cells do not stretch the axes.
            If tDSRow(0) <> 1.0E+108 Then
                If tMinY > tDSRow(0) Then tMinY = CDbl(tDSRow(0))
                If tMinX > tDSRow(2) Then tMinX = CDbl(tDSRow(2))
                If tMaxY < tDSRow(0) Then tMaxY = CDbl(tDSRow(0))
                If tMaxX < tDSRow(2) Then tMaxX = CDbl(tDSRow(2))
            End If
            If tDSRow(1) <> 1.0E+108 Then
                If tMinY > tDSRow(1) Then tMinY = CDbl(tDSRow(1))
                If tMinX > tDSRow(2) Then tMinX = CDbl(tDSRow(2))
                If tMaxY < tDSRow(1) Then tMaxY = CDbl(tDSRow(1))
                If tMaxX < tDSRow(2) Then tMaxX = CDbl(tDSRow(2))
            End If
            tDsTable.Rows.Add(tDSRow)
            tNumRows += 1

        Next

        tDsTable.TableName = "X"
        tDS.Tables.Add(tDsTable)

        tInfoDs.Columns.Add(New Data.DataColumn("ChartTitle", GetType(String)))
        tInfoDs.Columns.Add(New Data.DataColumn("MinimumY", GetType(Double)))
        tInfoDs.Columns.Add(New Data.DataColumn("MaximumY", GetType(Double)))
        tInfoDs.Columns.Add(New Data.DataColumn("MinimumX", GetType(Double)))
        tInfoDs.Columns.Add(New Data.DataColumn("MaximumX", GetType(Double)))
        tInfoDs.Columns.Add(New Data.DataColumn("CurrencySymbol", GetType(String)))

        tDSRow = tInfoDs.NewRow
        Select Case itype
            Case pexChartType.pexExcAdversePct
                tDSRow(0) = pmResources.Properties.Resources.DISPLAY_CHART_TYPE_MAX_ADERSE_EXCURSION_PCT
            Case pexChartType.pexExcFavPct
                tDSRow(0) = pmResources.Properties.Resources.DISPLAY_CHART_TYPE_MAX_FAVORABLE_EXCURSION_PCT
            Case pexChartType.pexExcAdverseDollar
                ' Dollar titles take the currency symbol through a format placeholder; percent
                ' titles are used as they are.
                tDSRow(0) = String.Format(pmResources.Properties.Resources.DISPLAY_CHART_TYPE_MAX_ADERSE_EXCURSION, res.GetInfoValue("CURRENCYSYMBOL"))
            Case pexChartType.pexExcFavDollar
                tDSRow(0) = String.Format(pmResources.Properties.Resources.DISPLAY_CHART_TYPE_MAX_FAVORABLE_EXCURSION, res.GetInfoValue("CURRENCYSYMBOL"))
        End Select

        tDSRow(1) = tMinY
        tDSRow(2) = tMaxY
        tDSRow(3) = tMinX
        tDSRow(4) = tMaxX

        Select Case itype
            Case pexChartType.pexExcAdversePct, pexChartType.pexExcFavPct
                ' Pct types put "%" in the currency slot instead of the currency symbol.
                tDSRow(5) = "%"
            Case pexChartType.pexExcFavDollar, pexChartType.pexExcAdverseDollar
                tDSRow(5) = res.GetInfoValue("CURRENCYSYMBOL")
        End Select

        tInfoDs.Rows.Add(tDSRow)


        tInfoDs.TableName = "Config"
        tDS.Tables.Add(tInfoDs)

        Return tDS

    End Function

    ''' <summary>
    ''' Pairs each month's PctChange with its negated Drawdown, dated by the month's StartDate.
    ''' Returns Nothing when res.MonthlyData is Nothing. Config's MinimumY and MaximumY span both
    ''' series together.
    ''' </summary>
    Public Shared Function CreateMonthlyDrawDownBarChart(ByVal res As dspAnalysis) As DataSet
        Dim tDstable As New Data.DataTable
        Dim tInfoDs As New Data.DataTable
        Dim tDRrow As Data.DataRow
        Dim tDs As New DataSet()
        Dim tReturn, tDrawdown As Double
        Dim mx As Integer

        tDstable.Columns.Add(New Data.DataColumn(pmResources.Properties.Resources.STR_DATE, GetType(System.DateTime)))
        tDstable.Columns.Add(New Data.DataColumn(pmResources.Properties.Resources.STR_RETURN, GetType(Double)))
        tDstable.Columns.Add(New Data.DataColumn(pmResources.Properties.Resources.STR_DRAWDOWN, GetType(Double)))

        Dim best As Double = Integer.MinValue
        Dim worst As Double = Integer.MaxValue

        With res
            Dim tMonthlyEqC As List(Of pmReports.ReportPeriodic.EquityPeriod) = res.MonthlyData
            If tMonthlyEqC Is Nothing Then Return Nothing
            For mx = 0 To tMonthlyEqC.Count - 1
                tDRrow = tDstable.NewRow
                tReturn = tMonthlyEqC(mx).PctChange
                ' The stored Drawdown is negated, so the column carries the opposite sign from the
                ' period data.
                tDrawdown = -tMonthlyEqC(mx).Drawdown
                ' best collects the highest and worst the lowest value across both series.
                ' They are seeded with Integer.MinValue and Integer.MaxValue.
                If best < tReturn Then best = tReturn
                If worst > tReturn Then worst = tReturn
                If best < tDrawdown Then best = tDrawdown
                If worst > tDrawdown Then worst = tDrawdown

                tDRrow(0) = tMonthlyEqC(mx).StartDate
                tDRrow(1) = tReturn
                tDRrow(2) = tDrawdown
                tDstable.Rows.Add(tDRrow)
            Next

        End With
        tDstable.TableName = "ReturnDraw"
        tDs.Tables.Add(tDstable)
        tInfoDs.Columns.Add(New Data.DataColumn("ChartTitle", GetType(String)))
        tInfoDs.Columns.Add(New Data.DataColumn("MinimumY", GetType(Double)))
        tInfoDs.Columns.Add(New Data.DataColumn("MaximumY", GetType(Double)))
        tInfoDs.Columns.Add(New Data.DataColumn("CurrencySymbol", GetType(String)))
        tDRrow = tInfoDs.NewRow

        'Add  the infoList to the dataset
        tDRrow(0) = pmResources.Properties.Resources.DISPLAY_CHART_TYPE_MONTHLY_RETURN_AND_DRAWDOWN_PCT
        ' With no months, both ends of the range keep their seed values.
        tDRrow(1) = worst
        tDRrow(2) = best
        tDRrow(3) = res.GetInfoValue("CURRENCYSYMBOL")
        tInfoDs.Rows.Add(tDRrow)
        tInfoDs.TableName = "Config"
        tDs.Tables.Add(tInfoDs)


        Return tDs

    End Function


    ''' <summary>
    ''' Each day's Change is added to a running equity that starts at the initial capital, and the
    ''' point is that equity over the capital minus 1. Example: capital 100000 with daily changes of
    ''' +2000 and -5000 gives 0.02 and then -0.03. res.DailyData must not be Nothing here.
    ''' </summary>
    Public Shared Function CreateCumulativePct(ByVal res As dspAnalysis) As DataSet
        'Note, this function is static and does not depend upon a particular instance of Me, thus can be used by writeBuilder as well
        'Cumulative return in percent of the initial capital, by day
        Dim worstDD As Double
        Dim largestDU As Double
        Dim tdbReturnVar As Double

        Dim tDs As New DataSet()
        Dim tInfoDs As New Data.DataTable
        Dim tDstable As New Data.DataTable

        tDstable.Columns.Add(New Data.DataColumn(pmResources.Properties.Resources.STR_DATE, GetType(System.DateTime)))
        tDstable.Columns.Add(New Data.DataColumn(pmResources.Properties.Resources.STR_REPORT_PCT, GetType(Double)))

        ' largestDU starts at 0 and only grows, so MaximumY is never below 0.
        largestDU = 0
        worstDD = 999

        Dim tDRrow As DataRow
        Dim tDailyReturn As List(Of pmReports.ReportPeriodic.EquityPeriod) = res.DailyData
        Dim tBeginningEquity As Double = res.InitialCapital
        Dim tRunningEquity As Double = tBeginningEquity

        For iPeriod As Integer = 0 To tDailyReturn.Count - 1

            tDRrow = tDstable.NewRow

            tRunningEquity += tDailyReturn(iPeriod).Change
            ' Zero capital yields 0 for every day instead of dividing by zero.
            If tBeginningEquity <> 0 Then
                tdbReturnVar = (tRunningEquity / tBeginningEquity) - 1
            Else
                tdbReturnVar = 0
            End If

            If largestDU < tdbReturnVar Then largestDU = tdbReturnVar
            If worstDD > tdbReturnVar Then worstDD = tdbReturnVar

            tDRrow(0) = tDailyReturn(iPeriod).StartDate
            tDRrow(1) = tdbReturnVar
            tDstable.Rows.Add(tDRrow)
        Next

        tDstable.TableName = "CumulativePct"
        tDs.Tables.Add(tDstable)

        'Add the descriptive columns...
        tInfoDs.Columns.Add(New Data.DataColumn("ChartTitle", GetType(String)))
        tInfoDs.Columns.Add(New Data.DataColumn("MinimumY", GetType(Double)))
        tInfoDs.Columns.Add(New Data.DataColumn("MaximumY", GetType(Double)))
        tInfoDs.Columns.Add(New Data.DataColumn("CurrencySymbol", GetType(String)))
        tDRrow = tInfoDs.NewRow

        'Add  the infoList to the dataset
        tDRrow(0) = pmResources.Properties.Resources.DISPLAY_CHART_TYPE_CUMMULATIVE_RETURN_PCT  'This chart title is used in the combo box.
        tDRrow(1) = worstDD
        tDRrow(2) = largestDU
        ' The currency slot carries "%" because the values are fractions of capital.
        tDRrow(3) = "%"
        tInfoDs.Rows.Add(tDRrow)
        tInfoDs.TableName = "Config"
        tDs.Tables.Add(tInfoDs)

        Return tDs
    End Function

    ''' <summary>
    ''' Lists the instruments that contributed to the overall result: with a positive NetProfit
    ''' those with positive profit, otherwise those with negative profit. Up to 12 contributors each
    ''' get a row. With 13 or more, only those above the average contribution get a row, and the
    ''' rest are summed into one "Other Markets" row. Config has a title chosen by the sign of
    ''' NetProfit and the currency symbol, with no Y range.
    ''' </summary>
    Public Shared Function PortProfitChart(ByVal res As dspAnalysis) As DataSet

        Dim tNumInst As Integer
        Dim cumProf As Double = 0
        Dim isprofit As Boolean

        Dim tDs As New DataSet()
        Dim tInfoDs As New Data.DataTable
        Dim tDstable As New Data.DataTable
        Dim tDSRow As Data.DataRow
        Dim tvalue, tInstProfit As Double
        Dim othervalue As Double = 0
        Dim mx As Integer = 0
        Dim i As Integer
        Dim profitmarket As Integer = 0

        tDstable.Columns.Add(New Data.DataColumn("Label", GetType(String)))
        tDstable.Columns.Add(New Data.DataColumn("Value", GetType(Double)))
        With res

            tNumInst = .InstrumentCount
            For i = 0 To tNumInst - 1
                isprofit = False

                ' A NetProfit of exactly 0 falls to the loss side, which counts instruments with
                ' negative profit.
                If .NetProfit > 0 Then
                    isprofit = (.InstrumentNetProfit(i) > 0)
                Else
                    isprofit = (.InstrumentNetProfit(i) < 0)
                End If
                If isprofit Then
                    mx = mx + 1
                End If
            Next
            cumProf = .NetProfit
            If mx > 0 Then
                ' Average contribution, used as the cutoff. Example: NetProfit 120000 over 15
                ' winning instruments gives 8000, so an instrument with 9000 gets its own row and
                ' one with 5000 goes to Other Markets.
                tvalue = cumProf / mx
            Else
                ' With no contributors nothing is divided, and the loop below adds no rows.
                tvalue = cumProf
            End If
            For i = 0 To tNumInst - 1
                tDSRow = tDstable.NewRow
                isprofit = False
                If .NetProfit > 0 Then
                    isprofit = (.InstrumentNetProfit(i) > 0)
                Else
                    isprofit = (.InstrumentNetProfit(i) < 0)
                End If
                If isprofit Then
                    tInstProfit = .InstrumentNetProfit(i)
                    ' On the loss side the same comparison runs on negative numbers: with
                    ' NetProfit -30000 over 15 losers the cutoff is -2000, so -1000 gets a row and
                    ' -5000 goes to Other Markets.
                    If mx < 13 Or tInstProfit > tvalue Then

                        profitmarket += 1
                        tDSRow(0) = .InstrumentSymbol(i)
                        tDSRow(1) = tInstProfit
                        tDstable.Rows.Add(tDSRow)
                    Else
                        othervalue = othervalue + tInstProfit
                    End If
                End If
            Next
            ' Other Markets appears only when some contributor was folded into it; with 12 or
            ' fewer, profitmarket equals mx and the row is skipped.
            If mx > profitmarket Then
                tDSRow = tDstable.NewRow
                tDSRow(0) = "Other Markets"
                tDSRow(1) = othervalue
                tDstable.Rows.Add(tDSRow)
            End If
        End With
        tDstable.TableName = "PortProfit"
        tDs.Tables.Add(tDstable)

        'Add the descriptive columns...
        tInfoDs.Columns.Add(New Data.DataColumn("ChartTitle", GetType(String)))
        tInfoDs.Columns.Add(New Data.DataColumn("CurrencySymbol", GetType(String)))

        tDSRow = tInfoDs.NewRow
        If cumProf > 0 Then
            tDSRow(0) = pmResources.Properties.Resources.DISPLAY_CHART_TYPE_PROFIT_CONTRIBUTION_BY_SYMBOL & " (" & res.GetInfoValue("CURRENCYSYMBOL") & ")"
        Else
            ' The loss title is a format string filled with the currency symbol, while the profit
            ' title appends it in parentheses.
            tDSRow(0) = String.Format(pmResources.Properties.Resources.DISPLAY_CHART_TYPE_LOSS_CONTRIBUTION_BY_SYMBOL_FMT, res.GetInfoValue("CURRENCYSYMBOL"))
        End If

        tDSRow(1) = res.GetInfoValue("CURRENCYSYMBOL")
        tInfoDs.Rows.Add(tDSRow)
        tInfoDs.TableName = "Config"
        tDs.Tables.Add(tInfoDs)

        Return tDs
    End Function

    ''' <summary>
    ''' Charts drawdown from the running peak per period. Running equity starts at the initial
    ''' capital and adds each period's Change. Periods at or above the previous peak show 0
    ''' underwater and a small fixed marker in the new-peak column; the others show (equity - peak)
    ''' / peak.
    ''' </summary>
    Public Shared Function CreateUnderwaterCurvePct(ByVal iType As pmCharts.pmChart.pexChartType, ByVal res As dspAnalysis) As DataSet
        'Incorporates the periodic equity data (daily, weekly or monthly)
        Dim tDs As New DataSet()
        Dim tInfoDs As New Data.DataTable
        Dim tDstable As New Data.DataTable
        Dim tDSRow As Data.DataRow
        Dim tStyleStr As String = ""
        Dim tDSTimesByDate As List(Of pmReports.ReportPeriodic.EquityPeriod) = Nothing

        Select Case iType
            Case pmCharts.pmChart.pexChartType.pexUnderwaterEquityWeekly
                tDSTimesByDate = res.WeeklyData
                tStyleStr = "M/d/yy"
            Case pmCharts.pmChart.pexChartType.pexUnderwaterEquityMonthly
                tDSTimesByDate = res.MonthlyData
                tStyleStr = "MMM, yy"
            Case pmCharts.pmChart.pexChartType.pexUnderwaterEquityDaily
                tDSTimesByDate = res.DailyData
                tStyleStr = "M/d/yy"
        End Select
        ' An unlisted chart type leaves the list Nothing, so it returns Nothing just like an empty
        ' list.
        If tDSTimesByDate Is Nothing OrElse tDSTimesByDate.Count = 0 Then Return Nothing

        tDstable.Columns.Add(New Data.DataColumn("Period", GetType(String)))
        tDstable.Columns.Add(New Data.DataColumn(pmResources.Properties.Resources.STR_UNDERWATERPCT, GetType(Double)))
        tDstable.Columns.Add(New Data.DataColumn(pmResources.Properties.Resources.STR_NEWPEAK, GetType(Double)))

        Dim worstPct, tNewPeakPct, tPeriodPct As Double
        Dim i As Integer
        Dim tStartingEquity As Double
        Dim tRunningEquity As Double
        With res
            tStartingEquity = .InitialCapital
            tRunningEquity = tStartingEquity
            worstPct = 0
            tNewPeakPct = 0
            'Find the last gain to a new peak, used as the height of the new peak markers
            For i = 0 To tDSTimesByDate.Count - 1
                tRunningEquity += tDSTimesByDate(i).Change
                ' Reaching the peak exactly counts as a new peak, here and in the second pass.
                ' Example: capital 100000 with changes +5000, -2000, +4000 sets peaks at
                ' 105000 (gain 0.05) and 107000 (gain 2000/105000, about 0.019), so tNewPeakPct
                ' ends near 0.019.
                If tRunningEquity >= tStartingEquity Then
                    tNewPeakPct = (tRunningEquity - tStartingEquity) / tStartingEquity
                    tStartingEquity = tRunningEquity
                End If
            Next

            ' The second pass restarts equity and peak from the capital, so its peaks match the
            ' first pass.
            tStartingEquity = .InitialCapital
            tRunningEquity = tStartingEquity
            ' The marker height is a tenth of the last new-peak gain. Continuing the example
            ' above, 0.019 becomes about 0.0019; the second period then shows -2000 / 105000,
            ' about -0.019, which also becomes worstPct and MinimumY.
            tNewPeakPct = tNewPeakPct / 10
            For i = 0 To tDSTimesByDate.Count - 1
                tDSRow = tDstable.NewRow
                ' StartDate becomes label text here, so the Period column is a string whose month
                ' names follow the current culture.
                tDSRow(0) = tDSTimesByDate(i).StartDate.ToString(tStyleStr)
                tRunningEquity += tDSTimesByDate(i).Change

                If tRunningEquity >= tStartingEquity Then
                    tPeriodPct = 0
                    tDSRow(1) = 0
                    tDSRow(2) = tNewPeakPct
                    tStartingEquity = tRunningEquity

                Else
                    ' A zero peak yields 0 instead of dividing by zero.
                    If tStartingEquity <> 0 Then
                        tPeriodPct = (tRunningEquity - tStartingEquity) / tStartingEquity
                    Else
                        tPeriodPct = 0
                    End If
                    tDSRow(1) = tPeriodPct
                    tDSRow(2) = 0
                    ' worstPct starts at 0, so MinimumY is at most 0.
                    If tPeriodPct < worstPct Then worstPct = tPeriodPct

                End If

                tDstable.Rows.Add(tDSRow)
            Next

        End With
        tDstable.TableName = "Underwater"
        tDs.Tables.Add(tDstable)

        'Add the descriptive columns...
        tInfoDs.Columns.Add(New Data.DataColumn("ChartTitle", GetType(String)))
        tInfoDs.Columns.Add(New Data.DataColumn("MinimumY", GetType(Double)))
        tInfoDs.Columns.Add(New Data.DataColumn("MaximumY", GetType(Double)))
        tInfoDs.Columns.Add(New Data.DataColumn("TimePeriod", GetType(String)))

        tDSRow = tInfoDs.NewRow
        Select Case iType
            Case pmCharts.pmChart.pexChartType.pexUnderwaterEquityWeekly
                tDSRow(0) = pmResources.Properties.Resources.DISPLAY_CHART_TYPE_UNDERWATER_EQUITY_WEEKLY
                tDSRow(3) = "week"
            Case pmCharts.pmChart.pexChartType.pexUnderwaterEquityMonthly
                tDSRow(0) = pmResources.Properties.Resources.DISPLAY_CHART_TYPE_UNDERWATER_EQUITY_MONTHLY
                tDSRow(3) = "month"
            Case pmCharts.pmChart.pexChartType.pexUnderwaterEquityDaily
                tDSRow(0) = pmResources.Properties.Resources.DISPLAY_CHART_TYPE_UNDERWATER_EQUITY_DAILY
                tDSRow(3) = "day"
        End Select

        tDSRow(1) = worstPct
        tDSRow(2) = tNewPeakPct
        tInfoDs.Rows.Add(tDSRow)


        tInfoDs.TableName = "Config"
        tDs.Tables.Add(tInfoDs)

        Return tDs

    End Function

    ''' <summary>
    ''' Appends one line to slogFile, creating its folder first. The list items are joined with
    ''' commas and no quoting, so an item that contains a comma reads back as two fields. A Nothing
    ''' list writes an empty line. Every exception is swallowed, and the writer and stream are
    ''' closed in separate Try blocks so a failure closing one still lets the other close.
    ''' </summary>
    Private Shared Sub WriteTabbedData(ByVal fList As List(Of String), ByVal slogFile As String)
        Dim tStream As Stream = Nothing
        Dim tSW As StreamWriter = Nothing
        Dim tResult As String = ""
        Try

            'Append the string to the file.
            Dim tFI As New FileInfo(slogFile)
            If Not tFI.Directory.Exists Then
                tFI.Directory.Create()
            End If
            tStream = tFI.Open(FileMode.Append, FileAccess.Write)
            tSW = New StreamWriter(tStream)

            'Write a comma delimited line.
            If fList IsNot Nothing Then
                For i As Integer = 0 To fList.Count - 1
                    tResult += fList.Item(i)
                    If i < fList.Count - 1 Then tResult += ","
                Next
            End If
            tSW.WriteLine(tResult)
        Catch ex As Exception

        Finally
            Try
                If tSW IsNot Nothing Then
                    tSW.Close()
                End If
            Catch ex As Exception
            End Try
            Try
                If tStream IsNot Nothing Then
                    tStream.Close()
                End If
            Catch ex As Exception
                'We had a problem closing a previously opened file
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Compounds each window of N months, 12, 24 or 36 by chart type, that ends at month i, and
    ''' dates it by that month's StartDate. Example with N = 12 and 1% every month: 1.01^12 - 1,
    ''' about 0.1268. With fewer than N months no rows are made and Config keeps the seed extremes;
    ''' with no months at all the function returns Nothing.
    ''' </summary>
    Public Shared Function CreateRollingNMonthReturns(ByVal res As dspAnalysis, ByVal iType As pmCharts.pmChart.pexChartType) As DataSet
        Dim tDs As New DataSet()
        Dim tInfoDs As New Data.DataTable
        Dim tDstable As New Data.DataTable
        Dim tDRrow As Data.DataRow
        Dim worst As Double = Double.MaxValue
        Dim best As Double = Double.MinValue
        Dim tNPeriods As Integer

        Select Case iType
            Case pmCharts.pmChart.pexChartType.pexRolling12MonthReturn
                tNPeriods = 12
            Case pmCharts.pmChart.pexChartType.pexRolling24MonthReturn
                tNPeriods = 24
            Case pmCharts.pmChart.pexChartType.pexRolling36MonthReturn
                tNPeriods = 36
        End Select

        tDstable.Columns.Add(New Data.DataColumn(pmResources.Properties.Resources.STR_DATE, GetType(System.DateTime)))
        tDstable.Columns.Add(New Data.DataColumn("RollingReturnPct", GetType(Double)))

        With res
            Dim tMonthlyEqC As List(Of pmReports.ReportPeriodic.EquityPeriod) = res.MonthlyData
            If tMonthlyEqC Is Nothing OrElse tMonthlyEqC.Count = 0 Then Return Nothing

            ' The first window ends at index N - 1, the first month with N months up to and
            ' including itself.
            For i As Integer = tNPeriods - 1 To tMonthlyEqC.Count - 1

                Dim tTotalReturn As Double = 1
                For ri As Integer = 0 To tNPeriods - 1
                    ' Multiplying growth factors rather than adding returns gives the compounded
                    ' total.
                    tTotalReturn *= 1 + tMonthlyEqC(i - ri).PctChange
                Next
                tTotalReturn -= 1
                tDRrow = tDstable.NewRow
                tDRrow(0) = tMonthlyEqC(i).StartDate
                tDRrow(1) = tTotalReturn
                If tTotalReturn < worst Then worst = tTotalReturn
                If tTotalReturn > best Then best = tTotalReturn
                tDstable.Rows.Add(tDRrow)

            Next
        End With

        tDstable.TableName = "RollingReturns"
        tDs.Tables.Add(tDstable)

        'Add the descriptive columns...
        tInfoDs.Columns.Add(New Data.DataColumn("ChartTitle", GetType(String)))
        tInfoDs.Columns.Add(New Data.DataColumn("MinimumY", GetType(Double)))
        tInfoDs.Columns.Add(New Data.DataColumn("MaximumY", GetType(Double)))
        tInfoDs.Columns.Add(New Data.DataColumn("CurrencySymbol", GetType(String)))
        tDRrow = tInfoDs.NewRow

        'Add  the infoList to the dataset

        Select Case iType
            Case pmCharts.pmChart.pexChartType.pexRolling12MonthReturn
                tDRrow(0) = pmResources.Properties.Resources.DISPLAY_CHART_TYPE_12_MONTH_ROLLING_RETURN
            Case pmCharts.pmChart.pexChartType.pexRolling24MonthReturn
                tDRrow(0) = pmResources.Properties.Resources.DISPLAY_CHART_TYPE_24_MONTH_ROLLING_RETURN
            Case pmCharts.pmChart.pexChartType.pexRolling36MonthReturn
                tDRrow(0) = pmResources.Properties.Resources.DISPLAY_CHART_TYPE_36_MONTH_ROLLING_RETURN
        End Select

        tDRrow(1) = worst
        tDRrow(2) = best
        tDRrow(3) = "%"
        tInfoDs.Rows.Add(tDRrow)
        tInfoDs.TableName = "Config"
        tDs.Tables.Add(tInfoDs)

        Return tDs
    End Function

    ''' <summary>
    ''' Starting at the first month with a full window, takes each month's RollingSharpe over N
    ''' months from the period object. NaN values are left out, so the series can have gaps. The
    ''' currency slot is "%", as in the rolling return chart.
    ''' </summary>
    Public Shared Function CreateRollingNMonthSharpeRatio(ByVal res As dspAnalysis, ByVal iType As pmCharts.pmChart.pexChartType) As DataSet
        Dim tDs As New DataSet()
        Dim tInfoDs As New Data.DataTable
        Dim tDstable As New Data.DataTable
        Dim tDRrow As Data.DataRow
        Dim worst As Double = Double.MaxValue
        Dim best As Double = Double.MinValue
        Dim tNPeriods As Integer
        Select Case iType
            Case pmCharts.pmChart.pexChartType.pexRolling12MonthSharpe
                tNPeriods = 12
            Case pmCharts.pmChart.pexChartType.pexRolling24MonthSharpe
                tNPeriods = 24
            Case pmCharts.pmChart.pexChartType.pexRolling36MonthSharpe
                tNPeriods = 36
        End Select

        tDstable.Columns.Add(New Data.DataColumn(pmResources.Properties.Resources.STR_DATE, GetType(System.DateTime)))
        tDstable.Columns.Add(New Data.DataColumn("RollingSharpeRatio", GetType(Double)))

        With res
            Dim tMonthlyEqC As List(Of pmReports.ReportPeriodic.EquityPeriod) = res.MonthlyData
            If tMonthlyEqC Is Nothing OrElse tMonthlyEqC.Count = 0 Then Return Nothing
            Dim tSharpe As Double = 0
            For i As Integer = tNPeriods - 1 To tMonthlyEqC.Count - 1

                ' The ratio itself comes from the period object; this loop only filters NaN and
                ' tracks the range.
                tSharpe = tMonthlyEqC(i).RollingSharpe(tNPeriods)
                If Not Double.IsNaN(tSharpe) Then
                    tDRrow = tDstable.NewRow
                    tDRrow(0) = tMonthlyEqC(i).StartDate
                    tDRrow(1) = tSharpe
                    If tSharpe < worst Then worst = tSharpe
                    If tSharpe > best Then best = tSharpe
                    tDstable.Rows.Add(tDRrow)
                End If

            Next
        End With

        tDstable.TableName = "RollingSharpe"
        tDs.Tables.Add(tDstable)

        'Add the descriptive columns...
        tInfoDs.Columns.Add(New Data.DataColumn("ChartTitle", GetType(String)))
        tInfoDs.Columns.Add(New Data.DataColumn("MinimumY", GetType(Double)))
        tInfoDs.Columns.Add(New Data.DataColumn("MaximumY", GetType(Double)))
        tInfoDs.Columns.Add(New Data.DataColumn("CurrencySymbol", GetType(String)))
        tDRrow = tInfoDs.NewRow

        'Add  the infoList to the dataset

        Select Case iType
            Case pmCharts.pmChart.pexChartType.pexRolling12MonthSharpe
                tDRrow(0) = pmResources.Properties.Resources.DISPLAY_CHART_TYPE_12_MONTH_ROLLING_SHARPE_RATIO
            Case pmCharts.pmChart.pexChartType.pexRolling24MonthSharpe
                tDRrow(0) = pmResources.Properties.Resources.DISPLAY_CHART_TYPE_24_MONTH_ROLLING_SHARPE_RATIO
            Case pmCharts.pmChart.pexChartType.pexRolling36MonthSharpe
                tDRrow(0) = pmResources.Properties.Resources.DISPLAY_CHART_TYPE_36_MONTH_ROLLING_SHARPE_RATIO
        End Select

        tDRrow(1) = worst
        tDRrow(2) = best
        tDRrow(3) = "%"
        tInfoDs.Rows.Add(tDRrow)
        tInfoDs.TableName = "Config"
        tDs.Tables.Add(tInfoDs)

        Return tDs
    End Function

    ''' <summary>
    ''' One point per month with its PctChange; Config's range is the lowest and highest month.
    ''' Returns Nothing for a missing or empty month list.
    ''' </summary>
    Public Shared Function CreateMonthlyPctReturn(ByVal res As dspAnalysis) As DataSet
        Dim tBar As Integer
        Dim worst, best As Double
        Dim bdate As Date
        Dim tDs As New DataSet()
        Dim tInfoDs As New Data.DataTable
        Dim tDstable As New Data.DataTable
        Dim tDRrow As Data.DataRow

        With res
            Dim tMonthlyEqC As List(Of pmReports.ReportPeriodic.EquityPeriod) = res.MonthlyData
            If tMonthlyEqC Is Nothing OrElse tMonthlyEqC.Count = 0 Then Return Nothing

            tDstable.Columns.Add(New Data.DataColumn(pmResources.Properties.Resources.STR_DATE, GetType(System.DateTime)))
            tDstable.Columns.Add(New Data.DataColumn(pmResources.Properties.Resources.STR_REPORT_PCT, GetType(Double)))
            best = Double.MinValue
            worst = Double.MaxValue
            For tBar = 0 To tMonthlyEqC.Count - 1
                tDRrow = tDstable.NewRow
                Dim tNPeriodPctChange As Double = tMonthlyEqC(tBar).PctChange
                bdate = tMonthlyEqC(tBar).StartDate
                If best < tNPeriodPctChange Then best = tNPeriodPctChange
                If worst > tNPeriodPctChange Then worst = tNPeriodPctChange
                tDRrow(0) = bdate
                tDRrow(1) = tNPeriodPctChange
                tDstable.Rows.Add(tDRrow)

            Next
        End With
        tDstable.TableName = "MonthlyRTN"
        tDs.Tables.Add(tDstable)

        tInfoDs.Columns.Add(New Data.DataColumn("ChartTitle", GetType(String)))
        tInfoDs.Columns.Add(New Data.DataColumn("MinimumY", GetType(Double)))
        tInfoDs.Columns.Add(New Data.DataColumn("MaximumY", GetType(Double)))
        tInfoDs.Columns.Add(New Data.DataColumn("CurrencySymbol", GetType(String)))

        tDRrow = tInfoDs.NewRow
        tDRrow(0) = pmResources.Properties.Resources.DISPLAY_CHART_TYPE_MONTHLY_RETURN_PCT
        tDRrow(1) = worst
        tDRrow(2) = best
        tDRrow(3) = "%"
        tInfoDs.Rows.Add(tDRrow)
        tInfoDs.TableName = "Config"
        tDs.Tables.Add(tInfoDs)

        Return tDs
    End Function

    ''' <summary>
    ''' Charts VAMI on one axis and the period drawdown on a second axis, using monthly or weekly
    ''' data by chart type. Each period multiplies VAMI by 1 + PctChange, and -Abs makes the
    ''' drawdown negative. Example: returns of 0.02 then -0.01 give 1020 and 1009.8. MinimumY2 and
    ''' MaximumY2 cover only the period drawdowns, not the 0 of the starting point.
    ''' </summary>
    Public Shared Function CreateVAMIandDrowDown(ByVal res As dspAnalysis, ByVal chartType As pmCharts.pmChart.pexChartType) As DataSet
        Dim vami, tRTN, worst, best, worstDD, bestDD, dd As Double
        Dim tDs As New DataSet()
        Dim tInfoDs As New Data.DataTable
        Dim tDstable As New Data.DataTable
        Dim tDRrow As Data.DataRow
        Dim tPeriodList As List(Of pmReports.ReportPeriodic.EquityPeriod) = Nothing

        Select Case chartType
            Case pmCharts.pmChart.pexChartType.pexVAMIandMonthlyDraw
                tPeriodList = res.MonthlyData
            Case pmCharts.pmChart.pexChartType.pexVAMIandWeeklyDraw
                tPeriodList = res.WeeklyData
        End Select

        If tPeriodList Is Nothing OrElse tPeriodList.Count = 0 Then Return Nothing

        tDstable.Columns.Add(New Data.DataColumn(pmResources.Properties.Resources.STR_DATE, GetType(System.DateTime)))
        tDstable.Columns.Add(New Data.DataColumn("VAMI", GetType(Double)))
        tDstable.Columns.Add(New Data.DataColumn(pmResources.Properties.Resources.STR_DRAWDOWN, GetType(Double)))

        With res
            ' The index starts at 1000. worst and best are seeded with it, so the VAMI range
            ' always includes 1000.
            vami = 1000
            worst = vami
            best = vami
            worstDD = Double.MaxValue
            bestDD = Double.MinValue
            ' An extra point one period before the first StartDate holds the starting 1000 and a
            ' zero drawdown, so the line starts from the base level.
            Dim tAddPointAtStartDate As Date = tPeriodList(0).StartDate
            Select Case chartType
                Case pmCharts.pmChart.pexChartType.pexVAMIandMonthlyDraw
                    tAddPointAtStartDate = tAddPointAtStartDate.AddMonths(-1)
                Case pmCharts.pmChart.pexChartType.pexVAMIandWeeklyDraw
                    tAddPointAtStartDate = tAddPointAtStartDate.AddDays(-7)
            End Select

            tDRrow = tDstable.NewRow
            tDRrow(0) = tAddPointAtStartDate
            tDRrow(1) = vami
            tDRrow(2) = 0
            tDstable.Rows.Add(tDRrow)

            For tPeriodIDX As Integer = 0 To tPeriodList.Count - 1
                tDRrow = tDstable.NewRow
                tRTN = tPeriodList(tPeriodIDX).PctChange
                vami = (1 + tRTN) * vami
                dd = -Math.Abs(tPeriodList(tPeriodIDX).Drawdown)
                tDRrow(0) = tPeriodList(tPeriodIDX).StartDate
                tDRrow(1) = vami
                tDRrow(2) = dd
                If worst > vami Then worst = vami
                If best < vami Then best = vami
                If worstDD > dd Then worstDD = dd
                If bestDD < dd Then bestDD = dd

                tDstable.Rows.Add(tDRrow)
            Next
        End With
        tDstable.TableName = "VAMI"
        tDs.Tables.Add(tDstable)

        'Add the descriptive columns...
        tInfoDs.Columns.Add(New Data.DataColumn("ChartTitle", GetType(String)))
        tInfoDs.Columns.Add(New Data.DataColumn("MinimumY", GetType(Double)))
        tInfoDs.Columns.Add(New Data.DataColumn("MaximumY", GetType(Double)))
        tInfoDs.Columns.Add(New Data.DataColumn("MinimumY2", GetType(Double)))
        tInfoDs.Columns.Add(New Data.DataColumn("MaximumY2", GetType(Double)))
        tInfoDs.Columns.Add(New Data.DataColumn("CurrencySymbol", GetType(String)))
        tInfoDs.Columns.Add(New Data.DataColumn("TimePeriod", GetType(String)))
        'Add  the infoList to the dataset
        tDRrow = tInfoDs.NewRow
        Select Case chartType
            Case pmCharts.pmChart.pexChartType.pexVAMIandMonthlyDraw
                tDRrow(0) = pmResources.Properties.Resources.DISPLAY_CHART_TYPE_VAMI_AND_MONTHLY_DRAWDOWN
                tDRrow(6) = "month"
            Case pmCharts.pmChart.pexChartType.pexVAMIandWeeklyDraw
                tDRrow(0) = pmResources.Properties.Resources.DISPLAY_CHART_TYPE_VAMI_AND_WEEKLY_DRAWDOWN
                tDRrow(6) = "week"
        End Select


        tDRrow(1) = worst
        tDRrow(2) = best
        tDRrow(3) = worstDD
        tDRrow(4) = bestDD
        tDRrow(5) = res.GetInfoValue("CURRENCYSYMBOL")
        tInfoDs.Rows.Add(tDRrow)
        tInfoDs.TableName = "Config"
        tDs.Tables.Add(tInfoDs)

        Return tDs
    End Function

    ''' <summary>
    ''' Monthly-only VAMI with a base point one month before the first month. Unlike
    ''' CreateVAMIandDrowDown, a negative index is multiplied by 1 - PctChange. Example: at -100, a
    ''' return of 0.1 gives -90 rather than -110.
    ''' </summary>
    Public Shared Function CreateVAMI(ByVal res As dspAnalysis) As DataSet
        Dim vami, tRTN, worst, best As Double
        Dim tDs As New DataSet()
        Dim tInfoDs As New Data.DataTable
        Dim tDstable As New Data.DataTable
        Dim tDRrow As Data.DataRow

        With res
            Dim tMonthlyEqC As List(Of pmReports.ReportPeriodic.EquityPeriod) = res.MonthlyData
            If tMonthlyEqC Is Nothing OrElse tMonthlyEqC.Count = 0 Then Return Nothing

            tDstable.Columns.Add(New Data.DataColumn(pmResources.Properties.Resources.STR_DATE, GetType(System.DateTime)))
            tDstable.Columns.Add(New Data.DataColumn("VAMI", GetType(Double)))

            vami = 1000
            worst = vami
            best = vami

            If tMonthlyEqC.Count > 0 Then
                Dim tFirstDate As Date = tMonthlyEqC(0).StartDate.AddMonths(-1)
                tDRrow = tDstable.NewRow
                tDRrow(0) = tFirstDate
                tDRrow(1) = vami
                tDstable.Rows.Add(tDRrow)
            End If
            For tMonth As Integer = 0 To tMonthlyEqC.Count - 1
                tDRrow = tDstable.NewRow
                tRTN = tMonthlyEqC(tMonth).PctChange

                If vami < 0 Then
                    vami = (1 - tRTN) * vami
                Else
                    vami = (1 + tRTN) * vami
                End If
                tDRrow(0) = tMonthlyEqC(tMonth).StartDate
                tDRrow(1) = vami
                If worst > vami Then worst = vami
                If best < vami Then best = vami

                tDstable.Rows.Add(tDRrow)
            Next

        End With
        tDstable.TableName = "VAMI"
        tDs.Tables.Add(tDstable)

        'Add the descriptive columns...
        tInfoDs.Columns.Add(New Data.DataColumn("ChartTitle", GetType(String)))
        tInfoDs.Columns.Add(New Data.DataColumn("MinimumY", GetType(Double)))
        tInfoDs.Columns.Add(New Data.DataColumn("MaximumY", GetType(Double)))
        tInfoDs.Columns.Add(New Data.DataColumn("CurrencySymbol", GetType(String)))

        'Add  the infoList to the dataset
        tDRrow = tInfoDs.NewRow
        tDRrow(0) = pmResources.Properties.Resources.DISPLAY_CHART_TYPE_VAMI
        tDRrow(1) = worst
        tDRrow(2) = best
        tDRrow(3) = res.GetInfoValue("CURRENCYSYMBOL")
        tInfoDs.Rows.Add(tDRrow)
        tInfoDs.TableName = "Config"
        tDs.Tables.Add(tInfoDs)

        Return tDs
    End Function


    ''' <summary>
    ''' Histogram of period returns that uses the same step and bucket rules as
    ''' CreateDistributionTrades, applied to each daily, weekly, monthly or annual PctChange. Any
    ''' chart type other than the first three picks annual data. The period list must not be
    ''' Nothing. Example: monthly returns from -0.03 to 0.05 give a range of 0.08 and a target of
    ''' 0.4 points, which snaps to 0.5 points, a bucket width of 0.005.
    ''' </summary>
    Public Shared Function CreateDistributionReturns(ByVal iType As pmCharts.pmChart.pexChartType, ByVal res As dspAnalysis) As DataSet
        Dim tPeriods As List(Of pmReports.ReportPeriodic.EquityPeriod)
        Dim tChartTitle As String = ""
        Select Case iType
            Case pmCharts.pmChart.pexChartType.pexHistoDailyPctReturn
                tChartTitle = pmResources.Properties.Resources.DISPLAY_CHART_TYPE_DAILY_RETURN_PCT
                tPeriods = res.DailyData
            Case pmCharts.pmChart.pexChartType.pexHistoWeeklyPctReturn
                tChartTitle = pmResources.Properties.Resources.DISPLAY_CHART_TYPE_WEEKLY_RETURN_PCT
                tPeriods = res.WeeklyData
            Case pmCharts.pmChart.pexChartType.pexHistoMonthlyPctReturn
                tPeriods = res.MonthlyData
                tChartTitle = pmResources.Properties.Resources.DISPLAY_CHART_TYPE_MONTHLY_RETURN_PCT
            Case Else
                tPeriods = res.AnnualData
                tChartTitle = pmResources.Properties.Resources.DISPLAY_CHART_TYPE_ANNUAL_RETURN_PCT
        End Select

        'Now find the maximum and minimum values.

        Dim tMinValue As Double = Double.MaxValue
        Dim tMaxValue As Double = Double.MinValue
        For tIndex As Integer = 0 To tPeriods.Count - 1
            Dim val As Double = tPeriods(tIndex).PctChange
            If (tMinValue > val) Then tMinValue = val
            If (tMaxValue < val) Then tMaxValue = val
        Next

        ' As in the trade histogram, clamping anchors the edges at 0, and an empty list gives a
        ' zero range and the 1-point step.
        If tMinValue > 0 Then tMinValue = 0
        If tMaxValue < 0 Then tMaxValue = 0

        'Determine a step value
        Dim tDisplayRange As Double = (tMaxValue - tMinValue)
        'If the range is 397%
        '   Then the maxy will be 4 * 20 =>80
        '   tStep will be  0.01 * 0.2 = 0.2
        'If the range is (y-0.001, y+0.002)
        '   Then the maxy will be   .01 * 20 => 0.2
        '   tStep will be  0.0001 * 20 =>  0.002       
        'If the range is (y-0.3, y+4)
        '   Then the maxy will be   1 * 20 => 20
        '   tStep will be  0.1 * 20 => 2
        Dim tUnroundedStepSize As Double = tDisplayRange * 100 / 20
        Dim tStepValue As Double = 0

        If tDisplayRange = 0 Then
            tStepValue = 1  'This is a rare case
        ElseIf tUnroundedStepSize > 0.5 Then
            tStepValue = Math.Ceiling(tUnroundedStepSize)
        ElseIf tUnroundedStepSize > 0.25 Then
            tStepValue = 0.5
        ElseIf tUnroundedStepSize > 0.1 Then
            tStepValue = 0.25
        ElseIf tUnroundedStepSize > 0.05 Then
            tStepValue = 0.1
        ElseIf tUnroundedStepSize > 0.025 Then
            tStepValue = 0.05
        ElseIf tUnroundedStepSize > 0.01 Then
            tStepValue = 0.025
        Else
            tStepValue = 0.01
            While tUnroundedStepSize < tStepValue / 10
                tStepValue /= 10
            End While
        End If
        tStepValue /= 100

        'Now make the range of V values
        Dim tVList As New System.Collections.SortedList
        Dim lValue As Double = 0
        Do
            tVList.Add(lValue, 0)
            lValue += tStepValue
        Loop Until lValue > tMaxValue

        lValue = -tStepValue
        Do
            tVList.Add(lValue, 0)
            lValue -= tStepValue
        Loop Until lValue < tMinValue

        tVList.Add(Double.PositiveInfinity, 0)

        'Now we need to make a dataset and a table and add the data to it
        Dim tDS As New DataSet
        Dim tdsTable As DataTable = tDS.Tables.Add("DistReturn")
        tdsTable.Columns.Add(New DataColumn("limtext", GetType(String)))
        tdsTable.Columns.Add(New DataColumn("numpoint", GetType(Double)))

        'Count each return into its range
        For tIndex As Integer = 0 To tPeriods.Count - 1
            Dim val As Double = tPeriods(tIndex).PctChange
            For Each lpct As Double In tVList.Keys
                ' Same first-key-greater rule: a return lands in the bucket whose upper edge is
                ' the first key above it.
                If val < lpct Then
                    tVList(lpct) = CInt(tVList(lpct)) + 1
                    Exit For
                End If
            Next
        Next

        'Now create the range labels for the datatable presentation

        Dim tMaxCount As Integer = 0
        For tIndex As Integer = 0 To tVList.Count - 1
            Dim tV As Double = CDbl(tVList.GetKey(tIndex))
            Dim tPrevV As Double = Double.NegativeInfinity
            If tIndex > 0 Then tPrevV = CDbl(tVList.GetKey(tIndex - 1))
            Dim tCount As Integer = CInt(tVList(tV))
            Dim tlim As String
            If tIndex = 0 Then
                tlim = "< " & (tV * 100).ToString & "%"
            ElseIf tIndex = tVList.Count - 1 Then
                tlim = "> " & (tPrevV * 100).ToString & "%"
            Else
                tlim = (tPrevV * 100).ToString & "% to " & (tV * 100).ToString & "%"
            End If
            Dim tdsRow As Data.DataRow = tdsTable.NewRow
            tdsRow(0) = tlim
            tdsRow(1) = tCount

            tdsTable.Rows.Add(tdsRow)
            If tCount > tMaxCount Then tMaxCount = tCount

        Next
        'Now add the information for the chart
        Dim tInfoDs As Data.DataTable = tDS.Tables.Add("Config")
        tInfoDs.Columns.Add(New Data.DataColumn("ChartTitle", GetType(String)))
        tInfoDs.Columns.Add(New Data.DataColumn("MinimumY", GetType(Double)))
        tInfoDs.Columns.Add(New Data.DataColumn("MaximumY", GetType(Double)))
        tInfoDs.Columns.Add(New Data.DataColumn("CurrencySymbol", GetType(String)))

        Dim tDSRowInfo As Data.DataRow
        tDSRowInfo = tInfoDs.NewRow
        tDSRowInfo(0) = tChartTitle
        ' MinimumY 0 and MaximumY the largest bucket count, as in the trade histogram.
        tDSRowInfo(1) = 0
        tDSRowInfo(2) = tMaxCount
        tDSRowInfo(3) = res.GetInfoValue("CURRENCYSYMBOL")
        tInfoDs.Rows.Add(tDSRowInfo)

        Return tDS
    End Function

    ''' <summary>
    ''' Pairs each month's cumulative return on the initial capital with that month's PctChange. The
    ''' cumulative return comes from a running equity built from each month's Change.
    ''' res.MonthlyData must not be Nothing.
    ''' </summary>
    Public Shared Function CreateCummReturnAndMonthlyReturn(ByVal res As dspAnalysis) As DataSet

        Dim tInfoDs As New Data.DataTable
        Dim tDstable As New Data.DataTable

        Dim tMaxCummReturn As Double = Double.MinValue
        Dim tMinCummReturn As Double = Double.MaxValue
        Dim tMaxMonthlyReturn As Double = Double.MinValue
        Dim tMinMonthlyReturn As Double = Double.MaxValue
        Dim tDRrow As Data.DataRow

        With res
            Dim tMonthlyEqC As List(Of pmReports.ReportPeriodic.EquityPeriod) = res.MonthlyData

            tDstable.Columns.Add(New Data.DataColumn(pmResources.Properties.Resources.STR_DATE, GetType(System.DateTime)))
            tDstable.Columns.Add(New Data.DataColumn("CummReturn", GetType(Double)))
            tDstable.Columns.Add(New Data.DataColumn(pmResources.Properties.Resources.STR_RETURN, GetType(Double)))

            Dim tInitialCapital As Double = .InitialCapital
            Dim runningEquity As Double = tInitialCapital
            Dim tCummReturn As Double
            Dim tMonthlyReturn As Double
            Dim tDateNow As Date
            For tMonth As Integer = 0 To tMonthlyEqC.Count - 1
                tDRrow = tDstable.NewRow
                runningEquity += tMonthlyEqC(tMonth).Change

                ' Zero capital yields 0 for every month instead of dividing by zero.
                If tInitialCapital <> 0 Then
                    tCummReturn = (runningEquity / tInitialCapital) - 1
                Else
                    tCummReturn = 0
                End If


                tMonthlyReturn = tMonthlyEqC(tMonth).PctChange
                tDateNow = tMonthlyEqC(tMonth).StartDate
                If tMaxCummReturn < tCummReturn Then tMaxCummReturn = tCummReturn
                If tMinCummReturn > tCummReturn Then tMinCummReturn = tCummReturn
                If tMinMonthlyReturn > tMonthlyReturn Then tMinMonthlyReturn = tMonthlyReturn
                If tMaxMonthlyReturn < tMonthlyReturn Then tMaxMonthlyReturn = tMonthlyReturn
                tDRrow(0) = tDateNow
                tDRrow(1) = tCummReturn
                tDRrow(2) = tMonthlyReturn
                tDstable.Rows.Add(tDRrow)
            Next

        End With
        ' The Y range is first merged across both series, then both ends are multiplied by 1.1:
        ' -0.05 and 0.30 become -0.055 and 0.33, while a positive minimum such as 0.01 moves up to
        ' 0.011.
        If tMinCummReturn > tMinMonthlyReturn Then tMinCummReturn = tMinMonthlyReturn
        If tMaxCummReturn < tMaxMonthlyReturn Then tMaxCummReturn = tMaxMonthlyReturn

        tDstable.TableName = "ReturnMonthly"
        Dim tDs As New DataSet()
        tDs.Tables.Add(tDstable)


        'Add the descriptive columns...

        tInfoDs.Columns.Add(New Data.DataColumn("ChartTitle", GetType(String)))
        tInfoDs.Columns.Add(New Data.DataColumn("MinimumY", GetType(Double)))
        tInfoDs.Columns.Add(New Data.DataColumn("MaximumY", GetType(Double)))

        'Add  the infoList to the dataset
        tDRrow = tInfoDs.NewRow
        tDRrow(0) = pmResources.Properties.Resources.DISPLAY_CHART_TYPE_CUMMULATIVE_RETURN_MONTLY_RETURN_PCT
        tDRrow(1) = tMinCummReturn * 1.1
        tDRrow(2) = tMaxCummReturn * 1.1

        tInfoDs.Rows.Add(tDRrow)
        tInfoDs.TableName = "Config"
        tDs.Tables.Add(tInfoDs)

        Return tDs
    End Function


    ''' <summary>
    ''' Daily cumulative return on the initial capital, together with the drawdown from a high-water
    ''' mark that starts at the capital. A day at or above the mark resets it and shows 0 drawdown.
    ''' Example: capital 100000 with +3000 then -6000 gives returns of 0.03 and -0.03 and drawdowns
    ''' of 0 and -6000 / 103000, about -0.058. The Y range spans both series, and res.DailyData must
    ''' not be Nothing.
    ''' </summary>
    Public Shared Function CreateCummReturnAndDailyDrawDown(ByVal res As dspAnalysis) As DataSet
        Dim tDs As New DataSet()
        Dim tInfoDs As New Data.DataTable
        Dim tDstable As New Data.DataTable

        Dim best As Double = Double.MinValue
        Dim worst As Double = Double.MaxValue
        Dim tDRrow As Data.DataRow

        With res
            Dim tDailyEqD As List(Of pmReports.ReportPeriodic.EquityPeriod) = res.DailyData
            Dim tHWM As Double

            Dim tDayReturn As Double
            Dim tDayDrawDown As Double

            tDstable.Columns.Add(New Data.DataColumn(pmResources.Properties.Resources.STR_DATE, GetType(System.DateTime)))
            tDstable.Columns.Add(New Data.DataColumn(pmResources.Properties.Resources.STR_RETURN, GetType(Double)))
            tDstable.Columns.Add(New Data.DataColumn(pmResources.Properties.Resources.STR_DRAWDOWN, GetType(Double)))
            Dim tInitialCapital As Double = .InitialCapital
            Dim tRunningEquity As Double = tInitialCapital
            tHWM = tInitialCapital

            Dim tDateNow As Date


            For tDay As Integer = 0 To tDailyEqD.Count - 1
                tDRrow = tDstable.NewRow
                tRunningEquity += tDailyEqD(tDay).Change
                If tRunningEquity >= tHWM Then
                    tHWM = tRunningEquity
                    tDayDrawDown = 0.0
                Else
                    tDayDrawDown = (tRunningEquity - tHWM) / tHWM
                End If
                If tInitialCapital <> 0 Then
                    tDayReturn = tRunningEquity / tInitialCapital - 1
                Else
                    tDayReturn = 0
                End If
                tDateNow = tDailyEqD(tDay).StartDate
                If best < tDayReturn Then best = tDayReturn
                If worst > tDayReturn Then worst = tDayReturn
                If worst > tDayDrawDown Then worst = tDayDrawDown
                If best < tDayDrawDown Then best = tDayDrawDown

                tDRrow(0) = tDateNow
                tDRrow(1) = tDayReturn
                tDRrow(2) = tDayDrawDown
                tDstable.Rows.Add(tDRrow)
            Next

        End With
        tDstable.TableName = "ReturnDraw"
        tDs.Tables.Add(tDstable)


        'Add the descriptive columns...

        tInfoDs.Columns.Add(New Data.DataColumn("ChartTitle", GetType(String)))
        tInfoDs.Columns.Add(New Data.DataColumn("MinimumY", GetType(Double)))
        tInfoDs.Columns.Add(New Data.DataColumn("MaximumY", GetType(Double)))

        'Add  the infoList to the dataset
        tDRrow = tInfoDs.NewRow
        tDRrow(0) = pmResources.Properties.Resources.DISPLAY_CHART_TYPE_CUMMULATIVE_RETURN_DRAWDOWN_PCT  'This chart title is used in the combo box.
        tDRrow(1) = worst
        tDRrow(2) = best
        tInfoDs.Rows.Add(tDRrow)
        tInfoDs.TableName = "Config"

        tDs.Tables.Add(tInfoDs)

        Return tDs
    End Function

    ''' <summary>
    ''' Charts res.EquityCashOnHand per bar, then appends one more row that repeats the last bar's
    ''' date and value. With no bars that row is dated today and holds the initial capital. When the
    ''' lowest value is below 0, Config gains a ConstantLines column holding 0.
    ''' </summary>
    Public Shared Function CreateUnusedCapital(ByVal res As dspAnalysis) As DataSet
        Dim tBar As Integer
        Dim valueSmall As Double
        Dim valueLarge As Double
        Dim runningEquity As Double
        Dim DSBarDate As Date
        Dim tDs As New DataSet()
        Dim tInfoDs As New Data.DataTable
        Dim tDstable As New Data.DataTable

        With res
            runningEquity = .InitialCapital
            tDstable.Columns.Add(New Data.DataColumn(pmResources.Properties.Resources.STR_DATE, GetType(System.DateTime)))
            tDstable.Columns.Add(New Data.DataColumn(pmResources.Properties.Resources.STR_REPORT_PCT, GetType(Double)))
            valueLarge = Double.MinValue
            valueSmall = Double.MaxValue
            DSBarDate = DateAndTime.Today
            Dim tDRrow As Data.DataRow
            For tBar = 0 To res.BarCount - 1
                tDRrow = tDstable.NewRow
                DSBarDate = res.BarDate(tBar)
                runningEquity = res.EquityCashOnHand(tBar)
                If valueLarge < runningEquity Then valueLarge = runningEquity
                If valueSmall > runningEquity Then valueSmall = runningEquity
                tDRrow(0) = DSBarDate
                tDRrow(1) = runningEquity
                tDstable.Rows.Add(tDRrow)
            Next
            tDRrow = tDstable.NewRow

            If valueLarge < runningEquity Then valueLarge = runningEquity
            If valueSmall > runningEquity Then valueSmall = runningEquity

            tDRrow(0) = DSBarDate
            tDRrow(1) = runningEquity
            tDstable.Rows.Add(tDRrow)
        End With
        tDstable.TableName = "UnusedCap"
        tDs.Tables.Add(tDstable)

        'Add the descriptive columns...

        tInfoDs.Columns.Add(New Data.DataColumn("ChartTitle", GetType(String)))
        tInfoDs.Columns.Add(New Data.DataColumn("MinimumY", GetType(Double)))
        tInfoDs.Columns.Add(New Data.DataColumn("MaximumY", GetType(Double)))
        tInfoDs.Columns.Add(New Data.DataColumn("CurrencySymbol", GetType(String)))

        ' The column exists only for a negative minimum, and index 4 is written only in that same
        ' case.
        If valueSmall < 0 Then tInfoDs.Columns.Add(New Data.DataColumn("ConstantLines", GetType(String)))

        'Add  the infoList to the dataset
        Dim tInfoRow As Data.DataRow = tInfoDs.NewRow
        tInfoRow(0) = pmResources.Properties.Resources.DISPLAY_CHART_TYPE_UNUSED_CAPITAL
        tInfoRow(1) = valueSmall
        tInfoRow(2) = valueLarge
        tInfoRow(3) = res.GetInfoValue("CURRENCYSYMBOL")
        If valueSmall < 0 Then
            tInfoRow(4) = 0
        End If
        tInfoDs.Rows.Add(tInfoRow)
        tInfoDs.TableName = "Config"
        tDs.Tables.Add(tInfoDs)

        Return tDs
    End Function

    ''' <summary>
    ''' Plots one efficiency value per exit row against its TradeNumber: total, entry or exit
    ''' efficiency by chart type, skipping NaN values. The mean of the plotted values, rounded to 4
    ''' places, goes into Config as ConstantLine. Example: 0.4, 0.6 and 0.55 give a mean of 0.5167.
    ''' </summary>
    Public Shared Function CreateTotalEfficiency(ByVal iType As pmCharts.pmChart.pexChartType, ByVal res As dspAnalysis) As DataSet
        Dim Ek As Double
        Dim tTotEff As Double = 0
        Dim tDs As New DataSet()
        Dim tInfoDs As New Data.DataTable
        Dim tDstable As New Data.DataTable
        Dim tDRrow As Data.DataRow

        tDstable.Columns.Add(New Data.DataColumn("Eff", GetType(Double)))
        tDstable.Columns.Add(New Data.DataColumn("TradeNum", GetType(Long)))

        Dim tBest As Double = Double.MinValue
        Dim tWorst As Double = Double.MaxValue

        Dim i As Integer

        Dim tEffByTradeRow As New System.Collections.SortedList
        Dim tTradeDS As DataTable = res.TradeTable
        If tTradeDS IsNot Nothing Then
            For iTrade As Integer = 0 To tTradeDS.Rows.Count - 1
                Dim tDSTradeRow As DataRow = tTradeDS.Rows(iTrade)
                'The trade row number is the key, so the list links back to the trade table

                If pmData.IsTradeExit(dspBase.GetDBString(tDSTradeRow, "Type")) Then
                    Select Case iType
                        Case pexChartType.pexTotalEfficiency
                            Ek = dspBase.GetDBDouble(tDSTradeRow, "Efficiency")
                        Case pexChartType.pexTradeEntryEfficiency
                            Ek = dspBase.GetDBDouble(tDSTradeRow, "EntryEfficiency")
                        Case pexChartType.pexTradeExitEfficiency
                            Ek = dspBase.GetDBDouble(tDSTradeRow, "ExitEfficiency")

                    End Select

                    If Not Double.IsNaN(Ek) Then
                        ' Trade table order is kept because the integer keys sort ascending.
                        tEffByTradeRow.Add(iTrade, Ek)
                    End If

                End If
            Next
        End If

        For i = 0 To tEffByTradeRow.Count - 1
            tDRrow = tDstable.NewRow
            Dim tTradeRowID As Integer = CInt(tEffByTradeRow.GetKey(i))

            Ek = CDbl(tEffByTradeRow.Item(tTradeRowID))
            tDRrow(1) = dspBase.GetDBInteger(tTradeDS.Rows(tTradeRowID), "TradeNumber")
            If Ek > tBest Then tBest = Ek
            If Ek < tWorst Then tWorst = Ek
            tTotEff += Ek
            tDRrow(0) = Ek
            tDstable.Rows.Add(tDRrow)
        Next
        ' With no values the mean stays 0 and nothing is divided.
        If tEffByTradeRow.Count > 0 Then
            tTotEff /= tEffByTradeRow.Count
            tTotEff = Math.Round(tTotEff, 4)
        End If
        tDstable.TableName = "TotEff"
        tDs.Tables.Add(tDstable)

        'Add the descriptive columns...
        tInfoDs.Columns.Add(New Data.DataColumn("ChartTitle", GetType(String)))
        tInfoDs.Columns.Add(New Data.DataColumn("MinimumY", GetType(Double)))
        tInfoDs.Columns.Add(New Data.DataColumn("MaximumY", GetType(Double)))
        tInfoDs.Columns.Add(New Data.DataColumn("ConstantLine", GetType(Double)))

        'Add  the infoList to the dataset
        tDRrow = tInfoDs.NewRow

        Dim txTitle As String = ""

        Select Case iType
            Case pexChartType.pexTotalEfficiency
                txTitle = pmResources.Properties.Resources.DISPLAY_CHART_TYPE_TOTAL_EFFICIENCY
            Case pexChartType.pexTradeEntryEfficiency
                txTitle = pmResources.Properties.Resources.DISPLAY_CHART_TYPE_ENTRY_EFFICIENCY
            Case pexChartType.pexTradeExitEfficiency
                txTitle = pmResources.Properties.Resources.DISPLAY_CHART_TYPE_EXIT_EFFICIENCY
        End Select

        tDRrow(0) = txTitle
        ' MinimumY is at most 0, so the axis includes zero even when every efficiency is positive.
        tDRrow(1) = Math.Min(0, tWorst)
        tDRrow(2) = tBest
        tDRrow(3) = tTotEff
        tInfoDs.Rows.Add(tDRrow)
        tInfoDs.TableName = "Config"
        tDs.Tables.Add(tInfoDs)

        Return tDs

    End Function

    ''' <summary>
    ''' Divides the chosen open-position column by Equity on each row of the equity table. Example:
    ''' EqOpenNet 25000 with Equity 100000 gives 0.25. A row with zero Equity leaves Open empty
    ''' rather than dividing. Config has only the title.
    ''' </summary>
    Public Shared Function CreateOpenPositionPct(ByVal iType As pmCharts.pmChart.pexChartType, ByVal res As dspAnalysis) As DataSet
        'Put together a new dataset
        '   contains a datatable 
        '   Will have a row schema for the table
        '       BarDate
        '       Open position as a fraction of equity
        'Second table will be the configuration table
        Dim tDTInfo As New DataTable
        Dim tDT As New DataTable
        Dim tDS As DataSet
        Dim tDSRow As DataRow

        tDT.Columns.Add(New DataColumn(pmResources.Properties.Resources.STR_DATE, GetType(System.DateTime)))
        tDT.Columns.Add(New DataColumn("Open", GetType(Double)))

        ' This reads the equity table with True as its first argument, where the other readers
        ' here pass False, and uses the rows in the order the table returns them, with no sort.
        Dim tRows As DataTable = res.EquityTable(True, -1)
        For Each lrow As DataRow In tRows.Rows

            tDSRow = tDT.NewRow
            tDSRow(pmResources.Properties.Resources.STR_DATE) = lrow("EquityDate")
            Dim tEquity As Double = CType(lrow("Equity"), Double)
            Dim val As Double
            Select Case iType
                Case pexChartType.pexOpenPositionPctNet
                    val = CType(lrow("EqOpenNet"), Double)
                Case pexChartType.pexOpenPositionPctLong
                    val = CType(lrow("EqOpenLong"), Double)
                Case pexChartType.pexOpenPositionPctShort
                    val = CType(lrow("EqOpenShort"), Double)
                Case pexChartType.pexOpenPositionPctGross
                    val = CType(lrow("EqOpenGross"), Double)
            End Select
            If tEquity <> 0 Then tDSRow("Open") = val / tEquity
            tDT.Rows.Add(tDSRow)
        Next
        tDT.TableName = "OpenPos"
        tDS = New DataSet
        tDS.Tables.Add(tDT)

        tDTInfo.Columns.Add(New DataColumn("ChartTitle", GetType(String)))
        tDSRow = tDTInfo.NewRow

        Dim tTitle As String = ""
        Select Case iType
            Case pexChartType.pexOpenPositionPctNet
                tTitle = pmResources.Properties.Resources.DISPLAY_CHART_TYPE_OPEN_POSITION_NET_PCT
            Case pexChartType.pexOpenPositionPctLong
                tTitle = pmResources.Properties.Resources.DISPLAY_CHART_TYPE_OPEN_POSITION_LONG_PCT
            Case pexChartType.pexOpenPositionPctGross
                tTitle = pmResources.Properties.Resources.DISPLAY_CHART_TYPE_OPEN_POSITION_GROSS_PCT
            Case pexChartType.pexOpenPositionPctShort
                tTitle = pmResources.Properties.Resources.DISPLAY_CHART_TYPE_OPEN_POSITION_SHORT_PCT
        End Select
        tDSRow(0) = tTitle   ' This chart title is used in the combo box.
        tDTInfo.Rows.Add(tDSRow)
        tDTInfo.TableName = "Config"
        tDS.Tables.Add(tDTInfo)

        Return tDS
    End Function

    ''' <summary>
    ''' Same rows as CreateOpenPositionPct, but plots the open-position value itself, and Config
    ''' adds the currency symbol.
    ''' </summary>
    Public Shared Function CreateOpenPosition(ByVal iType As pmCharts.pmChart.pexChartType, ByVal res As dspAnalysis) As DataSet
        'Put together a new dataset
        '   contains a datatable 
        '   Will have a row schema for the table
        '       BarDate
        '       Open position value
        'Second table will be the configuration table
        Dim tDTInfo As New DataTable
        Dim tDT As New DataTable
        Dim tDS As DataSet
        Dim tDSRow As DataRow

        tDT.Columns.Add(New DataColumn(pmResources.Properties.Resources.STR_DATE, GetType(System.DateTime)))
        tDT.Columns.Add(New DataColumn("Open", GetType(Double)))

        Dim tRows As DataTable = res.EquityTable(True, -1)
        For Each lrow As DataRow In tRows.Rows

            tDSRow = tDT.NewRow
            tDSRow(pmResources.Properties.Resources.STR_DATE) = lrow("EquityDate")
            Dim val As Double
            Select Case iType
                Case pexChartType.pexOpenPositionNet
                    val = CType(lrow("EqOpenNet"), Double)
                Case pexChartType.pexOpenPositionLong
                    val = CType(lrow("EqOpenLong"), Double)
                Case pexChartType.pexOpenPositionShort
                    val = CType(lrow("EqOpenShort"), Double)
                Case pexChartType.pexOpenPositionGross
                    val = CType(lrow("EqOpenGross"), Double)
            End Select
            tDSRow("Open") = val
            tDT.Rows.Add(tDSRow)
        Next
        tDT.TableName = "OpenPos"
        tDS = New DataSet
        tDS.Tables.Add(tDT)

        tDTInfo.Columns.Add(New DataColumn("ChartTitle", GetType(String)))
        tDTInfo.Columns.Add(New DataColumn("CurrencySymbol", GetType(String)))
        tDSRow = tDTInfo.NewRow

        Dim tTitle As String = ""
        Select Case iType
            Case pexChartType.pexOpenPositionNet
                tTitle = pmResources.Properties.Resources.DISPLAY_CHART_TYPE_OPEN_POSITION_NET
            Case pexChartType.pexOpenPositionLong
                tTitle = pmResources.Properties.Resources.DISPLAY_CHART_TYPE_OPEN_POSITION_LONG
            Case pexChartType.pexOpenPositionGross
                tTitle = pmResources.Properties.Resources.DISPLAY_CHART_TYPE_OPEN_POSITION_GROSS
            Case pexChartType.pexOpenPositionShort
                tTitle = pmResources.Properties.Resources.DISPLAY_CHART_TYPE_OPEN_POSITION_SHORT
        End Select
        tDSRow(0) = tTitle   ' This chart title is used in the combo box.
        tDSRow(1) = res.GetInfoValue("CURRENCYSYMBOL")
        tDTInfo.Rows.Add(tDSRow)
        tDTInfo.TableName = "Config"
        tDS.Tables.Add(tDTInfo)

        Return tDS
    End Function
#End Region


End Class
