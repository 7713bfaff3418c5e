Namespace Global.pmDataSetProviders

    ''' <summary>
    ''' Reads one field of a results row. A DBNull field reads as the type's empty value.
    ''' </summary>
    Public Class dspBase

        Public Shared Function GetDBDate(ByVal row As DataRow, ByVal column As String) As Date
            ' Returning Nothing from a Date function gives Date.MinValue, so a DBNull date reads
            ' as 1/1/0001 at midnight.
            If IsDBNull(row(column)) Then Return Nothing
            Return CDate(row(column))
        End Function

        Public Shared Function GetDBString(ByVal row As DataRow, ByVal column As String) As String
            ' A DBNull cell reads as "". A column name the row lacks throws from the row indexer
            ' before the DBNull check.
            If IsDBNull(row(column)) Then Return ""
            Return CStr(row(column))
        End Function

        Public Shared Function GetDBDouble(ByVal row As DataRow, ByVal column As String) As Double
            If IsDBNull(row(column)) Then Return 0
            ' A string cell is converted with the current culture, and a non-numeric string throws
            ' InvalidCastException.
            Return CDbl(row(column))
        End Function

        Public Shared Function GetDBInteger(ByVal row As DataRow, ByVal column As String) As Integer
            If IsDBNull(row(column)) Then Return 0
            ' CInt rounds a fractional value to the nearest even integer, so 2.5 reads as 2 and
            ' 3.5 as 4.
            Return CInt(row(column))
        End Function

    End Class

End Namespace
