' Checks sample and result rows as grid cells change, and re-runs the checks of cells that depend
' on an edited cell. Each check reads one row from a DataColumnChangeEventArgs and then adds or
' removes one error on one column through AddError and RemoveError. Running a check again after an
' edit therefore brings that error in line with the current values. Grid_AfterCellUpdate picks a
' refresh routine by table name, and those routines call edp.AfterCellUpdate on the cells whose
' checks read the edited column. Option Compare Text makes the = and <> string comparisons and the
' Select Case matches in this file case-insensitive.
Option Compare Text

Imports EarthSoft.Common
Imports EarthSoft.EDP

Partial Public Class EQEDDCHKHandler
    Inherits EddCustomHandler

#Region "Sample Result Information"

#Region "global variables"
#End Region
#End Region

#Region "Grid_AfterCellUpdate"
    ''' <summary>
    ''' Flags interpreted_qualifiers when its trimmed text ends with a comma. For example, "J, U, "
    ''' trims to "J, U," and gets QUALIFIERS_56_ERR, while "J, U" clears it. A null value also
    ''' clears it, so a blanked cell does not keep an old error.
    ''' </summary>
    Sub ERR32(ByVal e As System.Data.DataColumnChangeEventArgs)
        With e.Row
            If Not .IsNull("interpreted_qualifiers") Then
                '===RULES==========================================================
                '32. If interpreted_qualifiers ends with a comma, report error 32.
                '==================================================================
                Dim qualifiers As String
                qualifiers = .Item("interpreted_qualifiers").ToString
                If qualifiers.Trim.EndsWith(",") Then
                    AddError(e.Row, e.Row.Table.Columns("interpreted_qualifiers"), EddErrors.QUALIFIERS_56_ERR)
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("interpreted_qualifiers"), EddErrors.QUALIFIERS_56_ERR)
                End If
            Else
                RemoveError(e.Row, e.Row.Table.Columns("interpreted_qualifiers"), EddErrors.QUALIFIERS_56_ERR)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Applies the ERR32 rule to lab_qualifiers with QUALIFIERS_57_ERR. Spaces after the last comma
    ''' do not hide it, because the text is trimmed before the test.
    ''' </summary>
    Sub ERR33(ByVal e As System.Data.DataColumnChangeEventArgs)
        With e.Row
            If Not .IsNull("lab_qualifiers") Then
                '===RULES==========================================================
                '33. If lab_qualifiers ends with a comma, report error 33.
                '==================================================================
                Dim qualifiers As String
                qualifiers = .Item("lab_qualifiers").ToString
                If qualifiers.Trim.EndsWith(",") Then
                    AddError(e.Row, e.Row.Table.Columns("lab_qualifiers"), EddErrors.QUALIFIERS_57_ERR)
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("lab_qualifiers"), EddErrors.QUALIFIERS_57_ERR)
                End If
            Else
                RemoveError(e.Row, e.Row.Table.Columns("lab_qualifiers"), EddErrors.QUALIFIERS_57_ERR)
            End If
        End With
    End Sub

    Sub ERR34(ByVal e As System.Data.DataColumnChangeEventArgs)
        With e.Row
            If Not .IsNull("dilution_factor") Then
                '===RULES==========================================================
                '34. If dilution_factor is less than 1 and the prep_method field does 
                'not include SW5035,then report error 34.
                '==================================================================
                Dim dilutionFactor As String
                Dim prepMethod As String
                dilutionFactor = .Item("dilution_factor").ToString
                ' Val reads only the leading numeric part and returns 0 for text with none. So
                ' "0.5" and also "abc" count as below 1, while "2x" reads as 2 and passes.
                If Val(dilutionFactor) < 1 Then
                    prepMethod = .Item("prep_method").ToString
                    ' A null prep_method arrives as an empty string from ToString, which VB treats
                    ' as equal to Nothing, so it is flagged. Contains is ordinal and
                    ' case-sensitive even under Option Compare Text. For example, dilution 0.5
                    ' with prep "SW5035A" clears RESULT_58_ERR, while "SW3510" or "sw5035" sets
                    ' it.
                    If prepMethod = Nothing Or Not prepMethod.Trim.Contains("SW5035") Then
                        AddError(e.Row, e.Row.Table.Columns("dilution_factor"), EddErrors.RESULT_58_ERR)
                    Else
                        RemoveError(e.Row, e.Row.Table.Columns("dilution_factor"), EddErrors.RESULT_58_ERR)
                    End If
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("dilution_factor"), EddErrors.RESULT_58_ERR)
                End If
            Else
                RemoveError(e.Row, e.Row.Table.Columns("dilution_factor"), EddErrors.RESULT_58_ERR)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Sets or clears ERR13 on result_value when the numeric result, converted to the action
    ''' level's unit, falls outside the warning limits for the row's parameter, action level,
    ''' analytic method and matrix. Any missing input, unmatched lookup or exception clears the
    ''' error instead of raising it.
    ''' </summary>
    Private Sub EDGE_ERR01(ByVal e As System.Data.DataColumnChangeEventArgs)
        ' EDGE ONLY
        If Not IsEdge Then
            Return
        End If

        With e.Row
            Dim resultValue As Double
            Dim paramCode As String
            Dim reportedUnit As String
            Dim locationCode As String
            Dim areDefaultActionLevelsLocationDependant As Boolean
            Dim action_level_code As String
            Dim analyticMethod As String
            Dim qryFilter As String
            Dim warningLevelRows As DataRow()
            Try
                ' The OrElse means TryParse runs only after every table, list and column
                ' precondition holds. Its parsed value is the resultValue used in the rest of the
                ' method; a null or non-numeric result_value takes the clearing branch.
                If Not (Efd.package.Tables.Contains("dt_action_level_parameter") AndAlso Efd.package.Tables.Contains("rt_unit_conversion_factor") AndAlso Efd.package.Tables("dt_action_level_parameter").Rows.Count <> 0 AndAlso actionLevelsList.Count <> 0 AndAlso
                    Not .IsNull("cas_rn") AndAlso Not .IsNull("result_value") AndAlso Not .IsNull("result_unit") AndAlso Not .IsNull("sample_matrix_code")) OrElse Not Double.TryParse(.Item("result_value").ToString, resultValue) Then
                    RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.ERR13)
                Else
                    paramCode = .Item("cas_rn").ToString.Trim
                    reportedUnit = .Item("result_unit").ToString.Trim
                    ' Lookup action_level_code
                    locationCode = .Item("sys_loc_code").ToString.Trim

                    ' Build the where statement for querying dt_action_level_parameter
                    '  get correct defaultActionLevels...by location or project?
                    areDefaultActionLevelsLocationDependant = False
                    ' Only the first action level decides the mode. If it carries a non-blank
                    ' Location, the code is looked up by the row's sys_loc_code; otherwise the
                    ' first entry's code applies to every row.
                    If Not actionLevelsList(0).Location Is Nothing AndAlso actionLevelsList(0).Location.Trim <> String.Empty Then
                        areDefaultActionLevelsLocationDependant = True
                    End If

                    action_level_code = String.Empty
                    If areDefaultActionLevelsLocationDependant Then
                        If locationCode <> String.Empty Then
                            For Each al As ActionLevel In actionLevelsList
                                ' The first entry whose location matches, ignoring case, wins. A
                                ' blank or unmatched location leaves action_level_code empty,
                                ' which clears the error below.
                                If al.Location.ToUpper = locationCode.ToUpper Then
                                    action_level_code = al.Code
                                    Exit For
                                End If
                            Next
                        End If
                    Else
                        action_level_code = actionLevelsList(0).Code
                    End If

                    If action_level_code = String.Empty Then
                        RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.ERR13)
                        Exit Sub
                    End If

                    ' Retrieve the EDGE_QC_AnalyticMethod LDM setting if the user entered it (otherwise, default to FIELD MEASURE)
                    If Edge_AnalyticMethod.Length > 0 Then
                        analyticMethod = Edge_AnalyticMethod.Replace("'", "''")
                    Else
                        analyticMethod = "FIELD MEASURE"
                    End If

                    ' Filters on DataTable.Select expression syntax. Each value is put inside
                    ' single quotes with embedded quotes doubled, so a name such as O'Brien reads
                    ' as O''Brien. Only rows with at least one warning limit and a non-empty unit
                    ' can match, and only filtered fractions are compared.
                    qryFilter = String.Format("param_code='{0}' and action_level_code='{1}' and (warning_level is not null or warning_level_min is not null) and unit is not null and LEN(unit) > 0 and analytic_method='{2}' and fraction='N' and matrix='{3}'", paramCode.Replace("'", "''"), action_level_code.Replace("'", "''"), analyticMethod, .Item("sample_matrix_code").ToString.Replace("'", "''"))

                    warningLevelRows = Efd.package.Tables("dt_action_level_parameter").Select(qryFilter)
                    ' Only the first matching row supplies the unit and limits, so duplicate rows
                    ' beyond it are never consulted.
                    If warningLevelRows.Length > 0 Then
                        ' The unit comparison ignores case. When the units differ, the result is
                        ' scaled by the first conversion row from the reported unit to the limit's
                        ' unit. If no conversion exists, the result is treated as not comparable
                        ' and the error is cleared.
                        If reportedUnit.ToLower <> warningLevelRows(0).Item("unit").ToString.ToLower Then
                            qryFilter = String.Format("reported_unit='{0}' and target_unit='{1}'", reportedUnit.Replace("'", "''"), warningLevelRows(0).Item("unit").ToString.Replace("'", "''"))
                            Dim conversionRows() As DataRow = Efd.package.Tables("rt_unit_conversion_factor").Select(qryFilter)

                            If conversionRows.Length <= 0 Then
                                ''no conversion
                                RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.ERR13)
                                Exit Sub
                            End If

                            Dim conversionFactor As Double = Double.Parse(conversionRows(0).Item("conversion_factor").ToString)
                            ' For example, 2000 ug/L with a factor of 0.001 to mg/L becomes 2
                            ' before the limit test.
                            resultValue *= conversionFactor
                        End If

                        ' Bounds are inclusive. With both limits, the value must lie within
                        ' min..max; with one, only that side is tested. A row with neither limit
                        ' clears the error.
                        If Not warningLevelRows(0).IsNull("warning_level") AndAlso Not warningLevelRows(0).IsNull("warning_level_min") Then
                            Dim warningLevelMax As Double = Double.Parse(warningLevelRows(0).Item("warning_level").ToString)
                            Dim warningLevelMin As Double = Double.Parse(warningLevelRows(0).Item("warning_level_min").ToString)
                            If resultValue <= warningLevelMax AndAlso resultValue >= warningLevelMin Then
                                RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.ERR13)
                                Exit Sub
                            End If
                        ElseIf Not warningLevelRows(0).IsNull("warning_level") Then
                            Dim warningLevel As Double = Double.Parse(warningLevelRows(0).Item("warning_level").ToString)
                            If resultValue <= warningLevel Then
                                RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.ERR13)
                                Exit Sub
                            End If
                        ElseIf Not warningLevelRows(0).IsNull("warning_level_min") Then
                            Dim warningLevelMin As Double = Double.Parse(warningLevelRows(0).Item("warning_level_min").ToString)
                            If resultValue >= warningLevelMin Then
                                RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.ERR13)
                                Exit Sub
                            End If
                        Else
                            RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.ERR13)
                            Exit Sub
                        End If

                        ' Reached only when a limit exists and the value lies outside it. For
                        ' example, min 2 and max 10 with a converted value of 12 sets ERR13.
                        AddError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.ERR13)
                    Else
                        RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.ERR13)
                    End If
                End If
            Catch ex As Exception
                ' A failed Double.Parse of a factor or limit, or any other exception, ends here
                ' with the error cleared.
                RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.ERR13)
            End Try
        End With
    End Sub
    ''' <summary>
    ''' On Edge data only, clears error 66 and then decides ERR15 on result_value. A non-null result
    ''' clears ERR15. A null result clears it only when quantitation_limit is present and either
    ''' qualifier is "&lt;" with detect_flag "N", or qualifier is "&gt;" with detect_flag "&gt;".
    ''' For example, a null result with limit 0.5, qualifier "&lt;" and flag "Y" sets ERR15.
    ''' </summary>
    Private Sub EDGE_ERR05(ByVal e As System.Data.DataColumnChangeEventArgs)
        With e.Row
            'EDGE ONLY
            If IsEdge Then
                '===RULES=============================================================================================================================================================================================
                '5. if result_value is null and quantitation_limit is not null and qualifier is "<" and detect flag is "N", then report error 15.
                '6. If result_value is null and quantitation_limit is not null and qualifier is > and detect flag is > then report error 15.
                '   If result_value is not null, then report error 15.
                '=====================================================================================================================================================================================================
                RemoveError(e.Row, e.Row.Table.Columns("result_value"), 66)
                If Not (.IsNull("result_value")) OrElse (.IsNull("result_value") AndAlso Not .IsNull("quantitation_limit") AndAlso .Item("qualifier").ToString.ToUpper = "<" AndAlso .Item("detect_flag").ToString.ToUpper = "N") Then
                    RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.ERR15)
                ElseIf Not (.IsNull("result_value")) OrElse (.IsNull("result_value") AndAlso Not .IsNull("quantitation_limit") AndAlso .Item("qualifier").ToString.ToUpper = ">" AndAlso .Item("detect_flag").ToString.ToUpper = ">") Then
                    RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.ERR15)
                Else
                    AddError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.ERR15)
                End If
            End If
        End With
    End Sub

    ''' <summary>
    ''' Routes a finished cell edit to the refresh routine for the edited row's table. Table names
    ''' are compared without regard to case, and other tables are left alone.
    ''' </summary>
    Public Overrides Sub Grid_AfterCellUpdate(ByVal sender As Object, ByVal e As Object, edp As Object)
        Try
            ' e is late-bound, so a cell whose row object is not a DataRowView fails the cast
            ' here, and the Catch below ignores it.
            Dim tableName As String = CType(e.cell.row.listObject, DataRowView).DataView.Table.TableName
            If tableName = "FieldResults_v1" Then
                FieldResults_Refresh(sender, e, edp)
            ElseIf tableName = "FieldSample_v1" Then
                FieldSample_Refresh(sender, e, edp)
            ElseIf tableName = "LabSample_v1" Then
                LabSample_Refresh(sender, e, edp)
            ElseIf tableName = "Location_v1" Then
                Location_Refresh(sender, e, edp)
            ElseIf tableName = "TestResults_v1" Then
                TestResults_Refresh(sender, e, edp)
            ElseIf tableName = "TestResultsQC_v1" Then
                TestResultsQC_Refresh(sender, e, edp)
            ElseIf tableName = "Well_v1" Then
                Well_Refresh(sender, e, edp)
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' The first group is the set of columns EDGE_ERR01 reads, and the second is the set EDGE_ERR05
    ''' reads. Editing any of them re-raises the update on result_value, so its checks run again
    ''' against the new values.
    ''' </summary>
    Private Sub FieldResults_Refresh(ByVal sender As Object, ByVal e As Object, edp As Object)
        Select Case e.Cell.Column.Key.ToLower
            Case "sys_loc_code", "cas_rn", "result_unit", "sample_matrix_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_value"))
            Case "detect_flag", "qualifier", "quantitation_limit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_value"))
        End Select
    End Sub
    ''' <summary>
    ''' A new sample_type_code re-triggers sys_loc_code and parent_sample_code. A new sample_date or
    ''' sys_loc_code re-triggers sys_sample_code.
    ''' </summary>
    Private Sub FieldSample_Refresh(ByVal sender As Object, ByVal e As Object, edp As Object)
        Select Case e.Cell.Column.Key.ToLower
            Case "sample_type_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_loc_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("parent_sample_code"))
            Case "sample_date", "sys_loc_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_sample_code"))
        End Select
    End Sub
    Private Sub TestResults_Refresh(ByVal sender As Object, ByVal e As Object, edp As Object)
        ' Each edited column re-validates the cells whose checks read it: the lab cells (ERR25),
        ' dilution_factor (ERR34), result_value (ERR29) and detect_flag (ERR23).
        Select Case e.Cell.Column.Key.ToLower
            Case "analysis_location"
                LabCells_Refresh(sender, e, edp)
            ' ERR34 reads prep_method but is attached to dilution_factor. Without this call,
            ' adding SW5035 to prep_method would leave an old RESULT_58_ERR on dilution_factor.
            Case "prep_method"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("dilution_factor"))
            Case "cas_rn"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_value"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detect_flag"))
            Case "reporting_detection_limit", "result_type_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detect_flag"))
        End Select
    End Sub
    Private Sub TestResultsQC_Refresh(ByVal sender As Object, ByVal e As Object, edp As Object)
        ' QC results also re-check reportable_result (ERR02) and detect_flag (ERR22, ERR23).
        Select Case e.Cell.Column.Key.ToLower
            ' A lab_qualifiers edit affects the reportable_result check, so that cell is
            ' re-triggered rather than lab_qualifiers itself.
            Case "lab_qualifiers"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reportable_result"))
            Case "result_value", "result_type_code", "reporting_detection_limit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detect_flag"))
            Case "analysis_location"
                LabCells_Refresh(sender, e, edp)
            Case "cas_rn"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_value"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detect_flag"))
        End Select
    End Sub
    ''' <summary>
    ''' Re-triggers the five lab-related cells in a fixed order. Both result tables call it when
    ''' analysis_location changes.
    ''' </summary>
    Private Sub LabCells_Refresh(ByVal sender As Object, ByVal e As Object, edp As Object)
        For Each name As String In New String() {"lab_name_code", "qc_level", "lab_sample_id", "lab_matrix_code", "dilution_factor"}
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item(name))
        Next
    End Sub

#End Region

End Class
