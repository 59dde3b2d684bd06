Imports EarthSoft.EDP
Imports EarthSoft.Common.Utilities
Imports EarthSoft.Common.Win.Dialogs
Imports System.Windows.Forms
Imports EarthSoft.EDP.EmeraldDataEntry
Imports EarthSoft.Common.Win



Partial Public Class MILERENHandler : Inherits EddCustomHandler


#Region "Grid Events"
    ''' <summary>
    ''' Re-runs update logic on cells in the same row that depend on the edited one; columns with no
    ''' Case do nothing. e and edp are Object, so their members bind at run time, and a misspelled
    ''' name fails only when that branch runs.
    ''' </summary>
    Private Sub EPAR2TRS_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        ' Keys are lowercased first, so every Case label must be lowercase to match.
        Select Case (e.Cell.Column.Key.ToLower)

            Case "analysis_location"
                'lookup
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_name_code"))
                'requery
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("qc_level"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_sample_id"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_matrix_code"))
                'lookup
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("dilution_factor"))

            Case "counting_error"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("uncertainty"))

            Case "lab_qualifiers"
                'v 3.3: retrigger APL on Lab (abuse)/Validator qualifiers to remove duplicates, if needed
                'ADO 2.2: Not an abuse, an automatic function of APL (don't need to edit after-the-fact)
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reportable_result"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("interpreted_qualifiers"))

            '11/17/20 SDG 2767 for result_value abuse
            Case "result_value", "result_type_code", "reporting_detection_limit"
                ' Any of these three inputs can change the detect flag, so each one re-runs it.
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detect_flag")) 'detect flag, validation_level

            Case "validator_qualifiers"
                'v 3.3: retrigger APL on Lab (abuse)/Validator qualifiers to remove duplicates, if needed
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("interpreted_qualifiers"))

        End Select

    End Sub
#End Region

End Class
