' Reacts to edits and cell-button clicks in an EDD grid, looks up test IDs for result rows and
' decides whether optional detail tables get a row. When a cell changes, the refresh routine calls
' AfterCellUpdate again on the cells of that row that depend on it. A button click opens a file
' dialog, stores the file name and fills file_type, file_date and Base64 content through
' PopulateFileFields, which runs only while _ButtonClicked is set. GetTestID builds a key from the
' row, keeps the last key and id, and filters dt_test to get an existing test_id or -1. The
' Populate_ functions return True when at least one of their listed columns holds a value.
Imports EarthSoft.EDP
Imports EarthSoft.Common.Utils
Imports EarthSoft.Common.DataAccessLayer
Imports EarthSoft.Common.EddEngines

Imports System.IO
Imports System.Text
Imports log4net
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Data.SqlClient
Imports System.Data
Imports System.Data.OleDb
Imports System.Xml.XPath
Imports System.Windows.Forms
Imports System.Drawing


Partial Public Class MILERENHandler
    Inherits EddCustomHandler

#Region " Member/ClassLevel Variable Decleration Block "

#End Region

#Region " Function/Sub Implementation Block "

#Region " Grid Events "

    ''' <summary>
    ''' Maps the lowercased key of the changed column to the cells in the same row that depend on
    ''' it, and calls edp.AfterCellUpdate on each so their own rules run again. A column not listed
    ''' here causes no refresh. interpreted_qualifiers is refreshed from both lab_qualifiers and
    ''' validator_qualifiers.
    ''' </summary>
    Private Sub EPAR2TRSQC_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)

        Select Case e.Cell.Column.Key.ToLower
            Case "analysis_location"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_name_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("qc_level"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_sample_id"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_matrix_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("dilution_factor"))

            Case "counting_error"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("uncertainty"))

            Case "lab_qualifiers"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reportable_result"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("interpreted_qualifiers"))

            ' detect_flag depends on three inputs, so a change to any one of them recomputes it.
            Case "result_value", "result_type_code", "reporting_detection_limit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detect_flag"))

            Case "validator_qualifiers"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("interpreted_qualifiers"))

        End Select
    End Sub

#End Region

#Region " Grid Button "
    Public Overrides Sub Grid_ClickCellButton(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)

        Dim ofd As OpenFileDialog = New OpenFileDialog()
        ofd.Title = "Select File"
        ' The first filter entry is the default, so every file is listed until the user picks the
        ' PDF or image filter.
        ofd.Filter = "All Files (*.*)|*.*|PDF Files (*.pdf)|*.pdf|Image Files (*.jpg; *jpeg; *.bmp; *.png; *.gif)|*.jpg; *.jpeg; *.bmp; *.png; *.gif"

        ' The flag lets PopulateFileFields run only after a file was chosen. It is reset once the
        ' fields are filled.
        If ofd.ShowDialog <> DialogResult.Cancel Then
            _ButtonClicked = True

            ' setting cell value 
            e.Cell.Value = Path.GetFileName(ofd.FileName)

            '' Populate other columns of grid
            PopulateFileFields(e, ofd.FileName)

        End If

    End Sub

    ''' <summary>
    ''' Expects e to be the clicked cell's event argument, whose row supplies the file_type,
    ''' file_date and content cells.
    ''' </summary>
    Private Sub PopulateFileFields(ByVal e As Object, filename As String)
        If _ButtonClicked Then
            Dim eddRow As Object = e.cell.row.cells

            If File.Exists(filename) Then

                '' Get the domain value list and find the associated file type
                Dim c As EarthSoft.EDP.EddColumn = Files_v1.Columns("file_type")

                ' With no lookup on the file_type column, the raw extension is stored with its
                ' dot, so "report.pdf" gives ".pdf".
                If c.Lookup Is Nothing Then
                    eddRow("file_type").value = Path.GetExtension(filename)
                Else
                    ' Searches the lookup view by its sort key for the extension and takes
                    ' file_type from the first match. With no match it falls back to the raw
                    ' extension.
                    Dim vrows() As DataRowView = c.Lookup.FindRows(Path.GetExtension(filename))
                    If vrows.Length > 0 Then
                        eddRow("file_type").value = vrows(0)("file_type")
                    Else
                        eddRow("file_type").value = Path.GetExtension(filename)
                    End If
                End If


                ' Uses the file's creation time, not its last write time.
                eddRow("file_date").value = File.GetCreationTime(filename)

                ' Open file to convert
                Dim fs = New FileStream(filename, FileMode.Open, FileAccess.Read)
                '' Safely try to get/verift the file exists and can be read
                Try
                    ' A file longer than Integer.MaxValue bytes fails here. Like any read failure
                    ' it is swallowed, and content is cleared so no stale content stays.
                    Dim bytes(CInt(fs.Length) - 1) As Byte

                    ' Read bytes from file
                    fs.Read(bytes, 0, fs.Length)

                    ' Convert Filestream into Base64 bytes and populate content variable
                    eddRow("content").value = Convert.ToBase64String(bytes)

                Catch exc As Exception
                    eddRow("content").value = DBNull.Value
                Finally
                    ' Close file stream
                    fs.Close()
                End Try
            Else
                ' If the chosen path no longer exists, all three file fields are cleared instead
                ' of keeping values from an earlier file.
                eddRow("file_type").value = DBNull.Value
                eddRow("file_date").value = DBNull.Value

                eddRow("content").value = DBNull.Value

            End If
            eddRow = Nothing
            _ButtonClicked = False
        End If
    End Sub
