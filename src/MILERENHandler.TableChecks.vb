' Validates package rows as their columns and rows change, attaching or clearing errors on the
' affected row or column. Column-change handlers branch on the lowercased column name and call
' rule methods. Each rule rereads the current row values and calls either AddError or RemoveError,
' so the rule is rechecked whenever any column it reads changes. Row-change handlers match rows
' against sibling tables with DataTable Select expressions. BeforeDataLoad and AfterDataLoad set
' and clear IsLoading around a load, and ERR08_09_10 keeps a parent sample row in the shared
' sampleRow field between calls. Late-bound calls such as .Item(...).ToUpper compile only because
' Option Strict is Off.
Option Strict Off
Option Explicit On

Partial Public Class MILERENHandler
    Inherits EarthSoft.EDP.EddCustomHandler

#Region "Fields"

    ' Contains a StringCollection of sample types that will throw error 10

    ' Represents if we are loading values

#End Region

#Region "Top Level Methods"

    ''' <summary>
    ''' Columns are grouped so that a change to any column in a group reruns that group's rule:
    ''' ERR27, ERR28 or ERR29.
    ''' </summary>
    Private Sub CheckEPAR2LOC_v1(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "datum_start_date", "datum_value", "datum_unit", "step_or_linear", _
                 "datum_collection_method_code", "datum_desc"
                ERR27(e)
            Case "depth_to_bottom_of_screen", "depth_to_top_of_screen"
                ERR28(e)
            Case "coord_sys_desc", "observation_date", _
                "longitude", "latitude", "source_scale", _
                "subcontractor_name_code", "horz_accuracy_value", "horz_accuracy_unit", "horz_datum_code", "horz_collect_method_code", _
                "elev_accuracy_value", "elev_accuracy_unit", "elev_datum_code", "elev_collect_method_code", "verification_code", _
                "reference_point", "geometric_type_code", "rank"

                ERR29(e)
        End Select
    End Sub

    Private Sub CheckEPAR2BAT_v1(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs)
        If e.Row.RowState <> DataRowState.Detached Then
            ' Single quotes are doubled so each value can sit inside a quoted literal in
            ' TEST_CRITERIA, for example O'Brien becomes O''Brien; Convert.ToString turns DBNull
            ' into an empty string, and the Object() result fits String.Format's ParamArray.
            Dim values As Object() = Array.ConvertAll(e.Row.ItemArray, Function(v) CObj(Convert.ToString(v).Replace("'", "''")))
            Dim expr As String = String.Format(TEST_CRITERIA, values)

            ' When the built expression contains "#", the check is skipped and the row's existing
            ' error state is left as it was.
            If expr.IndexOf("#") >= 0 Then
                Return
            End If

            ' A match in either result table clears the error, and no match in both tables adds
            ' it.
            If EPAR2TRS_v1.Select(expr).Length > 0 OrElse EPAR2TRSQC_v1.Select(expr).Length > 0 Then
                RemoveError(e.Row, EarthSoft.EDP.EddErrors.MatchesParentFromOtherTables)
            Else
                AddError(e.Row, EarthSoft.EDP.EddErrors.MatchesParentFromOtherTables)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each rule is wired to every column it reads, so ERR21 runs for both sample_type_code and
    ''' parent_sample_code, and ERR23 runs for both detect_flag and reporting_detection_limit.
    ''' </summary>
    Private Sub CheckSOLRELIX_BasicCHEM_v1(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower

            Case "reportable_result"
                ERR02(e)

            Case "lab_qualifiers"
                ERR02(e)
                ERR30(e)

            ' organic_yn is matched here so it triggers no rule.
            Case "organic_yn"

            Case "analysis_date", "sample_date"
                ERR08ForBasicChem(e)

            Case "sys_loc_code"
                ERR19(e)

            Case "sample_type_code"
                ERR19(e)
                ERR21(e)

            Case "parent_sample_code"
                ERR21(e)
                ERR24(e)

            Case "result_value"
                ERR22(e)

            Case "detect_flag"
                ERR22(e)
                ERR23(e)

            Case "reporting_detection_limit"
                ERR23(e)

            Case "interpreted_qualifiers", "validator_qualifiers"
                ERR30(e)
        End Select
    End Sub

    Private Sub CheckSOLRELIX_BasicLOC_v1(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "depth_to_bottom_of_screen", "depth_to_top_of_screen"
                ERR28(e)
        End Select
    End Sub

    ''' <summary>
    ''' EDGE_ERR01, EDGE_ERR05 and EDGE_ERR09 are each attached to several columns, so result_value
    ''' reruns all three.
    ''' </summary>
    Private Sub CheckEPAR2FRES_v1(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower

            Case "depth_unit", "start_depth", "end_depth"
                ERR31(e)

            Case "detect_flag", "qualifier", "quantitation_limit"
                EDGE_ERR05(e)

            Case "result_value"
                EDGE_ERR01(e)
                EDGE_ERR05(e)
                EDGE_ERR09(e)

            Case "result_unit", "sample_matrix_code"
                EDGE_ERR01(e)

            Case "sys_loc_code", "cas_rn"
                EDGE_ERR09(e)
                EDGE_ERR01(e)
        End Select
    End Sub

    Private Sub CheckWaterLevel_Purge(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower

            ' Measured depths feed all three calculation checks, and later columns trigger only
            ' the checks that come after them in the chain.
            Case "lnapl_depth", "water_level_depth", "measured_depth_of_well", "dnapl_depth"
                EDGE_CALC01(e)
                EDGE_CALC02(e)
                EDGE_CALC03(e)

            Case "length_of_water_column", "depth_unit", "well_diameter", "diameter_unit", "purge_vol_unit"
                EDGE_CALC02(e)
                EDGE_CALC03(e)

            Case "well_volume", "well_volumes_to_purge"
                EDGE_CALC03(e)
        End Select

    End Sub

#End Region

#Region "Event Handlers"
    Public Sub BeforeDataLoad(ByVal table As EarthSoft.EDP.EddTable)
        ' IsLoading stays True until AfterDataLoad runs for a table.
        IsLoading = True
    End Sub

    Public Sub AfterDataLoad(ByVal table As EarthSoft.EDP.EddTable)
        IsLoading = False

        If table.TableName.ToLower = "files_v1" Then
            ' The loop runs backward so RemoveAt does not shift the indexes of rows not yet
            ' visited; file names are compared case-insensitively.
            For i As Integer = table.Rows.Count - 1 To 0 Step -1
                If table.Rows(i)("file_name").ToString.ToLower = "samplecocspm_v1.txt" Then
                    table.Rows.RemoveAt(i)
                ElseIf table.Rows(i)("file_name").ToString.ToLower = "facility_readonly.txt" Then
                    table.Rows.RemoveAt(i)
                ElseIf table.Rows(i)("file_name").ToString.ToLower = "edge_historical.txt" Then
                    table.Rows.RemoveAt(i)
                End If
            Next
        End If

        ' Every row of these two tables is dropped once they have loaded.
        If table.TableName.ToLower = "edge_historical" Or _
            table.TableName.ToLower = "facility_readonly" Then
            For i As Integer = table.Rows.Count - 1 To 0 Step -1
                table.Rows.RemoveAt(i)
            Next
        End If
    End Sub

#End Region

#Region "Error Handlers"

    ''' <summary>
    ''' The trimmed internal_value is returned only when exactly one detail row matches and its
    ''' value is non-null and non-empty. With zero or two matches, or when the package has no
    ''' rt_remap_detail table, external_value comes back unchanged. An internal value of "  " passes
    ''' the empty test and is returned as "" after trimming.
    ''' </summary>
    Private Function GetRemapInternal(ByVal remap_code As String, ByVal external_field As String, ByVal external_value As String, ByRef rvf As EarthSoft.EDP.EddPackage) As String
        ' Returns the internal value given a remap_code, external_field, and external_value combination
        If rvf.Tables.Contains("rt_remap_detail") = False Then
            Return external_value
        End If

        Dim rows As DataRow() = rvf.Tables("rt_remap_detail").Select(String.Format("[remap_code] = '{0}' AND [external_field] = '{1}' AND [external_value] = '{2}' ", _
               remap_code.Replace("'", "''"), _
               external_field.Replace("'", "''"), _
               external_value.Replace("'", "''")))
        If rows.Count = 1 Then
            If Not rows(0).IsNull("internal_value") Then
                Dim internal_value As String = CStr(rows(0)("internal_value"))
                If String.IsNullOrEmpty(internal_value) Then
                    Return external_value
                Else
                    internal_value = internal_value.Trim()
                    Return internal_value
                End If
            End If
        End If
        Return external_value
    End Function

    Private Sub ERR02(ByVal e As System.Data.DataColumnChangeEventArgs)
        Const remap_code_egpr As String = "EGPR"

        With e.Row
            ' IndexOf is a substring test against "EGPR", so qualifiers E, GP or EGPR all match
            ' while Q does not. The error goes on reportable_result only when that value is YES in
            ' any letter case.
            If Not (.Item("lab_qualifiers") Is System.DBNull.Value) AndAlso remap_code_egpr.IndexOf(.Item("lab_qualifiers").ToUpper) >= 0 AndAlso _
                Not (.Item("reportable_result") Is System.DBNull.Value) AndAlso .Item("reportable_result").ToUpper = "YES" Then
                AddError(e.Row, e.Row.Table.Columns("reportable_result"), EarthSoft.EDP.EddErrors.MissingRequiredColumnValue)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("reportable_result"), EarthSoft.EDP.EddErrors.MissingRequiredColumnValue)
            End If
        End With
    End Sub

    ''' <summary>
    ''' The check runs only when EPAR2SMP_v1 has rows. If there is no parent row, it returns without
    ''' changing the error state. Any exception, for example CDate failing on a non-date value, is
    ''' swallowed and also leaves the error state as it was.
    ''' </summary>
    Private Sub ERR08_09_10(ByVal e As System.Data.DataColumnChangeEventArgs, ByVal date_field As String, ByVal relation As EarthSoft.EDP.EddRelation)
        If EPAR2SMP_v1.Rows.Count > 0 Then
            With e.Row
                Try
                    ' The parent sample row is cached across calls and looked up again only when
                    ' sys_sample_code changes or the cached row was deleted. Rows processed in
                    ' sample order avoid repeated lookups.
                    If (sampleRow Is Nothing OrElse sampleRow.RowState = DataRowState.Deleted OrElse sampleRow.RowState = DataRowState.Detached OrElse _
                        Not sampleRow.Item("sys_sample_code").ToString.Equals(.Item("sys_sample_code"))) Then
                        ' The cache is refreshed here, so a parent lookup happens only when
                        ' sys_sample_code differs from the cached row's code.
                        sampleRow = relation.GetParentRow(e.Row)
                        If IsNothing(sampleRow) Then
                            Return
                        End If
                    End If

                    ' Only a date strictly earlier than the parent's sample_date is flagged: one
                    ' day before is an error, and the same day is not.
                    If (Not (.Item(date_field) Is System.DBNull.Value) AndAlso Not (sampleRow.Item("sample_date") Is System.DBNull.Value) AndAlso _
                        CDate(.Item(date_field)) < CDate(sampleRow.Item("sample_date"))) Then
                        AddError(e.Row, .Table.Columns(date_field), EarthSoft.EDP.EddErrors.InvalidDateSequence)
                    Else
                        RemoveError(e.Row, .Table.Columns(date_field), EarthSoft.EDP.EddErrors.InvalidDateSequence)
                    End If
                Catch ex As Exception
                End Try
            End With
        End If
    End Sub

    ''' <summary>
    ''' Both dates come from the same row, and the error always lands on analysis_date even when the
    ''' change was to sample_date.
    ''' </summary>
    Friend Sub ERR08ForBasicChem(ByVal e As System.Data.DataColumnChangeEventArgs)

        With e.Row
            Try
                If (Not (.Item("sample_date") Is System.DBNull.Value) AndAlso Not (.Item("analysis_date") Is System.DBNull.Value) AndAlso _
                    CDate(.Item("analysis_date")) < CDate(.Item("sample_date"))) Then
                    AddError(e.Row, .Table.Columns("analysis_date"), EarthSoft.EDP.EddErrors.InvalidDateSequence)
                Else
                    RemoveError(e.Row, .Table.Columns("analysis_date"), EarthSoft.EDP.EddErrors.InvalidDateSequence)
                End If
            Catch ex As Exception
            End Try
        End With
    End Sub

    Friend Sub ERR19(ByVal e As System.Data.DataColumnChangeEventArgs)
        With e.Row
            ' Sample type N in any letter case with no sys_loc_code puts ERR08 on sys_loc_code;
            ' any other combination clears it.
            If (Not (.Item("sample_type_code") Is System.DBNull.Value) AndAlso (EarthSoft.Common.Utilities.String.ToUpper((.Item("sample_type_code"))) = "N") AndAlso (.Item("sys_loc_code") Is System.DBNull.Value)) Then
                AddError(e.Row, e.Row.Table.Columns("sys_loc_code"), EarthSoft.EDP.EddErrors.ERR08)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EarthSoft.EDP.EddErrors.ERR08)
            End If
        End With
    End Sub


    ''' <summary>
    ''' The tests run in order: with no result rows in either table the error is cleared, then rows
    ''' whose first column is null or starts with a comment indicator are cleared, then rows with
    ''' children through either relation are cleared, and anything left gets MissingRelatedRows.
    ''' </summary>
    Public Sub ERR20(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs)
        If e.Row.RowState <> DataRowState.Detached Then
            If EPAR2TRS_v1.Rows.Count + EPAR2TRSQC_v1.Rows.Count = 0 Then
                RemoveError(e.Row, EarthSoft.EDP.EddErrors.MissingRelatedRows)
            ElseIf e.Row.IsNull(0) OrElse _
                IsCommentRow(e.Row(0).ToString, CType(e.Row.Table.DataSet, EarthSoft.EDP.EddFormatDefinition).CommentIndicator) Then
                RemoveError(e.Row, EarthSoft.EDP.EddErrors.MissingRelatedRows)
            ElseIf Smp_Trs.GetChildRows(e.Row).Length > 0 OrElse Smp_TrsQc.GetChildRows(e.Row).Length > 0 Then
                RemoveError(e.Row, EarthSoft.EDP.EddErrors.MissingRelatedRows)
            Else
                AddError(e.Row, EarthSoft.EDP.EddErrors.MissingRelatedRows)
            End If
        End If
    End Sub

    ' Returns if the row is a commentRow
    Private Function IsCommentRow(ByVal value As String, ByVal commentList As String()) As Boolean
        Dim isComment As Boolean = False

        ' The loop does not stop at the first hit, but the result is the same: True if any
        ' indicator prefixes the value.
        For Each commentString As String In commentList
            If value.StartsWith(commentString) Then
                isComment = True
            End If
        Next

        Return isComment
    End Function

    Friend Sub ERR21(ByVal e As System.Data.DataColumnChangeEventArgs)
        With e.Row
            ' The lookup uses the uppercased sample_type_code, so a missing parent_sample_code is
            ' flagged only for types found in sampleTypeCode_for_ERR21 in that form.
            If (.Item("parent_sample_code") Is System.DBNull.Value AndAlso Not (.Item("sample_type_code") Is System.DBNull.Value) AndAlso sampleTypeCode_for_ERR21.Contains((.Item("sample_type_code")).ToUpper())) Then
                AddError(e.Row, e.Row.Table.Columns("parent_sample_code"), EarthSoft.EDP.EddErrors.ERR10)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("parent_sample_code"), EarthSoft.EDP.EddErrors.ERR10)
            End If
        End With
    End Sub

    Friend Sub ERR22(ByVal e As System.Data.DataColumnChangeEventArgs)
        With e.Row
            ' Flags a detected TRG or TIC result that has no result_value, using ERR06 on
            ' detect_flag.
            If Not (.IsNull("detect_flag")) AndAlso (EarthSoft.Common.Utilities.String.ToUpper((.Item("detect_flag"))) = "Y") AndAlso (.IsNull("result_value")) AndAlso _
               Not (.IsNull("result_type_code")) AndAlso _
                       ((EarthSoft.Common.Utilities.String.ToUpper((.Item("result_type_code"))) = "TRG") Or _
                       (EarthSoft.Common.Utilities.String.ToUpper((.Item("result_type_code"))) = "TIC")) Then
                AddError(e.Row, e.Row.Table.Columns("detect_flag"), EarthSoft.EDP.EddErrors.ERR06)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("detect_flag"), EarthSoft.EDP.EddErrors.ERR06)
            End If
        End With
    End Sub
    Friend Sub ERR23(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim result_type_code As String = String.Empty
        With e.Row
            If Not .IsNull("result_type_code") Then
                result_type_code = EarthSoft.Common.Utilities.String.ToUpper(.Item("result_type_code").ToString)
            End If

            ' Flags non-detect TRG, TIC or SC results that have no reporting_detection_limit. For
            ' example, N with SC and no limit gets ERR05, while N with TIC and a limit is cleared.
            ' ERR22 uses ERR06 on the same column, so the two rules never clear each other's
            ' errors.
            If Not (.IsNull("detect_flag")) AndAlso (EarthSoft.Common.Utilities.String.ToUpper((.Item("detect_flag"))) = "N") AndAlso _
                    (result_type_code = "TRG" OrElse _
                     result_type_code = "TIC" OrElse _
                     result_type_code = "SC") AndAlso
                    .IsNull("reporting_detection_limit") Then
                AddError(e.Row, e.Row.Table.Columns("detect_flag"), EarthSoft.EDP.EddErrors.ERR05)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("detect_flag"), EarthSoft.EDP.EddErrors.ERR05)
            End If
        End With
    End Sub

    Friend Sub ERR24(ByVal e As System.Data.DataColumnChangeEventArgs)
        ' An empty or null parent_sample_code is not checked, and clears an earlier error.
        If Not e.Row.Item("parent_sample_code").ToString() = "" Then
            ' The parent must appear as a sys_sample_code in the same table SOLRELIX_BasicCHEM_v1.
            ' With no match the error is added and the early return skips the RemoveError below.
            If SOLRELIX_BasicCHEM_v1.[Select]("sys_sample_code='" & e.Row.Item("parent_sample_code").ToString.Replace("'", "''") & "'").Length = 0 Then
                AddError(e.Row, e.Row.Table.Columns("parent_sample_code"), EarthSoft.EDP.EddErrors.MatchesParentFromOtherTables)
                Return
            End If
        End If
        RemoveError(e.Row, e.Row.Table.Columns("parent_sample_code"), EarthSoft.EDP.EddErrors.MatchesParentFromOtherTables)
    End Sub

#End Region

End Class
