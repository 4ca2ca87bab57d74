' Passes dependent cells of a lab sample row back through edp.AfterCellUpdate when that row's
' sample type or sample code changes.
Option Compare Text

Imports System.Data.SqlClient
Imports EarthSoft.EDP
Imports EarthSoft.Common
Imports EarthSoft.Common.Utility
Imports EarthSoft.Common.ExtensionMethods

Partial Public Class EQEDDCHKHandler
    Inherits EarthSoft.EDP.EddCustomHandler

    Private Sub LabSample_Refresh(sender, e, edp)

        Select Case e.Cell.Column.Key.ToLower
            ' A type change refreshes the parent sample code as well as everything a sample code
            ' change refreshes.
            Case "sample_type_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("parent_sample_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("sys_sample_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("sample_date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("sys_loc_code"))
            ' Columns other than these two keys match no case and trigger no refresh.
            Case "sys_sample_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("sample_date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("sys_loc_code"))
        End Select
    End Sub
End Class