#End Region

#End Region

#Region " Test ID Handling "

    ''' <summary>
    ''' Test id returned for _lastTestKey, reused while later rows produce an equal key.
    ''' </summary>
    Private _lastTestId As Integer

    ''' <summary>
    ''' Key of the last lookup. It is updated before the filter runs, so if that lookup throws, the
    ''' same key keeps returning -1 without being tried again.
    ''' </summary>
    Private _lastTestKey As TestAlternateKey

    Public Overloads Function GetTestID(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As Integer

        Dim testFilter As StringBuilder
        Dim testView As DataView

        Try
            Dim key As TestAlternateKey

            ' Parse eddrow and fill test alternate key structure.
            With key
                ' sample_id
                .sample_id = MyBase.GetSampleId(eddRow, targetRow)

                ' column_number
                .column_number = String.Empty

                ' Field result rows have no lab method columns, so they get a fixed method,
                ' fraction and test type, and take their date from result_date. All other tables
                ' read these values from the row.
                If eddRow.Table.TableName = "EPAR2FRES_v1" Then
                    ' analytic_method
                    .analytic_method = "FIELD MEASURE"
                    '' analysis_date Required Populated from Result_date  - May 18,2018
                    .analysis_date = eddRow("result_date").ToString
                    ' fraction
                    .fraction = "N"
                    ' test_type
                    .test_type = "INITIAL"
                Else
                    ' analytic_method
                    .analytic_method = eddRow("lab_anl_method_name").ToString

                    '' analysis_date Required - May 18,2018
                    .analysis_date = eddRow("analysis_date").ToString

                    ' fraction
                    .fraction = eddRow("total_or_dissolved").ToString

                    ' test_type
                    .test_type = eddRow("test_type").ToString
                End If
            End With

            ' dt_test is filtered again only when the key changes. Consecutive rows of the same
            ' sample, method, date, fraction and test type return the cached id at once.
            If Not (_lastTestKey.Equals(key)) Then
                _lastTestKey = key

                '=====================
                ' PARSE KEY
                '=====================
                testFilter = New StringBuilder(255)

                ' sample_id (implied to be not empty when passed to the test handler)
                ' analytic_method (note escaped single quotes)
                testFilter.Append("sample_id = '" & Replace(CStr(_lastTestKey.sample_id), "'", "''") & "' " &
                            "AND analytic_method = '" & _lastTestKey.analytic_method.Replace("'", "''") & "' ")

                ' analysis_date (note missing time portion)
                If Not _lastTestKey.analysis_date.Equals(DateTime.MinValue) Then
                    ' DataView filter syntax needs date literals inside # marks. Formatting to the
                    ' second means only a test with exactly the same timestamp matches.
                    testFilter.Append(" AND analysis_date = #" & _lastTestKey.analysis_date.ToString("yyyy-MM-dd HH:mm:ss") & "# ")
                End If

                ' fraction (note escaped single quotes)
                If _lastTestKey.fraction.Length > 0 Then
                    ' An empty fraction adds no condition, so tests with any fraction match.
                    testFilter.Append(" AND fraction = '" & _lastTestKey.fraction.Replace("'", "''") & "' ")
                End If

                ' test_type (note escaped single quotes)
                If _lastTestKey.test_type.Length > 0 Then
                    ' Likewise, an empty test_type leaves test_type unfiltered.
                    testFilter.Append(" AND test_type = '" & _lastTestKey.test_type.Replace("'", "''") & "' ")
                End If

                ' The filter is set on the shared DefaultView of dt_test, so it is still in place
                ' for other users of that view after this returns.
                testView = targetRow.Table.DataSet.Tables("dt_test").DefaultView
                ' This statement is replacing the call to testView.FindRows(testFilter.ToString)
                ' This is done to avoid sql/vb date format interpretation issues
                testView.RowFilter = testFilter.ToString
                ' If several tests match, the first row in view order supplies the id.
                If testView.Count > 0 Then
                    _lastTestId = testView(0)("test_id") ' Return an already-existing Test_ID
                Else

                    _lastTestId = -1 ' Return a newly-requested Test_ID
                End If
            End If
        Catch ex As Exception

            _lastTestId = -1 ' Return a newly-requested Test_ID

        End Try

        Return _lastTestId

    End Function

#End Region

#Region " ORACLE Population "

    ''' <summary>
    ''' And binds tighter than Or here. The LOC start date counts only for tables whose name
    ''' contains "LOC", and the WEL start date only for names containing "WEL" (IndexOf is
    ''' case-sensitive). Any datum column counts for every table. For example, a WEL row with no
    ''' start_date but with datum_unit set returns True.
    ''' </summary>
    Public Function Populate_dt_measure_datum(ByVal eddRow As DataRow) As Boolean
        Return (eddRow.Table.TableName.IndexOf("LOC") >= 0 AndAlso Not eddRow.IsNull("datum_start_date") OrElse _
         eddRow.Table.TableName.IndexOf("WEL") >= 0 AndAlso Not eddRow.IsNull("start_date") OrElse _
         Not eddRow.IsNull("datum_value") OrElse _
         Not eddRow.IsNull("datum_unit") OrElse _
         Not eddRow.IsNull("datum_desc") OrElse _
         Not eddRow.IsNull("step_or_linear") OrElse _
         Not eddRow.IsNull("datum_collection_method_code"))
    End Function

    ''' <summary>
    ''' True if any listed static property column is not DBNull. geo_sample_code is in the list, so
    ''' a row that has only that code set still returns True.
    ''' </summary>
    Public Function Populate_dt_static_props(ByVal eddRow As DataRow) As Boolean
        Return (eddRow("geo_sample_code") IsNot DBNull.Value OrElse _
 eddRow("e") IsNot DBNull.Value OrElse _
 eddRow("e_max") IsNot DBNull.Value OrElse _
 eddRow("e_min") IsNot DBNull.Value OrElse _
 eddRow("n") IsNot DBNull.Value OrElse _
 eddRow("specific_gravity") IsNot DBNull.Value OrElse _
 eddRow("w") IsNot DBNull.Value OrElse _
 eddRow("opt_w") IsNot DBNull.Value OrElse _
 eddRow("s") IsNot DBNull.Value OrElse _
 eddRow("k") IsNot DBNull.Value OrElse _
 eddRow("k_unit") IsNot DBNull.Value OrElse _
 eddRow("unit_wt") IsNot DBNull.Value OrElse _
 eddRow("sat_unit_wt") IsNot DBNull.Value OrElse _
 eddRow("dry_unit_wt") IsNot DBNull.Value OrElse _
 eddRow("dry_unit_wt_max") IsNot DBNull.Value OrElse _
 eddRow("dry_unit_wt_min") IsNot DBNull.Value OrElse _
 eddRow("density_unit") IsNot DBNull.Value OrElse _
 eddRow("rel_density") IsNot DBNull.Value OrElse _
 eddRow("rel_compaction") IsNot DBNull.Value OrElse _
 eddRow("consistency") IsNot DBNull.Value OrElse _
 eddRow("organic_carbon") IsNot DBNull.Value OrElse _
 eddRow("organic_carbon_unit") IsNot DBNull.Value OrElse _
 eddRow("material_type") IsNot DBNull.Value OrElse _
 eddRow("geologic_unit_code") IsNot DBNull.Value)
    End Function

    ''' <summary>
    ''' Same check for the Atterberg columns. Because geo_sample_code is checked here too, a row
    ''' with that code set makes both this and Populate_dt_static_props return True.
    ''' </summary>
    Public Function Populate_dt_atterberg(ByVal eddRow As DataRow) As Boolean
        Return (eddRow("geo_sample_code") IsNot DBNull.Value OrElse
                eddRow("liquid_limit") IsNot DBNull.Value OrElse
                eddRow("plastic_limit") IsNot DBNull.Value OrElse
                eddRow("shrinkage_limit") IsNot DBNull.Value OrElse
                eddRow("flow_index") IsNot DBNull.Value OrElse
                eddRow("plasticity_index") IsNot DBNull.Value OrElse
                eddRow("activity") IsNot DBNull.Value)
    End Function

#End Region

End Class
