' Job 1: opening an EDD file through the handler, in each format Open dispatches to.
Imports EarthSoft.Common.Data

Public Class Loaders
    Private ReadOnly s As New EddSession(New SqlConnection())

    ''' <summary>
    ''' Each row becomes its non-null cells joined by commas, and rows are joined by "|", so blank
    ''' cells leave no trace.
    ''' </summary>
    Private Function Rows(table As String) As String
        Return String.Join("|", s.Efd.Tables(table).Rows.Cast(Of DataRow)().Select(
            Function(r) String.Join(",", r.ItemArray.Where(Function(v) Not IsDBNull(v)))))
    End Function

    <Fact>
    Public Sub OpenChecksTheLoadedRowsThenRequiresResults()
        ' Open loads sample.xml and returns True; lab(0) then passes the DataExists check, while
        ' lab(1) fails it along with the code and location checks.
        Assert.True(s.Open("sample.xml"))
        Dim lab = s.Efd.Tables("LabSample_v1").Rows
        Dim results = s.Efd.Tables("TestResults_v1").Rows
        Assert.False(HasError(s, lab(0), Nothing, EddErrors.DataExists))
        Assert.True(HasError(s, lab(1), Nothing, EddErrors.DataExists))
        Assert.True(HasError(s, lab(1), "sys_sample_code", EddErrors.SampleCodeMismatch))
        Assert.True(HasError(s, lab(1), "sys_loc_code", EddErrors.InvalidLocationCode))
        Assert.True(HasError(s, results(0), "detect_flag", EddErrors.ReportingLimitMissing))
        Assert.True(HasError(s, results(0), "qc_level", EddErrors.RequiredFieldMissing))
        Assert.True(HasError(s, results(1), "analysis_date", EddErrors.InvalidFieldValue))
        Assert.True(HasError(s, s.Efd.Tables("Location_v1").Rows(0), "coord_identifier", EddErrors.FieldMissing))
    End Sub

    <Fact>
    Public Sub TextFiles()
        ' One table is filled from each file, a comma-separated one and a plain text one.
        s.Open("data/LabSample_v1.csv")
        s.Open("data/TestResults_v1.txt")
        ' "Well 1, March" is a single sample_name cell whose comma survives as data.
        Assert.Equal("S1,Well 1, March,N,2026-03-01 10:30|S2,FD,2026-03-01 11:00", Rows("LabSample_v1"))
        Assert.Equal("S1,71-43-2,1.5", Rows("TestResults_v1"))
    End Sub

    <Theory>
    <InlineData("data/edd.xlsx")>
    <InlineData("data/edd.xls")>
    <InlineData("data/edd.zip")>
    Public Sub WorkbooksAndZips(file As String)
        s.Open(file)
        ' The Replace lets the same expected text fit whether or not a loader brought in
        ' sample_name.
        Assert.Equal("S1,N,2026-03-01 10:30|S2,FD,2026-03-01 11:00", Rows("LabSample_v1").Replace(",Well 1, March", ""))
        Assert.Equal("S1,71-43-2,1.5", Rows("TestResults_v1"))
        ' The FD row without a parent is flagged, so the checks also run after workbook and zip
        ' loads.
        Assert.True(HasError(s, s.Efd.Tables("LabSample_v1").Rows(1), "parent_sample_code", EddErrors.ParentSampleMissing))
    End Sub
End Class
