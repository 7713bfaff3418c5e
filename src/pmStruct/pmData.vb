Namespace Global.pmStruct

    Public Class pmData

        ''' <summary>
        ''' True for the trade types that close a position: LX (long exit) and SX (short exit).
        ''' LE and SE open one.
        ''' </summary>
        Public Shared Function IsTradeExit(ByVal tradeType As String) As Boolean
            Return tradeType = "LX" OrElse tradeType = "SX"
        End Function

    End Class

End Namespace
