' Validation and derivation routines for rows of an electronic data deliverable: each routine
' inspects the row behind a column change and either records or clears one specific EddErrors code
' on a named column through the inherited AddError and RemoveError. Most routines pair each
' AddError with a RemoveError on the opposite branch, so running a check again after an edit
' leaves the row's error state matching its current values. ERR03 and ERR04 write derived values
' back into the row instead of flagging errors. ERR18, ERR19 and ERR28 look codes up in the
' database and keep what they learn in per-handler caches (_dbSamples, _dbLocations,
' cachedSamples), so later rows can skip the query. Option Compare Text makes every = and <>
' string comparison in this file case-insensitive, but String.Equals and IndexOf calls keep their
' ordinal, case-sensitive behaviour.
Option Compare Text

Imports System.Collections.Specialized
Imports EarthSoft.Common.Data
Imports EarthSoft.EDP

Partial Public Class EQEDDCHKHandler
    Inherits EddCustomHandler

    ''' <summary>
    ''' Requires coord_type_code and coord_identifier only when at least one of the listed
    ''' coordinate and survey fields has a value; a row with none of them filled needs neither, and
    ''' any earlier FieldMissing errors on the two are cleared.
    ''' </summary>
    Private Sub ERR01(ByVal e As DataColumnChangeEventArgs)

        Dim currentRow As DataRow = e.Row

        ' AndAlso stops at the first filled field, so a row whose only value is x_coord fails here
        ' at once and falls to the Else branch, where both identifying columns become required.
        If currentRow.IsNull("observation_date") _
           AndAlso currentRow.IsNull("x_coord") _
           AndAlso currentRow.IsNull("y_coord") _
           AndAlso currentRow.IsNull("surf_elev") _
           AndAlso currentRow.IsNull("elev_unit") _
           AndAlso currentRow.IsNull("source_scale") _
           AndAlso currentRow.IsNull("subcontractor_name_code") _
           AndAlso currentRow.IsNull("horz_accuracy_value") _
           AndAlso currentRow.IsNull("horz_accuracy_unit") _
           AndAlso currentRow.IsNull("horz_datum_code") _
           AndAlso currentRow.IsNull("horz_collect_method_code") _
           AndAlso currentRow.IsNull("elev_accuracy_value") _
           AndAlso currentRow.IsNull("elev_accuracy_unit") _
           AndAlso currentRow.IsNull("elev_datum_code") _
           AndAlso currentRow.IsNull("elev_collect_method_code") _
           AndAlso currentRow.IsNull("verification_code") _
           AndAlso currentRow.IsNull("reference_point") _
           AndAlso currentRow.IsNull("geometric_type_code") _
           AndAlso currentRow.IsNull("rank") Then


            ' skip error checking
            RemoveError(e.Row, e.Row.Table.Columns("coord_type_code"), EddErrors.FieldMissing)
            RemoveError(e.Row, e.Row.Table.Columns("coord_identifier"), EddErrors.FieldMissing)

        Else

            ' The two required columns are checked independently, so one can carry an error while
            ' the other is cleared.
            If currentRow.IsNull("coord_type_code") Then

                AddError(e.Row, e.Row.Table.Columns("coord_type_code"), EddErrors.FieldMissing)

            Else

                RemoveError(e.Row, e.Row.Table.Columns("coord_type_code"), EddErrors.FieldMissing)

            End If

            If currentRow.IsNull("coord_identifier") Then

                AddError(e.Row, e.Row.Table.Columns("coord_identifier"), EddErrors.FieldMissing)

            Else

                RemoveError(e.Row, e.Row.Table.Columns("coord_identifier"), EddErrors.FieldMissing)

            End If

        End If

        currentRow = Nothing

    End Sub

    '-----------------------------------------------------------------------------
    ' ERR02 - reportable_result field should not be set to YES when a lab qualifier
    '         has been assigned
    '-----------------------------------------------------------------------------
    Private Sub ERR02(ByVal e As DataColumnChangeEventArgs)


        ' Each code is wrapped in pipes so the IndexOf below matches only a whole code: a
        ' lab_qualifiers value of E becomes |E| and is found, while a combined value such as EG
        ' becomes |EG| and is not.
        Dim badQualifiers As String = "|E|G|P|R|"
        Dim currentRow As DataRow = e.Row

        ' IndexOf ignores Option Compare Text, hence the ToUpper on the qualifier; the
        ' reportable_result comparison uses = and so would match yes in any case anyway. Example:
        ' lab_qualifiers R with reportable_result Yes raises InvalidFieldValue; lab_qualifiers J
        ' with Yes clears it.
        If Not currentRow("lab_qualifiers") Is DBNull.Value AndAlso _
           badQualifiers.IndexOf("|" & _
                                 currentRow("lab_qualifiers").ToUpper & _
                                 "|") >= 0 _
           AndAlso _
           Not currentRow("reportable_result") Is DBNull.Value AndAlso _
           currentRow("reportable_result").ToUpper = "YES" Then

            AddError(e.Row, e.Row.Table.Columns("reportable_result"), EddErrors.InvalidFieldValue)

        Else

            RemoveError(e.Row, e.Row.Table.Columns("reportable_result"), EddErrors.InvalidFieldValue)

        End If

        currentRow = Nothing

    End Sub

    '-----------------------------------------------------------------------------
    ' if water_level_depth is supplied, then calculate water_level_elev as 
    ' well_reference_point_elev - depth_to_water_level
    '-----------------------------------------------------------------------------
    Private Sub ERR03(ByVal e As DataColumnChangeEventArgs)

        ' Derives water_level_elev from historical_reference_elev minus water_level_depth,
        ' whatever the header comment names the reference field.
        Dim currentRow As DataRow = e.Row

        Dim currentDepth As Double
        Dim currentElev As Double

        ' Both fields must be non-empty and parse as Double before subtracting; for example a
        ' reference of 100.5 and a depth of 12.25 store 88.25.
        If currentRow.Item("water_level_depth").ToString.Length > 0 AndAlso _
           currentRow.Item("historical_reference_elev").ToString.Length > 0 AndAlso _
           Double.TryParse(currentRow.Item("historical_reference_elev").ToString, currentElev) AndAlso _
           Double.TryParse(currentRow.Item("water_level_depth").ToString, currentDepth) Then

            currentRow.Item("water_level_elev") = currentElev - currentDepth

        Else

            ' Any missing or non-numeric input blanks the derived field, so an elevation computed
            ' from earlier values does not survive an edit that removes them.
            currentRow.Item("water_level_elev") = String.Empty

        End If

        currentRow = Nothing

    End Sub

    '-----------------------------------------------------------------------------
    ' if sample_date is provided, then calculate sys_sample_code as
    ' loc_req_num_ty_sd_ed - (sys_loc_code) _ (sample_date_time)
    '-----------------------------------------------------------------------------
    Private Sub ERR04(ByVal e As DataColumnChangeEventArgs)

        Dim currentRow As DataRow = e.Row

        Dim currentDate As DateTime

        ' While an edge file is loading nothing is derived, so sample codes supplied in the loaded
        ' data stay exactly as delivered.
        If IsLoading AndAlso IsEdge Then
            ' skip this step
        ElseIf currentRow.Item("sys_sample_code").ToString.Length = 0 AndAlso _
               currentRow.Item("sys_loc_code").ToString.Length > 0 AndAlso _
               currentRow.Item("sample_date").ToString.Length > 0 AndAlso _
               Date.TryParse(currentRow.Item("sample_date").ToString, currentDate) Then

            ' The code is sys_loc_code, an underscore and the sample date as twelve digits
            ' (four-digit year, month, day, 24-hour hour, minute); seconds are dropped, so two
            ' samples at one location within the same minute get the same code.
            currentRow.Item("sys_sample_code") = String.Format("{0}_{1}", _
                                                         currentRow.Item("sys_loc_code"), _
                                                         currentDate.ToString("yyyyMMddHHmm"))

        ElseIf IsEdge _
          AndAlso (Not currentRow.IsNull("sys_sample_code")) _
          AndAlso (Not currentRow.IsNull("sys_loc_code")) _
          AndAlso (Not currentRow.IsNull("sample_date")) _
          AndAlso Efd.Tables.Contains("SampleSPM_v1") _
          AndAlso Efd.Tables("SampleSPM_v1").Select(String.Format("sys_sample_code='{0}'", currentRow("sys_sample_code").ToString().Replace("'", "''"))).Length = 0 _
          AndAlso Date.TryParse(currentRow.Item("sample_date").ToString, currentDate) Then 'condition added to allow sys_sample_code recalculation from excel for entities with added samples

            currentRow.Item("sys_sample_code") = String.Format("{0}_{1}", _
                                                         currentRow.Item("sys_loc_code"), _
                                                         currentDate.ToString("yyyyMMddHHmm"))

        End If

        currentRow = Nothing

    End Sub

    '-----------------------------------------------------------------------------
    ' if one coordinate is supplied, then both are required
    '-----------------------------------------------------------------------------
    Private Sub ERR05(ByVal e As DataColumnChangeEventArgs)

        ' Requires x_coord and y_coord as a pair: one present without the other flags the missing
        ' one.
        Dim currentRow As DataRow = e.Row

        If Not currentRow.IsNull("x_coord") _
        AndAlso currentRow.IsNull("y_coord") Then

            AddError(e.Row, e.Row.Table.Columns("y_coord"), EddErrors.FieldMissing)

        ElseIf currentRow.IsNull("x_coord") _
        AndAlso Not currentRow.IsNull("y_coord") Then

            AddError(e.Row, e.Row.Table.Columns("x_coord"), EddErrors.FieldMissing)

        Else

            ' Both empty or both present clears the FieldMissing error on each coordinate.
            RemoveError(e.Row, e.Row.Table.Columns("x_coord"), EddErrors.FieldMissing)
            RemoveError(e.Row, e.Row.Table.Columns("y_coord"), EddErrors.FieldMissing)

        End If

        currentRow = Nothing

    End Sub

    '-----------------------------------------------------------------------------
    ' ERR06: if one of the fields are supplied, then the other is required.
    '-----------------------------------------------------------------------------
    Private Sub ERR06(ByVal e As DataColumnChangeEventArgs, _
                      ByVal valueColumn As String, ByVal unitColumn As String)

        ' Generic form of the pair rule, taking the two column names from the caller: a value
        ' without a unit flags the unit, a unit without a value flags the value.
        Dim currentRow As DataRow = e.Row

        If Not currentRow.IsNull(valueColumn) AndAlso currentRow.IsNull(unitColumn) Then

            AddError(e.Row, e.Row.Table.Columns(unitColumn), EddErrors.FieldMissing)

        ElseIf currentRow.IsNull(valueColumn) AndAlso Not currentRow.IsNull(unitColumn) Then

            AddError(e.Row, e.Row.Table.Columns(valueColumn), EddErrors.FieldMissing)

        Else

            ' Both empty or both filled is accepted and clears both errors.
            RemoveError(e.Row, e.Row.Table.Columns(unitColumn), EddErrors.FieldMissing)
            RemoveError(e.Row, e.Row.Table.Columns(valueColumn), EddErrors.FieldMissing)

        End If

        currentRow = Nothing

    End Sub

    '-----------------------------------------------------------------------------
    ' ERR08, ERR09 & ERR10: Sample date fields must be after or equal to lab sample analysis datetime
    '-----------------------------------------------------------------------------
    Private Sub ERR08_09_10(ByVal e As DataColumnChangeEventArgs, _
                            ByVal date_field As String, ByVal relation As EddRelation)

        ' Nothing is checked until LabSample_v1 holds rows, because the comparison needs the
        ' parent sample row reached through the relation.
        If LabSample_v1.Rows.Count > 0 Then

            Dim currentRow As DataRow = e.Row

            Try

                ' sampleRow is a field kept between calls; it is reused while the current row has
                ' the same sys_sample_code, which saves a parent lookup for each of the date
                ' columns. String.Equals is case-sensitive and is true only when the other value
                ' is a String with the same characters.
                If sampleRow Is Nothing OrElse Not sampleRow("sys_sample_code").ToString.Equals(currentRow("sys_sample_code")) Then
                    sampleRow = relation.GetParentRow(e.Row)

                    If sampleRow Is Nothing Then
                        ' With no parent sample the date rule cannot be judged, so the existing
                        ' error state is left unchanged.
                        Exit Sub
                    End If

                End If


                ' Flags date_field when it falls before the parent's sample_date; equal times
                ' pass, and a null on either side clears the error.
                If Not currentRow(date_field) Is DBNull.Value AndAlso _
                   Not sampleRow("sample_date") Is DBNull.Value AndAlso _
                   CDate(currentRow(date_field)) < CDate(sampleRow("sample_date")) Then

                    AddError(e.Row, currentRow.Table.Columns(date_field), EddErrors.InvalidFieldValue)

                Else

                    RemoveError(e.Row, currentRow.Table.Columns(date_field), EddErrors.InvalidFieldValue)

                End If


            Catch ex As Exception

            End Try

            currentRow = Nothing

        End If

    End Sub
    ''' <summary>
    ''' Checks that a sample code of a non-LQ sample type already exists for this facility and that
    ''' its date and location agree with the database. Any missing input or unparseable date clears
    ''' all three errors this check owns.
    ''' </summary>
    Friend Sub ERR18(ByVal e As DataColumnChangeEventArgs)

        Dim currentRow As DataRow = e.Row

        ' Without a database connection or any of the three key fields, nothing can be compared,
        ' so the branch at the end clears every error this check owns.
        If Not Connection Is Nothing AndAlso _
           Not currentRow.IsNull("sample_type_code") AndAlso _
           Not currentRow.IsNull("sys_sample_code") AndAlso _
           Not currentRow.IsNull("sample_date") Then

            Dim sampleDate As DateTime

            If DateTime.TryParse(currentRow("sample_date").ToString, sampleDate) Then
                Dim sampleTypeClassRows() As DataRow
                ' The type's class comes from the rt_sample_type lookup table; quotes in the code
                ' are doubled for the Select filter.
                sampleTypeClassRows = Efd.package.Tables("rt_sample_type").Select(String.Format("sample_type_code='{0}'", currentRow("sample_type_code").ToString.Replace("'", "''")))
                ' Types of class LQ and types missing from the lookup are exempt, and their
                ' earlier errors are cleared.
                If (sampleTypeClassRows.Length = 0) OrElse sampleTypeClassRows(0)("sample_type_class").ToString.ToUpper = "LQ" Then
                    'Sample type class is LQ or not present in lookup table.
                    RemoveError(e.Row, e.Row.Table.Columns("sys_sample_code"), EddErrors.InvalidSampleCode)
                    RemoveError(e.Row, e.Row.Table.Columns("sample_date"), EddErrors.InvalidSampleDate)
                    RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.InvalidSampleDate)
                    Exit Sub
                End If
                Dim sys_sample_code As String = currentRow("sys_sample_code").ToString()
                ' _dbSamples is checked first; Rows.Find works only because that table has a
                ' primary key on the sample code.
                Dim row As DataRow = _dbSamples.Rows.Find(sys_sample_code)
                If row IsNot Nothing Then
                    RemoveError(e.Row, e.Row.Table.Columns("sys_sample_code"), EddErrors.InvalidSampleCode)
                    ' Only the calendar day is compared, so a database sample taken at a different
                    ' hour of the same day still matches.
                    If (Not row("sample_date") Is DBNull.Value AndAlso sampleDate.Date.CompareTo(CDate(row("sample_date").ToString).Date) = 0) Then
                        RemoveError(e.Row, e.Row.Table.Columns("sample_date"), EddErrors.InvalidSampleDate)
                    Else
                        AddError(e.Row, e.Row.Table.Columns("sample_date"), EddErrors.InvalidSampleDate)
                    End If

                    ' A blank location is accepted; a mismatch is reported on sys_loc_code under
                    ' the InvalidSampleDate code, the same code used for the date.
                    If currentRow.IsNull("sys_loc_code") OrElse (currentRow("sys_loc_code").ToString.ToUpper = row("sys_loc_code").ToString) Then
                        RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.InvalidSampleDate)
                    Else
                        AddError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.InvalidSampleDate)
                    End If
                    Exit Sub
                End If
                'not found in cached samples so check exsistance in database
                Dim dbselect As String = String.Format("select sys_sample_code, sample_date, sys_loc_code from dt_sample where facility_id={0} and sys_sample_code='{1}'", Connection.FacilityId, sys_sample_code.Replace("'", "''"))
                Dim ds As New DataSet()
                Connection.Fill(ds, "dt_sample", dbselect)
                If ds.Tables("dt_sample").Rows.Count > 0 Then
                    RemoveError(e.Row, e.Row.Table.Columns("sys_sample_code"), EddErrors.InvalidSampleCode)
                    'sample code exists in db
                    Dim dbSampleDate As Object = ds.Tables("dt_sample").Rows(0)("sample_date")
                    ' The location code is stored upper-cased, matching the ToUpper applied to the
                    ' row's value in the comparisons.
                    Dim dbSysLocCode As String = ds.Tables("dt_sample").Rows(0)("sys_loc_code").ToString.ToUpper
                    ' Only codes found in the database are cached here; a code that is missing is
                    ' queried again on each later check.
                    _dbSamples.Rows.Add(sys_sample_code, dbSampleDate, dbSysLocCode) 'add to the cache to save the db hit
                    If (dbSampleDate IsNot DBNull.Value AndAlso sampleDate.Date.CompareTo(CDate(dbSampleDate).Date) = 0) Then
                        RemoveError(e.Row, e.Row.Table.Columns("sample_date"), EddErrors.InvalidSampleDate)
                    Else
                        AddError(e.Row, e.Row.Table.Columns("sample_date"), EddErrors.InvalidSampleDate)
                    End If
                    If currentRow.IsNull("sys_loc_code") OrElse (currentRow("sys_loc_code").ToString.ToUpper = dbSysLocCode) Then
                        RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.InvalidSampleDate)
                    Else
                        AddError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.InvalidSampleDate)
                    End If
                Else
                    'sample code does not exist in db
                    AddError(e.Row, e.Row.Table.Columns("sys_sample_code"), EddErrors.InvalidSampleCode)
                    ' With no database sample there is nothing to compare, so date and location
                    ' errors are cleared and only the code is flagged.
                    RemoveError(e.Row, e.Row.Table.Columns("sample_date"), EddErrors.InvalidSampleDate)
                    RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.InvalidSampleDate)
                End If
            Else
                ' An unparseable sample_date leaves the check undecided, so all three errors are
                ' cleared.
                RemoveError(e.Row, e.Row.Table.Columns("sys_sample_code"), EddErrors.InvalidSampleCode)
                RemoveError(e.Row, e.Row.Table.Columns("sample_date"), EddErrors.InvalidSampleDate)
                RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.InvalidSampleDate)
            End If
        Else
            RemoveError(e.Row, e.Row.Table.Columns("sys_sample_code"), EddErrors.InvalidSampleCode)
            RemoveError(e.Row, e.Row.Table.Columns("sample_date"), EddErrors.InvalidSampleDate)
            RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.InvalidSampleDate)
        End If

        currentRow = Nothing

    End Sub
    '-----------------------------------------------------------------------------
    '   if sys_loc_code is not in the database, error
    '-----------------------------------------------------------------------------
    Private Sub ERR19(ByVal e As DataColumnChangeEventArgs)

        ' Reports InvalidLocationCode on e.Column, the column being changed, rather than on a
        ' column named in code, so this check must run only for changes to sys_loc_code.
        Dim currentRow As DataRow = e.Row

        If Not currentRow.IsNull("sys_loc_code") AndAlso _
           currentRow.Item("sys_loc_code").ToString.Length > 0 Then

            Dim sys_loc_code As String = currentRow.Item("sys_loc_code").ToString()
            Dim sqlStr As String
            ' _dbLocations remembers both outcomes: True for a code found in dt_location and False
            ' for one that is not, so each distinct code is queried at most once.
            If _dbLocations.ContainsKey(sys_loc_code) Then  ' we have already checked this entry
                If _dbLocations(sys_loc_code) Then ' We verified that this entry exists
                    RemoveError(e.Row, e.Column, EddErrors.InvalidLocationCode)
                Else ' We verified that this entry does not exist
                    AddError(e.Row, e.Column, EddErrors.InvalidLocationCode)
                End If
            Else ' Need to check the database
                ' Counts matching locations for the connection's facility; the code is used as
                ' typed, with quotes doubled. Unlike ERR18, Connection is used here without a
                ' Nothing check.
                sqlStr = String.Format("select count(*) from dt_location where facility_id={0} and sys_loc_code='{1}'", Connection.FacilityId, sys_loc_code.Replace("'", "''"))
                Dim value As Object = Connection.ExecuteScalar(sqlStr)
                ' A count of one or more means the location exists; a Nothing result is treated as
                ' not found.
                If Not value Is Nothing AndAlso CInt(value) > 0 Then
                    RemoveError(e.Row, e.Column, EddErrors.InvalidLocationCode)
                    _dbLocations.Add(sys_loc_code, True)
                Else
                    AddError(e.Row, e.Column, EddErrors.InvalidLocationCode)
                    _dbLocations.Add(sys_loc_code, False)
                End If
            End If
        Else
            ' An empty location code is not this check's concern, so any earlier location error is
            ' cleared.
            RemoveError(e.Row, e.Column, EddErrors.InvalidLocationCode)
        End If

        currentRow = Nothing

    End Sub

    '-----------------------------------------------------------------------------
    '   (ERR20) require results
    '-----------------------------------------------------------------------------
    Private Sub ERR20(ByVal row As DataRow)
        ' Runs on a whole sample row rather than a column change; skipped while loading and for
        ' detached rows, whose relations have no children.
        If IsLoading OrElse row.RowState = DataRowState.Detached Then
            Exit Sub
        End If
        ' When the file holds no results in either results table, samples are not required to have
        ' any, so the row-level DataExists error is cleared.
        If TestResults_v1.Rows.Count + TestResultsQC_v1.Rows.Count = 0 Then
            RemoveError(row, EddErrors.DataExists)
        ElseIf Smp_Trs.GetChildRows(row).Length > 0 _
                OrElse Smp_TrsQc.GetChildRows(row).Length > 0 Then

            'child rows exist - no error
            RemoveError(row, EddErrors.DataExists)

        Else

            ' Results exist elsewhere in the file but none link to this sample through either
            ' relation, so the sample itself is flagged.
            AddError(row, EddErrors.DataExists)

        End If
    End Sub


    '-----------------------------------------------------------------------------
    '   (ERR21) parent_sample_code required for the listed sample types
    '-----------------------------------------------------------------------------
    Friend Sub ERR21(ByVal e As DataColumnChangeEventArgs)

        ' Requires parent_sample_code when the upper-cased sample_type_code is a member of
        ' sampleTypeCode_for_ERR21.
        Dim currentRow As DataRow = e.Row

        If currentRow("parent_sample_code") Is DBNull.Value _
        AndAlso Not currentRow("sample_type_code") Is DBNull.Value _
        AndAlso sampleTypeCode_for_ERR21.Contains(currentRow("sample_type_code").ToUpper()) Then

            AddError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors.ParentSampleMissing)

        Else

            RemoveError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors.ParentSampleMissing)

        End If

        currentRow = Nothing

    End Sub

    '-----------------------------------------------------------------------------
    '   (ERR22) detect flag required when detected result
    '-----------------------------------------------------------------------------
    Friend Sub ERR22(ByVal e As DataColumnChangeEventArgs)

        ' Flags detect_flag when a row says detected (Y) but has no result_value and its result
        ' type is TRG or TIC; any other type or a present value clears the error.
        Dim currentRow As DataRow = e.Row

        If Not currentRow.IsNull("detect_flag") AndAlso _
           EarthSoft.Common.Utilities.String.ToUpper(currentRow.Item("detect_flag")) = "Y" AndAlso _
           currentRow.IsNull("result_value") AndAlso _
           (Not currentRow.IsNull("result_type_code")) AndAlso _
           (EarthSoft.Common.Utilities.String.ToUpper(currentRow.Item("result_type_code")) = "TRG" Or _
           EarthSoft.Common.Utilities.String.ToUpper(currentRow.Item("result_type_code")) = "TIC") Then

            AddError(e.Row, e.Row.Table.Columns("detect_flag"), EddErrors.InvalidDetectFlag)

        Else

            RemoveError(e.Row, e.Row.Table.Columns("detect_flag"), EddErrors.InvalidDetectFlag)

        End If

        currentRow = Nothing

    End Sub

    '-----------------------------------------------------------------------------
    '   (ERR23) reporting detection limit required when not detected and detection limit
    '           category is not screening level or regulatory limit
    '   4/28/08 - Not required if the result type is MRL.
    '           Subtance is Paint.
    '-----------------------------------------------------------------------------
    Friend Sub ERR23(ByVal e As DataColumnChangeEventArgs)

        ' Despite its name, this holds the upper-cased result_type_code, not a class taken from a
        ' lookup.
        Dim resultTypeClass As String = String.Empty

        Dim currentRow As DataRow = e.Row

        If Not currentRow.IsNull("result_type_code") Then

            resultTypeClass = EarthSoft.Common.Utilities.String.ToUpper(currentRow.Item("result_type_code").ToString)

        End If

        ' Error only when every condition holds: detect_flag N, a cas_rn other than PAINT, a
        ' result type of TRG, TIC or SC, and no reporting_detection_limit. A null cas_rn therefore
        ' never triggers it. The error is placed on detect_flag, not on the limit column.
        If Not currentRow.IsNull("detect_flag") AndAlso _
           Not currentRow.IsNull("cas_rn") AndAlso _
           Not currentRow.Item("cas_rn").ToString.ToUpper = "PAINT" AndAlso _
           EarthSoft.Common.Utilities.String.ToUpper(currentRow.Item("detect_flag")) = "N" AndAlso _
           (resultTypeClass = "TRG" OrElse _
            resultTypeClass = "TIC" OrElse _
            resultTypeClass = "SC") AndAlso _
           currentRow.IsNull("reporting_detection_limit") Then

            AddError(e.Row, e.Row.Table.Columns("detect_flag"), EddErrors.ReportingLimitMissing)

        Else

            RemoveError(e.Row, e.Row.Table.Columns("detect_flag"), EddErrors.ReportingLimitMissing)

        End If

        currentRow = Nothing

    End Sub

    '-----------------------------------------------------------------------------
    '   if analysis location is LB or FL, then the lab forms are required
    '-----------------------------------------------------------------------------
    Friend Sub ERR25(ByVal e As DataColumnChangeEventArgs)

        ' String.Equals is not affected by Option Compare Text, so only the exact upper-case
        ' values LB and FL make the five lab fields required.
        If (e.Row.Item("analysis_location").ToString.Equals("LB") OrElse _
            e.Row.Item("analysis_location").ToString.Equals("FL")) Then

            'Check lab forms
            If e.Row.IsNull("lab_name_code") Then
                AddError(e.Row, e.Row.Table.Columns("lab_name_code"), EddErrors.RequiredFieldMissing)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("lab_name_code"), EddErrors.RequiredFieldMissing)
            End If

            If e.Row.IsNull("qc_level") Then
                AddError(e.Row, e.Row.Table.Columns("qc_level"), EddErrors.RequiredFieldMissing)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("qc_level"), EddErrors.RequiredFieldMissing)
            End If

            If e.Row.IsNull("lab_sample_id") Then
                AddError(e.Row, e.Row.Table.Columns("lab_sample_id"), EddErrors.RequiredFieldMissing)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("lab_sample_id"), EddErrors.RequiredFieldMissing)
            End If

            If e.Row.IsNull("lab_matrix_code") Then
                AddError(e.Row, e.Row.Table.Columns("lab_matrix_code"), EddErrors.RequiredFieldMissing)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("lab_matrix_code"), EddErrors.RequiredFieldMissing)
            End If

            If e.Row.IsNull("dilution_factor") Then
                AddError(e.Row, e.Row.Table.Columns("dilution_factor"), EddErrors.RequiredFieldMissing)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("dilution_factor"), EddErrors.RequiredFieldMissing)
            End If

        Else 'Remove errors for not required fields

            ' For any other analysis location the lab fields are optional, so earlier
            ' RequiredFieldMissing errors on all five are cleared.
            RemoveError(e.Row, e.Row.Table.Columns("lab_name_code"), EddErrors.RequiredFieldMissing)
            RemoveError(e.Row, e.Row.Table.Columns("qc_level"), EddErrors.RequiredFieldMissing)
            RemoveError(e.Row, e.Row.Table.Columns("lab_sample_id"), EddErrors.RequiredFieldMissing)
            RemoveError(e.Row, e.Row.Table.Columns("lab_matrix_code"), EddErrors.RequiredFieldMissing)
            RemoveError(e.Row, e.Row.Table.Columns("dilution_factor"), EddErrors.RequiredFieldMissing)
        End If

    End Sub

    '-----------------------------------------------------------------------------
    ' at least one datum field has to be filled out if one is
    ' therefore datum_start_date must be present if any of
    ' the datum fields is filled out
    ' ERR27
    '-----------------------------------------------------------------------------
    Friend Sub ERR27(ByVal e As DataColumnChangeEventArgs)

        ' Any one of the five datum fields having a value makes datum_start_date required; with
        ' all five empty the start date is optional.
        Dim currentRow As DataRow = e.Row

        If (currentRow.Item("datum_value") IsNot DBNull.Value OrElse _
            currentRow.Item("datum_unit") IsNot DBNull.Value OrElse
            currentRow.Item("step_or_linear") IsNot DBNull.Value OrElse
            currentRow.Item("datum_collection_method_code") IsNot DBNull.Value OrElse
            currentRow.Item("datum_desc") IsNot DBNull.Value) AndAlso _
            currentRow.Item("datum_start_date") Is DBNull.Value _
          Then
            AddError(e.Row, currentRow.Table.Columns("datum_start_date"), EddErrors.FieldMissing)
        Else
            RemoveError(e.Row, currentRow.Table.Columns("datum_start_date"), EddErrors.FieldMissing)
        End If
        currentRow = Nothing

    End Sub

    '---------------------------------------------------------------------------
    '   if sys_sample_code is not in the cache table or database, error
    '   ERR28
    '---------------------------------------------------------------------------
    Private Sub ERR28(ByVal e As DataColumnChangeEventArgs)

        ' Confirms the sample code exists for the facility and that the row's sample_date and
        ' sample_type_code agree with the stored sample. cachedSamples holds one row per
        ' upper-cased code with an exists_in_db marker of yes or no, so both found and missing
        ' codes are queried only once.
        Dim currentRow As DataRow = e.Row

        ' This check uses Efd.package.Connection rather than the Connection property used by ERR18
        ' and ERR19.
        If Not Efd.package.Connection Is Nothing AndAlso _
           Not currentRow.IsNull("Sys_Sample_Code") Then

            Dim sys_sample_code As String = currentRow("sys_sample_code").ToString.ToUpper()
            Dim cacheSample As DataRow = cachedSamples.Rows.Find(sys_sample_code)

            If Not cacheSample Is Nothing Then       'found in cache so don't do db check

                ' A cached no entry is a known missing code; = is case-insensitive here under
                ' Option Compare Text.
                If cacheSample("exists_in_db").ToString = "yes" Then

                    'exists in database
                    RemoveError(e.Row, e.Row.Table.Columns("sys_sample_code"), EddErrors.SampleCodeMismatch)
                    'check dates
                    If Not cacheSample.IsNull("sample_date") AndAlso _
                       Not currentRow.IsNull("sample_date") AndAlso _
                       IsDate(currentRow("sample_date")) AndAlso _
                       CDate(cacheSample("sample_date")).CompareTo(GetSampleDate(e.Row)) <> 0 Then

                        AddError(e.Row, e.Row.Table.Columns("sample_date"), EddErrors.SampleCodeMismatch)

                    Else

                        RemoveError(e.Row, e.Row.Table.Columns("sample_date"), EddErrors.SampleCodeMismatch)

                    End If

                    'check type
                    If Not currentRow.IsNull("sample_type_code") AndAlso _
                       currentRow("sample_type_code").ToString.ToUpper <>
                       cacheSample("sample_type_code").ToString Then

                        AddError(e.Row, e.Row.Table.Columns("sample_type_code"), EddErrors.SampleCodeMismatch)

                    Else

                        RemoveError(e.Row, e.Row.Table.Columns("sample_type_code"), EddErrors.SampleCodeMismatch)

                    End If

                Else

                    'not found in database check
                    AddError(e.Row, e.Row.Table.Columns("sys_sample_code"), EddErrors.SampleCodeMismatch)
                    RemoveError(e.Row, e.Row.Table.Columns("Sample_Date"), EddErrors.SampleCodeMismatch)
                    RemoveError(e.Row, e.Row.Table.Columns("Sample_Type_Code"), EddErrors.SampleCodeMismatch)

                End If

            Else  'have not checked this one yet

                ' The selected columns are ordered to match the cachedSamples columns, because the
                ' row is later copied into the cache by position; sample name, type and field SDG
                ' come back upper-cased.
                Dim dbselect As String = String.Format("select s.sys_sample_code, upper(s.sample_name) as sample_name, s.sample_date, upper(s.sample_type_code) as sample_type, upper(fs.field_sdg) as sdg, 'yes' as exists_in_db from dt_sample s left outer join dt_field_sample fs on fs.facility_id = s.facility_id and fs.sample_id = s.sample_id where s.facility_id={0} and s.sys_sample_code='{1}'", Efd.package.Connection.FacilityId, sys_sample_code.Replace("'", "''"))
                Dim ds As New DataSet()

                Efd.package.Connection.Fill(ds, "dt_sample", dbselect)

                Dim dtabSample As DataTable = ds.Tables("dt_sample")

                If dtabSample.Rows.Count > 0 Then

                    'exists in database but not in cache, add to cache
                    RemoveError(e.Row, e.Row.Table.Columns("sys_sample_code"), EddErrors.SampleCodeMismatch)

                    Dim row As DataRow = dtabSample.Rows(0)
                    ' ItemArray is copied positionally, so the cache's fourth column is read as
                    ' sample_type_code even though the query aliases it sample_type.
                    cachedSamples.Rows.Add(row.ItemArray)
                    'check dates
                    If Not row.IsNull("sample_date") AndAlso _
                       Not currentRow.IsNull("sample_date") AndAlso _
                       IsDate(currentRow("sample_date")) AndAlso _
                       CDate(row("sample_date")).CompareTo(GetSampleDate(e.Row)) <> 0 Then

                        ' The date and type comparisons below repeat the cached-branch rules
                        ' against the freshly queried row.
                        AddError(e.Row, e.Row.Table.Columns("sample_date"), EddErrors.SampleCodeMismatch)

                    Else

                        RemoveError(e.Row, e.Row.Table.Columns("sample_date"), EddErrors.SampleCodeMismatch)

                    End If

                    'check type
                    If Not currentRow.IsNull("sample_type_code") AndAlso _
                       currentRow("sample_type_code").ToString.ToUpper <>
                       row("sample_type").ToString Then

                        AddError(e.Row, e.Row.Table.Columns("sample_type_code"), EddErrors.SampleCodeMismatch)

                    Else

                        RemoveError(e.Row, e.Row.Table.Columns("sample_type_code"), EddErrors.SampleCodeMismatch)

                    End If

                Else

                    'not found in database or cache, return error
                    AddError(e.Row, e.Row.Table.Columns("sys_sample_code"), EddErrors.SampleCodeMismatch)
                    ' DataColumnCollection lookups ignore letter case, so Sample_Name finds
                    ' sample_name.
                    RemoveError(e.Row, e.Row.Table.Columns("Sample_Name"), EddErrors.SampleCodeMismatch)
                    RemoveError(e.Row, e.Row.Table.Columns("Sample_Date"), EddErrors.SampleCodeMismatch)
                    RemoveError(e.Row, e.Row.Table.Columns("Sample_Type_Code"), EddErrors.SampleCodeMismatch)
                    'now add this entry to the cache
                    cachedSamples.Rows.Add(New Object() {currentRow("sys_sample_code").ToString.ToUpper, DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value, "no"})

                End If

            End If

        Else

            ' Without a connection or a sample code, all three mismatch errors are cleared.
            RemoveError(e.Row, e.Row.Table.Columns("sys_sample_code"), EddErrors.SampleCodeMismatch)
            RemoveError(e.Row, e.Row.Table.Columns("Sample_Date"), EddErrors.SampleCodeMismatch)
            RemoveError(e.Row, e.Row.Table.Columns("Sample_Type_Code"), EddErrors.SampleCodeMismatch)

        End If

        currentRow = Nothing

    End Sub

    '-----------------------------------------------------------------------------
    '   check that result value must be numeric
    '   (a missing value is reported unless cas_rn = paint)
    '-----------------------------------------------------------------------------
    Private Sub ERR29(ByVal e As DataColumnChangeEventArgs)

        Dim currentRow As DataRow = e.Row
        Dim resultValue As Double
        ' Only a row whose cas_rn is something other than PAINT reports a missing result_value.
        ' The other branches check only a value that is present.
        RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.ResultValueMissing)
        RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.ResultValueNotNumeric)
        ' With no cas_rn the value is checked only when present, so a missing result_value is
        ' never reported.
        If Not currentRow.IsNull("cas_rn") Then
            ' = is case-insensitive here, so paint and Paint count as PAINT as well.
            If Not currentRow("cas_rn").ToString.ToUpper = "PAINT" Then

                'not painting - do usual check
                If currentRow.IsNull("result_value") Then

                    AddError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.ResultValueMissing)

                ElseIf Not Double.TryParse(CStr(currentRow("result_value")), resultValue) Then

                    ' Double.TryParse uses the current culture; for example 0.5 passes while <0.5
                    ' or ND is flagged as not numeric.
                    AddError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.ResultValueNotNumeric)

                End If

            Else

                ' For PAINT rows a blank result is allowed, but a supplied value must still be
                ' numeric.
                If Not currentRow.IsNull("result_value") AndAlso Not Double.TryParse(CStr(currentRow("result_value")), resultValue) Then

                    AddError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.ResultValueNotNumeric)

                End If
            End If
        Else

            If Not currentRow.IsNull("result_value") AndAlso Not Double.TryParse(CStr(currentRow("result_value")), resultValue) Then

                AddError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.ResultValueNotNumeric)

            End If


        End If

        currentRow = Nothing

    End Sub

    '-----------------------------------------------------------------------------
    '   sample receipt date .. must be after sample date
    '-----------------------------------------------------------------------------
    Private Sub ERR30(ByVal e As DataColumnChangeEventArgs)

        Dim currentRow As DataRow = e.Row

        ' Both dates must pass IsDate before the helpers convert them, so an unparseable value
        ' simply clears the error.
        If IsDate(currentRow.Item("sample_receipt_date")) AndAlso _
           IsDate(currentRow.Item("sample_date")) Then

            Dim receiptDate As DateTime = GetSamplingReceiptDate(e.Row)
            Dim sampleDate As DateTime = GetSampleDate(e.Row)

            ' Receipt on the same instant as sampling is accepted; only a receipt strictly earlier
            ' than the sample date is flagged.
            If receiptDate < sampleDate Then

                AddError(e.Row, e.Row.Table.Columns("sample_receipt_date"), EddErrors.InvalidFieldDependency)

            Else

                RemoveError(e.Row, e.Row.Table.Columns("sample_receipt_date"), EddErrors.InvalidFieldDependency)

            End If

        Else

            RemoveError(e.Row, e.Row.Table.Columns("sample_receipt_date"), EddErrors.InvalidFieldDependency)

        End If

        currentRow = Nothing

    End Sub

    '-----------------------------------------------------------------------------
    '   if validator qualifiers exist, then they should no have a trailing comma
    '-----------------------------------------------------------------------------
    Private Sub ERR31(ByVal e As DataColumnChangeEventArgs)

        Dim currentRow As DataRow = e.Row

        If Not currentRow.IsNull("validator_qualifiers") Then

            Dim validatorQualifiers As String = currentRow("validator_qualifiers").ToString

            ' Surrounding whitespace is trimmed first, so J, followed by a space is flagged, while
            ' J,U is accepted.
            If validatorQualifiers.Trim.EndsWith(",") Then

                AddError(e.Row, e.Row.Table.Columns("validator_qualifiers"), EddErrors.InvalidQualifierList)

            Else

                RemoveError(e.Row, e.Row.Table.Columns("validator_qualifiers"), EddErrors.InvalidQualifierList)

            End If
        Else

            ' An empty qualifier list cannot have a trailing comma, so any earlier error is
            ' cleared.
            RemoveError(e.Row, e.Row.Table.Columns("validator_qualifiers"), EddErrors.InvalidQualifierList)

        End If

        currentRow = Nothing

    End Sub

End Class
