' Narrows the drop-down lists for material type and segment type in the data-entry grid, and
' passes cell edits on to dependent cells. Before a list opens, the cell's row supplies the other
' column's value. That value selects matching rows from the lookup's full table, and those rows
' are turned into a RowFilter on the lookup's view. After a cell changes, the row's table name
' chooses a per-table refresh routine, which asks edp to update dependent cells in the same row.
Imports EarthSoft.Common
Imports EarthSoft.EDP
Partial Public Class MILERENHandler
    Inherits EddCustomHandler

    ''' <summary>
    ''' When the row has the partner value, the list shows only material type codes paired with the
    ''' row's segment type, or only segment types paired with its material type code. Otherwise the
    ''' filter is cleared.
    ''' </summary>
    Public Overrides Sub Grid_BeforeCellListDropDown(sender As Object, e As Object, edp As Object)
        If e.cell.column.key.equals("material_type_code") Then
            Dim segment_type As String = e.cell.row.cells.item("segment_type").text
            ' Rows are picked from OriginalTable, the unfiltered source, so an earlier RowFilter
            ' on the view does not hide candidates.
            If Not String.IsNullOrEmpty(segment_type) AndAlso materialTypeCode.Lookup.OriginalTable IsNot Nothing Then
                ' Single quotes are doubled to escape them inside the DataTable expression string
                ' literal.
                Dim rows As DataRow() =
                    materialTypeCode.Lookup.OriginalTable.Select(
                        String.Format("segment_type='{0}'", segment_type.Replace("'", "''")))
                Dim rowfilter As String = String.Empty
                For Each row As DataRow In rows
                    ' Each match adds a clause, so segment "S" with codes A and B gives "
                    ' material_type_code='A' or material_type_code='B' or".
                    rowfilter += String.Format(" material_type_code='{0}' or", row("material_type_code").ToString().Replace("'", "''"))
                Next
                ' This drops the final "or" and keeps the trailing space. With no matching rows
                ' the filter stays empty, and an empty RowFilter shows every row.
                If rowfilter.EndsWith("or") Then rowfilter = rowfilter.Substring(0, rowfilter.LastIndexOf("or"))

                ' The lookup object is cast to DataView, so the filter changes what the drop-down
                ' list shows.
                CType(materialTypeCode.Lookup, DataView).RowFilter = rowfilter
            Else
                CType(materialTypeCode.Lookup, DataView).RowFilter = String.Empty
            End If
        ElseIf e.cell.column.key.equals("segment_type") Then
            ' Mirrors the branch above, with the roles of the two columns swapped.
            Dim material_type_code As String = e.cell.row.cells.item("material_type_code").text
            If Not String.IsNullOrEmpty(material_type_code) AndAlso segmentType.Lookup.OriginalTable IsNot Nothing Then
                Dim rows As DataRow() =
                    segmentType.Lookup.OriginalTable.Select(
                        String.Format("material_type_code='{0}'", material_type_code.Replace("'", "''")))
                Dim rowfilter As String = String.Empty
                For Each row As DataRow In rows
                    rowfilter += String.Format(" segment_type='{0}' or", row("segment_type").ToString().Replace("'", "''"))
                Next
                If rowfilter.EndsWith("or") Then rowfilter = rowfilter.Substring(0, rowfilter.LastIndexOf("or"))

                CType(segmentType.Lookup, DataView).RowFilter = rowfilter
            Else
                CType(segmentType.Lookup, DataView).RowFilter = String.Empty
            End If
        End If
    End Sub

    Public Overrides Sub Grid_AfterCellUpdate(sender As Object, e As Object, edp As Object)
        Try
            ' The edited row's DataRowView gives the underlying table name, and that name picks
            ' which refresh runs.
            Select Case CType(e.Cell.Row.ListObject, DataRowView).DataView.Table.TableName
                Case "SOLRELIX_BasicLOC_v1"
                    SOLRELIX_BasicLOC_Refresh(sender, e, edp)
                Case "SOLRELIX_BasicCHEM_v1"
                    SOLRELIX_BasicCHEM_Refresh(sender, e, edp)
                Case "EPAR2FRES_v1"
                    EPAR2FRES_Refresh(sender, e, edp)
                Case "EPAR2LOC_v1"
                    EPAR2LOC_Refresh(sender, e, edp)
                Case "EPAR2SMP_v1"
                    EPAR2SMP_Refresh(sender, e, edp)
                Case "EPAR2TRS_v1"
                    EPAR2TRS_Refresh(sender, e, edp)
                Case "EPAR2TRSQC_v1"
                    EPAR2TRSQC_Refresh(sender, e, edp)
            End Select
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' When one chemistry column is edited, edp.AfterCellUpdate is called on cells whose values
    ''' depend on it, so edp can process those cells again.
    ''' </summary>
    Private Sub SOLRELIX_BasicCHEM_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)

        ' Keys are lowered so column names match whatever their case.
        Select Case e.Cell.Column.Key.ToLower()
            Case "lab_qualifiers"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reportable_result"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("interpreted_qualifiers"))

            Case "sample_type_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_loc_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("parent_sample_code"))

            ' Editing the result value, result type or detection limit makes edp process
            ' detect_flag again.
            Case "result_value", "result_type_code", "reporting_detection_limit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detect_flag"))

            Case "validator_qualifiers"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("interpreted_qualifiers"))

        End Select
    End Sub

    Private Sub SOLRELIX_BasicLOC_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        Select Case e.Cell.Column.Key.ToLower()
            Case "depth_to_bottom_of_screen"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("depth_to_top_of_screen"))
        End Select
    End Sub


    ''' <summary>
    ''' A change to either depth makes edp process depth_unit again.
    ''' </summary>
    Private Sub EPAR2FRES_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)

        Select Case e.Cell.Column.Key.ToLower()

            Case "start_depth", "end_depth"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("depth_unit"))
        End Select
    End Sub

End Class
