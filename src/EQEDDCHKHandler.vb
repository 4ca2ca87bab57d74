' Adds custom validation to an EQEDD-format EDD by hooking check routines onto the format's data
' tables. The constructor fills a fixed list of sample type codes and builds two in-memory sample
' tables keyed by sys_sample_code. AddDataHandlers must run before any rows are edited. It stores
' the format, its connection and its tables in fields, and subscribes column-change and row-change
' handlers. It also reads action levels from the schema and detects an EDGE host. Each column
' handler matches the changed column's name and calls the ERR-numbered checks for that column.
' CheckTestBatch_v1 itself adds or removes TEST_65_ERR on a batch row by searching the two result
' tables. Option Compare Text makes the string "=" and Select Case comparisons in this class
' case-insensitive.
Option Compare Text
Imports System.Collections.Generic
Imports EarthSoft.EDP
Imports EarthSoft.Common.Collections
Imports EarthSoft.Common.Data
Imports EarthSoft.Common
Imports System.Collections.Specialized
Imports System.Data
Imports System.Text.RegularExpressions
Imports System.Linq
Imports System.Xml
Imports System.Xml.Schema
Imports EarthSoft.EDP.Checks

Partial Public Class EQEDDCHKHandler
	Inherits EddCustomHandler

    ''' <summary>
    ''' Sample cache keyed by sys_sample_code, so Rows.Find can look a sample up and a second Add
    ''' with the same code throws a ConstraintException; its columns are defined in the constructor.
    ''' </summary>
    Dim cachedSamples As New DataTable
    ''' <summary>
    ''' Stays Nothing until AddDataHandlers copies the package connection, so no code may use it
    ''' before that call.
    ''' </summary>
    Dim Connection As Connection = Nothing
    Dim Efd As EddFormatDefinition = Nothing

#Region "Private Variables"


    ''' <summary>
    ''' Sample type codes that the ERR21 check consults, filled once in the constructor.
    ''' StringCollection.Contains uses String.Equals, which Option Compare Text does not affect, so
    ''' lookups must use the upper-case form.
    ''' </summary>
    Dim sampleTypeCode_for_ERR21 As New StringCollection
    Dim LabSample_v1 As DataTable
    Dim FieldResults_v1 As DataTable
    Dim TestResults_v1 As DataTable
    Dim TestResultsQC_v1 As DataTable
    Dim Location_v1 As DataTable
    Dim Well_v1 As DataTable
    Dim FieldSample_v1 As EddTable
    Dim WaterLevel_v1 As DataTable
    Dim WellConstruction As DataTable
    Dim Files_v1 As DataTable
    ''' <summary>
    ''' Parent relations of TestResults_v1 and TestResultsQC_v1, looked up by relation name in
    ''' AddDataHandlers and handed to ERR08_09_10, so one date routine can serve both result tables.
    ''' </summary>
    Dim Smp_Trs As EddRelation
    Dim Smp_TrsQc As EddRelation
    Dim sampleRow As DataRow
    ''' <summary>
    ''' Filled from the "action_levels" enumeration facets of the schema during AddDataHandlers. It
    ''' stays empty if no such type exists or if the schema walk throws.
    ''' </summary>
    Dim actionLevelsList As New List(Of ActionLevel)
    ''' <summary>
    ''' Set to True in AddDataHandlers only when the application domain's name starts with "EDGE".
    ''' Edge_AnalyticMethod is filled only in that case, from st_config.
    ''' </summary>
    Dim IsEdge As Boolean = False
    Dim Edge_AnalyticMethod As String = String.Empty
    Dim IsLoading As Boolean = False

    ''' <summary>
    ''' Placeholders take positions 0, 1, 2, 3 and 5 of the TestBatch row's ItemArray, so the column
    ''' order of TestBatch_v1 must line up with these names. Values go into the filter inside single
    ''' quotes, with their own apostrophes doubled.
    ''' </summary>
    Const TEST_CRITERIA As String = "sys_sample_code = '{0}' AND lab_anl_method_name = '{1}' AND analysis_date = '{2}' AND total_or_dissolved = '{3}' AND test_type = '{5}'"

    ''' <summary>
    ''' Typed sample table: sample_date is DateTime and sys_sample_code is the primary key. Each
    ''' code can appear once, and Rows.Find works on it.
    ''' </summary>
    Private _dbSamples As New DataTable
    Private _dbLocations As New Dictionary(Of String, Boolean)
    Dim resultChecker As EarthSoft.EDP.Checks.Result

