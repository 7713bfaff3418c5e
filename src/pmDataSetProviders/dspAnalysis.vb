Namespace Global.pmDataSetProviders

    ''' <summary>
    ''' The analysis results of a strategy run, read from a results DataSet with the tables Info,
    ''' Trades, Equity (one row a bar in date order), Instruments, InstrumentEquity and, where the
    ''' run has them, SystemGroups and GroupEquity. The trailing arguments of EquityTable, Equity,
    ''' InstrumentEquityArray and GroupEquityArray take the values that ChartBuilder passes.
    ''' </summary>
    Public Class dspAnalysis
        Inherits dspBase

        Private mResults As DataSet

        Public Sub New(ByVal results As DataSet)
            mResults = results
        End Sub

        'The Value of the Info row with this Name, "" when there is none
        Public Function GetInfoValue(ByVal name As String) As String
            For Each tRow As DataRow In mResults.Tables("Info").Rows
                If GetDBString(tRow, "Name") = name Then Return GetDBString(tRow, "Value")
            Next
            Return ""
        End Function

        Public ReadOnly Property InitialCapital() As Double
            Get
                Return Val(GetInfoValue("INITIALCAPITAL"))
            End Get
        End Property

        Public ReadOnly Property TradeTable() As DataTable
            Get
                Return mResults.Tables("Trades")
            End Get
        End Property

        'The sum of the exit trades' Profit
        Public ReadOnly Property NetProfit() As Double
            Get
                Return ExitProfit(Nothing)
            End Get
        End Property

        'The sum of the exit trades' Profit for the index-th instrument
        Public Function InstrumentNetProfit(ByVal index As Integer) As Double
            Return ExitProfit(InstrumentID(index))
        End Function

        Private Function ExitProfit(ByVal instrumentID As Integer?) As Double
            Dim tProfit As Double = 0
            For Each tRow As DataRow In TradeTable.Rows
                If Not pmStruct.pmData.IsTradeExit(GetDBString(tRow, "Type")) Then Continue For
                If instrumentID Is Nothing OrElse GetDBInteger(tRow, "InstrumentID") = instrumentID Then tProfit += GetDBDouble(tRow, "Profit")
            Next
            Return tProfit
        End Function

        Public Function EquityTable(ByVal withOpenPositions As Boolean, ByVal lastBar As Integer) As DataTable
            Return mResults.Tables("Equity")
        End Function

        Public ReadOnly Property BarCount() As Integer
            Get
                Return mResults.Tables("Equity").Rows.Count
            End Get
        End Property

        Public Function BarDate(ByVal bar As Integer) As Date
            Return GetDBDate(mResults.Tables("Equity").Rows(bar), "EquityDate")
        End Function

        Public Function Equity(ByVal bar As Integer, ByVal atClose As Boolean) As Double
            Return GetDBDouble(mResults.Tables("Equity").Rows(bar), "Equity")
        End Function

        Public Function EquityCashOnHand(ByVal bar As Integer) As Double
            Return GetDBDouble(mResults.Tables("Equity").Rows(bar), "CashOnHand")
        End Function

        Public ReadOnly Property InstrumentCount() As Integer
            Get
                Return mResults.Tables("Instruments").Rows.Count
            End Get
        End Property

        Public Function InstrumentID(ByVal index As Integer) As Integer
            Return GetDBInteger(mResults.Tables("Instruments").Rows(index), "InstrumentID")
        End Function

        Public Function InstrumentSymbol(ByVal index As Integer) As String
            Return GetDBString(mResults.Tables("Instruments").Rows(index), "Symbol")
        End Function

        Public Function InstrumentEquityArray(ByVal instrumentID As Integer, ByVal asPct As Boolean, ByVal cumulative As Boolean, ByVal lastBar As Integer) As Double()
            Return EquityArray("InstrumentEquity", "InstrumentID", instrumentID)
        End Function

        'Nothing when the results have no system groups
        Public ReadOnly Property SystemGroups() As DataTable
            Get
                Return mResults.Tables("SystemGroups")
            End Get
        End Property

        Public Function GroupEquityArray(ByVal systemGroupID As Integer, ByVal asPct As Boolean, ByVal cumulative As Boolean, ByVal lastBar As Integer) As Double()
            Return EquityArray("GroupEquity", "SystemGroupID", systemGroupID)
        End Function

        'The Equity of one instrument or group indexed by RowID, Nothing when it has no rows
        Private Function EquityArray(ByVal tableName As String, ByVal idColumn As String, ByVal id As Integer) As Double()
            Dim tData() As Double = Nothing
            For Each tRow As DataRow In mResults.Tables(tableName).Rows
                If GetDBInteger(tRow, idColumn) <> id Then Continue For
                If tData Is Nothing Then ReDim tData(BarCount - 1)
                tData(GetDBInteger(tRow, "RowID")) = GetDBDouble(tRow, "Equity")
            Next
            Return tData
        End Function

        Public ReadOnly Property DailyData() As List(Of pmReports.ReportPeriodic.EquityPeriod)
            Get
                Return Periods(Function(d) d.Date)
            End Get
        End Property

        Public ReadOnly Property WeeklyData() As List(Of pmReports.ReportPeriodic.EquityPeriod)
            Get
                Return Periods(Function(d) d.Date.AddDays(-((d.DayOfWeek + 6) Mod 7)))
            End Get
        End Property

        Public ReadOnly Property MonthlyData() As List(Of pmReports.ReportPeriodic.EquityPeriod)
            Get
                Return Periods(Function(d) New Date(d.Year, d.Month, 1))
            End Get
        End Property

        Public ReadOnly Property AnnualData() As List(Of pmReports.ReportPeriodic.EquityPeriod)
            Get
                Return Periods(Function(d) New Date(d.Year, 1, 1))
            End Get
        End Property

        ''' <summary>
        ''' Groups the bars into periods: periodStart maps a bar's date to the first day of its
        ''' period, and a bar whose period differs from the last bar's opens a new one.
        ''' </summary>
        Private Function Periods(ByVal periodStart As Func(Of Date, Date)) As List(Of pmReports.ReportPeriodic.EquityPeriod)
            Dim tPeriods As New List(Of pmReports.ReportPeriodic.EquityPeriod)
            Dim tPeriod As pmReports.ReportPeriodic.EquityPeriod = Nothing
            Dim tPeriodStart As Date
            Dim tPrevEquity As Double = InitialCapital
            Dim tHighEquity As Double = tPrevEquity

            For i As Integer = 0 To BarCount - 1
                Dim tDate As Date = BarDate(i)
                Dim tEquity As Double = Equity(i, True)
                Dim tBarPeriodStart As Date = periodStart(tDate)
                If tPeriod Is Nothing OrElse tBarPeriodStart <> tPeriodStart Then
                    If tPeriod IsNot Nothing Then tPrevEquity += tPeriod.Change
                    tPeriod = New pmReports.ReportPeriodic.EquityPeriod With {.StartDate = tDate, .Previous = tPeriod}
                    tPeriodStart = tBarPeriodStart
                    tPeriods.Add(tPeriod)
                End If
                tPeriod.Change = tEquity - tPrevEquity
                If tPrevEquity <> 0 Then tPeriod.PctChange = tPeriod.Change / tPrevEquity

                If tHighEquity < tEquity Then tHighEquity = tEquity
                If tHighEquity <> 0 Then tPeriod.Drawdown = Math.Max(tPeriod.Drawdown, (tHighEquity - tEquity) / tHighEquity)
            Next
            Return tPeriods
        End Function

    End Class

End Namespace
