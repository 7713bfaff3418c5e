''' <summary>
''' Stand-in for the ChartFX.WinForms.Chart control, a commercial chart control that no package
''' registry serves. It holds what pmCharts.pmChart.DisplayChart puts into it and draws nothing.
''' </summary>
Public Class Chart

    'The chart's title
    Public Property Title As String = ""

    'The Y axis range, NaN while none is set
    Public Property AxisYMin As Double = Double.NaN
    Public Property AxisYMax As Double = Double.NaN

    'The series table; each column but the X column is a series
    Public Property DataSource As DataTable

    'The legend text of a series, by its column name
    Public ReadOnly Property Legends As New Dictionary(Of String, String)

End Class
