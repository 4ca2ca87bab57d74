' Jobs 3 to 7 and 9: the handler's checks as the host joins them, without a database.
Public Class Checks
    ''' <summary>
    ''' xUnit builds a new Checks instance for each test, so every test starts from a fresh session
    ''' with an empty error list. The Assert.Empty calls depend on that.
    ''' </summary>
    Private ReadOnly s As New EddSession(Nothing)

    <Fact>
    Public Sub FieldSampleCodeIsDerivedAndParentRequired()
        ' The derived sample code joins the location and the sample date as yyyyMMddHHmm: MW-01
        ' and 2026-03-20 09:05 give MW-01_202603200905. With type FD and no parent, the row
        ' carries ParentSampleMissing on parent_sample_code.
        Dim row = AddRow(s, "FieldSample_v1", "sys_loc_code=MW-01", "sample_date=2026-03-20 09:05", "sample_type_code=FD")
        Assert.Equal("MW-01_202603200905", row("sys_sample_code"))
        Assert.True(HasError(s, row, "parent_sample_code", EddErrors.ParentSampleMissing))
        ' Filling the parent clears the flag, so the check runs again on each change of that cell
        ' and removes the error it added.
        row("parent_sample_code") = "MW-01-P"
        Assert.False(HasError(s, row, "parent_sample_code", EddErrors.ParentSampleMissing))
        ' A later date change does not rebuild the derived code, which keeps the first date's
        ' stamp.
        row("sample_date") = "2026-03-21 10:00"
        Assert.Equal("MW-01_202603200905", row("sys_sample_code"))
    End Sub

    <Fact>
    Public Sub TestResultChecks()
        ' This lab sample S1, dated 2026-03-01 10:30, is the date that the result's analysis_date
        ' is compared with.
        AddRow(s, "LabSample_v1", "sys_sample_code=S1", "sample_date=2026-03-01 10:30")
        ' Each bad cell is flagged on its own column: an analysis date before the sample date,
        ' detect_flag N with no reporting limit, an empty qc_level, a dilution of 0.5, the text
        ' abc as a result, and a qualifier list ending in a comma.
        Dim row = AddRow(s, "TestResults_v1", "sys_sample_code=S1", "analysis_date=2026-02-28", "analysis_location=LB", "lab_name_code=LAB1",
                         "dilution_factor=0.5", "cas_rn=71-43-2", "result_type_code=TRG", "detect_flag=N", "result_value=abc", "lab_qualifiers=J,")
        Assert.True(HasError(s, row, "analysis_date", EddErrors.InvalidFieldValue))
        Assert.True(HasError(s, row, "detect_flag", EddErrors.ReportingLimitMissing))
        Assert.True(HasError(s, row, "qc_level", EddErrors.RequiredFieldMissing))
        ' lab_name_code is filled, so it passes the required-field check that the empty qc_level
        ' fails.
        Assert.False(HasError(s, row, "lab_name_code", EddErrors.RequiredFieldMissing))
        Assert.True(HasError(s, row, "dilution_factor", EddErrors.RESULT_58_ERR))
        Assert.True(HasError(s, row, "result_value", EddErrors.ResultValueNotNumeric))
        Assert.True(HasError(s, row, "lab_qualifiers", EddErrors.QUALIFIERS_57_ERR))
        ' An analysis date equal to the sample date passes, so only an earlier date is flagged.
        row("analysis_date") = "2026-03-01 10:30"
        Assert.False(HasError(s, row, "analysis_date", EddErrors.InvalidFieldValue))
    End Sub

    <Fact>
    Public Sub ResultRulesExemptPaintLowerCaseLocationAndSW5035()
        ' With cas_rn PAINT, location lb in lower case and prep method SW5035A, the 0.5 dilution
        ' and the N flag without a limit raise nothing.
        Dim row = AddRow(s, "TestResults_v1", "analysis_location=lb", "prep_method=SW5035A", "dilution_factor=0.5",
                         "cas_rn=PAINT", "result_type_code=TRG", "detect_flag=N", "result_value=1")
        Assert.Empty(s.Err.Items)
        ' A real CAS number and an empty value bring back the result and reporting-limit checks. A
        ' limit of 0.5 then satisfies detect flag N.
        row("cas_rn") = "71-43-2"
        row("result_value") = DBNull.Value
        Assert.True(HasError(s, row, "result_value", EddErrors.ResultValueMissing))
        Assert.True(HasError(s, row, "detect_flag", EddErrors.ReportingLimitMissing))
        row("reporting_detection_limit") = "0.5"
        Assert.False(HasError(s, row, "detect_flag", EddErrors.ReportingLimitMissing))
    End Sub

    <Fact>
    Public Sub ResultValueCarriesOnlyTheErrorOfItsOutcome()
        ' Under cas_rn PAINT even an empty result value raises nothing.
        Dim row = AddRow(s, "TestResults_v1", "cas_rn=PAINT", "result_value=")
        Assert.Empty(s.Err.Items)
        row("cas_rn") = "71-43-2"
        ' The lambda re-reads only the result_value column's codes on each call, so every
        ' assertion sees the state after the latest change.
        Dim codes = Function() s.Err.Items.Where(Function(i) i.Column Is row.Table.Columns("result_value")).Select(Function(i) CInt(i.Code))
        row("result_value") = DBNull.Value
        ' Each value replaces the previous outcome's error rather than adding to it. An empty
        ' value gives only ResultValueMissing, abc gives only ResultValueNotNumeric, and 1.5E-3,
        ' accepted in exponent form, gives none.
        Assert.Equal({CInt(EddErrors.ResultValueMissing)}, codes())
        row("result_value") = "abc"
        Assert.Equal({CInt(EddErrors.ResultValueNotNumeric)}, codes())
        row("result_value") = "1.5E-3"
        Assert.Empty(codes())
    End Sub

    <Fact>
    Public Sub QCResultChecks()
        ' On the QC table, reportable_result Yes with lab qualifier E is flagged, and so is
        ' detect_flag Y on a TIC. A qualifier list ending in a comma is flagged too:
        ' InvalidQualifierList on validator_qualifiers, QUALIFIERS_56_ERR on
        ' interpreted_qualifiers.
        Dim row = AddRow(s, "TestResultsQC_v1", "reportable_result=Yes", "lab_qualifiers=E", "result_type_code=TIC", "detect_flag=Y",
                         "validator_qualifiers=J, ", "interpreted_qualifiers=U,")
        Assert.True(HasError(s, row, "reportable_result", EddErrors.InvalidFieldValue))
        Assert.True(HasError(s, row, "detect_flag", EddErrors.InvalidDetectFlag))
        Assert.True(HasError(s, row, "validator_qualifiers", EddErrors.InvalidQualifierList))
        Assert.True(HasError(s, row, "interpreted_qualifiers", EddErrors.QUALIFIERS_56_ERR))
        ' Changing lab_qualifiers to EG and filling result_value clears both flags, so these
        ' checks read other cells of the row and run again when those cells change.
        row("lab_qualifiers") = "EG"
        row("result_value") = "3"
        Assert.False(HasError(s, row, "reportable_result", EddErrors.InvalidFieldValue))
        Assert.False(HasError(s, row, "detect_flag", EddErrors.InvalidDetectFlag))
        row("result_value") = "abc"
        row("lab_qualifiers") = "J,"
        Assert.True(HasError(s, row, "result_value", EddErrors.ResultValueNotNumeric))
        Assert.True(HasError(s, row, "lab_qualifiers", EddErrors.QUALIFIERS_57_ERR))
    End Sub

    <Fact>
    Public Sub LocationAndWellChecks()
        ' x_coord without y_coord and surf_elev without elev_unit flag each missing partner, as
        ' well as coord_type_code and coord_identifier.
        Dim location = AddRow(s, "Location_v1", "sys_loc_code=MW-01", "x_coord=100", "surf_elev=512")
        Assert.True(HasError(s, location, "coord_type_code", EddErrors.FieldMissing))
        Assert.True(HasError(s, location, "coord_identifier", EddErrors.FieldMissing))
        Assert.True(HasError(s, location, "y_coord", EddErrors.FieldMissing))
        Assert.True(HasError(s, location, "elev_unit", EddErrors.FieldMissing))
        location("y_coord") = "200"
        location("elev_unit") = "ft"
        Assert.False(HasError(s, location, "y_coord", EddErrors.FieldMissing))
        Assert.False(HasError(s, location, "elev_unit", EddErrors.FieldMissing))
        ' A well with a datum_value must also have a datum_start_date.
        Dim well = AddRow(s, "Well_v1", "sys_loc_code=MW-01", "datum_value=510")
        Assert.True(HasError(s, well, "datum_start_date", EddErrors.FieldMissing))
        well("datum_start_date") = "2026-01-01"
        Assert.False(HasError(s, well, "datum_start_date", EddErrors.FieldMissing))
    End Sub

    <Fact>
    Public Sub WaterLevelElevationIsDerivedOrBlanked()
        ' The elevation is the reference minus the depth: 100.50 - 12.25 = 88.25. A depth that is
        ' not a number, such as dry, sets the elevation to empty text, not DBNull.
        Dim row = AddRow(s, "WaterLevel_v1", "historical_reference_elev=100.50", "water_level_depth=12.25")
        Assert.Equal(88.25, CDbl(row("water_level_elev")))
        row("water_level_depth") = "dry"
        Assert.Equal("", row("water_level_elev"))
    End Sub

    <Fact>
    Public Sub TestBatchNeedsAMatchingResult()
        ' With test_type INITIAL and no matching QC result, the batch row carries TEST_65_ERR. The
        ' first four cells alone, without test_type, raise nothing.
        Dim cells = {"sys_sample_code=S1", "lab_anl_method_name=SW8260", "analysis_date=2026-03-03", "total_or_dissolved=T", "test_type=INITIAL"}
        Dim batch = AddRow(s, "TestBatch_v1", cells)
        Assert.True(HasError(s, batch, Nothing, EddErrors.TEST_65_ERR))
        Assert.False(HasError(s, AddRow(s, "TestBatch_v1", cells.Take(4).ToArray()), Nothing, EddErrors.TEST_65_ERR))
        AddRow(s, "TestResultsQC_v1", cells)
        ' Changing a cell of the batch is what runs its row check again, and it then finds the
        ' matching QC result added above.
        batch("test_batch_id") = "B1"
        Assert.False(HasError(s, batch, Nothing, EddErrors.TEST_65_ERR))
    End Sub

    <Fact>
    Public Sub MessagesAndDefaultOffWarnings()
        ' DataExists has its own message text. A code without one gives its enum name.
        Assert.Equal("Sample must have related test/result.", s.Handler.ErrorMessage(EddErrors.DataExists))
        Assert.Equal("FieldMissing", s.Handler.ErrorMessage(EddErrors.FieldMissing))
        Dim row = AddRow(s, "LabSample_v1", "sys_sample_code=S1")
        ' All four of these codes are off in a new session, so adding them records nothing until
        ' SetStatus turns a code back on.
        For Each code In {EddErrors.ERR13, EddErrors.ERR14, EddErrors.SAMPLE_50, EddErrors.LOCATION_51}
            s.Handler.AddError(row, code)
        Next
        Assert.Empty(s.Err.Items)
        s.Err.SetStatus(EddErrors.ERR13, EddError.ErrorStatus.ON)
        s.Handler.AddError(row, EddErrors.ERR13)
        Assert.True(HasError(s, row, Nothing, EddErrors.ERR13))
    End Sub
End Class
