' When a location row cell changes, this hands related cells in the same row back to the edp
' object's AfterCellUpdate so their handling runs again. All members are reached late-bound
' through Object parameters. Option Compare Text makes the Select Case string matches
' case-insensitive.
Option Compare Text
Option Explicit On

Imports EarthSoft.Common.IO.Toolkit
Imports EarthSoft.IO.Toolkit
Imports EarthSoft.IO.Toolkit.INI
Imports System.Data.SqlClient
Imports EarthSoft.Common.Utility
Imports EarthSoft.Common.Utility.DB
Imports EarthSoft.EDP
Imports EarthSoft.Common.Security.Encryption
Imports System.Windows.Forms

Partial Public Class EQEDDCHKHandler
    Inherits EarthSoft.EDP.EddCustomHandler

    ''' <summary>
    ''' e must expose Cell.Column.Key and Cell.Row.Cells, and edp must expose AfterCellUpdate;
    ''' otherwise the call fails at run time.
    ''' </summary>
    Private Sub Location_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        ' A column not listed in any Case triggers no refresh.
        Select Case e.Cell.Column.Key.ToLower
            Case "datum_value", "datum_unit", "step_or_linear", "datum_collection_method_code", "datum_desc"
                ' Datum edits refresh only datum_start_date, not the edited cell itself.
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("datum_start_date"))
            Case "elev_accuracy_value", "elev_accuracy_unit"
                ' The coordinate key pair is refreshed before the edited pair. Both members of the
                ' pair are then refreshed whichever one changed: editing elev_accuracy_unit makes
                ' four calls, including one for elev_accuracy_value.
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("coord_type_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("coord_identifier"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("elev_accuracy_value"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("elev_accuracy_unit"))
            Case "horz_accuracy_value", "horz_accuracy_unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("coord_type_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("coord_identifier"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("horz_accuracy_value"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("horz_accuracy_unit"))
            Case "observation_date", "source_scale", "subcontractor_name_code", "horz_datum_code", "horz_collect_method_code", "elev_datum_code", "elev_collect_method_code", "elev_collect_method_code", "verification_code", "reference_point", "geometric_type_code", "rank"
                ' These attributes refresh only coord_type_code and coord_identifier.
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("coord_type_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("coord_identifier"))
            Case "surf_elev", "elev_unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("coord_type_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("coord_identifier"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("surf_elev"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("elev_unit"))
            Case "total_depth", "depth_unit"
                ' Depth edits refresh only the depth pair, with no coordinate key cells.
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("total_depth"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("depth_unit"))
            Case "x_coord", "y_coord"
                ' Either coordinate refreshes the key pair and then both x_coord and y_coord.
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("coord_type_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("coord_identifier"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("x_coord"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("y_coord"))
        End Select
    End Sub

End Class
