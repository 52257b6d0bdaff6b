''' <summary>
''' The text that the tests compare: the values of the columns, a row's joined by " " and the rows by
''' ",".
''' </summary>
Module DataText
    Function Rows(ByVal dt As DataTable, ByVal ParamArray columns() As String) As String
        Return String.Join(",", From row As DataRow In dt.Rows Select sRow = String.Join(" ", columns.Select(Function(column) row(column))))
    End Function
End Module