#End Region

#Region "Data Handler Routines"

    ''' <summary>
    ''' General constructor.
    ''' </summary>
    Public Sub New()

        ' These are the same eight codes that the ERR10 message lists as needing a
        ' parent_sample_code.
        sampleTypeCode_for_ERR21.Add("BD")
        sampleTypeCode_for_ERR21.Add("FD")
        sampleTypeCode_for_ERR21.Add("FR")
        sampleTypeCode_for_ERR21.Add("FS")
        sampleTypeCode_for_ERR21.Add("LR")
        sampleTypeCode_for_ERR21.Add("MS")
        sampleTypeCode_for_ERR21.Add("SD")
        sampleTypeCode_for_ERR21.Add("MSD")

        With _dbSamples
            .Columns.Add("sys_sample_code", GetType(String))
            .Columns.Add("sample_date", GetType(DateTime))
            .Columns.Add("sys_loc_code", GetType(String))
            .PrimaryKey = New DataColumn() {.Columns("sys_sample_code")}
        End With

        ' Columns added without a type default to String, so exists_in_db holds text rather than a
        ' Boolean; only sample_date is typed as DateTime.
        With cachedSamples
            .Columns.Add("sys_sample_code")
            .Columns.Add("sample_name")
            .Columns.Add("sample_date", GetType(DateTime))
            .Columns.Add("sample_type_code")
            .Columns.Add("sdg")
            .Columns.Add("exists_in_db")
            .PrimaryKey = New DataColumn() {.Columns("sys_sample_code")}
        End With

    End Sub
    ''' <summary>
    ''' The getter reads the base property. The setter writes the backing field directly and then
    ''' adjusts statuses on the new object.
    ''' </summary>
    Public Overrides Property Err As EddError
        Get
            Return MyBase.Err
        End Get
        Set(value As EddError)
            _Err = value
            ' Every EddError assigned here starts with ERR13, ERR14, SAMPLE_50 and LOCATION_51
            ' switched off. Their messages mark them as warnings, so these checks report nothing
            ' until something turns them back on.
            _Err.SetStatus(EddErrors.ERR13, EddError.ErrorStatus.OFF)
            _Err.SetStatus(EddErrors.ERR14, EddError.ErrorStatus.OFF)
            _Err.SetStatus(EddErrors.SAMPLE_50, EddError.ErrorStatus.OFF)
            _Err.SetStatus(EddErrors.LOCATION_51, EddError.ErrorStatus.OFF)
        End Set
    End Property

    ''' <summary>
    ''' Maps this format's codes to message text. Any other code, such as TEST_65_ERR used by
    ''' CheckTestBatch_v1, gets its text from the base class.
    ''' </summary>
    Public Overrides Function ErrorMessage(ByVal err As EddErrors) As String
        Select Case err
            Case EddErrors.ERR01 : Return "Reportable_result cannot be 'Yes' where organic_yn=Y and lab_qualifiers=B."
            Case EddErrors.ERR02 : Return "Reportable_result cannot be 'Yes' where lab_qualifiers=E, G, P, or R."
            Case EddErrors.ERR03 : Return "Sys_sample_code must exist in the database and sample date and sample type must match the values in the database."
            Case EddErrors.ERR04 : Return "Sample must have related test/result."
            Case EddErrors.ERR05 : Return "Reporting_detection_limit cannot be null when detect_flag=N and result_type_code=TRG, TIC, or SC unless CAS_RN = 'PAINT'"
            Case EddErrors.ERR06 : Return "Result_value is required where detect_flag='Y' and result_type_code='TRG' or 'TIC'"
            Case EddErrors.ERR07 : Return "Cannot be less than the original concentration."
            Case EddErrors.ERR08 : Return "Sys_loc_code must exist in the database."
            Case EddErrors.ERR09 : Return "Date cannot precede sample_date."
            Case EddErrors.ERR10 : Return "Parent_sample_code is required where sample_type_code=BD, FD, FR, FS, LR, MS, SD, or MSD."
            Case EddErrors.ERR11 : Return "If analysis_location = FL or LB, then lab_name_code, qc_level, lab_sample_id, lab_matrix_code and dilution_factor are required."
            Case EddErrors.ERR12 : Return "Total decimal digits cannot exceed 10 decimal places."
            Case EddErrors.ERR13 : Return "Warning: The result is outside the baseline range for this parameter."
            Case EddErrors.ERR14 : Return "Warning: field should be populated."
            Case EddErrors.ERR15 : Return "Result_value is required unless detect_flag='N', qualifier='<', and quantitation_limit is populated."
            Case EddErrors.SAMPLE_50 : Return "Warning: Sys_sample_code should exist in the database if rt_sample_type.sample_class is not 'LQ' based on sample_type_code."
            Case EddErrors.LOCATION_51 : Return "Warning: Sample_date and sys_loc_code must be the same in the database if rt_sample_type.sample_class is not 'LQ'."
            Case EddErrors.RESULT_52_ERR : Return "Result_value field is required unless the Cas_Rn value = ""PAINT"""
            Case EddErrors.RESULT_53_ERR : Return "Result_value, if present, must be numeric"
            Case EddErrors.SAMPLE_54_ERR : Return "Sample_receipt_date field must be greater than sample_date"
            Case EddErrors.QUALIFIERS_55_ERR : Return "validator_qualifiers  field cannot end in a comma"
            Case EddErrors.QUALIFIERS_56_ERR : Return "interpreted_qualifiers  field cannot end in a comma"
            Case EddErrors.QUALIFIERS_57_ERR : Return "lab_qualifiers field cannot end in a comma"
            Case EddErrors.RESULT_58_ERR : Return "Dilution factor cannot be less than 1 unless prep method value contains 'SW5035'"
            Case Else : Return MyBase.ErrorMessage(err)
        End Select
    End Function

    ''' <summary>
    ''' The Efd parameter hides the field of the same name, which is why the field is assigned
    ''' through Me.Efd. All table fields must be captured before the handlers below can refer to
    ''' them.
    ''' </summary>
    Public Overrides Sub AddDataHandlers(ByRef Efd As EddFormatDefinition)


        Connection = Efd.package.Connection
        Me.Efd = Efd

        LabSample_v1 = Efd.Tables("LabSample_v1")
        FieldResults_v1 = Efd.Tables("FieldResults_v1")
        TestResults_v1 = Efd.Tables("TestResults_v1")
        TestResultsQC_v1 = Efd.Tables("TestResultsQC_v1")

        Location_v1 = Efd.Tables("Location_v1")
        FieldSample_v1 = Efd.Tables("FieldSample_v1")
        Well_v1 = Efd.Tables("Well_v1")
        WaterLevel_v1 = Efd.Tables("WaterLevel_v1")
        Files_v1 = Efd.Tables("Files_v1")

        'HANDLERS:
        AddHandler LabSample_v1.ColumnChanged, AddressOf CheckLabSample_v1
        ' ColumnChanged fires after a single column's value has changed. Each Check* handler
        ' therefore sees the new value and switches on e.Column.ColumnName.
        AddHandler FieldResults_v1.ColumnChanged, AddressOf CheckFieldResults_v1
        AddHandler TestResults_v1.ColumnChanged, AddressOf CheckTestResults_v1
        AddHandler TestResultsQC_v1.ColumnChanged, AddressOf CheckTestResultsQC_v1
        AddHandler WaterLevel_v1.ColumnChanged, AddressOf CheckWaterLevel_v1
        AddHandler Location_v1.ColumnChanged, AddressOf CheckLocation_v1
        AddHandler Well_v1.ColumnChanged, AddressOf CheckWell_v1


        AddHandler FieldSample_v1.ColumnChanged, AddressOf CheckFieldSample_v1
        ' TestBatch_v1 uses RowChanged rather than ColumnChanged because its check needs several
        ' columns of the row at once. The table is not kept in a field, only reached through
        ' Efd.Tables.
        AddHandler Efd.Tables("TestBatch_v1").RowChanged, AddressOf CheckTestBatch_v1
        ' LabSample_v1 has both kinds of handler: per-column checks through CheckLabSample_v1, and
        ' ERR20 on the whole row through LabSample_RowChanged.
        AddHandler LabSample_v1.RowChanged, AddressOf LabSample_RowChanged
        ' The cast to EddTable is needed because the fields are typed as DataTable, and the
        ' relation is fetched from ParentRelations by its key name.
        Smp_Trs = DirectCast(TestResults_v1, EddTable).ParentRelations("FK_TestResults_v1_LabSample_v1.required")
        Smp_TrsQc = DirectCast(TestResultsQC_v1, EddTable).ParentRelations("FK_TestResultsQC_v1_LabSample_v1.required")
        ' Any exception in the schema walk or the st_config lookup is shown through Message.Show
        ' and swallowed. Action levels read before the failure stay in the list, and later steps,
        ' including the EDGE detection, are skipped.
        Try
            'inspect the schema for XmlSchemaSimpleTypes which have an XmlSchemaEnumerationFacet
            ' and that XmlSchemaSimpleType represents tables having a one-to-n relationship where
            ' only one XmlSchemaEnumerationFacet is valid
            ' The DefinitionKey to inspect is "action_levels"

            For Each s As XmlSchemaObject In Efd.Schema.Includes
                ' DirectCast expects every entry in Includes to be an XmlSchemaInclude. Any other
                ' kind throws into the Catch below.
                Dim si As XmlSchemaInclude = DirectCast(s, System.Xml.Schema.XmlSchemaInclude)
                ' Only included schemas whose location contains "-enum", in any letter case, are
                ' searched for the action_levels type.
                If si.SchemaLocation.ToLower.Contains("-enum") Then
                    For Each content As XmlSchemaObject In si.Schema.Items
                        Dim keyName As String = DirectCast(content, XmlSchemaSimpleType).Name
                        If String.Compare(keyName, "action_levels", True) = 0 Then
                            Dim sst As XmlSchemaSimpleType = CType(content, XmlSchemaSimpleType)
                            Dim r As XmlSchemaSimpleTypeRestriction = CType(sst.Content, XmlSchemaSimpleTypeRestriction)
                            For Each f As XmlSchemaObject In r.Facets
                                ' The facet is recognised by its runtime type name, compared
                                ' without regard to case. Facets of other kinds, such as length or
                                ' pattern, are passed over.
                                If String.Compare(f.GetType.Name, "XmlSchemaEnumerationFacet", True) = 0 Then
                                    Dim actionLevel As String = DirectCast(f, XmlSchemaEnumerationFacet).Value.Trim
                                    ' Blank enumeration values, after trimming, are skipped and
                                    ' never become action levels.
                                    If actionLevel.Length = 0 Then
                                        Continue For
                                    Else
                                        Dim al As New ActionLevel(actionLevel)
                                        Dim location As String = String.Empty

                                        ' UnhandledAttributes are the non-schema attributes
                                        ' written on the facet, and only the first one is read as
                                        ' a location. For example, a facet with value "A" and one
                                        ' extra attribute "L1" yields ActionLevel "A" with
                                        ' Location "L1". A blank or missing attribute leaves
                                        ' Location unset.
                                        Dim attributes As XmlAttribute() = DirectCast(f, XmlSchemaEnumerationFacet).UnhandledAttributes

                                        If attributes IsNot Nothing AndAlso attributes.Length > 0 Then
                                            location = DirectCast(f, XmlSchemaEnumerationFacet).UnhandledAttributes(0).Value.Trim
                                            If location.Length > 0 Then al.Location = location
                                        End If
                                        actionLevelsList.Add(al)
                                    End If
                                End If
                            Next
                        End If
                    Next
                End If
            Next

            ' retrieve analytic_method value if exists from st_config
            If AppDomain.CurrentDomain.FriendlyName.ToUpper.StartsWith("EDGE") Then
                IsEdge = True
                If Efd.package.Tables.Contains("st_config") Then
                    ' This is a DataTable.Select filter expression that matches the st_config row
                    ' for the analytic_method column of this format.
                    Dim select_statement As String = "config_section='EarthSoft.EDP.Formats' and " & _
                        "config_key='EQEDD' and " & _
                        "object_type='column' and " & _
                        "object_value='analytic_method'"
                    Dim rows() As DataRow = Efd.package.Tables("st_config").Select(select_statement)
                    ' Only the first matching row is used. Its string_value must be non-null and
                    ' non-blank after trimming, otherwise Edge_AnalyticMethod keeps its empty
                    ' default.
                    If rows.Length > 0 AndAlso Not rows(0).IsNull("string_value") AndAlso rows(0).Item("string_value").ToString.Trim.Length > 0 Then
                        Edge_AnalyticMethod = rows(0).Item("string_value").ToString.Trim
                    End If
                End If
            End If

        Catch ex As System.Exception
            EarthSoft.Common.Message.Show(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A change to sample_date runs both ERR28 and ERR30, and a change to sample_type_code runs
    ''' both ERR28 and ERR21. Receipt date or time changes rerun ERR30, and sys_loc_code changes run
    ''' ERR19.
    ''' </summary>
    Private Sub CheckLabSample_v1(sender As Object, e As DataColumnChangeEventArgs)
        ' Let's look for changes in the Column data.
        Select Case e.Column.ColumnName.ToLower
            Case "sys_sample_code"
                ERR28(e)
            Case "sample_name"
                ERR28(e)
            Case "sample_date"
                ERR28(e)
                ERR30(e)
            Case "sample_type_code"
                ERR28(e)
                ERR21(e)
            Case "parent_sample_code"
                ERR21(e)
            Case "sample_date"

            Case "sample_receipt_date", "sample_receipt_time"
                ERR30(e)
            Case "sys_loc_code"
                ERR19(e)

            Case "sys_sample_code"
        End Select
    End Sub
    ''' <summary>
    ''' RowChanged fires for every row action on LabSample_v1, including commits and deletes, and
    ''' each one reruns ERR20 on the row.
    ''' </summary>
    Private Sub LabSample_RowChanged(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        ERR20(e.Row)
    End Sub

    ''' <summary>
    ''' Field samples reuse ERR21 for parent and type codes, and run ERR04 when the sample date or
    ''' location changes.
    ''' </summary>
    Private Sub CheckFieldSample_v1(sender As Object, e As DataColumnChangeEventArgs)

        ' Let's look for changes in the Column data.

        Select Case e.Column.ColumnName.ToLower
            Case "parent_sample_code"
                ERR21(e)
            Case "sample_date"
                ERR04(e)
            Case "sample_type_code"
                ERR21(e)
            Case "sys_loc_code"
                ERR04(e)
        End Select
    End Sub

    ''' <summary>
    ''' These EDGE_-prefixed checks are wired only for field results. Detect flag, qualifier and
    ''' quantitation limit drive EDGE_ERR05, result_value drives EDGE_ERR01 and EDGE_ERR05, and
    ''' location, CAS number, unit and matrix drive EDGE_ERR01.
    ''' </summary>
    Private Sub CheckFieldResults_v1(sender As Object, e As DataColumnChangeEventArgs)

        ' Let's look for changes in the Column data.

        If (e.Column.ColumnName.ToLower = "detect_flag") OrElse (e.Column.ColumnName.ToLower = "qualifier") OrElse (e.Column.ColumnName.ToLower = "quantitation_limit") Then
            EDGE_ERR05(e)

        ElseIf e.Column.ColumnName.ToLower = "result_value" Then
            EDGE_ERR01(e)
            EDGE_ERR05(e)

        ElseIf e.Column.ColumnName.ToLower = "sys_loc_code" OrElse e.Column.ColumnName.ToLower = "cas_rn" OrElse e.Column.ColumnName.ToLower = "result_unit" Then
            EDGE_ERR01(e)


        ElseIf e.Column.ColumnName.ToLower = "sample_matrix_code" Then
            EDGE_ERR01(e)

        End If
    End Sub

    ''' <summary>
    ''' Water level rows run ERR03 whenever the depth or the historical reference elevation changes.
    ''' </summary>
    Private Sub CheckWaterLevel_v1(sender As Object, e As DataColumnChangeEventArgs)

        ' Let's look for changes in the Column data.
        Select Case e.Column.ColumnName.ToLower
            Case "water_level_depth"
                ERR03(e)
            Case "historical_reference_elev"
                ERR03(e)
        End Select
    End Sub
    Private Sub CheckTestResults_v1(sender As Object, e As DataColumnChangeEventArgs)
        ' Let's look for changes in the Column data.
        Select Case e.Column.ColumnName.ToLower
            Case "reportable_result"
            Case "organic_yn"
            Case "analysis_date"
                ' The column name and relation are passed so that one routine can compare
                ' analysis, prep or leachate dates against the parent row for either result table.
                ERR08_09_10(e, e.Column.ColumnName, Smp_Trs)
            Case "prep_date"
                ERR08_09_10(e, e.Column.ColumnName, Smp_Trs)
            Case "leachate_date"
                ERR08_09_10(e, e.Column.ColumnName, Smp_Trs)
            Case "detect_flag"
                ERR23(e)
            Case "reporting_detection_limit"
                ERR23(e)
            Case "cas_rn"
                ERR23(e)
            Case "result_type_code"
                ERR23(e)
            ' Any change among these lab columns, including prep_method here, reruns both ERR25
            ' and ERR34. The QC handler below runs only ERR25 for a similar list that has no
            ' prep_method.
            Case "analysis_location", "lab_name_code", "qc_level", "lab_sample_id", "lab_matrix_code", "prep_method"
                ERR25(e)
                ERR34(e)
            Case "dilution_factor"
                ERR25(e)
                ERR34(e)

            Case "result_value"
                ERR29(e)


            Case "validator_qualifiers"
                ERR31(e)
            Case "interpreted_qualifiers"
                ERR32(e)
            Case "lab_qualifiers"
                ERR33(e)

        End Select
    End Sub
    ''' <summary>
    ''' The QC table adds ERR02 on reportable_result and lab_qualifiers, and ERR22 on result_value,
    ''' detect_flag and result_type_code, beyond what TestResults_v1 runs.
    ''' </summary>
    Private Sub CheckTestResultsQC_v1(sender As Object, e As DataColumnChangeEventArgs)
        ' Let's look for changes in the Column data.
        Select Case e.Column.ColumnName.ToLower
            Case "reportable_result"
                ERR02(e)
            Case "lab_qualifiers"
                ERR02(e)
                ERR33(e)
            Case "organic_yn"
            Case "analysis_date"
                ERR08_09_10(e, e.Column.ColumnName, Smp_TrsQc)
            Case "prep_date"
                ERR08_09_10(e, e.Column.ColumnName, Smp_TrsQc)
            Case "leachate_date"
                ERR08_09_10(e, e.Column.ColumnName, Smp_TrsQc)
            Case "result_value"
                ERR22(e)
                ERR29(e)
            Case "detect_flag"
                ERR22(e)
                ERR23(e)
            Case "reporting_detection_limit"
                ERR23(e)
            Case "result_type_code"
                ERR22(e)
                ERR23(e)
            Case "analysis_location", "lab_name_code", "qc_level", "lab_sample_id", "lab_matrix_code"
                ERR25(e)
            Case "dilution_factor"
                ERR25(e)
            Case "validator_qualifiers"
                ERR31(e)
            Case "interpreted_qualifiers"
                ERR32(e)

        End Select
    End Sub
    ''' <summary>
    ''' Location columns fall into groups. Datum columns go to ERR27, and coordinate metadata goes
    ''' to ERR01. Each value/unit pair goes to ERR06, which receives both column names so it can
    ''' test them together whichever one changed. X and y coordinates go to ERR01 and ERR05.
    ''' </summary>
    Private Sub CheckLocation_v1(sender As Object, e As DataColumnChangeEventArgs)
        ' Let's look for changes in the Column data.

        If e.Column.ColumnName.ToLower = "datum_start_date" OrElse e.Column.ColumnName.ToLower = "datum_value" OrElse e.Column.ColumnName.ToLower = "datum_unit" OrElse e.Column.ColumnName.ToLower = "step_or_linear" OrElse e.Column.ColumnName.ToLower = "datum_collection_method_code" OrElse e.Column.ColumnName.ToLower = "datum_desc" Then
            ERR27(e)

        ElseIf e.Column.ColumnName.ToLower = "coord_type_code" OrElse e.Column.ColumnName.ToLower = "coord_identifier" OrElse e.Column.ColumnName.ToLower = "observation_date" OrElse e.Column.ColumnName.ToLower = "source_scale" OrElse e.Column.ColumnName.ToLower = "subcontractor_name_code" OrElse e.Column.ColumnName.ToLower = "horz_datum_code" OrElse e.Column.ColumnName.ToLower = "horz_collect_method_code" OrElse e.Column.ColumnName.ToLower = "elev_datum_code" OrElse e.Column.ColumnName.ToLower = "elev_collect_method_code" OrElse e.Column.ColumnName.ToLower = "verification_code" OrElse e.Column.ColumnName.ToLower = "reference_point" OrElse e.Column.ColumnName.ToLower = "geometric_type_code" OrElse e.Column.ColumnName.ToLower = "rank" Then
            ERR01(e)

        ElseIf e.Column.ColumnName.ToLower = "elev_accuracy_value" OrElse e.Column.ColumnName.ToLower = "elev_accuracy_unit" Then
            ERR01(e)
            ERR06(e, "elev_accuracy_value", "elev_accuracy_unit")

        ElseIf e.Column.ColumnName.ToLower = "horz_accuracy_value" OrElse e.Column.ColumnName.ToLower = "horz_accuracy_unit" Then
            ERR01(e)
            ERR06(e, "horz_accuracy_value", "horz_accuracy_unit")

        ElseIf e.Column.ColumnName.ToLower = "surf_elev" OrElse e.Column.ColumnName.ToLower = "elev_unit" Then
            ERR01(e)
            ERR06(e, "surf_elev", "elev_unit")

        ElseIf e.Column.ColumnName.ToLower = "total_depth" OrElse e.Column.ColumnName.ToLower = "depth_unit" Then
            ERR06(e, "total_depth", "depth_unit")

        ElseIf e.Column.ColumnName.ToLower = "x_coord" OrElse e.Column.ColumnName.ToLower = "y_coord" Then
            ERR01(e)
            ERR05(e)
        End If

    End Sub

    ''' <summary>
    ''' Wells check only the datum columns, with the same ERR27 routine used by Location_v1.
    ''' </summary>
    Private Sub CheckWell_v1(sender As Object, e As DataColumnChangeEventArgs)

        ' Let's look for changes in the Column data.

        If e.Column.ColumnName.ToLower = "datum_start_date" OrElse e.Column.ColumnName.ToLower = "datum_value" OrElse e.Column.ColumnName.ToLower = "datum_unit" OrElse e.Column.ColumnName.ToLower = "step_or_linear" OrElse e.Column.ColumnName.ToLower = "datum_collection_method_code" OrElse e.Column.ColumnName.ToLower = "datum_desc" Then
            ERR27(e)
        End If
    End Sub

    Private Sub CheckTestBatch_v1(sender As Object, e As DataRowChangeEventArgs)

        ' A detached row is no longer in the table, so no error is added to or removed from it.
        If e.Row.RowState = DataRowState.Detached Then Return

        Dim testCriteria As String
        ' In this first pass the raw ItemArray is formatted only to find empty fields. A null or
        ' blank key value turns into '' in the filter, for example "analysis_date = ''", and then
        ' the check does not run. The row needs at least six items, or String.Format throws.
        testCriteria = String.Format(TEST_CRITERIA, e.Row.ItemArray)

        If testCriteria.IndexOf("''") >= 0 Then
            'do nothing test only runs if all required data is supplied
        Else
            ' The second pass doubles apostrophes so that a value such as O'Neil becomes O''Neil
            ' inside the quoted filter. Dates are rendered through ToString, so analysis_date is
            ' compared as the text that ToString gives.
            testCriteria = String.Format(TEST_CRITERIA, e.Row.ItemArray.Select(Function(v) v.ToString.Replace("'", "''")).ToArray())
            ' A matching row in either TestResults_v1 or TestResultsQC_v1 clears TEST_65_ERR on
            ' the batch row; no match in both marks it.
            If TestResults_v1.Select(testCriteria).Length > 0 OrElse TestResultsQC_v1.Select(testCriteria).Length > 0 Then
                Me.RemoveError(e.Row, EddErrors.TEST_65_ERR)
            Else
                Me.AddError(e.Row, EddErrors.TEST_65_ERR)
            End If
        End If


    End Sub

#End Region
End Class
