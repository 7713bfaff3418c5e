''' <summary>
''' Draws chart types from a results file and prints what the chart then holds.
''' Usage: mono example.exe results.xml [chartType ...]; with no chart type named, every type
''' that GetChartTypes lists is drawn.
''' </summary>
Module Program

    ''' <summary>
    ''' Main takes the results XML path from args(0), so with no arguments it throws
    ''' IndexOutOfRangeException before any chart is drawn.
    ''' </summary>
    Sub Main(ByVal args() As String)
        Dim tResults As New DataSet()
        tResults.ReadXml(args(0))
        Dim tAnalysis As New pmDataSetProviders.dspAnalysis(tResults)
        Dim tChart As New ChartFX.WinForms.Chart
        ' The builder draws into this one tChart, so each DrawChart below replaces what the
        ' previous chart left there, and the prints read the control right after each call.
        Dim tBuilder As New pmChartData.ChartBuilder(tChart, tAnalysis)

        'Select every instrument for the symbol charts
        Dim tSymbols(tAnalysis.InstrumentCount - 1) As Integer
        ' Each selected ID comes from the i-th row of Instruments, in table order; with no
        ' instruments the array has zero length.
        For i As Integer = 0 To tSymbols.Length - 1
            tSymbols(i) = tAnalysis.InstrumentID(i)
        Next
        tBuilder.DisplaySymbols = tSymbols

        Dim tTypes As New List(Of pmCharts.pmChart.pexChartType)
        For i As Integer = 1 To args.Length - 1
            ' Enum.Parse accepts member names such as pexVAMI or numeric strings, and throws
            ' ArgumentException for a name it does not know.
            tTypes.Add(CType([Enum].Parse(GetType(pmCharts.pmChart.pexChartType), args(i)), pmCharts.pmChart.pexChartType))
        Next
        If tTypes.Count = 0 Then
            For Each tRow As DataRow In tBuilder.GetChartTypes().Tables(0).Rows
                tTypes.Add(CType(tRow("ChartType"), pmCharts.pmChart.pexChartType))
            Next
        End If

        For Each tType As pmCharts.pmChart.pexChartType In tTypes
            ' DrawChart can change the variable it is given, for example to pexNotDefined, so it
            ' gets a copy and tType stays the requested type for the message.
            Dim tDrawn As pmCharts.pmChart.pexChartType = tType
            tBuilder.DrawChart(tDrawn)
            Console.WriteLine("== " & tType.ToString & " came back as " & tDrawn.ToString)
            Console.WriteLine("Title: " & tChart.Title)
            Console.WriteLine("Y axis: " & tChart.AxisYMin & " to " & tChart.AxisYMax)
            For Each tLegend As KeyValuePair(Of String, String) In tChart.Legends
                Console.WriteLine("Legend " & tLegend.Key & ": " & tLegend.Value)
            Next
            ' A chart left empty has no DataSource, so only its title, range and legend lines are
            ' printed.
            If tChart.DataSource Is Nothing Then Continue For
            Console.WriteLine(String.Join(vbTab, tChart.DataSource.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)))
            For Each tRow As DataRow In tChart.DataSource.Rows
                Console.WriteLine(String.Join(vbTab, tRow.ItemArray))
            Next
        Next
    End Sub

End Module
