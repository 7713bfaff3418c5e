Namespace Global.pmReports

    Public Class ReportPeriodic

        ''' <summary>
        ''' One day, week (from Monday), month or year of the equity curve that holds at least one
        ''' bar. dspAnalysis builds the lists of them from its bars.
        ''' </summary>
        Public Class EquityPeriod
            'The date of the period's first bar
            Public StartDate As Date
            'Equity at the period's last bar less that at the previous period's last bar
            '(InitialCapital before the first period)
            Public Change As Double
            'Change as a fraction of that previous equity, 0 where it is 0
            Public PctChange As Double
            'The deepest fall within the period below the highest equity reached so far, as a
            'positive fraction of that high
            Public Drawdown As Double
            'The period before this one, Nothing for the first
            Friend Previous As EquityPeriod

            ''' <summary>
            ''' Mean over sample standard deviation of the n PctChange values that end with this
            ''' period, times the square root of 12 since the callers ask it of months. NaN where
            ''' fewer than n periods end here or the deviation is 0.
            ''' </summary>
            Public Function RollingSharpe(ByVal n As Integer) As Double
                Dim tValues As New List(Of Double)
                Dim tPeriod As EquityPeriod = Me
                While tPeriod IsNot Nothing AndAlso tValues.Count < n
                    tValues.Add(tPeriod.PctChange)
                    tPeriod = tPeriod.Previous
                End While
                If tValues.Count < n Then Return Double.NaN

                Dim tMean As Double = tValues.Average()
                Dim tVariance As Double = tValues.Sum(Function(v) (v - tMean) ^ 2) / (n - 1)
                If tVariance = 0 Then Return Double.NaN
                Return tMean / Math.Sqrt(tVariance) * Math.Sqrt(12)
            End Function
        End Class

    End Class

End Namespace
