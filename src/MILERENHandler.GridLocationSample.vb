' Two refresh handlers each map an edited cell to a related cell in the same row and pass that
' cell to edp.AfterCellUpdate, so editing one field re-runs update handling for the field tied to
' it; unlisted columns do nothing.
Imports System
Imports log4net
Imports EarthSoft.Common
Imports EarthSoft.EDP

Partial Public Class MILERENHandler
    Inherits EddCustomHandler

    Private Sub EPAR2LOC_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)

        ' Parameters are typed Object, so these calls are late-bound, and lowercasing the key
        ' makes matching case-insensitive.
        Select Case e.Cell.Column.Key.ToLower()
            Case "datum_value", "datum_unit", "step_or_linear", "datum_collection_method_code", "datum_desc"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("datum_start_date"))
            Case "depth_to_bottom_of_screen"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("depth_to_top_of_screen"))
            ' coord_sys_desc appears in this list too, so editing it re-triggers its own cell.
            Case "observation_date", "longitude", "latitude", "source_scale", "subcontractor_name_code", "horz_accuracy_value", "horz_accuracy_unit", "horz_datum_code", "horz_collect_method_code", _
                 "elev_accuracy_value", "elev_accuracy_unit", "elev_datum_code", "elev_collect_method_code", "verification_code", "reference_point", "geometric_type_code", "rank", "coord_sys_desc"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("coord_sys_desc"))

        End Select

    End Sub


    Private Sub EPAR2SMP_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)

        Select Case e.Cell.Column.Key.ToLower()
            Case "sample_type_code"
                ' Both related cells are re-triggered, sys_loc_code first.
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("sys_loc_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("parent_sample_code"))

        End Select

    End Sub


End Class
