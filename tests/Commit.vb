' Job 14 without a database: the values and rows that the commit's calls give the host.
Public Class Commit
    ''' <summary>
    ''' xUnit makes a new instance for each test, so every test gets its own session and target
    ''' tables.
    ''' </summary>
    Private ReadOnly s As New EddSession(Nothing)
    ''' <summary>
    ''' These are the host tables that the commit calls write into, with only the columns those
    ''' calls set. result_numeric is Decimal and ebatch is Integer, so typed values can be checked.
    ''' </summary>
    Private ReadOnly target As New DataSet()

    Public Sub New()
        target.Tables.Add("dt_result").Columns.Add("result_numeric", GetType(Decimal))
        target.Tables.Add("dt_equipment").Columns.Add("equip_size")
        target.Tables.Add("rt_matrix").Columns.Add("ebatch", GetType(Integer))
        Dim matrixClass = target.Tables.Add("rt_matrix_class")
        Dim analyteDetail = target.Tables.Add("rt_analyte_detail")
        For Each column In {"matrix_class", "matrix_class_desc", "status_flag", "ebatch"}
            matrixClass.Columns.Add(column)
        Next
        For Each column In {"cas_rn", "analyte_type", "analyte_class", "unit", "status_flag"}
            analyteDetail.Columns.Add(column)
        Next
    End Sub

    ''' <summary>
    ''' Adds an empty row to the named target table and returns it for a call to fill.
    ''' </summary>
    Private Function NewTarget(table As String) As DataRow
        Return target.Tables(table).Rows.Add()
    End Function

    <Fact>
    Public Sub CommitValues()
        Dim result = AddRow(s, "TestResults_v1", "result_value=12.5")
        Dim resultRow = NewTarget("dt_result")
        ' GetResultValue returns the text and writes the parsed number into result_numeric: 12.5
        ' gives 12.5D.
        Assert.Equal("12.5", s.Handler.GetResultValue(result, resultRow))
        Assert.Equal(12.5D, resultRow("result_numeric"))
        Dim file = AddRow(s, "Files_v1", "file_date=2026-03-01 14:37:52")
        ' The file date is cut to the minute: 14:37:52 gives 2:37:00 PM.
        Assert.Equal(#3/1/2026 2:37:00 PM#, s.Handler.GetFileDate(file))
        Dim well = AddRow(s, "Well_v1", "SIZE=2 in", "remark=PVC")
        Dim equipment = NewTarget("dt_equipment")
        ' dt_equipment_size returns the remark and writes the SIZE cell into equip_size.
        Assert.Equal("PVC", s.Handler.dt_equipment_size(well, equipment))
        Assert.Equal("2 in", equipment("equip_size"))
        Dim matrix = NewTarget("rt_matrix")
        matrix("ebatch") = 7
        ' MatrixClass_LAB returns LAB and adds a rt_matrix_class row of LAB, LAB, A and the
        ' matrix's ebatch 7. It is called twice, and Single proves the row is added only once.
        Assert.Equal("LAB", s.Handler.MatrixClass_LAB(result, matrix))
        s.Handler.MatrixClass_LAB(result, matrix)
        Assert.Equal("LAB|LAB|A|7", String.Join("|", target.Tables("rt_matrix_class").Rows.Cast(Of DataRow).Single().ItemArray))
        Dim level = AddRow(s, "WaterLevel_v1", "lnapl_cas_rn=8006-61-9")
        ' Returns the LNAPL CAS number and adds an analyte detail row with status_flag R.
        Assert.Equal("8006-61-9", s.Handler.Populate_lnapl_analyte_detail(level, matrix))
        Assert.Equal("R", target.Tables("rt_analyte_detail").Rows(0)("status_flag"))
        Dim sample = AddRow(s, "LabSample_v1", "sample_date=2026-03-01", "sample_receipt_date=2026-03-02", "sample_receipt_time=08:15")
        ' The receipt date and time combine: 2026-03-02 and 08:15 give 8:15 AM that day.
        Assert.Equal(#3/2/2026 8:15:00 AM#, s.Handler.GetSamplingReceiptDate(sample))
    End Sub

    <Fact>
    Public Sub NonNumericResultAndEmptyRemarkAndDate()
        Dim resultRow = NewTarget("dt_result")
        ' A result that is not a number comes back as is and leaves result_numeric null.
        Assert.Equal("ND", s.Handler.GetResultValue(AddRow(s, "TestResults_v1", "result_value=ND"), resultRow))
        Assert.True(resultRow.IsNull("result_numeric"))
        ' A missing remark gives empty text, and a missing file date gives DBNull.
        Assert.Equal("", s.Handler.dt_equipment_size(AddRow(s, "Well_v1", "SIZE=2 in"), NewTarget("dt_equipment")))
        Assert.Equal(DBNull.Value, s.Handler.GetFileDate(AddRow(s, "Files_v1")))
    End Sub

    <Fact>
    Public Sub PopulateRules()
        Dim h = s.Handler
        Dim lithology = AddRow(s, "Lithology_v1", "material_type=clay")
        ' A lithology row with only material_type goes to dt_static_props but not to the static
        ' prop or Atterberg rules. Setting activity makes the Atterberg rule true, and an empty
        ' row fails dt_static_props.
        Assert.True(h.Populate_dt_static_props(lithology))
        Assert.False(h.PopulateStaticProp(lithology))
        Assert.False(h.Populate_dt_atterberg(lithology))
        lithology("activity") = "0.8"
        Assert.True(h.Populate_dt_atterberg(lithology))
        Assert.False(h.Populate_dt_static_props(AddRow(s, "Lithology_v1")))
        Dim location = AddRow(s, "Location_v1", "coord_identifier=1", "coord_type_code=LL")
        ' A coordinate needs a rank as well as an identifier and a type.
        Assert.False(h.Populate_dt_coordinate(location))
        location("rank") = "1"
        Assert.True(h.Populate_dt_coordinate(location))
        Assert.False(h.HasSubfacilityCode(location))
        ' A well with top_casing_elev goes to dt_well.
        Assert.True(h.Populate_dt_well(AddRow(s, "Well_v1", "top_casing_elev=514")))
        Dim sample = AddRow(s, "LabSample_v1", "task_code=Q1", "chain_of_custody=C1")
        ' The task code and chain of custody are filled, but there is no sample delivery group.
        Assert.True(h.HasTaskCode(sample) AndAlso h.HasChainOfCustody(sample))
        Assert.False(h.HasSampleDeliveryGroup(sample))
    End Sub
End Class
