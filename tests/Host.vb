' Test helpers: the example's host session, rows filled cell by cell as a loader fills them.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module Host
    ''' <summary>Adds a row to the table: NewRow, each "column=value" cell set, then Rows.Add.</summary>
    Function AddRow(s As EddSession, table As String, ParamArray cells() As String) As DataRow
        Dim row As DataRow = s.Efd.Tables(table).NewRow()
        For Each cell In cells
            Dim pair() As String = cell.Split({"="c}, 2)
            row(pair(0)) = If(pair(1) = "", DBNull.Value, CObj(pair(1)))
        Next
        s.Efd.Tables(table).Rows.Add(row)
        Return row
    End Function

    Function HasError(s As EddSession, row As DataRow, column As String, code As EddErrors) As Boolean
        Return s.Err.Find(row, If(column Is Nothing, Nothing, row.Table.Columns(column)), code) IsNot Nothing
    End Function
End Module
