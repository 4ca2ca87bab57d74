' Jobs 2, 8, 12, 13 and 14's GetLiquidLimit against the database stand-in (stubs/db, started by check.sh).
Imports EarthSoft.Common.Data

Public Class Database
    ''' <summary>
    ''' xUnit creates a new Database for each test, so every test starts from its own session and an
    ''' empty error list.
    ''' </summary>
    Private ReadOnly s As New EddSession(New SqlConnection())

    <Fact>
    Public Sub LabSampleChecks()
        Dim found = AddRow(s, "LabSample_v1", "sys_sample_code=MW-01-20260301", "sample_type_code=N", "sample_date=2026-03-01 10:30", "sys_loc_code=MW-01")
        Assert.Empty(s.Err.Items)
        ' The code is the same, but every checked cell disagrees with the record; the FD type also
        ' calls for parent_sample_code, and the 2026-02-28 receipt falls before the 2026-03-01
        ' sampling.
        Dim mismatch = AddRow(s, "LabSample_v1", "sys_sample_code=MW-01-20260301", "sample_type_code=FD", "sample_date=2026-03-01 12:00",
                              "sample_receipt_date=2026-02-28", "sys_loc_code=MW-99")
        Assert.True(HasError(s, mismatch, "sample_date", EddErrors.SampleCodeMismatch))
        Assert.True(HasError(s, mismatch, "sample_type_code", EddErrors.SampleCodeMismatch))
        Assert.True(HasError(s, mismatch, "parent_sample_code", EddErrors.ParentSampleMissing))
        Assert.True(HasError(s, mismatch, "sample_receipt_date", EddErrors.InvalidFieldDependency))
        Assert.True(HasError(s, mismatch, "sys_loc_code", EddErrors.InvalidLocationCode))
        ' Unknown codes are flagged in either case.
        For Each code In {"NOT-IN-DB", "not-in-db"}
            Assert.True(HasError(s, AddRow(s, "LabSample_v1", "sys_sample_code=" & code), "sys_sample_code", EddErrors.SampleCodeMismatch))
        Next
        ' Once a result row exists, editing the sample re-runs its checks and the row-level
        ' DataExists error is absent; a sample with no result gets it.
        AddRow(s, "TestResults_v1", "sys_sample_code=MW-01-20260301")
        found("sample_name") = "MW-01 March"
        Assert.False(HasError(s, found, Nothing, EddErrors.DataExists))
        Assert.True(HasError(s, AddRow(s, "LabSample_v1", "sys_sample_code=NO-RESULT"), Nothing, EddErrors.DataExists))
        ' A 12:00 receipt after a 10:30 sampling on the same day passes; moving the sampling to
        ' the next day makes that edit alone raise the error.
        Dim sameDay = AddRow(s, "LabSample_v1", "sample_date=2026-03-01 10:30", "sample_receipt_date=2026-03-01", "sample_receipt_time=12:00")
        Assert.False(HasError(s, sameDay, "sample_receipt_date", EddErrors.InvalidFieldDependency))
        sameDay("sample_date") = "2026-03-02 10:30"
        Assert.True(HasError(s, sameDay, "sample_receipt_date", EddErrors.InvalidFieldDependency))
    End Sub

    <Fact>
    Public Sub FieldHostChecksRunInAnAppDomainNamedEdge()
        Dim edge As AppDomain = AppDomain.CreateDomain("EDGE", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            ' EdgeRun is a MarshalByRefObject, so Run executes inside EDGE and only its string
            ' crosses back.
            Dim run = CType(edge.CreateInstanceAndUnwrap(GetType(EdgeRun).Assembly.FullName, GetType(EdgeRun).FullName), EdgeRun)
            Dim lines() As String = run.Run().Split(ControlChars.Lf)
            ' X becomes location plus sample time, MW-01 and 2026-03-20 09:05 giving
            ' MW-01_202603200905; MW-02-KEEP stays, because a SampleSPM row holds it.
            Assert.Equal({"MW-01_202603200905", "MW-02-KEEP"}, lines.Take(2))
            ' Then comes "row column code" for each error: rows 1 and 3, the repeat pH and COND
            ' readings at MW-01, get 13, and row 5, which has no value, gets 15.
            Assert.Equal({"1 result_value 13", "3 result_value 13", "5 result_value 15"}, lines.Skip(2))
        Finally
            ' Unload runs even when an assertion fails.
            AppDomain.Unload(edge)
        End Try
    End Sub

    <Fact>
    Public Sub PreSamplingEdd()
        Assert.StartsWith("Q1-2026_field.SPRINGFIELD.EQEDD" & vbLf, s.Presample("Q1-2026", "field"))
        Assert.Equal({2, 4, 1, 2, 2, 2}, Counts("FieldSample_v1", "FieldResults_v1", "Task_v1", "Location_v1", "Well_v1", "Lithology_v1"))
        ' Cells hold strings, so the elevation compares as "514.1".
        Assert.Equal("514.1", s.Efd.Tables("Well_v1").Rows(0)("top_casing_elev"))
        Assert.StartsWith("Q1-2026_lab.SPRINGFIELD.EQEDD" & vbLf, s.Presample("Q1-2026", "lab"))
        Assert.Equal({2, 6}, Counts("LabSample_v1", "TestResults_v1"))
        Assert.Equal("LB", s.Efd.Tables("TestResults_v1").Rows(0)("analysis_location"))
    End Sub

    Private Function Counts(ParamArray names() As String) As Integer()
        Return names.Select(Function(n) s.Efd.Tables(n).Rows.Count).ToArray()
    End Function

    <Fact>
    Public Sub TestLookupAndAnalyticMethod()
        AddRow(s, "TestResults_v1", "sys_sample_code=MW-01-20260301", "lab_anl_method_name=SW8260", "analysis_date=2026-03-03 14:00",
               "total_or_dissolved=T", "test_type=INITIAL")
        AddRow(s, "TestResults_v1", "sys_sample_code=MW-01-20260301", "lab_anl_method_name=SW8260", "analysis_date=2026-03-04 14:00")
        AddRow(s, "TestResults_v1", "sys_sample_code=NOT-IN-DB", "analysis_date=2026-03-03 14:00")
        ' Only the first line of each result, the ID, is compared.
        Assert.Equal({"100", "-1", "-1"}, {0, 1, 2}.Select(Function(i) s.CallFunction("GetTestID", "TestResults_v1", i, "dt_result").Split(ControlChars.Lf)(0)))
        AddRow(s, "FieldResults_v1", "sys_sample_code=MW-01-20260301", "result_date=2026-03-01 10:30")
        ' Field results carry no method of their own, yet FIELD-METER and test 101 come back for
        ' one.
        Assert.Equal("FIELD-METER", s.CallFunction("GetAnalyticMethod", "FieldResults_v1", 0))
        Assert.Equal("101", s.CallFunction("GetTestID", "FieldResults_v1", 0, "dt_result").Split(ControlChars.Lf)(0))
    End Sub

    <Fact>
    Public Sub LiquidLimitLinksTheNewestSample()
        AddRow(s, "Lithology_v1", "geo_sample_code=G1", "liquid_limit=41")
        ' The second line names the linked dt_atterberg record, sample 2.
        Assert.Equal({"41", "dt_atterberg: sample_id=2"}, s.CallFunction("GetLiquidLimit", "Lithology_v1", 0, "dt_atterberg").Split(ControlChars.Lf))
        AddRow(s, "Lithology_v1", "geo_sample_code=G2")
        ' Without liquid_limit the value comes back as "(null)".
        Assert.Equal("(null)", s.CallFunction("GetLiquidLimit", "Lithology_v1", 1, "dt_atterberg").Split(ControlChars.Lf)(0))
    End Sub
End Class

''' <summary>The field host's work, run inside the AppDomain named EDGE.</summary>
Public Class EdgeRun
    Inherits MarshalByRefObject

    Public Function Run() As String
        Dim s As New EddSession(New SqlConnection())
        ' With ERR13 switched on, the checks below can report it.
        s.Err.SetStatus(EddErrors.ERR13, EddError.ErrorStatus.ON)
        ' This row is added first so MW-02-KEEP already exists when its FieldSample row is
        ' checked.
        AddRow(s, "SampleSPM_v1", "sys_sample_code=MW-02-KEEP")
        Dim codes = {AddRow(s, "FieldSample_v1", "sys_sample_code=X", "sys_loc_code=MW-01", "sample_date=2026-03-20 09:05"),
                     AddRow(s, "FieldSample_v1", "sys_sample_code=MW-02-KEEP", "sys_loc_code=MW-02", "sample_date=2026-03-20 09:05")}
        ' The words are location, parameter, unit words and value: "MW-01 COND uS/cm 1500" gives
        ' unit uS/cm and value 1500; the last string ends in a space, so its value is empty and
        ' AddRow stores DBNull.
        For Each cells In {"MW-01 PH pH units 7.1", "MW-01 PH pH units 9.2", "MW-01 COND uS/cm 1500", "MW-01 COND uS/cm 2500", "MW-02 PH pH units 9.9", "MW-01 PH pH units "}
            Dim words() As String = cells.Split(" "c)
            AddRow(s, "FieldResults_v1", "sys_loc_code=" & words(0), "sample_matrix_code=WG", "cas_rn=" & words(1),
                   "result_unit=" & String.Join(" ", words.Skip(2).Take(words.Length - 3)), "result_value=" & words.Last())
        Next
        ' Row numbers are indexes within each error row's own table.
        Return String.Join(vbLf, codes.Select(Function(r) r("sys_sample_code")).Concat(
            s.Err.Items.Select(Function(i) String.Join(" ", i.Row.Table.Rows.IndexOf(i.Row), i.Column.ColumnName, CInt(i.Code)))))
    End Function
End Class
