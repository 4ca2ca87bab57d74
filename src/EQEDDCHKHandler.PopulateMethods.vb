' Supplies the format handler's custom hooks. Grid events fill file cells. Populate_ and Has
' predicates return True when particular EDD columns are non-null. Value functions take an EDD row
' and a target row, return a column value, and sometimes also write other columns or reference
' rows into the target DataSet. GetTestID and GetAnalyticMethod keep state between calls on the
' same instance. PopulatePreSamplingEdd fills tables from planned samples, and Open loads a file
' and then runs ERR20 on each LabSample_v1 row. Option Compare Text makes = and Select Case string
' comparisons case-insensitive throughout.
Option Compare Text

Imports System.IO
Imports System.Data
Imports EarthSoft.EDP
Imports EarthSoft.Common.Data
Imports System.Windows.Forms
Imports System.Text

Partial Public Class EQEDDCHKHandler
    Inherits EarthSoft.EDP.EddCustomHandler

    ''' <summary>
    ''' The parameters are Object, so e.Cell and edp.AfterCellUpdate are bound at run time. Editing
    ''' any of the five datum columns re-raises the update for the same row's datum_start_date cell,
    ''' so whatever handles that cell runs again with the new datum values.
    ''' </summary>
    Private Sub Well_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        Dim changedColumn = e.Cell.Column.Key.ToLower

        If changedColumn = "datum_value" OrElse changedColumn = "datum_unit" OrElse changedColumn = "step_or_linear" OrElse changedColumn = "datum_collection_method_code" OrElse changedColumn = "datum_desc" Then
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("datum_start_date"))
        End If
    End Sub

    ''' <summary>
    ''' Cancel leaves the cell and its row untouched. The cell receives only the file name, e.g.
    ''' "report.pdf" from "C:\docs\report.pdf", while the full path goes to PopulatedFileFields so
    ''' the file's metadata can be read.
    ''' </summary>
    Public Overrides Sub Grid_ClickCellButton(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        Dim openFileDlg As New OpenFileDialog()
        With openFileDlg
            .Title = "Select File"
            .Filter = "All Files (*.*)|*.*|PDF Files (*.pdf)|*.pdf|Image Files (*.jpg; *jpeg; *.bmp; *.png; *.gif)|*.jpg; *.jpeg; *.bmp; *.png; *.gif"
            If .ShowDialog() = DialogResult.Cancel Then Exit Sub
        End With
        e.Cell.Value = IO.Path.GetFileName(openFileDlg.FileName)
        PopulatedFileFields(e, openFileDlg.FileName)
    End Sub

    ''' <summary>
    ''' Fills file_type, file_date and content on the clicked cell's row from the file at filename,
    ''' or sets all three to DBNull when no file exists there.
    ''' </summary>
    Sub PopulatedFileFields(ByVal e As Object, ByVal filename As String)  'this is an absolute path
        Dim cells = e.cell.row.cells
        If File.Exists(filename) Then
            'file_type
            Dim fileTypeColumn As EddColumn = Files_v1.Columns("file_type")
            ' Without a lookup the raw extension is stored. With one, the extension (leading dot
            ' included, e.g. ".pdf") is searched and the first match's file_type is used; no match
            ' falls back to the raw extension.
            If fileTypeColumn.Lookup Is Nothing Then
                cells.Item("file_type").value = IO.Path.GetExtension(filename)
            Else
                Dim rows = fileTypeColumn.Lookup.FindRows(IO.Path.GetExtension(filename))
                If rows.Length > 0 Then
                    cells.Item("file_type").value = rows(0).Item("file_type")
                Else
                    cells.Item("file_type").value = IO.Path.GetExtension(filename)
                End If
            End If
            ' Creation time, not last-write time; GetFileDate later drops its seconds.
            cells.Item("file_date").value = IO.File.GetCreationTime(filename)

            ' The stream is opened before content is set and closed in Finally without being read;
            ' an exception from opening sits outside the Try and reaches the caller.
            Dim fs As FileStream = New FileStream(filename, FileMode.Open, FileAccess.Read)
            Try
                Dim Encoding As New System.Text.UnicodeEncoding()
                ' content holds Base64 of the UTF-16 bytes of "edp.file::" plus the full path, a
                ' reference to the file rather than its bytes. Any exception here is swallowed,
                ' leaving content as it was.
                cells.Item("content").value = Convert.ToBase64String(Encoding.GetBytes("edp.file::" & filename))
            Catch ex As Exception
            Finally
                fs.Close()
            End Try
        Else
            cells.Item("file_type").value = DBNull.Value
            cells.Item("file_date").value = DBNull.Value
            cells.Item("content").value = DBNull.Value
        End If
        cells = Nothing
    End Sub

#Region "TestAnalysis"
    ''' <summary>
    ''' Identifies one test; the last key looked up is kept in the key field so consecutive rows for
    ''' the same test skip the DataView query.
    ''' </summary>
    Private Structure TestAlternateKey
        Dim sample_id As Integer
        Dim analytic_method As String
        Dim analysis_date As Date
        Dim fraction As String
        Dim test_type As String
    End Structure

    ''' <summary>
    ''' Result of the last lookup, returned unchanged while the incoming key equals key.
    ''' </summary>
    Private TestID As Integer
    Private key As TestAlternateKey
    ''' <summary>
    ''' Returns the test_id of the dt_test row in the target row's DataSet matching sample, method,
    ''' analysis date, fraction and test type, or -1 when none matches. Field results use the
    ''' configured field method, result_date, fraction N and test type INITIAL; other tables read
    ''' lab_anl_method_name, analysis_date, total_or_dissolved and test_type.
    ''' </summary>
    Public Function GetTestID(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As Integer
        Dim newKey As TestAlternateKey
        newKey.sample_id = GetSampleId(eddrow, targetrow)
        ' TableName is compared case-insensitively under Option Compare Text.
        If eddRow.Table.TableName = "FieldResults_v1" Then
            newKey.analytic_method = GetAnalyticMethod(eddrow)
            newKey.analysis_date = eddrow.Item("result_date").ToString
            newKey.fraction = "N"
            newKey.test_type = "INITIAL"
        Else
            newKey.analytic_method = eddrow.Item("lab_anl_method_name").ToString
            newKey.analysis_date = eddrow.Item("analysis_date").ToString
            newKey.fraction = eddRow.Item("total_or_dissolved").ToString
            newKey.test_type = eddRow.Item("test_type").ToString
        End If
        ' Structure Equals compares field by field, so the filter is rebuilt only when some part
        ' of the key changed.
        If Not key.Equals(newKey) Then
            key = newKey
            Dim filter As New Text.StringBuilder(255)
            ' Apostrophes in values are doubled so each stays inside its quoted literal in the
            ' RowFilter expression.
            filter.Append("sample_id = '" & newKey.sample_id & "' AND analytic_method = '" & newKey.analytic_method.Replace("'", "''") & "' ")
            ' An analysis date equal to Date.MinValue leaves the date out of the filter; otherwise
            ' it is written as a # literal to the second. An empty fraction or test_type likewise
            ' drops its condition.
            If Not newKey.analysis_date.Equals(Date.MinValue) Then filter.Append(" AND analysis_date = #" & newKey.analysis_date.ToString("yyyy-MM-dd HH:mm:ss") & "# ")
            If newKey.fraction.Length > 0 Then filter.Append(" AND fraction = '" & newKey.fraction.Replace("'", "''") & "' ")
            If newKey.test_type.Length > 0 Then filter.Append(" AND test_type = '" & newKey.test_type.Replace("'", "''") & "' ")
            ' The filter is set on dt_test's shared DefaultView and stays in place after return;
            ' only the first matching row's test_id is used.
            Dim dv As DataView = targetRow.Table.DataSet.Tables("dt_test").DefaultView
            dv.RowFilter = filter.ToString
            If dv.Count > 0 Then
                TestID = dv.Item(0).Item("test_id")
            Else
                TestID = -1
            End If
        End If
        Return TestID
    End Function

    ''' <summary>
    ''' The sample_id of the dt_sample row, in the target row's DataSet, with the EDD row's
    ''' sys_sample_code; -1 where there is none.
    ''' </summary>
    Private Function GetSampleId(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As Integer
        ' The code's apostrophes are doubled for the Select expression; when several rows share
        ' the code, the first wins.
        Dim rows() As DataRow = targetRow.Table.DataSet.Tables("dt_sample").Select("sys_sample_code = '" & eddRow.Item("sys_sample_code").ToString.Replace("'", "''") & "'")
        If rows.Length > 0 Then Return rows(0).Item("sample_id")
        Return -1
    End Function
#End Region
#Region "Custom Populate Methods for Measurements"
    Public Function Populate_dt_measure_datum(ByVal eddRow As DataRow) As Boolean
        ' True only when datum_start_date is non-null.
        If Not eddRow.IsNull("datum_start_date") Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function Populate_dt_static_props(ByVal eddRow As DataRow) As Boolean
        ' True when any listed property column is non-null, or geologic_unit_code is. A row whose
        ' only value is specific_gravity gives True; every listed column and geologic_unit_code
        ' null gives False.
        If Not (eddRow.Item("geo_sample_code") Is DBNull.Value AndAlso eddRow.Item("e") Is DBNull.Value AndAlso eddRow.Item("e_max") Is DBNull.Value _
                AndAlso eddRow.Item("e_min") Is DBNull.Value AndAlso eddRow.Item("n") Is DBNull.Value AndAlso eddRow.Item("specific_gravity") Is DBNull.Value _
                AndAlso eddRow.Item("w") Is DBNull.Value AndAlso eddRow.Item("opt_w") Is DBNull.Value AndAlso eddRow.Item("s") Is DBNull.Value _
                AndAlso eddRow.Item("k") Is DBNull.Value AndAlso eddRow.Item("k_unit") Is DBNull.Value AndAlso eddRow.Item("unit_wt") Is DBNull.Value _
                AndAlso eddRow.Item("sat_unit_wt") Is DBNull.Value AndAlso eddRow.Item("dry_unit_wt") Is DBNull.Value AndAlso eddRow.Item("dry_unit_wt_max") Is DBNull.Value _
                AndAlso eddRow.Item("dry_unit_wt_min") Is DBNull.Value AndAlso eddRow.Item("density_unit") Is DBNull.Value AndAlso eddRow.Item("rel_density") Is DBNull.Value _
                AndAlso eddRow.Item("rel_compaction") Is DBNull.Value AndAlso eddRow.Item("consistency") Is DBNull.Value AndAlso eddRow.Item("organic_carbon") Is DBNull.Value _
                AndAlso eddRow.Item("organic_carbon_unit") Is DBNull.Value AndAlso eddRow.Item("material_type") Is DBNull.Value) OrElse Not eddRow.Item("geologic_unit_code") Is DBNull.Value Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function Populate_dt_atterberg(ByVal eddRow As DataRow) As Boolean
        ' Same pattern: True when geo_sample_code or any limit or index column is set, or activity
        ' is; only an all-null row gives False.
        If Not (eddRow.Item("geo_sample_code") Is DBNull.Value AndAlso eddRow.Item("liquid_limit") Is DBNull.Value _
                AndAlso eddRow.Item("plastic_limit") Is DBNull.Value AndAlso eddRow.Item("shrinkage_limit") Is DBNull.Value _
                AndAlso eddRow.Item("flow_index") Is DBNull.Value AndAlso eddRow.Item("plasticity_index") Is DBNull.Value) OrElse _
                Not eddRow.Item("activity") Is DBNull.Value Then
            Return True
        Else
            Return False
        End If
    End Function

#End Region
    ''' <summary>
    ''' Links the target row to its sample first: a table with sample_id gets the connection's
    ''' current sample id, else one with sys_sample_code gets geo_sample_code. Returns liquid_limit
    ''' as text, or Nothing when null.
    ''' </summary>
    Public Function GetLiquidLimit(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As String
        If targetRow.Table.Columns.Contains("sample_id") Then
            targetRow.Item("sample_id") = Connection.CurrentId(Connection.Ids.SampleId)
        ElseIf targetRow.Table.Columns.Contains("sys_sample_code") Then
            targetRow.Item("sys_sample_code") = eddRow.Item("geo_sample_code")
        End If
        Return If(eddRow.IsNull("liquid_limit"), Nothing, CStr(eddRow.Item("liquid_limit")))
    End Function


    Public Function Populate_dt_coordinate(ByVal eddRow As DataRow) As Boolean
        With eddRow
            ' coord_identifier and coord_type_code are both required, plus at least one other
            ' coordinate column or rank. Identifier and type with only x_coord set gives True;
            ' identifier and type alone give False.
            If Not .IsNull("coord_identifier") AndAlso Not .IsNull("coord_type_code") AndAlso (Not (.IsNull("observation_date") AndAlso .IsNull("x_coord") AndAlso .IsNull("y_coord") AndAlso _
                    .IsNull("surf_elev") AndAlso .IsNull("elev_unit") AndAlso .IsNull("source_scale") AndAlso .IsNull("subcontractor_name_code") _
                    AndAlso .IsNull("horz_accuracy_value") AndAlso .IsNull("horz_accuracy_unit") AndAlso .IsNull("horz_datum_code") _
                    AndAlso .IsNull("horz_collect_method_code") AndAlso .IsNull("elev_accuracy_value") AndAlso .IsNull("elev_accuracy_unit") _
                    AndAlso .IsNull("elev_datum_code") AndAlso .IsNull("elev_collect_method_code") AndAlso .IsNull("verification_code") _
                    AndAlso .IsNull("reference_point") AndAlso .IsNull("geometric_type_code")) OrElse Not .IsNull("rank")) Then
                Return True
            End If
        End With
        Return False
    End Function

#Region "Custom Populate Methods for Wells"
    Public Function Populate_dt_well(ByVal eddRow As DataRow) As Boolean
        ' Either depth_to_bedrock or top_casing_elev is enough.
        If Not eddRow.IsNull("depth_to_bedrock") OrElse Not eddRow.IsNull("top_casing_elev") Then
            Return True
        End If
        Return False
    End Function
#End Region
#Region "Custom Populate Methods for Location"
    ''' <summary>
    ''' This and the following Has and Populate predicates return True exactly when their one named
    ''' EDD column is non-null.
    ''' </summary>
    Public Function HasSubfacilityCode(ByVal eddRow As DataRow) As Boolean
        If Not eddRow.IsNull("subfacility_code") Then Return True
        Return False
    End Function

    Public Function Populate_rt_company(ByVal eddRow As DataRow) As Boolean
        If Not eddRow.IsNull("subcontractor_name_code") Then Return True
        Return False
    End Function

    Public Function Populate_construct_contractor(ByVal eddRow As DataRow) As Boolean
        If Not eddRow.IsNull("construct_contractor") Then Return True
        Return False
    End Function
    Public Function Populate_lab_name_code(ByVal eddRow As DataRow) As Boolean
        If Not eddRow.IsNull("lab_name_code") Then Return True
        Return False
    End Function

#End Region
#Region "Custom Populate Methods for Screen"
    Public Function Populate_dt_well_segment(ByVal eddRow As DataRow) As Boolean
        If Not eddRow.IsNull("depth_to_top_of_screen") Then
            Return True
        Else
            Return False
        End If
    End Function
#End Region
#Region "Custom Methods"
    ''' <summary>
    ''' Fills the format's tables from planned-sample data for the connection's facility and the
    ''' given task, choosing field or lab tables by FieldOrLab, and returns a package name. Each
    ''' Fill is bracketed by the table's InitializeLoad and FinalizeLoad.
    ''' </summary>
    Public Overrides Function PopulatePreSamplingEdd(ByVal Efd As EarthSoft.EDP.EddFormatDefinition, ByVal Pkg As EarthSoft.EDP.EddPackage, ByVal TaskCode As String, ByVal FieldOrLab As String) As String
        ' TaskCode has apostrophes doubled before going into the literal; the facility id goes in
        ' unquoted. This query feeds the sample table of either branch.
        Dim SQL = String.Format("select s.sys_sample_code, s.parent_sample_code, s.sample_name, s.matrix_code as sample_matrix_code, s.sample_type_code, s.sample_source, s.sample_date, s.sys_loc_code, s.sampler, s.sampling_company_code, s.task_code, null as ""comment"" from dt_planned_sample s where s.facility_id = {0} and s.task_code = '{1}' ", Pkg.Connection.FacilityId, TaskCode.Replace("'", "''"))
        Dim tbl As EarthSoft.EDP.EddTable
        ' Matching ignores case; any value other than field or lab fills nothing but still returns
        ' a name.
        Select Case FieldOrLab.ToLower
            Case "field"
                tbl = Efd.Tables("FieldSample_v1")
                tbl.InitializeLoad()
                Pkg.Connection.Fill(Efd, tbl.TableName, SQL)
                tbl.FinalizeLoad()

                ' Only tests whose analyte group type contains FIELD, after upper-casing, become
                ' field results; the planned sample date serves as result_date.
                SQL = "select s.facility_id, s.task_code, s.sys_loc_code, s.parent_sample_code, s.sys_sample_code, s.sample_date as result_date, s.matrix_code as sample_matrix_code, mag.cas_rn, a.chemical_name, s.sampling_company_code from dt_planned_sample s inner join dt_planned_test pt on s.facility_id = pt.facility_id and s.sample_id = pt.sample_id left outer join dt_sample_plan_contract_method spcm on pt.contract_method_id = spcm.contract_method_id inner join rt_mth_anl_group_member mag on pt.mth_anl_group_code = mag.method_analyte_group_code inner join rt_mth_anl_group gr on pt.mth_anl_group_code = gr.method_analyte_group_code inner join rt_analyte a on mag.cas_rn = a.cas_rn where s.facility_id = {0} and s.task_code = '{1}' and upper(gr.group_type) like '%FIELD%'order by s.sys_loc_code, s.sys_sample_code"
                SQL = String.Format(SQL, Pkg.Connection.FacilityId, TaskCode.Replace("'", "''"))
                tbl = Efd.Tables("FieldResults_v1")
                tbl.InitializeLoad()
                Pkg.Connection.Fill(Efd, tbl.TableName, SQL)
                tbl.FinalizeLoad()
                'populating task_v1
                tbl = Efd.Tables("Task_v1")
                tbl.InitializeLoad()
                Pkg.Connection.Fill(Efd, tbl.TableName, String.Format("select * from dt_task where facility_id = {0} and task_code = '{1}'", Pkg.Connection.FacilityId, TaskCode.Replace("'", "''")))
                tbl.FinalizeLoad()

                'populating location_v1
                tbl = Efd.Tables("Location_v1")
                tbl.InitializeLoad()
                ' The inner join with dt_well loads only planned-sample locations that also have a
                ' well row.
                Pkg.Connection.Fill(Efd, tbl.TableName, String.Format("select distinct(l.sys_loc_code), l.*, f.coord_type_code, w.top_casing_elev from vw_location l inner join dt_well w on l.sys_loc_code = w.sys_loc_code inner join dt_facility f on l.facility_id = f.facility_id where l.sys_loc_code in (select ps.sys_loc_code from dt_planned_sample ps where ps.facility_id = {0} and ps.task_code = '{1}') order by l.sys_loc_code", Pkg.Connection.FacilityId, TaskCode.Replace("'", "''")))
                tbl.FinalizeLoad()
                tbl = Efd.Tables("Well_v1")
                tbl.InitializeLoad()
                Pkg.Connection.Fill(Efd, tbl.TableName, String.Format("select distinct(l.sys_loc_code), w.top_casing_elev from dt_location l inner join dt_well w on w.sys_loc_code = l.sys_loc_code where l.sys_loc_code in (select ps.sys_loc_code from dt_planned_sample ps where ps.facility_id = {0} and ps.task_code = '{1}') order by l.sys_loc_code", Pkg.Connection.FacilityId, TaskCode.Replace("'", "''")))
                tbl.FinalizeLoad()

                'populating lithology_v1
                tbl = Efd.Tables("Lithology_v1")
                tbl.InitializeLoad()
                ' Lithology rows for each location with a planned sample in the task.
                Pkg.Connection.Fill(Efd, tbl.TableName, String.Format("select * from dt_lithology where sys_loc_code in (select sys_loc_code from dt_planned_sample where facility_id = {0} and task_code = '{1}')", Pkg.Connection.FacilityId, TaskCode.Replace("'", "''")))
                tbl.FinalizeLoad()
            Case "lab"
                tbl = Efd.Tables("LabSample_v1")
                tbl.InitializeLoad()
                Pkg.Connection.Fill(Efd, tbl.TableName, SQL)
                tbl.FinalizeLoad()

                ' Lab tests take all analyte groups with analysis_location fixed to LB; method,
                ' preservative and lab come from the outer-joined contract method, so they can be
                ' null.
                SQL = "select s.sys_sample_code, spcm.analytic_method as lab_anl_method_name, s.sample_date as analysis_date, s.matrix_code as sample_matrix_code, 'LB' as analysis_location, spcm.preservative, mag.cas_rn, a.chemical_name, spcm.contractor_code as lab_name_code from dt_planned_sample s inner join dt_planned_test pt on s.facility_id = pt.facility_id and s.sample_id = pt.sample_id left outer join dt_sample_plan_contract_method spcm on pt.contract_method_id = spcm.contract_method_id inner join rt_mth_anl_group_member mag on pt.mth_anl_group_code = mag.method_analyte_group_code inner join rt_analyte a on mag.cas_rn = a.cas_rn where s.facility_id = {0} and s.task_code = '{1}' order by s.sys_sample_code"
                SQL = String.Format(SQL, Pkg.Connection.FacilityId, TaskCode.Replace("'", "''"))
                tbl = Efd.Tables("TestResults_v1")
                tbl.InitializeLoad()
                Pkg.Connection.Fill(Efd, tbl.TableName, SQL)
                tbl.FinalizeLoad()
        End Select
        ' Task T1, FieldOrLab "field", facility code FAC and format name EFD give
        ' "T1_field.FAC.EFD"; FieldOrLab keeps its original casing.
        Return String.Format("{0}_{1}.{2}.{3}", TaskCode, FieldOrLab, Pkg.Connection.SelectedFacility.Code, Efd.Name)
    End Function

    ''' <summary>
    ''' Copies SIZE into the target's SIZE column, or else EQUIP_SIZE; with neither, the target is
    ''' unchanged. Returns remark, or an empty string when it is null.
    ''' </summary>
    Public Overloads Function dt_equipment_size(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As String
        If targetRow.Table.Columns.Contains("SIZE") Then
            targetRow.Item("SIZE") = eddRow.Item("SIZE")
        ElseIf targetRow.Table.Columns.Contains("EQUIP_SIZE") Then
            targetRow.Item("EQUIP_SIZE") = eddRow.Item("SIZE")
        End If
        If eddRow.IsNull("remark") Then Return String.Empty
        Return eddRow.Item("remark")
    End Function

    ''' <summary>
    ''' Returns result_value as text and, when it parses as a Double in the current culture, also
    ''' stores the number in result_numeric: "12.5" sets 12.5, while "&lt;0.5" or an empty value
    ''' leaves result_numeric untouched.
    ''' </summary>
    Function GetResultValue(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As String
        Dim result = eddRow.Item("result_value").ToString
        If result <> String.Empty Then
            Dim fieldResult As Double
            If Double.TryParse(result, fieldResult) Then
                targetRow.Item("result_numeric") = fieldResult
            End If
        End If
        Return result
    End Function

    Public Function Populate_lnapl_analyte_detail(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As String
        ' Adds one rt_analyte_detail row per call, by column position: the LNAPL CAS number, three
        ' nulls and R, even for a CAS number added before. Returns the CAS number.
        targetRow.Table.DataSet.Tables("rt_analyte_detail").Rows.Add(New Object() {eddRow.Item("lnapl_cas_rn"), DBNull.Value, DBNull.Value, DBNull.Value, "R"})
        Return eddRow.Item("lnapl_cas_rn")
    End Function

    Public Function Populate_dnapl_analyte_detail(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As String
        ' DNAPL counterpart of the method above.
        targetRow.Table.DataSet.Tables("rt_analyte_detail").Rows.Add(New Object() {eddRow.Item("dnapl_cas_rn"), DBNull.Value, DBNull.Value, DBNull.Value, "R"})
        Return eddRow.Item("dnapl_cas_rn")
    End Function

    Public Function PopulateStaticProp(ByVal eddRow As DataRow) As Boolean
        If Not eddRow.IsNull("geologic_unit_code") Then Return True
        Return False
    End Function

    Public Function HasTaskCode(ByVal eddRow As DataRow) As Boolean
        If Not eddRow.IsNull("task_code") Then Return True
        Return False
    End Function

    Public Function HasChainOfCustody(ByVal eddRow As DataRow) As Boolean
        If Not eddRow.IsNull("chain_of_custody") Then Return True
        Return False
    End Function

    Public Function HasSampleDeliveryGroup(ByVal eddRow As DataRow) As Boolean
        If Not eddRow.IsNull("sample_delivery_group") Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Returns the analytic method for field results. The Static local survives between calls on
    ''' this instance, and each completed path leaves it non-empty, so after one successful call the
    ''' database is not queried again.
    ''' </summary>
    Public Function GetAnalyticMethod(ByVal eddrow As DataRow) As String
        Static analyticMethod As String = String.Empty
        If analyticMethod.Length = 0 Then
            Dim sql As String
            ' The connection's class name picks the catalog: SqlConnection uses
            ' INFORMATION_SCHEMA.TABLES, any other type uses user_tables with an upper-case name.
            If Connection.GetType.Name = "SqlConnection" Then
                sql = "select table_name from INFORMATION_SCHEMA.TABLES where TABLE_NAME = 'st_config'"
            Else
                sql = "select table_name from user_tables where table_name='ST_CONFIG'"
            End If
            ' With no st_config table the method defaults to FIELD MEASURE.
            If Connection.ExecuteScalar(sql) Is Nothing Then
                analyticMethod = "FIELD MEASURE"
                Return analyticMethod
            End If
            ' Reads a string_value configured for this format schema's id and the analytic_method
            ' column; a missing or empty value also falls back to FIELD MEASURE.
            Dim configSql As String = String.Format("select string_value from st_config where lower(config_section)='earthsoft.edp.formats' and lower(config_key)='{0}' and lower(object_type)='column' and lower(object_value)='analytic_method'", Efd.Schema.Id.Replace("'", "''").ToLower)
            Dim configValue As Object = Connection.ExecuteScalar(configSql)
            If configValue IsNot Nothing AndAlso configValue.ToString.Length > 0 Then
                analyticMethod = configValue.ToString
            Else
                analyticMethod = "FIELD MEASURE"
            End If
            Return analyticMethod
        Else
            Return analyticMethod
        End If
    End Function

    ''' <summary>
    ''' Drops seconds and smaller units: 10:42:37.5 becomes 10:42:00 on the same day; a null stays
    ''' DBNull.
    ''' </summary>
    Function GetFileDate(ByVal eddRow As DataRow) As Object
        If eddRow.IsNull("file_date") Then Return DBNull.Value
        Dim dateWithSeconds As Date = eddRow.Item("file_date")
        Dim dateNoSeconds As New Date(dateWithSeconds.Year, dateWithSeconds.Month, dateWithSeconds.Day, dateWithSeconds.Hour, dateWithSeconds.Minute, 0)
        Return dateNoSeconds
    End Function
    ''' <summary>
    ''' Before returning LAB, ensures rt_matrix_class in the target DataSet has a LAB row, adding
    ''' LAB, LAB, A and the target row's ebatch by column position when missing; without that table
    ''' it only returns LAB.
    ''' </summary>
    Function MatrixClass_LAB(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As String
        Dim rtMatrixClass As DataTable = targetRow.Table.DataSet.Tables("rt_matrix_class")
        If Not rtMatrixClass Is Nothing AndAlso
            rtMatrixClass.Select(" matrix_class = 'LAB' ").Length = 0 Then
            rtMatrixClass.Rows.Add("LAB", "LAB", "A", targetRow.Item("ebatch"))
        End If
        Return "LAB"
    End Function
    ''' <summary>
    ''' FIELD counterpart of MatrixClass_LAB.
    ''' </summary>
    Function MatrixClass_FIELD(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As String
        Dim rtMatrixClass As DataTable = targetRow.Table.DataSet.Tables("rt_matrix_class")
        If Not rtMatrixClass Is Nothing AndAlso
            rtMatrixClass.Select(" matrix_class = 'FIELD' ").Length = 0 Then
            rtMatrixClass.Rows.Add("FIELD", "FIELD", "A", targetRow.Item("ebatch"))
        End If
        Return "FIELD"
    End Function
    ''' <summary>
    ''' Appends str as one line to a fixed log file on a network share, creating the file when
    ''' absent; the writer is closed even if writing throws.
    ''' </summary>
    Sub WriteToFile(ByVal str As String)
        Dim path As String = "\\fileserver.example\departments\IT\EquisCustomLogs\log.txt"
        Dim sw As StreamWriter = Nothing

        Try
            If (Not (File.Exists(path))) Then
                sw = File.CreateText(path)
            Else
                sw = New StreamWriter(path, True)
            End If

            sw.WriteLine(str)
            sw.Flush()
        Finally
            If sw IsNot Nothing Then sw.Close()
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Loads filename into Efd by extension: .xls/.xlsx as a workbook, .xml, .csv with comma
    ''' separator and double-quote qualifier, .zip/.edd as an archive, .mdb as a database, anything
    ''' else as text. tablename is used only by the two text loaders.
    ''' </summary>
    Public Overrides Function Open(ByVal filename As String, ByRef Efd As EddFormatDefinition, Optional ByVal tablename As String = "") As Boolean
        Dim Result As Boolean = False
        ' IsLoading stays true for the whole load and is reset in Finally, even when a loader
        ' throws.
        IsLoading = True
        Try
            Dim ext As String = System.IO.Path.GetExtension(filename).ToLower
            If ext = ".xls" OrElse ext = ".xlsx" Then
                Result = IO.ExcelFile.LoadWorkbook(filename, Efd)
            ElseIf ext = ".xml" Then
                Result = IO.XmlFile.LoadFile(filename, Efd)
            ElseIf ext = ".csv" Then
                Result = IO.TextFile.LoadFile(filename, Efd.GetTable(tablename), ","c, """"c)
            ElseIf ext = ".zip" OrElse ext = ".edd" Then
                Result = IO.ZipFile.LoadFile(filename, Efd)
            ElseIf ext = ".mdb" Then
                Result = IO.MdbFile.LoadDatabase(filename, Efd)
            Else
                Result = IO.TextFile.LoadFile(filename, Efd.GetTable(tablename))
            End If
        Finally
            IsLoading = False
            ' Being in Finally, ERR20 runs on each LabSample_v1 row after every load attempt,
            ' including failed ones.
            For Each row As DataRow In LabSample_v1.Rows
                ERR20(row)
            Next
        End Try
        Return Result
    End Function

End Class
