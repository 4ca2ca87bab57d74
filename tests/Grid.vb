' Jobs 10 and 11: the grid's refresh after a cell edit and the Files_v1 cell button.
Imports EarthSoft.EDP.Grid

Public Class Grid
    Private ReadOnly s As New EddSession(Nothing)

    <Fact>
    Public Sub EditRefreshesDependentCells()
        Dim row = AddRow(s, "TestResults_v1", "sys_sample_code=S1", "lab_sample_id=L-1")
        s.SetCell("TestResults_v1", 0, "analysis_location", "LB")
        ' Setting analysis_location to LB raises errors on exactly these four columns, in this
        ' order.
        Assert.Equal({"lab_name_code", "qc_level", "lab_matrix_code", "dilution_factor"},
                     s.Err.Items.Select(Function(i) i.Column.ColumnName))
        ' Filling one required cell clears only its own error; qc_level stays flagged.
        s.SetCell("TestResults_v1", 0, "lab_name_code", "LAB1")
        Assert.False(HasError(s, row, "lab_name_code", EddErrors.RequiredFieldMissing))
        Assert.True(HasError(s, row, "qc_level", EddErrors.RequiredFieldMissing))
    End Sub

    ''' <summary>Records the cells the handler asks the host to re-validate.</summary>
    Public Class Recorder
        Public ReadOnly Keys As New List(Of String)
        ''' <summary>
        ''' The handler calls this back for each cell it asks to re-validate; Column is reached
        ''' late-bound, and its Key is the column name.
        ''' </summary>
        Public Sub AfterCellUpdate(sender As Object, cell As Object)
            Keys.Add(cell.Column.Key)
        End Sub
    End Class

    ''' <summary>
    ''' Each case edits one column of a new empty row and lists, in order and space separated, the
    ''' columns the handler sends back for re-validation.
    ''' </summary>
    <Theory>
    <InlineData("TestResults_v1", "prep_method", "dilution_factor")>
    <InlineData("TestResults_v1", "cas_rn", "result_value detect_flag")>
    <InlineData("TestResults_v1", "result_type_code", "detect_flag")>
    <InlineData("TestResultsQC_v1", "lab_qualifiers", "reportable_result")>
    <InlineData("TestResultsQC_v1", "reporting_detection_limit", "detect_flag")>
    <InlineData("TestResultsQC_v1", "analysis_location", "lab_name_code qc_level lab_sample_id lab_matrix_code dilution_factor")>
    <InlineData("TestResultsQC_v1", "cas_rn", "result_value detect_flag")>
    <InlineData("FieldResults_v1", "qualifier", "result_value")>
    <InlineData("FieldSample_v1", "sample_type_code", "sys_loc_code parent_sample_code")>
    <InlineData("LabSample_v1", "sys_sample_code", "sample_date sys_loc_code")>
    <InlineData("Location_v1", "x_coord", "coord_type_code coord_identifier x_coord y_coord")>
    <InlineData("Location_v1", "depth_unit", "total_depth depth_unit")>
    <InlineData("Well_v1", "datum_desc", "datum_start_date")>
    Public Sub RefreshRules(table As String, column As String, cells As String)
        Dim recorder As New Recorder()
        Dim cell As New GridCell(New GridRow(AddRow(s, table)), column)
        ' The recorder, passed as the third argument, receives the AfterCellUpdate callbacks.
        s.Handler.Grid_AfterCellUpdate(Nothing, New CellEventArgs(cell), recorder)
        Assert.Equal(cells, String.Join(" ", recorder.Keys))
    End Sub

    <Fact>
    Public Sub AttachedFileFillsTheRow()
        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), "report.pdf")
        IO.File.WriteAllText(file, "%PDF")
        Dim e As New CellEventArgs(New GridCell(New GridRow(AddRow(s, "Files_v1", "file_name=report.pdf")), "file_name"))
        Dim row = e.Cell.Row.ListObject.Row
        ' With no lookup the type is the bare extension, the date is the file's creation time as
        ' text, and content is the Base64 of the UTF-16 text "edp.file::" followed by the path.
        s.Handler.PopulatedFileFields(e, file)
        Assert.Equal(".pdf", row("file_type"))
        Assert.Equal(IO.File.GetCreationTime(file).ToString(), row("file_date"))
        Assert.Equal("edp.file::" & file, Text.Encoding.Unicode.GetString(Convert.FromBase64String(row("content"))))
        Dim types As New DataTable()
        types.Columns.Add("extension")
        types.Columns.Add("file_type")
        types.Rows.Add(".pdf", "PDF")
        ' A lookup sorted by extension maps ".pdf" to PDF, so the next fill stores the mapped type
        ' instead.
        CType(s.Efd.Tables("Files_v1").Columns("file_type"), EddColumn).Lookup = New DataView(types, "", "extension", DataViewRowState.CurrentRows)
        s.Handler.PopulatedFileFields(e, file)
        Assert.Equal("PDF", row("file_type"))
        ' A path that does not exist clears both the type and the content.
        s.Handler.PopulatedFileFields(e, file & ".missing")
        Assert.True(row.IsNull("file_type") AndAlso row.IsNull("content"))
    End Sub
End Class
